''' <summary>Handler of Transfer_Shipment_Class.OnTransfer.</summary>
Public Delegate Sub OnTransferHandler(ByVal sender As Object, ByVal e As EventArgs)

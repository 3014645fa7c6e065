' Sealed assembly-only class whose single member is the OnTransfer event.
Imports System.Net.Http
Imports Newtonsoft.Json.Linq
Imports SautinSoft
Imports System.Security.Cryptography
Imports Newtonsoft.Json

Friend NotInheritable Class Transfer_Shipment_Class

    ''' <summary>
    ''' No code in this class raises it.
    ''' </summary>
    Public Event OnTransfer As OnTransferHandler

End Class

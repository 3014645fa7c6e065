''' <summary>One entry of the training feed shown on the start page: its link, title and type.</summary>
Public Structure TrainingFeedDef
    Public Link As String
    Public Title As String
    Public Type As String
End Structure

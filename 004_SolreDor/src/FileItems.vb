''' <summary>
''' One loaded file. ThumbStart marks where its pages begin in the shared run of thumbnails.
''' </summary>
Class FileItem

    Private mvarFileName As String
    Private mvarFullPath As String
    Private mvarPageCount As Short
    Private mvarFileSize As Integer
    Private mvarThumbStart As Short
    Private mvarThumbEnd As Short
    Private mvarFileWasPDF As Boolean
    Private mvarSelectedThumb As Short

#Region "Setter / Getter Functions"
    Public Property ThumbStart() As Short
        Get
            Return mvarThumbStart
        End Get
        Set(ByVal Value As Short)
            mvarThumbStart = Value
        End Set
    End Property

    Public Property SelectedThumb() As Short
        Get
            Return mvarSelectedThumb
        End Get
        Set(ByVal Value As Short)
            mvarSelectedThumb = Value
        End Set
    End Property

    Public Property ThumbEnd() As Short
        Get
            Return mvarThumbEnd
        End Get
        Set(ByVal Value As Short)
            '----No need to change it externally
        End Set
    End Property

    Public Property FileWasPdf() As Boolean
        Get
            Return mvarFileWasPDF
        End Get
        Set(ByVal Value As Boolean)
            mvarFileWasPDF = Value
        End Set
    End Property

    Public Property PageCount() As Short
        Get
            Return mvarPageCount
        End Get
        Set(ByVal Value As Short)
            mvarPageCount = Value
        End Set
    End Property

    Public Property FullPath() As String
        Get
            Return mvarFullPath
        End Get
        Set(ByVal Value As String)
            mvarFullPath = Value
        End Set
    End Property

    Public Property FileName() As String
        Get
            Return mvarFileName
        End Get
        Set(ByVal Value As String)
            mvarFileName = Value
        End Set
    End Property

#End Region

End Class


''' <summary>
''' Files keyed by file name. ThumbCount is the running total of pages over all files added since
''' the last Clear.
''' </summary>
Class FileItems
    Private mCol As New Collection 'local copy of collection
    Private mvarThumbCount As Short


    Public Property ThumbCount() As Short
        Get
            Return mvarThumbCount
        End Get
        Set(ByVal Value As Short)
            mvarThumbCount = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns Nothing for an empty key or for any error during lookup, including a missing key, so
    ''' callers must test for Nothing.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal IndexKey As Object) As FileItem
        Get
            '----Make this safe so that it doesn't crash
            On Error GoTo Whoops
            If CStr(IndexKey) = "" Then
                Item = Nothing
                Exit Property
            End If
            Item = mCol.Item(IndexKey)
            Exit Property
Whoops:
            If Err.Number = 5 Then
                Item = Nothing
            Else
                Item = Nothing
                Exit Property
            End If
        End Get
    End Property

    Public ReadOnly Property Count() As Integer
        Get
            Return mCol.Count
        End Get
    End Property

    Public Function Add(ByRef filename As String, ByRef FilePath As String, Optional ByRef pageCount As Short = Nothing, Optional ByRef FileSize As Integer = Nothing, Optional ByRef fileWaspdf As Boolean = Nothing) As FileItem

        Dim newMember As New FileItem

        '----no reason to set something in code that is going to remain static
        '----properties other than file name should be set inroutine where the
        '----FileItem object is created.

        On Error GoTo Whoops

        newMember.FileName = filename
        newMember.FullPath = FilePath
        newMember.PageCount = pageCount
        newMember.FileWasPdf = fileWaspdf
        ' The file's slice starts at the running count. For example, from 0 a 3-page file starts
        ' at 0 and the count becomes 3, and the next 2-page file starts at 3 and the count becomes
        ' 5.
        newMember.ThumbStart = mvarThumbCount
        newMember.ThumbEnd() = mvarThumbCount + pageCount
        '----did it this way so the sequence is appended with each addition
        '----The files added to the collection should be only added after the
        '----ConvertToImage function returns false. That function breaks the
        '----pages into thumbnails and adds them as named = to the number of pages
        '----on success it returns true  0n failure false.

        '-intial value of mthumbcount comes form CleanTempPath function any value pages added
        'increments the value so that the thumbstart - thumbEnd reflect the slice of image
        'store table the file item uses.

        mCol.Add(newMember, filename)

        Add = newMember
        newMember = Nothing
        '----required for thumb counting
        mvarThumbCount = mvarThumbCount + pageCount
        Exit Function
' On any error the function returns Nothing. Only a duplicate is logged.
Whoops:
        newMember = Nothing
        If Err.Number = 457 Then
            WriteLog("FileItems.Add: Warning, the file " & filename & " has already been added")
        End If
        Err.Clear()
    End Function

    Friend Function GetItemBySubIndex(ByRef Index As Short) As FileItem
        '-this item is added to find the index of the item in question before removel

        If mCol.Count > 0 Then
            For SubIndex As Short = 1 To mCol.Count
                If mCol.Item(SubIndex).Index = Index Then

                    Return mCol.Item(SubIndex)
                End If
            Next
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' A linear scan from 1 with an exact, case-sensitive compare, unlike the collection key. It
    ''' returns the first match.
    ''' </summary>
    Public Function GetItemByName(ByRef filename As String) As FileItem
        '-this item is added to find the index of the item in question before removel

        If mCol.Count > 0 Then
            For SubIndex As Short = 1 To mCol.Count
                If mCol.Item(SubIndex).filename = filename Then

                    Return mCol.Item(SubIndex)
                End If
            Next
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Raises an error if the key is absent. ThumbCount is not reduced, so the remaining items keep
    ''' their thumbnail ranges.
    ''' </summary>
    Public Sub Remove(ByRef IndexKey As Object)
        Dim newMember As New FileItem
        newMember = CType(mCol.Item(IndexKey), FileItem)
        mCol.Remove(IndexKey)
    End Sub

    Function Exists(ByRef filename As String) As Boolean
        'Purpose:Check if this file is in our collection
        Dim BoolExists As Boolean
        Dim newMember As New FileItem
        Dim ICounter As Short

        BoolExists = False
        If mCol.Count > 0 Then
            For ICounter = 1 To mCol.Count
                If mCol.Item(ICounter).filename = filename Then
                    BoolExists = True
                    Exit For
                End If
            Next ICounter
        End If
        Exists = BoolExists
    End Function

    ''' <summary>
    ''' Removes items from the end, since Collection indexes start at 1, and resets the thumbnail
    ''' count to zero.
    ''' </summary>
    Public Sub Clear()

        mvarThumbCount = 0
        Do While mCol.Count <> 0
            mCol.Remove(mCol.Count)
        Loop
    End Sub

End Class

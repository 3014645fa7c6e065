''' <summary>
''' One loaded file. ThumbStart and ThumbEnd are thumbnail positions assigned by FileItems.Add.
''' </summary>
Class FileItem
    'local variable(s) to hold property value(s)
    Private mvarFileName As String 'local copy
    Private mvarFullPath As String 'local copy
    ''' <summary>
    ''' Short limits the page count to 32767.
    ''' </summary>
    Private mvarPageCount As Short 'local copy
    Private mvarFileSize As Integer
    Private mvarThumbStart As Short 'local copy
    Private mvarThumbEnd As Short 'local copy
    Private mvarFileWasPDF As Boolean
    Private mvarSelectedThumb As Short 'local copy

    Public Property ThumbStart() As Short
        Get
            'used when retrieving value of a property, on the right side of an assignment.
            'Syntax: Debug.Print X.ThumbStart

            ThumbStart = mvarThumbStart
        End Get
        Set(ByVal vData As Short)
            'used when assigning a value to the property, on the left side of an assignment.
            'Syntax: X.ThumbStart = 5

            mvarThumbStart = vData
        End Set
    End Property

    Public Property SelectedThumb() As Short
        Get
            'used when retrieving value of a property, on the right side of an assignment.
            'Syntax: Debug.Print X.SelectedThumb

            SelectedThumb = mvarSelectedThumb
        End Get
        Set(ByVal vData As Short)
            'used when assigning a value to the property, on the left side of an assignment.
            'Syntax: X.SelectedThumb = 5

            mvarSelectedThumb = vData
        End Set
    End Property

    Public Property ThumbEnd() As Short
        Get
            'used when retrieving value of a property, on the right side of an assignment.
            'Syntax: Debug.Print X.ThumbEnd

            ThumbEnd = mvarThumbEnd
        End Get
        Set(ByVal vData As Short)
            'used when assigning a value to the property, on the left side of an assignment.
            'Syntax: X.ThumbEnd = 5

        End Set
    End Property

    Public Property FileWasPdf() As Boolean
        Get
            'used when retrieving value of a property, on the right side of an assignment.
            'Syntax: Debug.Print X.FileWasPdf

            FileWasPdf = mvarFileWasPDF
        End Get
        Set(ByVal vData As Boolean)
            'used when assigning a value to the property, on the left side of an assignment.
            'Syntax: X.FileWasPdf = True

            mvarFileWasPDF = vData
        End Set
    End Property

    Public Property PageCount() As Short
        Get
            'used when retrieving value of a property, on the right side of an assignment.
            'Syntax: Debug.Print X.PageCount

            PageCount = mvarPageCount
        End Get
        Set(ByVal vData As Short)
            'used when assigning a value to the property, on the left side of an assignment.
            'Syntax: X.PageCount = 5

            mvarPageCount = vData
        End Set
    End Property

    Public Property FullPath() As String
        Get
            'used when retrieving value of a property, on the right side of an assignment.
            'Syntax: Debug.Print X.FullPath

            FullPath = mvarFullPath
        End Get
        Set(ByVal vData As String)
            'used when assigning a value to the property, on the left side of an assignment.
            'Syntax: X.FullPath = 5

            mvarFullPath = vData
        End Set
    End Property

    Public Property FileName() As String
        Get
            'used when retrieving value of a property, on the right side of an assignment.
            'Syntax: Debug.Print X.FileName

            FileName = mvarFileName
        End Get
        Set(ByVal vData As String)
            'used when assigning a value to the property, on the left side of an assignment.
            'Syntax: X.FileName = 5

            mvarFileName = vData
        End Set
    End Property

End Class


''' <summary>
''' Files in a VB Collection keyed by file name. mvarThumbCount is the total page count of all files
''' added since the last Clear, i.e. the next thumbnail position.
''' </summary>
Class FileItems
    'local variable to hold collection
    Private mCol As Collection
    Private mvarThumbCount As Short

    Public Property ThumbCount() As Short
        Get
            'used when retrieving value of a property, on the right side of an assignment.
            'Syntax: Debug.Print X.ThumbCount

            ThumbCount = mvarThumbCount
        End Get
        Set(ByVal vData As Short)
            'used when assigning a value to the property, on the left side of an assignment.
            'Syntax: X.ThumbCount = 5

            mvarThumbCount = vData
        End Set
    End Property

    ''' <summary>
    ''' A numeric index is 1-based. An empty string returns Nothing. A missing key or an
    ''' out-of-range index raises an error that On Error swallows, so the result is also Nothing.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal IndexKey As Object) As FileItem
        Get
            'used when referencing an element in the collection
            'IndexKey contains either the Index or Key to the collection,
            'this is why it is declared as an Object
            'Syntax: foo = x.Item(xyz) or foo = x.Item(5)
            On Error GoTo L0
            If CStr(IndexKey) = "" Then
                Item = Nothing
            Else
                Item = mCol.Item(IndexKey)
            End If
L0:
        End Get
    End Property

    Public ReadOnly Property Count() As Integer
        'used when retrieving the number of elements in the
        'collection. Syntax: Debug.Print x.Count
        Get
            Count = mCol.Count()
        End Get
    End Property

    ''' <summary>
    ''' ThumbStart is the running total before this file. The first file with 3 pages gets
    ''' ThumbStart 0 and the total becomes 3; a next file with 2 pages gets ThumbStart 3 and the
    ''' total becomes 5. A duplicate file name makes Collection.Add raise error 457, which is
    ''' logged. Any error returns Nothing.
    ''' </summary>
    Public Function Add(ByRef filename As String, ByRef FilePath As String, Optional ByRef pageCount As Short = 0, Optional ByRef FileSize As Integer = 0, Optional ByRef fileWaspdf As Boolean = False) As FileItem
        'create a new object
        Dim objNewMember As FileItem
        objNewMember = New FileItem()

        'set the properties passed into the method
        On Error GoTo L0
        objNewMember.FileName = filename
        objNewMember.FullPath = FilePath
        objNewMember.PageCount = pageCount
        objNewMember.FileWasPdf = fileWaspdf
        objNewMember.ThumbStart = mvarThumbCount
        objNewMember.ThumbEnd = mvarThumbCount + pageCount
        ' The file name is the collection key, so it must be unique.
        mCol.Add(objNewMember, filename)
        Add = objNewMember
        objNewMember = Nothing
        ' The total advances only after the item is stored, so a rejected duplicate leaves it
        ' unchanged. If the sum exceeds the Short range, the addition raises an overflow, which also
        ' returns Nothing.
        mvarThumbCount = mvarThumbCount + pageCount
        Exit Function
L0:
        objNewMember = Nothing
        If Err.Number = 457 Then
            WriteLog("FileItems.Add: Warning, the file " & filename & " has already been added")
        End If
        Err.Clear()
    End Function

    Friend Function GetItemBySubIndex(ByRef Index As Short) As FileItem

        If mCol.Count > 0 Then

            ' Collection indices run from 1 to Count.
            For j As Short = 1 To CShort(mCol.Count)

                If mCol.Item(j).Index = Index Then
                    GetItemBySubIndex = CType(mCol.Item(j), FileItem)
                    Exit For
                End If
            Next

        Else
            GetItemBySubIndex = Nothing
        End If
    End Function

    ''' <summary>
    ''' Linear scan on the FileName property, accessed late-bound because Collection items are
    ''' Object. Returns Nothing when there is no match.
    ''' </summary>
    Public Function GetItemByName(ByRef filename As String) As FileItem

        If mCol.Count > 0 Then

            For j As Short = 1 To CShort(mCol.Count)

                If mCol.Item(j).filename = filename Then
                    GetItemByName = CType(mCol.Item(j), FileItem)
                    Exit For
                End If
            Next

        Else
            GetItemByName = Nothing

        End If

    End Function


    ''' <summary>
    ''' A missing key raises an error here; it is not caught. Removing an item leaves ThumbCount and
    ''' the other items' thumb positions unchanged.
    ''' </summary>
    Public Sub Remove(ByRef IndexKey As Object)
        Dim objForRemoval As New FileItem
        objForRemoval = CType(mCol.Item(IndexKey), FileItem)
        mCol.Remove(IndexKey)
    End Sub

    ''' <summary>
    ''' Compares the same FileName that Add uses as the key. Returns False on an empty collection.
    ''' </summary>
    Public Function Exists(ByRef filename As String) As Boolean
        Dim objExist As New FileItem
        Dim blnRetCheck As Boolean = False
        If mCol.Count > 0 Then
            For j As Short = 1 To CShort(mCol.Count)
                If mCol.Item(j).filename = filename Then
                    blnRetCheck = True
                    Exit For
                End If
            Next
        End If
        Exists = blnRetCheck
    End Function

    ''' <summary>
    ''' Resets the thumbnail total, then removes the last item until none are left.
    ''' </summary>
    Public Sub Clear()
        mvarThumbCount = 0
        Do While mCol.Count <> 0
            ' Count is always the index of the last item.
            mCol.Remove(mCol.Count)
        Loop
    End Sub

    Public Sub New()
        MyBase.New()
        mCol = New Collection
    End Sub
End Class

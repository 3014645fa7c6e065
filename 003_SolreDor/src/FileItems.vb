''' <summary>
''' FileItem holds one file's name, path, page count, PDF flag and the range of thumbnail positions
''' its pages occupy. FileItems keeps these in a Collection keyed by file name and hands out
''' thumbnail ranges as files are added. Each Add starts the new item's range at the running
''' ThumbCount and then advances ThumbCount by the page count, so ranges follow one another in the
''' order files were added. Clear resets that count to zero along with emptying the collection.
''' </summary>
Friend Class FileItem
	
	Private mvarFileName As String
	Private mvarFullPath As String
	Private mvarPageCount As Short
	Private mvarFileSize As Integer
	Private mvarThumbStart As Short
	Private mvarThumbEnd As Short
	Private mvarFileWasPDF As Boolean
    Property ThumbStart() As Short
        Get
            ThumbStart = mvarThumbStart
        End Get
        Set(value As Short)
            mvarThumbStart = value
        End Set
    End Property
	
	Private mvarSelectedThumb As Short
	Property SelectedThumb() As Short
		Get
			SelectedThumb = mvarSelectedThumb
		End Get
		Set(value As Short)
			mvarSelectedThumb = value
		End Set
	End Property
	
	Property ThumbEnd() As Short
		Get
			ThumbEnd = mvarThumbEnd
		End Get
		Set(ByVal Value As Short)
			mvarThumbEnd = Value
		End Set
	End Property
	
	Property FileWasPdf() As Boolean
		Get
			FileWasPdf = mvarFileWasPDF
		End Get
		Set(value As Boolean)
			mvarFileWasPDF = value
		End Set
	End Property
	
	Property PageCount() As Short
		Get
			PageCount = mvarPageCount
		End Get
		Set(value As Short)
			mvarPageCount = value
		End Set
	End Property
	
	Property FullPath() As String
		Get
			FullPath = mvarFullPath
		End Get
		Set(value As String)
			mvarFullPath = value
		End Set
	End Property
	
	Property FileName() As String
		Get
			FileName = mvarFileName
		End Get
		Set(value As String)
			mvarFileName = value
		End Set
	End Property
End Class

Friend Class FileItems
	
	Private mCol As Collection
	''' <summary>
	''' Running total of pages over every successful Add. It serves as the next item's ThumbStart.
	''' </summary>
	Private mvarThumbCount As Short
	
	Property ThumbCount() As Short
		Get
			ThumbCount = mvarThumbCount
		End Get
		Set(value As Short)
			mvarThumbCount = value
		End Set
	End Property
	
	Default ReadOnly Property Item(ByVal IndexKey As Object) As FileItem
		Get
			' A missing key or out-of-range index lands on NoItems and returns Nothing. The lookup
			' accepts either a 1-based position or the file name key.
			On Error GoTo NoItems
			If TypeOf IndexKey Is String AndAlso CStr(IndexKey) = "" Then
				Item = Nothing
			Else
				Item = CType(mCol.Item(IndexKey), FileItem)
			End If
			Exit Property
			
NoItems: 
			
		End Get
	End Property
	
	Public ReadOnly Property Count() As Integer
		Get
			Count = mCol.Count
		End Get
	End Property
	
	Public Function Add(ByRef filename As String, ByRef FilePath As String, Optional ByRef pageCount As Short = 0, Optional ByRef FileSize As Integer = 0, Optional ByRef fileWaspdf As Boolean = False) As FileItem
		
		Dim tmpItem As New FileItem
		
		On Error GoTo ErrorCheck
		With tmpItem
			.FileName = filename
			.FullPath = FilePath
			.PageCount = pageCount
			.FileWasPdf = fileWaspdf
			' Example: a 3-page file added first gets 0 to 3. A 2-page file added next gets 3 to
			' 5, so each ThumbEnd equals the following item's ThumbStart.
			.ThumbStart = mvarThumbCount
			.ThumbEnd = mvarThumbCount + pageCount
		End With
		' The file name is the key. On a duplicate, this call raises an error before ThumbCount is
		' advanced, so the count stays unchanged and Add returns Nothing.
		mCol.Add(tmpItem, filename)
		Add = tmpItem
		
		' increase the count of thumbnails.
		mvarThumbCount = mvarThumbCount + pageCount
		Exit Function
		
ErrorCheck: 
		
		' 457 is the Collection error for a key that is already in use. Other errors are cleared
		' without logging.
		If Err.Number = 457 Then
			Call WriteLog("FileItems.Add: Warning, the file " & filename & " has already been added")
		End If
		Err.Clear()
	End Function
	
	Friend Function GetItemBySubIndex(ByRef Index As Short) As FileItem
		Dim i As Short
		
		If mCol.Count > 0 Then
			For i = 1 To mCol.Count
				If mCol.Item(i).Index = Index Then
					GetItemBySubIndex = mCol.Item(i)
					Exit Function
				End If
			Next i
		End If
		GetItemBySubIndex = Nothing
	End Function
	
	Public Function GetItemByName(ByRef filename As String) As FileItem
		Dim i As Short

        If mCol.Count > 0 Then
            ' This is a linear scan over 1-based positions and returns the first match. It is
            ' unlike the keyed lookup in Item.
            For i = 1 To mCol.Count
				If mCol.Item(i).filename = filename Then
					GetItemByName = mCol.Item(i)
					Exit Function
				End If
			Next i
		End If
		GetItemByName = Nothing
	End Function
	
	Public Sub Remove(ByRef IndexKey As Object)
        Dim tmpItem As New FileItem

		tmpItem = CType(mCol.Item(IndexKey), FileItem)
		mCol.Remove(IndexKey)
        tmpItem = Nothing

    End Sub
	
	Public Function Exists(ByRef filename As String) As Boolean
        Dim tmpItem As New FileItem
		Dim i As Short
		Exists = False
		
		If mCol.Count > 0 Then
			For i = 1 To mCol.Count
				If mCol.Item(i).filename = filename Then
					Exists = True
					Exit Function
				End If
			Next i
		End If
	End Function
	
	Public Sub Clear()
		mvarThumbCount = 0
		' Removing from the last position leaves the lower indexes untouched. The loop stops when
		' Count reaches zero.
		Do While mCol.Count
			mCol.Remove(mCol.Count)
		Loop 
	End Sub
	
	
	Public Sub New()
		
		mCol = New Collection
		
	End Sub
End Class

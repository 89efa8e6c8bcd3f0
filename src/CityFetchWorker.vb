Public Class CityFetchWorker
    Public PostLink As String
    Public Cat As String
    Public Subcat As String
    Public City As String

    Public Sub CityFetch()
        Dim tmpPost As New CLPost(getHTMLContentGZip(PostLink), PostLink, City, Cat, Subcat)
        ' One fetch thread a post: the shared list takes one Add at a time
        SyncLock CLPostObjsList
            If (CLPostObjsList.IndexOfKey(tmpPost.ID) < 0) Then
                CLPostObjsList.Add(tmpPost.ID, tmpPost)
            End If
        End SyncLock
        If tmpPost.Image <> "" Then
            ProgressPictureInjection(tmpPost)
        End If
    End Sub

End Class

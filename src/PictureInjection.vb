' Adds the program's stylesheet and script to a loaded HtmlDocument, indexes the page's ad anchors
' by the numeric ID in their href, and rewrites those anchors to carry a thumbnail image. The two
' picture injectors look up a post's ID in PublicGlobal.Anchors, which is keyed the same way as
' the list GetCurrentDocAnchors returns, so that list must be filled before either injector runs.
' Values put into the generated markup are HTML-encoded inside attributes and passed through
' EncodeJsString inside script string literals.
Option Explicit On 
Imports System.Text.RegularExpressions
Imports System.Net
Module PictureInjection
    Private Function EncodeJsString(ByVal Value As String) As String
        If Value Is Nothing Then Return ""
        Dim sb As New System.Text.StringBuilder()
        For Each c As Char In Value
            If AscW(c) < 128 AndAlso Char.IsLetterOrDigit(c) Then
                sb.Append(c)
            Else
                sb.Append("\u").Append(AscW(c).ToString("x4"))
            End If
        Next
        Return sb.ToString()
    End Function
    Public Function isOnCraigslistCategorySite(ByVal URL As String) As Boolean
        Select Case True
            Case URL.IndexOf("/search/") > 0
                Return True
            Case URL.Contains(".craigslist.") And URL.Split("/"c).Length >= 5
                Return True
            Case Else
                Return False
        End Select
    End Function
    ''' <summary>
    ''' Injection Style css file of clbrowser into the site
    ''' </summary>
    Public Function StyleInjection(ByVal CssURL As String, ByRef HDoc As HtmlDocument) As Boolean
        Dim newStyle As HtmlElement = HDoc.CreateElement("link")
        newStyle.SetAttribute("rel", "stylesheet")
        newStyle.SetAttribute("type", "text/css")
        newStyle.SetAttribute("href", CssURL)
        ' The link goes into the first head element, and the function returns True whenever it
        ' gets this far.
        HDoc.GetElementsByTagName("head")(0).AppendChild(newStyle)
        Return True
    End Function

    ''' <summary>
    ''' Injection JavaScript of clbrowser into the Document
    ''' </summary>
    Public Function JSInjection(ByVal JsURL As String, ByRef HDoc As HtmlDocument) As Boolean
        Dim newjs As HtmlElement = HDoc.CreateElement("script")
        newjs.SetAttribute("language", "javascript")
        newjs.SetAttribute("type", "text/javascript")
        newjs.SetAttribute("src", JsURL)
        HDoc.GetElementsByTagName("head")(0).AppendChild(newjs)
        Return True
    End Function

    ''' <summary>
    ''' Get Sorted List of Anchors of Current HTML Document
    ''' </summary>
    Public Function GetCurrentDocAnchors(ByRef HDoc As HtmlDocument) As SortedList(Of String, HtmlElement)
        Dim Link As HtmlElement
        Dim LinkStr As String
        Dim LinkAdID As String
        Dim tmpList As New SortedList(Of String, HtmlElement)
        For Each Link In HDoc.GetElementsByTagName("a")
            With Link
                ' Only anchors whose parent has more than two children are indexed.
                If .Parent.Children.Count > 2 Then
                    LinkStr = .GetAttribute("href")
                    ' An href such as ".../abc/1234567.html" gives the key "1234567"; if a second
                    ' anchor has the same ID, SortedList.Add throws.
                    If Regex.IsMatch(LinkStr, "\S+\d{5,}\.html") = True Then
                        LinkAdID = LinkStr.Substring(LinkStr.LastIndexOf("/") + 1)
                        LinkAdID = LinkAdID.Split("."c)(0)
                        tmpList.Add(LinkAdID, Link)
                    End If
                End If
            End With
        Next
        Return tmpList
    End Function

    ''' <summary>
    ''' Injection Picture to first anchor (after progress)
    ''' </summary>
    Public Function ProgressPictureInjection0(ByRef CLPost As CLPost) As Boolean
        ' Returns False if the post has no indexed anchor or the anchor already holds a thumbnail,
        ' so calling again never adds a second image.
        If PublicGlobal.Anchors.IndexOfKey(CLPost.ID) < 0 Then Return False

        Dim anc As HtmlElement = PublicGlobal.Anchors(CLPost.ID)
        If anc.InnerHtml.Contains("clbrowserthumb") Then Return False


        With anc
            ' The image is placed before the anchor's existing content; its source is HTML-encoded
            ' for src and JS-escaped for the hover call.
            .InnerHtml = String.Concat("<img class='clbrowserthumb' src='", WebUtility.HtmlEncode(CLPost.Image), "'onmouseover=""Y=mouseY();X=mouseX();ShowFullSizePicture('", EncodeJsString(CLPost.Image), "')""onmouseout='HideFullSizePicture()'>", anc.InnerHtml)
            ' Unlike ProgressPictureInjection, this variant sends clicks to a window named
            ' "clbrowser".
            .SetAttribute("target", "clbrowser")
            .SetAttribute("title", "click me for more detail about this craigslist post")
        End With

        Return True
    End Function

    ''' <summary>
    ''' Injection Picture to first anchor (after progress)
    ''' </summary>
    Public Function ProgressPictureInjection(ByRef CLPost As CLPost) As Boolean
        If PublicGlobal.Anchors.IndexOfKey(CLPost.ID) < 0 Then Return False

        Dim anc As HtmlElement = PublicGlobal.Anchors(CLPost.ID)
        If anc.InnerHtml.Contains("clbrowserthumb") Then Return False
        Dim PreviewLink As String
        Dim tmpBody As String
        Dim tmpTitle As String

        With anc
            .InnerHtml = String.Concat("<img class='clbrowserthumb' src='", WebUtility.HtmlEncode(CLPost.Image), "'onmouseover=""Y=mouseY();X=mouseX();ShowFullSizePicture('", EncodeJsString(CLPost.Image), "')""onmouseout='HideFullSizePicture()'>", anc.InnerHtml)
            .SetAttribute("title", "click me for more detail about this craigslist post")
        End With


        tmpBody = CLPost.Body
        tmpTitle = CLPost.Title
        ' Quotes become backticks, and line breaks and "%22" are removed from the body, so the
        ' preview text has no quotes or newlines before it is escaped.
        tmpTitle = tmpTitle.Replace("'", "`").Replace("""", "`")
        tmpBody = Replace(Replace(tmpBody.Replace("'", "`").Replace("""", "`"), vbLf, ""), vbCr, "").Replace("%22", "")

        ' ShowPreview2 receives title, image, body and link as escaped strings; the favorite
        ' anchor's id is "A" plus the post ID.
        PreviewLink = "&nbsp;&nbsp;|&nbsp;<a href='javascript:ShowPreview2(""" & EncodeJsString(tmpTitle) & """,""" & EncodeJsString(CLPost.Image) & """,""" & EncodeJsString(tmpBody) & """,""" & EncodeJsString(CLPost.Link) & """)' title='Preview This Ad'>Preview</a>"
        PreviewLink &= "&nbsp;|&nbsp;<a id=""A" & WebUtility.HtmlEncode(CLPost.ID) & """ href=""javascript:window.external.Add2Favorite('" & EncodeJsString(CLPost.ID) & "');AfterAdd2Favorite('" & EncodeJsString(CLPost.ID) & "')"" title='Add This Ad To CLBrowser Homepage Favorite Section'>Add to favorite</a>"
        PreviewLink &= "&nbsp;|&nbsp;<a target=""_blank"" href=""" & WebUtility.HtmlEncode(anc.GetAttribute("href")) & """ title='Open This Ad In A New Window'>New window</a>"
        PreviewLink &= "&nbsp;|&nbsp;"

        ' The links are appended to the parent's markup, so they follow the anchor and its
        ' siblings rather than sitting right after the anchor.
        anc.Parent.InnerHtml = anc.Parent.InnerHtml & PreviewLink
        Return True
    End Function

End Module

Imports System.Xml
Imports System.IO
Imports System.Net

Module Favorites
    ''' <summary>
    ''' Decoding before encoding keeps already-escaped text from being escaped twice: "&amp;amp;"
    ''' becomes "&amp;" and then "&amp;amp;" again, while a raw "&lt;" becomes "&amp;lt;".
    ''' </summary>
    Private Function HtmlText(ByVal Value As String) As String
        Return WebUtility.HtmlEncode(WebUtility.HtmlDecode(Value))
    End Function

    ''' <summary>
    ''' Loads the favorites file, or starts from an empty skeleton when it does not exist. The post
    ''' is appended and the file saved only when no post with that id is stored yet, so adding the
    ''' same PID twice leaves one entry. The post object comes from CLPostObjsList and is serialised
    ''' against FavoriteDoc so the node belongs to that document.
    ''' </summary>
    Sub FavoriteAdd(ByVal PID As String)
        Dim FavoriteDoc As New XmlDocument With {.XmlResolver = Nothing}
        Dim FavoriteFileInfo As New FileInfo(FavoriteFilePath)
        If Not (FavoriteFileInfo.Exists) Then
            FavoriteDoc.LoadXml("<craigslist><favorites></favorites></craigslist>")
        Else
            FavoriteDoc.Load(FavoriteFilePath)
        End If

        Dim FavoriteNode As XmlNode = FavoriteDoc.SelectSingleNode("//craigslist/favorites/post[id='" & PID & "']")
        If (FavoriteNode Is Nothing) Then
            FavoriteDoc.SelectSingleNode("//craigslist/favorites").AppendChild(CLPostObjsList.Item(PID).getPostXMLNode(FavoriteDoc))
            FavoriteDoc.Save(FavoriteFilePath)
        End If
    End Sub

    ''' <summary>
    ''' Uses the same load-or-skeleton step; it saves only when a match was removed, so removing
    ''' from a missing file does not create one. Only the first post with that id is removed.
    ''' </summary>
    Sub FavoriteRemove(ByVal PID As String)
        Dim FavoriteDoc As New XmlDocument With {.XmlResolver = Nothing}
        Dim FavoriteFileInfo As New FileInfo(FavoriteFilePath)
        If Not (FavoriteFileInfo.Exists) Then
            FavoriteDoc.LoadXml("<craigslist><favorites></favorites></craigslist>")
        Else
            FavoriteDoc.Load(FavoriteFilePath)
        End If

        Dim FavoriteNode As XmlNode = FavoriteDoc.SelectSingleNode("//craigslist/favorites/post[id='" & PID & "']")
        If Not FavoriteNode Is Nothing Then
            FavoriteDoc.SelectSingleNode("//craigslist/favorites").RemoveChild(FavoriteNode)
            FavoriteDoc.Save(FavoriteFilePath)
        End If
    End Sub

    ''' <summary>
    ''' Returns Nothing when the file is missing. "//" &amp; Field selects every element of that
    ''' name at any depth, and values are kept in first-seen document order: subcats "bikes",
    ''' "cars", "bikes" give ["bikes", "cars"]. ArrayList.Contains scans the list, so the cost grows
    ''' with the square of the distinct count.
    ''' </summary>
    Function FavoriteGetUniqueFieldValues(ByVal Field As String) As ArrayList
        Dim FavoriteDoc As New XmlDocument With {.XmlResolver = Nothing}
        Dim FavoriteFileInfo As New FileInfo(FavoriteFilePath)
        If Not (FavoriteFileInfo.Exists) Then
            Return Nothing
        End If

        Dim ResultNode As XmlNode
        Dim UniqueResults As New ArrayList
        FavoriteDoc.Load(FavoriteFilePath)
        For Each ResultNode In FavoriteDoc.SelectNodes("//" & Field)
            If Not UniqueResults.Contains(ResultNode.InnerText) Then
                UniqueResults.Add(ResultNode.InnerText)
            End If

        Next
        Return UniqueResults

    End Function

    ''' <summary>
    ''' Builds one HTML fragment grouping favorites by subcategory. Each group gets a title with its
    ''' post count, a Hide link, a block of thumbnails, and a numbered ad placeholder after it.
    ''' Returns "" when no file exists. The document is loaded here and again inside
    ''' FavoriteGetUniqueFieldValues.
    ''' </summary>
    Function FavoriteSortByCategory() As String
        Dim Result As String = ""
        Dim FavoriteDoc As New XmlDocument With {.XmlResolver = Nothing}
        Dim FavoriteFileInfo As New FileInfo(FavoriteFilePath)
        If Not (FavoriteFileInfo.Exists) Then
            Return ""
        End If
        FavoriteDoc.Load(FavoriteFilePath)
        Dim UniqueSubCats As ArrayList = FavoriteGetUniqueFieldValues("subcat")
        Dim tmpSubcat As String
        Dim tmpCity As String
        Dim tmpBody As String
        Dim tmpImgLink As String
        Dim tmpURL As String
        Dim tmpPostID As String
        Dim tmpTitle As String
        Dim tmpAdBoxNum As Integer = 0
        For Each tmpSubcat In UniqueSubCats
            Result = Result & "<div class='fav-category'>"
            Result = Result & "<div class='fav-category-title'>"
            ' The count uses the same XPath as the inner loop, so the number shown matches the
            ' items listed below it.
            Result = Result & "<div class='fav-category-title-left'>" & tmpSubcat & " (" & FavoriteDoc.SelectNodes("//post[subcat='" & tmpSubcat & "']").Count & " Ads)</div>" 'list the name of cat and open parenthesis
            ' The link and block ids are both derived from the subcategory name, which is how
            ' HideSection finds the pair it toggles.
            Result = Result & "<div class='fav-category-title-right'><a id='" & tmpSubcat & "showbutton' class='navi' href=""javascript:HideSection(true,'" & tmpSubcat & "Block','" & tmpSubcat & "showbutton')"">Hide</a>&nbsp;&nbsp;</div>" 'close parenthesis and the hide button
            Result = Result & "</div>" 'end of cat title
            Result = Result & "<div class='fav-category-feildblock' id='" & tmpSubcat & "Block'>"

            Dim PostNode As XmlNode
            For Each PostNode In FavoriteDoc.SelectNodes("//post[subcat='" & tmpSubcat & "']")
                tmpTitle = PostNode("title").InnerText
                tmpImgLink = HtmlText(PostNode("image").InnerText)
                tmpURL = PostNode("link").InnerText
                tmpBody = PostNode("body").InnerText
                tmpCity = HtmlText(PostNode("city").InnerText)
                tmpPostID = PostNode("id").InnerText
                ' Quotes are swapped for backticks so the title fits inside single-quoted
                ' attributes: He said "hi" becomes He said ``hi``. The body also loses CR and LF
                ' so the script argument stays on one line.
                tmpTitle = tmpTitle.Replace("'", "`").Replace("""", "``")
                tmpBody = Replace(Replace(tmpBody.Replace("'", "`").Replace("""", "`"), vbLf, ""), vbCr, "")
                Result = Result & "<div class='item' id='D" & tmpPostID & "'>" & vbCrLf
                ' The src uses the HTML-escaped image link, while the preview call passes the raw
                ' stored image text through EncodeJsArgument.
                Result = Result & "<img class='thumb' src='" & tmpImgLink & "' alt='click me to see more - " & tmpTitle & " - " & tmpCity & "' onmouseover='this.style.border=""2px dashed #FF6600""' onmouseout='this.style.border=""2px dashed gray""' onclick='Y=mouseY();X=mouseX();ShowPreview2(this,""" & EncodeJsArgument(tmpTitle) & """,""" & EncodeJsArgument(PostNode("image").InnerText) & """,""" & EncodeJsArgument(tmpBody) & """,""" & EncodeJsArgument(tmpURL) & """)' />"
                ' Removal first calls the hosting object's RemoveFromFavorite with the id, then
                ' the page's RemoveFavoriteItem, which can find the item by its "D" & id element
                ' id.
                Result = Result & "<br><a href=""javascript:window.external.RemoveFromFavorite('" & tmpPostID & "');RemoveFavoriteItem('" & tmpPostID & "')"">Remove Me</a>"
                Result = Result & "</div>" & vbCrLf
            Next
            Result = Result & "</div>" 'end of fav-category-block
            Result = Result & "</div>" 'end of fav-category
            ' Incremented before use, so the first placeholder is fav-category-adbox-1, with one
            ' placeholder per subcategory.
            tmpAdBoxNum = tmpAdBoxNum + 1
            Result = Result & "<div class='fav-category-adbox' id='fav-category-adbox-" & tmpAdBoxNum & "'></div>"
        Next

        Return Result
    End Function


    ''' <summary>
    ''' Same grouping and counts as FavoriteSortByCategory, but each post becomes a fuller card: its
    ''' position within the group, a title linking to the post, the thumbnail, a summary of date,
    ''' city, location, age/price and email, and the Remove link. Returns "" when no file exists.
    ''' </summary>
    Function FavoriteSortByCategory2() As String
        Dim Result As String = ""
        Dim FavoriteDoc As New XmlDocument With {.XmlResolver = Nothing}
        Dim FavoriteFileInfo As New FileInfo(FavoriteFilePath)
        If Not (FavoriteFileInfo.Exists) Then
            Return ""
        End If
        FavoriteDoc.Load(FavoriteFilePath)
        Dim UniqueSubCats As ArrayList = FavoriteGetUniqueFieldValues("subcat")
        Dim tmpSubcat As String
        Dim tmpCity As String
        Dim tmpBody As String
        Dim tmpImgLink As String
        Dim tmpURL As String
        Dim tmpPostID As String
        Dim tmpTitle As String
        Dim tmpEmail As String
        Dim tmpHtmlTitle As String
        Dim tmpFullInfo As String
        Dim tmpAdBoxNum As Integer = 0
        For Each tmpSubcat In UniqueSubCats
            Result = Result & "<div class='fav-category'>"
            Result = Result & "<div class='fav-category-title'>"
            Result = Result & "<div class='fav-category-title-left'>" & tmpSubcat & " (" & FavoriteDoc.SelectNodes("//post[subcat='" & tmpSubcat & "']").Count & " Ads)</div>" 'list the name of cat and open parenthesis
            Result = Result & "<div class='fav-category-title-right'><a id='" & tmpSubcat & "showbutton' class='navi' href=""javascript:HideSection(true,'" & tmpSubcat & "Block','" & tmpSubcat & "showbutton')"">Hide</a>&nbsp;&nbsp;</div>" 'close parenthesis and the hide button
            Result = Result & "</div>" 'end of cat title
            Result = Result & "<div class='fav-category-feildblock' id='" & tmpSubcat & "Block'>"

            Dim PostNode As XmlNode
            ' Dim with an initialiser inside the loop body re-runs on each pass, so numbering
            ' restarts at 1 for every subcategory.
            Dim NumIndex As Integer = 0
            For Each PostNode In FavoriteDoc.SelectNodes("//post[subcat='" & tmpSubcat & "']")
                tmpTitle = PostNode("title").InnerText
                tmpHtmlTitle = HtmlText(tmpTitle)
                tmpImgLink = HtmlText(PostNode("image").InnerText)
                tmpURL = HtmlText(PostNode("link").InnerText)
                tmpBody = PostNode("body").InnerText
                tmpEmail = PostNode("email").InnerText
                tmpCity = HtmlText(PostNode("city").InnerText)
                tmpPostID = PostNode("id").InnerText
                tmpFullInfo = ""
                tmpFullInfo = tmpFullInfo & "<b>Date:</b> " & HtmlText(PostNode("createtime").InnerText) & "<br>"
                tmpFullInfo = tmpFullInfo & "<b>City:</b> " & tmpCity & "<br>"
                tmpFullInfo = tmpFullInfo & "<b>Location:</b> " & HtmlText(PostNode("location").InnerText) & "<br>"
                tmpFullInfo = tmpFullInfo & "<b>Age/Price</b>: " & HtmlText(PostNode("age").InnerText) & "<br>"
                ' The mailto address is the text between "mailto:" and the next quote, and the
                ' shown text is everything after the first ">"; with no ">" IndexOf gives -1, so
                ' the whole stored email string is shown.
                tmpFullInfo = tmpFullInfo & "<b>Email:</b> <a href=""mailto:" & HtmlText(getSubString(tmpEmail, "mailto:", """")) & """>" & HtmlText(tmpEmail.Substring(tmpEmail.IndexOf(">") + 1)) & "</a>"

                tmpTitle = tmpTitle.Replace("'", "`").Replace("""", "``")
                ' Beyond the quote and line-break replacements, "%22" sequences are also removed
                ' from the body before it is passed to the preview.
                tmpBody = Replace(Replace(tmpBody.Replace("'", "`").Replace("""", "`"), vbLf, ""), vbCr, "").Replace("%22", "")
                NumIndex = NumIndex + 1
                Result = Result & "<div class='onepost' id='D" & tmpPostID & "'>"
                Result = Result & "<div class='postnum'>" & NumIndex & "</div>"
                Result = Result & "<div class='posttitle'><a target='_blank' href='" & tmpURL & "'>" & tmpHtmlTitle & "</a></div>"
                Result = Result & "<div class='postpic'>"
                ' The href uses the escaped tmpURL, while the preview call receives the unescaped
                ' link text.
                Result = Result & "<img class='postthumb' src='" & tmpImgLink & "' alt='click me to see more - " & tmpTitle & " - " & tmpCity & "' onmouseover='this.style.border=""2px dashed #FF6600""' onmouseout='this.style.border=""2px dashed gray""' onclick='Y=mouseY();X=mouseX();ShowPreview2(this,""" & EncodeJsArgument(tmpTitle) & """,""" & EncodeJsArgument(PostNode("image").InnerText) & """,""" & EncodeJsArgument(tmpBody) & """,""" & EncodeJsArgument(PostNode("link").InnerText) & """)' />"
                Result = Result & "</div>"
                Result = Result & "<div class='postsum'>" & tmpFullInfo & "</div>"
                Result = Result & "<br><a href=""javascript:window.external.RemoveFromFavorite('" & tmpPostID & "');RemoveFavoriteItem('" & tmpPostID & "')"">Remove Me</a>"
                Result = Result & "</div>" & vbCrLf
            Next
            Result = Result & "</div>" 'end of fav-category-block
            Result = Result & "</div>" 'end of fav-category
            tmpAdBoxNum = tmpAdBoxNum + 1
            Result = Result & "<div class='fav-category-adbox' id='fav-category-adbox-" & tmpAdBoxNum & "'></div>"
        Next

        Return Result
    End Function

End Module

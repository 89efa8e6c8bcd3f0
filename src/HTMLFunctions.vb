' Builds HTML fragments from an XML file of post elements, writes that kind of file from the
' CLPostObjects collection, fetches web pages over HTTP, reads and writes text files, and escapes
' values for inline JavaScript. The two HTML builders load a file, store its post count in
' CLSResult, and concatenate one block per post, with ad placeholders at fixed intervals. Every
' post passed to ShowPreview2 or the favorites calls goes through EncodeJsArgument. The fetch
' helpers turn failures into a returned string rather than an exception.
Imports System.Net
Imports System.IO
Imports System.Text


Module HTMLFunctions

    ''' <summary>
    ''' Each post must have title, image, link, body, email, city, createtime, location and age
    ''' children. A missing one makes the indexer return Nothing, and the InnerText read then
    ''' throws.
    ''' </summary>
    Public Function generateSearchResultHTML2(ByVal filename As String) As String
        Dim result As String = ""
        Dim imageURL As String
        Dim clPostLink, bodyContent, clPostEmail, postCity As String
        Dim adboxIndex, postIndex As Integer
        Dim postHeader, postTitle As String
        Dim postSummaryHTML As String

        Dim xmlCLSR As Xml.XmlDocument
        xmlCLSR = New Xml.XmlDocument

        xmlCLSR.Load(filename)
        Dim xmlnode As Xml.XmlNode
        Dim xnodelist As Xml.XmlNodeList
        xnodelist = xmlCLSR.SelectNodes("//post")

        ' CLSResult is set before any HTML is built, so it holds the post count even if the loop
        ' later throws.
        CLSResult = xnodelist.Count

        postIndex = 1
        adboxIndex = 1
        For Each xmlnode In xmlCLSR.SelectNodes("//post")
            postHeader = xmlnode("title").InnerText
            postTitle = postHeader
            imageURL = xmlnode("image").InnerText
            clPostLink = xmlnode("link").InnerText
            bodyContent = xmlnode("body").InnerText
            clPostEmail = xmlnode("email").InnerText
            postCity = xmlnode("city").InnerText

            postSummaryHTML = ""
            postSummaryHTML = postSummaryHTML & "<b>Date:</b> " & WebUtility.HtmlEncode(xmlnode("createtime").InnerText) & "<br>"
            postSummaryHTML = postSummaryHTML & "<b>City:</b> " & WebUtility.HtmlEncode(postCity) & "<br>"
            postSummaryHTML = postSummaryHTML & "<b>Location:</b> " & WebUtility.HtmlEncode(xmlnode("location").InnerText) & "<br>"
            postSummaryHTML = postSummaryHTML & "<b>Age/Price</b>: " & WebUtility.HtmlEncode(xmlnode("age").InnerText) & "<br>"
            postSummaryHTML = postSummaryHTML & "<b>Email:</b> " & WebUtility.HtmlEncode(clPostEmail) & "</a>"

            ' Quotes in the header become backticks before it reaches the alt text and the preview
            ' call, while postTitle keeps the original text for the visible title.
            postHeader = postHeader.Replace("'", "`").Replace("""", "``")
            ' The body is flattened to one line with quotes swapped for backticks, so the whole
            ' body travels as a single preview argument.
            bodyContent = Replace(Replace(bodyContent.Replace("'", "`").Replace("""", "`"), vbLf, ""), vbCr, "")
            ' Every occurrence of "src=" gains a class, so <img src=x> becomes <img class=full
            ' src=x>; matching text outside a tag changes too.
            bodyContent = Replace(bodyContent, "src=", "class=full src=")





            ' Each post becomes one onepost div holding its number, title, a clickable postpic div
            ' and the summary. The postpic onclick sends the header, image URL, body and link to
            ' ShowPreview2.
            result = result & "<div class='onepost'>"
            'post number part
            result = result & "<div class='postnum'>" & postIndex & "</div>"
            'post header part
            result = result & "<div class='posttitle'>" & WebUtility.HtmlEncode(postTitle) & "</div>"

            'post image
            result = result & "<div class='postpic' " _
                                & "onclick='Y=mouseY();X=mouseX();" _
                                & "ShowPreview2(this,""" & EncodeJsArgument(postHeader) & """,""" & EncodeJsArgument(imageURL) & """,""" & EncodeJsArgument(bodyContent) & """,""" & EncodeJsArgument(clPostLink) & """)'>" & vbCrLf

            result = result & "<img class='postthumb' " _
                                & "src='" & WebUtility.HtmlEncode(imageURL) & "' " _
                                & "alt='click me to see more - " & WebUtility.HtmlEncode(postHeader) & " - " & WebUtility.HtmlEncode(postCity) & "' " _
                                & "onmouseover='this.style.border=""2px dashed #FF6600""' " _
                                & "onmouseout='this.style.border=""2px dashed gray""'" & ">"
            result = result & "</div>"

            'post summary paragraph
            result = result & "<div class='postsum'>" & postSummaryHTML & "</div>"

            result = result & "</div>" & vbCrLf

            ' An ad box follows every tenth post. With 25 posts, adbox_1 (A1) comes after post 10
            ' and adbox_2 after post 20, and none comes at the end.
            If postIndex Mod 10 = 0 Then
                result = result & "<div class='onepost' id='adbox_" & adboxIndex & "'>"
                'post number part
                result = result & "<div class='postnum'>A" & adboxIndex & "</div>"
                'post header part
                result = result & "<div class='posttitle'>Sponsor Advertisement</div>"

                ' The adcontent id carries the same number as its adbox, so each placeholder can
                ' be found by index.
                result = result & "<div class='postadcontent' id='adcontent_" & adboxIndex & "'>" & "AdContent" & "</div>"

                result = result & "</div>" & vbCrLf
                adboxIndex = adboxIndex + 1
            End If
            postIndex = postIndex + 1


        Next
        Return result
    End Function

    ''' <summary>
    ''' Produces compact item divs with a thumbnail, a preview click and a Remove Me link, adding an
    ''' empty ad box after every thirtieth post. Each post additionally needs an id child.
    ''' </summary>
    Public Function generateSearchResultHTML(ByVal filename As String) As String
        Dim result As String = ""
        Dim cl_id, bodyContent, imageURL, clPostLink, postCity, postTitle As String
        Dim adboxIndex As Integer = 1
        Dim postIndex As Integer = 1

        result = ""

        Dim xmlCLSR As Xml.XmlDocument
        xmlCLSR = New Xml.XmlDocument

        xmlCLSR.Load(filename)
        Dim xmlnode As Xml.XmlNode
        Dim xnodelist As Xml.XmlNodeList
        xnodelist = xmlCLSR.SelectNodes("//post")

        CLSResult = xnodelist.Count

        For Each xmlnode In xmlCLSR.SelectNodes("//post")
            postTitle = xmlnode("title").InnerText
            imageURL = xmlnode("image").InnerText
            clPostLink = xmlnode("link").InnerText
            bodyContent = xmlnode("body").InnerText
            postCity = xmlnode("city").InnerText
            cl_id = xmlnode("id").InnerText

            postTitle = postTitle.Replace("'", "`").Replace("""", "``")
            bodyContent = Replace(Replace(bodyContent.Replace("'", "`").Replace("""", "`"), vbLf, ""), vbCr, "")

            ' The div id is "D" plus the post id, so id 123 gives D123; the same raw id is passed
            ' to both removal calls.
            result = result & "<div class='item' " & "id='D" & WebUtility.HtmlEncode(cl_id) & "'" & ">" & vbCrLf
            result = result & "<img class='thumb' " _
                                & "src='" & WebUtility.HtmlEncode(imageURL) & "' " _
                                & "alt='click me to see more - " & WebUtility.HtmlEncode(postTitle) & " - " & WebUtility.HtmlEncode(postCity) & "' " _
                                & "onmouseover='this.style.border=""2px dashed #FF6600""' " _
                                & "onmouseout='this.style.border=""2px dashed gray""' " _
                                & "onclick='Y=mouseY();X=mouseX();" _
                                & "ShowPreview2(this,""" & EncodeJsArgument(postTitle) & """,""" & EncodeJsArgument(imageURL) & """,""" & EncodeJsArgument(bodyContent) & """,""" & EncodeJsArgument(clPostLink) & """)' />"
            ' The href is double-quoted and the id sits in single-quoted JavaScript strings, and
            ' EncodeJsArgument escapes both quote kinds.
            result = result & "<br><a href=""javascript:window.external.RemoveFromFavorite('" & EncodeJsArgument(cl_id) & "');" & "RemoveFavoriteItem('" & EncodeJsArgument(cl_id) & "')"">Remove Me</a>"
            result = result & "</div>" & vbCrLf

            ' Ad boxes here follow posts 30, 60 and so on, and they are left empty.
            If postIndex Mod 30 = 0 Then
                result = result & "<div class='onepost' id='adbox_" & adboxIndex & "'>"
                result = result & "</div>" & vbCrLf
                adboxIndex = adboxIndex + 1
            End If
            postIndex = postIndex + 1
        Next
        Return result
    End Function

    ''' <summary>
    ''' Writes a clresult document holding one node per post that has a non-empty Image and yields a
    ''' node, saving over any existing file. It returns True whenever it finishes; load or save
    ''' errors propagate to the caller.
    ''' </summary>
    Public Function generateSearchResultXML(ByVal filename As String) As Boolean

        Dim xmlCLSR As Xml.XmlDocument
        xmlCLSR = New Xml.XmlDocument

        ' Passing xmlCLSR to getPostXMLNode lets the returned node belong to this document, which
        ' AppendChild requires.
        xmlCLSR.LoadXml("<clresult></clresult>")
        Dim temp As CLPost
        Dim itemnode As Xml.XmlNode

        For Each temp In CLPostObjects
            If temp.Image <> "" Then
                itemnode = temp.getPostXMLNode(xmlCLSR)
                If Not itemnode Is Nothing Then
                    xmlCLSR.DocumentElement.AppendChild(itemnode)
                End If
            End If
        Next


        xmlCLSR.Save(filename)
        xmlCLSR = Nothing
        Return True
    End Function

    ''' <summary>
    ''' Returns the response body, or the exception message if anything fails, so the result is
    ''' either page text or error text.
    ''' </summary>
    Public Function getHTMLContent(ByVal TheURL As String) As String
        Dim linkcontents As String = ""

        Try
            Dim TheRequest As HttpWebRequest
            TheRequest = WebRequest.Create(TheURL)
            Dim TheResponse As HttpWebResponse
            TheResponse = TheRequest.GetResponse

            Dim TheStream As StreamReader
            ' StreamReader decodes as UTF-8 unless the body starts with a byte-order mark,
            ' whatever charset the server declares.
            TheStream = New StreamReader(TheResponse.GetResponseStream)

            linkcontents = TheStream.ReadToEnd
            TheStream.Close()


        Catch ex As Exception
            linkcontents = ex.Message
        End Try


        Return linkcontents
    End Function

    ''' <summary>
    ''' Returns decompressed text only when the server answers with gzip encoding. Any other
    ''' encoding, and any exception, yields an empty string.
    ''' </summary>
    Public Function getHTMLContentGZip(ByVal url As String) As String
        Dim result As String = ""
        Try
            Dim hwr As HttpWebRequest = WebRequest.Create(url)
            hwr.KeepAlive = False
            hwr.Headers.Add("Accept-Encoding:gzip")
            Dim hwrs As HttpWebResponse = hwr.GetResponse
            If hwr.HaveResponse AndAlso hwrs.ContentEncoding = "gzip" Then
                Dim receiveStream As Stream = hwrs.GetResponseStream
                result = DecompressGZStream2String(receiveStream)
            End If
            hwrs.Close()

            Return result

        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Always returns True once written; failures to open or write the file throw instead of
    ''' returning False.
    ''' </summary>
    Public Function WriteSearchResult(ByVal filename As String, ByVal content As String, Optional ByVal OverWrite As Boolean = True) As Boolean

        Dim writer As StreamWriter
        ' The second StreamWriter argument means append, so the default True replaces an existing
        ' file and False adds to it.
        writer = New StreamWriter(filename, Not OverWrite)
        writer.Write(content)
        writer.Close()
        Return True
    End Function

    ''' <summary>
    ''' Reads the whole file at once; a missing file throws rather than returning an empty string.
    ''' </summary>
    Public Function getFileContent(ByVal filename As String) As String
        Dim result As String = ""
        Dim objStreamReader As StreamReader
        objStreamReader = New StreamReader(filename)

        result = objStreamReader.ReadToEnd()
        objStreamReader.Close()
        Return result

    End Function

    ' Escapes a value for use inside a quoted JavaScript string placed in an HTML attribute.
    Public Function EncodeJsArgument(ByVal value As String) As String
        Dim sb As New StringBuilder()
        ' Nothing becomes an empty string, so a missing value still yields a valid empty
        ' JavaScript argument.
        If value Is Nothing Then Return ""
        For Each c As Char In value
            Select Case c
                Case "\"c
                    sb.Append("\\")
                Case """"c, "'"c, "<"c, ">"c, "&"c, "%"c, ControlChars.Lf, ControlChars.Cr, ChrW(&H2028), ChrW(&H2029)
                    sb.Append("\u").Append(AscW(c).ToString("x4"))
                Case Else
                    sb.Append(c)
            End Select
        Next
        Return sb.ToString()
    End Function


End Module

Option Strict On
Imports System.Xml
Imports System.IO
Imports System.Net
Imports System.Text

Module Usage
    ''' <summary>
    ''' Needs the url exactly as IncrementCounter stored it; a missing file or no match returns
    ''' False without writing anything.
    ''' </summary>
    Public Function RemoveFavoriteLink(ByVal URL As String, ByVal FilePath As String) As Boolean
        'Create XMLDocument, Create FileInfo
        Dim xmlDoc As New XmlDocument
        Dim f As FileInfo = New FileInfo(FilePath)
        'If file doesn't exist, return FALSE without creating
        If Not f.Exists Then Return False
        'Load the document.
        xmlDoc.Load(FilePath)
        'Create node listing
        Dim link As XmlNode = xmlDoc.SelectSingleNode("//craigslist/searches/search[url=" & XPathString(URL) & "]")
        'If the link doesn't exist, return FALSE
        If link Is Nothing Then Return False
        'Remove the desired node.
        link.ParentNode.RemoveChild(link)
        'Save, return success.
        xmlDoc.Save(FilePath)
        Return True
    End Function

    ''' <summary>
    ''' The stored form drops a trailing slash, every "search/" and any query. Scheme, host and one
    ''' segment split into four parts; a fifth part returns False and leaves the file alone.
    ''' </summary>
    Public Function IncrementCounter(ByVal URL As String, ByVal FilePath As String) As Boolean
        'Fix end slash
        If URL.EndsWith("/") Then URL = URL.Substring(0, URL.Length - 1)
        'Remove search/ from URL
        URL = URL.Replace("search/", "")

        'Remove everything after question mark
        If URL.Contains("?") Then URL = URL.Split("?"c)(0)
        'If there are 4 or more slashes, QUIT.
        If (URL.Split("/"c).Length >= 5) Then Return False

        'Create XMLDocument
        Dim xmlDoc As XmlDocument = New XmlDocument
        Dim f As FileInfo = New FileInfo(FilePath)
        'If file doesn't exist, create with default xml string
        If (Not f.Exists) Then
            ' The Save below creates the file on first use.
            xmlDoc.LoadXml("<craigslist><searches></searches></craigslist>")
        Else
            xmlDoc.Load(FilePath)
        End If
        'Create node listing
        Dim countNode As XmlNode = xmlDoc.SelectSingleNode("//craigslist/searches/search[url=" & XPathString(URL) & "]/count")
        'If the link doesn't exist, add the node and set count to 1
        If countNode Is Nothing Then
            Dim added As XmlNode = xmlDoc.CreateElement("search")
            added.InnerXml = "<url><![CDATA[" & URL & "]]></url><count>1</count>"
            xmlDoc.SelectSingleNode("//craigslist/searches").AppendChild(added)
        Else
            'Otherwise, increment the value
            countNode.InnerXml = CStr(Convert.ToInt32(countNode.InnerText) + 1)
        End If
        'Save and return true
        xmlDoc.Save(FilePath)
        Return True
    End Function

    ''' <summary>
    ''' Counts 1, 3 and 5 average 3.0; a missing file, or one with no searches left, gives 0.
    ''' </summary>
    Public Function GetAverageCount(ByVal FilePath As String) As Double
        'Create XMLDocument
        Dim xmlDoc As XmlDocument = New XmlDocument
        Dim f As FileInfo = New FileInfo(FilePath)
        'If file doesn't exist, return average of 0
        If (Not f.Exists) Then Return 0

        'Otherwise, load the XML
        xmlDoc.Load(FilePath)

        'Variables to calculate average
        Dim total As Double
        Dim searches As Integer
        total = 0
        searches = 0

        'For each "count", add to the total count and increment the number of searches
        Dim countNode As XmlNode
        For Each countNode In xmlDoc.SelectNodes("//count")
            total += Convert.ToDouble(countNode.InnerXml)
            searches += 1
        Next

        'Divide count by searches for average
        If searches = 0 Then Return 0
        Return total / searches

    End Function

    Public Function GetFavoriteSearches(ByVal FilePath As String) As String
        'Output result
        Dim Result As String = ""
        'Create XMLDocument
        Dim xmlDoc As XmlDocument = New XmlDocument
        Dim f As FileInfo = New FileInfo(FilePath)
        'Average count
        Dim searchnumber As Integer

        'Otherwise, load the XML
        If Not f.Exists Then Return Result
        ' CInt rounds half to even: an average of 3.5 gives 2.5, then 2. Averages of 1.5 or less
        ' give 0, so every stored search qualifies.
        searchnumber = CInt(GetAverageCount(FilePath) - 1) 'Subtract one for good measure
        xmlDoc.Load(FilePath)

        'Variables to list the searches
        Dim searchNodes As XmlNodeList
        Dim Count As Integer
        Count = 0

        Dim link As XmlNode
        Dim Name As String
        Dim Search As String
        searchNodes = xmlDoc.SelectNodes("//craigslist/searches/search[count>" & searchnumber & " or count>2]/url")
        For Each link In searchNodes
            ' With five or more parts the category is the segment after the host; otherwise it is
            ' the last segment.
            If link.InnerText.Split("/"c).Length >= 5 Then
                'Keyword searches have a keywords search
                Search = link.InnerText.Split("/"c)(3)
            Else
                'Otherwise search is last element
                Search = link.InnerText.Substring(link.InnerText.LastIndexOf("/") + 1)
            End If
            Count += 1
            'Determine name (for display)
            Name = link.InnerText.Substring(0, link.InnerText.IndexOf(".")).Replace("http://", "")
            ' The url is JS-escaped first, then HTML-encoded, because it sits in a JS string
            ' inside an HTML attribute. Name needs a dot in the url.
            Result = Result & "<p class='favlink'><b>" & Count & "</b>. <a href=""" & WebUtility.HtmlEncode(link.InnerText) & """>" & WebUtility.HtmlEncode(Name) & " - " & WebUtility.HtmlEncode(getCat(Search)) & " - " & WebUtility.HtmlEncode(getSubcat(Search)) & "</a> <a href=""javascript:window.external.RemoveFavLink('" & WebUtility.HtmlEncode(JsStringEncode(link.InnerText)) & "');"" onclick=""this.parentNode.style.display='none';"" title=""Remove This Favorite Link"">(X)</a></p>"
        Next
        Return Result

    End Function

    Private Function JsStringEncode(ByVal value As String) As String
        Dim sb As New StringBuilder(value.Length)
        For Each c As Char In value
            Dim code As Integer = Convert.ToInt32(c)
            If code < 128 AndAlso Char.IsLetterOrDigit(c) Then
                sb.Append(c)
            Else
                sb.Append("\u").Append(code.ToString("x4"))
            End If
        Next
        Return sb.ToString()
    End Function
End Module

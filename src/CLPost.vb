Imports System.Xml

''' <summary>
''' Holds one post's fields, filled either by parsing the post's page HTML in the constructor or by
''' loadPostFromXMLNode, and written back out by getPostXMLNode; HTML itself is never serialised, so
''' a post reloaded from XML has an empty HTML field.
''' </summary>
Public Class CLPost
    Public HTML As String = ""
    Public Title As String = ""
    Public Image As String = ""
    Public Link As String = ""
    Public Location As String = ""
    Public CreateTime As String = ""
    Public Body As String = ""
    Public Email As String = ""
    Public Age As String = ""
    Public ID As String = ""
    Public City As String = ""
    Public Cat As String = ""
    Public Subcat As String = ""
    Public TitleRegPattern As String = ""
    Public ImageRegPattern As String = ""
    Public LocationRegPattern As String = ""
    Public CreateTimeRegPattern As String = ""
    Public BodyRegPattern As String = ""
    Public EmailRegPattern As String = ""
    Public AgeRegPattern As String = ""


    Public Sub New(ByVal PostHTML As String, ByVal PostURL As String, ByVal CityStr As String, ByVal CatStr As String, ByVal SubcatStr As String)
        HTML = PostHTML
        Link = PostURL
        City = CityStr
        Cat = CatStr
        Subcat = SubcatStr
        ' The ID is the last path segment with ".html" removed: "…/bik/12345.html" gives
        ' "12345.html" and then "12345"; with no "/" LastIndexOf is -1, so the whole URL is kept.
        ID = PostURL.Substring(PostURL.LastIndexOf("/") + 1).Replace(".html", "")
        Title = getSubString(HTML, "<h2>", "</h2>", False, False)
        Age = getSubString(Title, "$", "-", False, True)
        If Age = "" Then
            ' The "<XYZ>" marker is appended to Title so the end marker always exists, letting the
            ' text after " - " run to the end of the title when no "$" price span was found.
            Age = getSubString(Title & "<XYZ>", " - ", "<XYZ>", True, False) 'trickey ! please be aware
        End If


        ' The body span starts at "Reply to:" when present, otherwise falls back to "Date:";
        ' CreateTime, Location, Image and Email below are all cut from Body, so it must be set
        ' first.
        Body = getSubString(HTML, "Reply to:", "PostingID:", False, True)
        If Body = "" Then
            Body = getSubString(HTML, "Date:", "PostingID:", False, True)
        End If
        CreateTime = getSubString(Body, "Date:", "<br>", False, False)
        Location = getSubString(Body, "Location:", vbLf, True, False)
        ' A location span that still holds "<br>" ran past its own line, so it is treated as
        ' absent rather than kept as markup.
        If Location.Contains("<br>") Then
            Location = "Not Supplied"
        End If
        Image = getFirstMatch(Body, IMGREGEXPattern)
        If Image = "" Then
            ' The fallback takes a span from the image host prefix to the next double quote when
            ' the regex finds no tag.
            Image = getSubString(Body, "http://images.craigslist.org", """", False, True) ' sometimes the image is in the html but not src=http://....
        End If
        ' Quotes are stripped from either result so the value can sit inside attribute strings
        ' later.
        Image = Image.Replace("""", "").Replace("'", "")
        Email = getSubString(Body, "<a href=""mailto:", "</a>", False, True)

    End Sub

    ''' <summary>
    ''' Reads back the twelve child elements that getPostXMLNode writes. Each must exist: the
    ''' indexer gives Nothing for a missing element, and InnerText on it then throws. Always returns
    ''' True.
    ''' </summary>
    Public Function loadPostFromXMLNode(ByRef XNode As XmlNode) As Boolean
        Title = XNode("title").InnerText
        Image = XNode("image").InnerText
        Link = XNode("link").InnerText
        Location = XNode("location").InnerText
        CreateTime = XNode("createtime").InnerText
        Body = XNode("body").InnerText
        Email = XNode("email").InnerText
        Age = XNode("age").InnerText
        ID = XNode("id").InnerText
        City = XNode("city").InnerText
        Cat = XNode("cat").InnerText
        Subcat = XNode("subcat").InnerText
        Return True
    End Function

    ''' <summary>
    ''' Builds each field as a CDATA section and parses the string into a new "post" element owned
    ''' by XDoc, so the caller can append it to that same document; the node is not attached here.
    ''' </summary>
    Public Function getPostXMLNode(ByRef XDoc As XmlDocument) As XmlNode
        Dim InnerXMLString As String = ""
        InnerXMLString = InnerXMLString & "<title><![CDATA[" & Title & "]]></title>"
        InnerXMLString = InnerXMLString & "<image><![CDATA[" & Image & "]]></image>"
        InnerXMLString = InnerXMLString & "<link><![CDATA[" & Link & "]]></link>"
        InnerXMLString = InnerXMLString & "<location><![CDATA[" & Location & "]]></location>"
        InnerXMLString = InnerXMLString & "<createtime><![CDATA[" & CreateTime & "]]></createtime>"
        InnerXMLString = InnerXMLString & "<age><![CDATA[" & Age & "]]></age>"
        InnerXMLString = InnerXMLString & "<id><![CDATA[" & ID & "]]></id>"
        InnerXMLString = InnerXMLString & "<city><![CDATA[" & City & "]]></city>"
        InnerXMLString = InnerXMLString & "<cat><![CDATA[" & Cat & "]]></cat>"
        InnerXMLString = InnerXMLString & "<subcat><![CDATA[" & Subcat & "]]></subcat>"
        InnerXMLString = InnerXMLString & "<email><![CDATA[" & Email & "]]></email>"
        InnerXMLString = InnerXMLString & "<body><![CDATA[" & Body & "]]></body>"

        Dim NewNode As XmlNode
        NewNode = XDoc.CreateElement("post")
        Try
            ' Assigning InnerXml parses the markup; a value containing "]]>" ends its CDATA early
            ' and the parse fails, so the caller then gets Nothing instead of a node.
            NewNode.InnerXml = InnerXMLString
        Catch ex As Exception
            NewNode.InnerXml = ""
            Return Nothing
        End Try

        Return NewNode
    End Function
End Class

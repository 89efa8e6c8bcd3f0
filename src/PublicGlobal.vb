Option Explicit On 
Imports System.Text.RegularExpressions

Module PublicGlobal

    Public HTMLString As String

    ''' <summary>
    ''' Base path of installation of CLSearch.dll
    ''' </summary>
    Public MainPath As String

    ''' <summary>
    ''' Base path of folder under which XML/XSL/HTML/TMP and CSS files are stored
    ''' </summary>
    Public XMLPath As String


    Public LastSearch As String
    ''' <summary>
    ''' Describe status of library
    ''' </summary>
    Public Status As String

    ''' <summary>
    ''' Group 1 captures an href value ending in five or more digits and ".html", whether quoted or
    ''' unquoted.
    ''' </summary>
    Public LinkREGEXPattern As String = "href\s*=\s*(?:""(?<1>[^""]*\d{5,}\.html)""|(?<1>\S+\d{5,}\.html))"

    Public LinkTitleREGEXPattern As String = "href\s*=\s*(?:""(?<1>[^""]*\d{5,}\.html)"">(?<2>[^""]*)</a>|(?<1>\S+\d{5,}\.html)>(?<2>\S+)</a>)"


    Public IMGREGEXPattern As String = "src\s*=\s*(?:""(?<1>[^""]*(?:jpg|gif|JPG|GIF))""|(?<1>\S+(?:jpg|gif|JPG|GIF)))"

    ''' <summary>
    ''' Get All Tags found in the defined string
    ''' </summary>
    Public Sub getHTMLTags(ByVal HTML As String, ByVal TagStart As String, ByVal TagEnd As String, ByRef Array As ArrayList)

        ' TagStart is searched with IndexOf, so it is matched case-sensitively.
        Dim tmp_int_end As Integer
        Dim tmp_int_start As Integer
        Dim tmp_str As String
        Dim Taglength As Integer

        ' The start position skips TagStart plus one extra character. For example, TagStart "<td"
        ' gives 4, and a match at index 10 starts reading at 14.
        Taglength = TagStart.Length + 1
        ' When TagStart is missing, IndexOf gives -1, so the start is 3 for "<td" and the loop
        ' test fails.
        tmp_int_start = Taglength + HTML.IndexOf(TagStart)
        While tmp_int_start >= Taglength
            tmp_str = ""
            ' Each item runs up to the next TagEnd. If no TagEnd follows, nothing more is added.
            tmp_int_end = HTML.IndexOf(TagEnd, tmp_int_start + 1)
            If tmp_int_end > 0 Then
                tmp_str = HTML.Substring(tmp_int_start, tmp_int_end - tmp_int_start)
                Array.Add(tmp_str)
            End If
            If tmp_int_end < 0 Then Exit While
            ' The next search begins at the TagEnd just found, so the items appear in document
            ' order.
            tmp_int_start = HTML.IndexOf(TagStart, tmp_int_end) + Taglength

        End While
    End Sub

    ''' <summary>
    ''' Get First object that match in the defined string
    ''' </summary>
    Public Function getFirstMatch(ByVal HTMLString As String, ByVal Pattern As String) As String
        Dim tmpStr As String = ""
        Dim _Match As Match
        ' The pattern is rebuilt on every call. Matching ignores case.
        Dim thisReg As New Regex(Pattern, RegexOptions.IgnoreCase Or RegexOptions.Compiled)
        _Match = thisReg.Match(HTMLString)
        ' This only ever reads the first match. The result is group 1 of that match, or "" when
        ' nothing matches.
        If _Match.Success Then
            tmpStr = _Match.Groups(1).Value
        End If
        Return tmpStr
    End Function

    ''' <summary>
    ''' Get All Objects that match in the defined string
    ''' </summary>
    Public Sub getMatchInToArray(ByVal HTMLString As String, ByVal Pattern As String, ByRef Array As ArrayList)
        Dim tmpStr As String = ""
        Dim _Match As Match
        Dim thisReg As New Regex(Pattern, RegexOptions.IgnoreCase Or RegexOptions.Compiled)
        _Match = thisReg.Match(HTMLString)
        Do While _Match.Success
            tmpStr = _Match.Groups(1).Value
            Array.Add(tmpStr)
            _Match = _Match.NextMatch()
        Loop
    End Sub
    ''' <summary>
    ''' Get All Objects that match in the defined string and add defined string
    ''' </summary>
    Public Sub getMatchInToArray2(ByVal HTMLString As String, ByVal Pattern As String, ByRef Array As ArrayList, ByVal ExtraString As String)
        Dim tmpStr As String = ""
        Dim _Match As Match
        Dim thisReg As New Regex(Pattern, RegexOptions.IgnoreCase Or RegexOptions.Compiled)
        _Match = thisReg.Match(HTMLString)
        Do While _Match.Success
            tmpStr = _Match.Groups(1).Value
            If Not tmpStr.Contains(ExtraString) Then
                tmpStr = ExtraString & tmpStr
            End If
            Array.Add(tmpStr)
            _Match = _Match.NextMatch()
        Loop
    End Sub

    ''' <summary>
    ''' Get All Objects that match in the defined string and add values to Sorted string list
    ''' </summary>
    Public Sub getMatchInToList(ByVal HTMLString As String, ByVal Pattern As String, ByRef Array As SortedList(Of String, String))
        Dim tmpStr1 As String = ""
        Dim tmpStr2 As String = ""
        Dim _Match As Match
        Dim thisReg As New Regex(Pattern, RegexOptions.IgnoreCase Or RegexOptions.Compiled)
        _Match = thisReg.Match(HTMLString)
        Do While _Match.Success
            tmpStr1 = _Match.Groups(1).Value
            tmpStr2 = _Match.Groups(2).Value
            ' Group 1 is the key and group 2 is the value. A repeated key makes SortedList.Add
            ' throw.
            Array.Add(tmpStr1, tmpStr2)
            _Match = _Match.NextMatch()
        Loop
    End Sub
    ''' <summary>
    ''' Get substring between defined Start Tag and End Tag
    ''' </summary>
    Public Function getSubString(ByRef TheString As String, ByVal StartTag As String, ByVal EndTag As String, Optional ByVal IsLastIndex As Boolean = False, Optional ByVal IsInclusive As Boolean = False) As String

        Dim tmp_int_start As Integer
        Dim tmp_int_end As Integer
        Dim TagLength As Integer

        ' The result is "" when TheString is empty, when StartTag is missing, or when no EndTag
        ' follows it.
        If TheString.Length > 0 Then

            TagLength = StartTag.Length
            If IsLastIndex Then
                tmp_int_start = TheString.LastIndexOf(StartTag)
            Else
                tmp_int_start = TheString.IndexOf(StartTag)
            End If

            If tmp_int_start >= 0 Then
                ' For example, "a[b]c" with "[" and "]" gives "b". With IsInclusive it gives "[b".
                If IsInclusive = False Then tmp_int_start = tmp_int_start + TagLength
                ' EndTag is searched only after StartTag, so an earlier EndTag is ignored.
                tmp_int_end = TheString.IndexOf(EndTag, tmp_int_start)
                If tmp_int_end >= 0 Then
                    Return TheString.Substring(tmp_int_start, tmp_int_end - tmp_int_start)
                End If
            End If
            Return ""
        Else
            Return ""
        End If
    End Function
    ''' <summary>
    ''' Split the query of URL into Sorted string list
    ''' </summary>
    Public Function getQueryNameValuePairs(ByVal QueryString As String, ByRef Array As SortedList(Of String, String), ByVal ArrayLength As Integer) As Boolean
        Dim tmp_array1() As String
        Dim tmp_str1 As String
        Dim tmp_str2 As String
        Dim str As String
        ' QueryString must contain "?" and every pair must contain "=", or indexing throws. Text
        ' after a second "=" is dropped.
        tmp_array1 = QueryString.Split("?"c)(1).Split("&"c)
        For Each str In tmp_array1
            tmp_str1 = str.Split("="c)(0)
            tmp_str2 = str.Split("="c)(1)
            ' A repeated name throws. Entries already in Array stay, and they count towards
            ' ArrayLength.
            Array.Add(tmp_str1, tmp_str2)
        Next
        ' For example, "p?a=1&b=2" into an empty list with ArrayLength 2 returns True.
        Return Array.Count = ArrayLength


    End Function

    ''' <summary>
    ''' Use CurrentQueryNVPair() to create a New Query String for search
    ''' </summary>
    Public Function getCLSearchQueryString(ByRef Array As SortedList(Of String, String)) As String
        Dim tmpString As String = ""

        ' The keys subcat, query, minAsk and maxAsk must all be present, or Item throws. Values
        ' are inserted as stored. For example, "sss?query=bike&minAsk=10&maxAsk=50&hasPic=1".
        tmpString &= Array.Item("subcat") & "?"
        tmpString &= "query=" & Array.Item("query") & "&"
        tmpString &= "minAsk=" & Array.Item("minAsk") & "&"
        tmpString &= "maxAsk=" & Array.Item("maxAsk") & "&"
        tmpString &= "hasPic=1"

        Return tmpString

    End Function

    ''' <summary>
    ''' Get String URLs (for further search) from newly loaded page
    ''' </summary>
    Public Function getCLSearchURLArray(ByRef HTMLDocument As HtmlDocument) As ArrayList
        Dim tmpArray As New ArrayList

        Return tmpArray
    End Function
    ''' <summary>
    ''' Combine all object of Array List into a string that separated by the separator
    ''' </summary>
    Public Function getStringFromArrayList(ByRef Array As ArrayList, ByVal Separator As String) As String

        Dim tmpObj As Object
        Dim tmpString As String = ""
        ' The separator follows every item, including the last. For example, {"a","b"} with ","
        ' gives "a,b,". An empty list gives "".
        For Each tmpObj In Array
            tmpString &= tmpObj & Separator
        Next
        Return tmpString

    End Function

    Public Function getStringFromTime(ByVal Time As DateTime) As String

        ' The layout follows the current culture. Only ":", " " and "/" become "-".
        Return Replace(Time.ToString.Replace(":", "-").Replace(" ", "-"), "/", "-")
    End Function

    ''' <summary>
    ''' Quote a string for an XPath query, so that a quote in it can't end the literal early
    ''' </summary>
    Public Function XPathString(ByVal Value As String) As String
        If Not Value.Contains("'") Then Return "'" & Value & "'"
        If Not Value.Contains("""") Then Return """" & Value & """"
        Return "concat('" & Value.Replace("'", "',""'"",'") & "')"
    End Function

    ''' <summary>
    ''' Max Number of City Selection
    ''' </summary>
    Public Const CityLimit As Integer = 5

    ''' <summary>
    ''' Result of library process
    ''' </summary>
    Public CLSResult As Integer


    Public HomeURL As String

    ''' <summary>
    ''' Location of UsageList file
    ''' </summary>
    Public UsageFilePath As String

    ''' <summary>
    ''' Location of search History file
    ''' </summary>
    Public HistoryFilePath As String


    ''' <summary>
    ''' Location of favorite ad file
    ''' </summary>
    Public FavoriteFilePath As String

    ''' <summary>
    ''' Contains the detail of current query
    ''' </summary>
    Public CurrentQueryNVPair As SortedList(Of String, String)


    ''' <summary>
    ''' Array of Selected city (by city code)
    ''' </summary>
    Public SelectedCities As ArrayList

    Public CitySearchers As ArrayList

    Public CityFetchers As ArrayList

    ''' <summary>
    ''' Array of URL
    ''' </summary>
    Public CityResultLinks As ArrayList

    ''' <summary>
    ''' Array of CLPost
    ''' </summary>
    Public CLPostObjects As ArrayList

    ''' <summary>
    ''' list of CLPost
    ''' </summary>
    Public CLPostObjsList As SortedList(Of String, CLPost)

    ''' <summary>
    ''' Store all Anchor in the HTML Document
    ''' </summary>
    Public Anchors As SortedList(Of String, HtmlElement)
End Module

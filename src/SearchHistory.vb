' Keeps a history of past searches in an XML file at PublicGlobal.HistoryFilePath and lets the
' user reopen them from the page hosted in Main.WebBrowser1. GetSearchCriteria reads the search
' form into a name/value list and a list of checked cities, and AddSearchHistoryEntry saves those
' with a results file name and time as one search element. BuildHistoryList turns the saved
' searches into a select box. HandleHistoryClick then passes the chosen file name to
' LoadHistoryResult, which renders the results and calls SetSearchCriteria to put the saved
' criteria back into the form. Every method reloads the file through LoadHistory, so nothing is
' cached between calls and each save is read back at once.
Imports System.IO
Imports System.Net
Imports System.Xml
Module SearchHistory

    Public Function LoadHistory() As XmlDocument

        Dim xmlDoc As New XmlDocument
        ' Clearing the resolver stops Load from fetching external DTDs or entities named in the
        ' history file.
        xmlDoc.XmlResolver = Nothing
        Dim histfile As New FileInfo(PublicGlobal.HistoryFilePath)

        ' A missing file is created with an empty searches list and written to disk, so callers
        ' always get a document with a history/searches path.
        If histfile.Exists Then
            xmlDoc.Load(PublicGlobal.HistoryFilePath)
        Else
            xmlDoc.LoadXml("<history><searches></searches></history>")
            xmlDoc.Save(PublicGlobal.HistoryFilePath)
        End If


        Return xmlDoc

    End Function

    ''' <summary>
    ''' Expects QueryNameValueList to hold the keys subcattext, cat, query, minAsk and maxAsk, as
    ''' GetSearchCriteria fills them. SortedList.Item throws KeyNotFoundException for a missing key.
    ''' Cities must hold at least one entry, since its first item is read. The entry is appended to
    ''' the file on disk and the function returns True whenever it gets that far.
    ''' </summary>
    Public Function AddSearchHistoryEntry(ByVal XMLFileName As String, ByVal Time As String, ByRef QueryNameValueList As SortedList(Of String, String), ByRef Cities As ArrayList) As Boolean

        Dim xmlDoc As XmlDocument
        Dim xmlEl As XmlElement

        Dim ResultCountNode As XmlNode
        Dim SubcatNode As XmlNode
        Dim CatNode As XmlNode
        Dim QueryNode As XmlNode
        Dim MinNode As XmlNode
        Dim MaxNode As XmlNode
        Dim FileNode As XmlNode
        Dim TimeNode As XmlNode
        Dim CityNode As XmlNode
        Dim CityString As XmlNode
        Dim City As String

        xmlDoc = LoadHistory()
        xmlEl = xmlDoc.SelectSingleNode("//history/searches")

        Dim newSearch As XmlElement = xmlDoc.CreateElement("search")

        ResultCountNode = xmlDoc.CreateElement("totalresult")
        ' Stores the result count current at save time. The summaries built later show the count
        ' current at that later time instead.
        ResultCountNode.InnerXml = PublicGlobal.CLSResult.ToString
        newSearch.AppendChild(ResultCountNode)

        ' Each city gets its own city element, wrapped in CDATA so it is kept as character data.
        ' SetSearchCriteria later matches these texts against checkbox ids.
        For Each City In Cities
            CityNode = xmlDoc.CreateElement("city")
            CityNode.InnerXml = "<![CDATA[" + City + "]]>"
            newSearch.AppendChild(CityNode)
        Next
        CityString = xmlDoc.CreateElement("citystring")
        ' Builds a short label for the history list. For example, Cities = {"a","b","c"} gives "a
        ' + 2 other cities", and a single city gives just its name.
        If Cities.Count > 1 Then
            CityString.InnerXml = "<![CDATA[" & Cities.Item(0) & " + " & (Cities.Count - 1) & " other cities" & "]]>"
        Else
            CityString.InnerXml = "<![CDATA[" & Cities.Item(0) & "]]>"
        End If

        SubcatNode = xmlDoc.CreateElement("subcat")
        ' Stores the subcategory's display text, not its option value, because the history list
        ' and summaries show it to the user.
        SubcatNode.InnerText = QueryNameValueList.Item("subcattext")
        CatNode = xmlDoc.CreateElement("cat")
        CatNode.InnerText = QueryNameValueList.Item("cat")
        QueryNode = xmlDoc.CreateElement("query")
        QueryNode.InnerText = QueryNameValueList.Item("query")
        MinNode = xmlDoc.CreateElement("minask")
        MinNode.InnerText = QueryNameValueList.Item("minAsk")
        MaxNode = xmlDoc.CreateElement("maxask")
        MaxNode.InnerText = QueryNameValueList.Item("maxAsk")
        FileNode = xmlDoc.CreateElement("file")
        ' The results file name is the key for the record. BuildHistoryList uses it as the option
        ' value, and SetSearchCriteria and getSearchSummaryString find the record by matching it
        ' against this file element.
        FileNode.InnerXml = XMLFileName
        TimeNode = xmlDoc.CreateElement("time")
        TimeNode.InnerXml = Time

        ' totalresult and the city elements were appended earlier, so they come before these.
        ' Readers look children up by name, so this order does not matter to them.
        newSearch.AppendChild(TimeNode)
        newSearch.AppendChild(CityString)
        newSearch.AppendChild(CatNode)
        newSearch.AppendChild(SubcatNode)
        newSearch.AppendChild(FileNode)
        newSearch.AppendChild(QueryNode)
        newSearch.AppendChild(MinNode)
        newSearch.AppendChild(MaxNode)
        ' New searches go at the end of searches, so BuildHistoryList lists them oldest first.
        xmlEl.AppendChild(newSearch)

        xmlDoc.Save(PublicGlobal.HistoryFilePath)

        Return True
    End Function

    ''' <summary>
    ''' Rebuilds the history select inside the page element with id "history". If that element is
    ''' absent, nothing changes. The function returns True in both cases.
    ''' </summary>
    Public Function BuildHistoryList(ByRef HTMLDoc As HtmlDocument) As Boolean

        ' The placeholder's value "0" is the one HandleHistoryClick ignores.
        Dim StrSelect As String = "<select id='historylist' class='history'><option value='0'>view previous search</option>"
        Dim HistoryElement As HtmlElement
        HistoryElement = HTMLDoc.GetElementById("history")
        If HistoryElement IsNot Nothing Then

            Dim histdoc As XmlDocument
            Dim searchItem As XmlNode

            Dim totalRes, selector, text, time, city As String

            histdoc = LoadHistory()

            ' Each search record must have totalresult, file, time, citystring and subcat
            ' children. XmlNode.Item returns Nothing for an absent child, and reading InnerText
            ' from it then throws.
            For Each searchItem In histdoc.SelectNodes("//history/searches/search")
                totalRes = searchItem.Item("totalresult").InnerText
                selector = searchItem.Item("file").InnerText
                time = searchItem.Item("time").InnerText
                city = searchItem.Item("citystring").InnerText
                text = searchItem.Item("subcat").InnerText

                ' Every stored value is HTML-encoded before it goes into the markup. An option
                ' reads like "12 Apartments : time - a + 2 other cities", and its value is the
                ' results file name.
                StrSelect = StrSelect + "<option value='" + WebUtility.HtmlEncode(selector) + "'>" + WebUtility.HtmlEncode(totalRes) + " " + WebUtility.HtmlEncode(text) + " : " + WebUtility.HtmlEncode(time) + " - " + WebUtility.HtmlEncode(city) + "</option>"
            Next

            ' Setting innerHTML replaces the whole contents of the history element, including any
            ' earlier select.
            HistoryElement.DomElement.innerHTML = StrSelect + "</select>"

        End If


        Return True

    End Function


    ''' <summary>
    ''' sender is used late-bound and must expose DomElement as a select element, which the history
    ''' list's HtmlElement does.
    ''' </summary>
    Public Sub HandleHistoryClick(ByVal sender As Object, ByVal e As System.Windows.Forms.HtmlElementEventArgs)

        Dim selectedValue As String


        Dim HTMLDoc As HtmlDocument = Main.WebBrowser1.Document

        ' This page script call runs on every click, even when the selection has not changed.
        HTMLDoc.DomDocument.parentWindow.ShowProgressWindow(False)

        ' Static keeps the last chosen value between clicks. A click that leaves the same entry
        ' selected does not reload anything. Picking the placeholder does nothing, since it names
        ' no results file.
        Static oldval As String = "0"

        selectedValue = ""


        ' Indexing the DOM select by its selectedIndex gives the chosen option, whose value is a
        ' results file name or "0".
        selectedValue = sender.DomElement(sender.DomElement.selectedIndex).value


        If selectedValue <> oldval AndAlso selectedValue <> "0" Then
            oldval = selectedValue
            ' oldval is updated before loading, so clicking again on the same entry does not
            ' reload it.
            LoadHistoryResult(selectedValue, HTMLDoc)
            ' These page script calls run only after a history result has been loaded.
            Main.WebBrowser1.Document.DomDocument.parentWindow.HideSection(True, "CriteriaBlock", "Cshowbutton")
            Main.WebBrowser1.Document.DomDocument.parentWindow.RotateAd()

        End If

    End Sub

    ''' <summary>
    ''' Does nothing unless the page has an element with id "replace". When it does, an element with
    ''' id "clresult-summary" is also expected.
    ''' </summary>
    Public Function LoadHistoryResult(ByVal XMLFileName As String, ByRef HTMLDoc As HtmlDocument) As Boolean

        Dim ResultElement As HtmlElement
        Dim SummaryElement As HtmlElement

        Dim Output As String

        ResultElement = HTMLDoc.GetElementById("replace")
        SummaryElement = HTMLDoc.GetElementById("clresult-summary")
        If ResultElement IsNot Nothing Then
            HTMLDoc.DomDocument.parentWindow.ShowResultWindow(True)

            Output = ""

            ' The path is built by plain string joining, so PublicGlobal.XMLPath must already end
            ' with a separator.
            Output = generateSearchResultHTML(PublicGlobal.XMLPath + XMLFileName)
            ' SetSearchCriteria returns the summary HTML and also writes the saved criteria back
            ' into the form fields.
            SummaryElement.InnerHtml = SetSearchCriteria(HTMLDoc, XMLFileName)
            ResultElement.InnerHtml = Output
        End If

    End Function

    ''' <summary>
    ''' Creates or overwrites entries in the caller's list and returns the values of the checked
    ''' checkboxes. A form field that is missing from the page leaves its key as it was. "cat" and
    ''' "subcattext" take the selected option's text, while "subcat" takes its value.
    ''' </summary>
    Public Function GetSearchCriteria(ByRef HTMLDoc As HtmlDocument, ByRef QueryNameValueList As SortedList(Of String, String)) As ArrayList

        Dim e, ElementCat As HtmlElement
        Dim ElementKeyword As HtmlElement = HTMLDoc.GetElementById("query")
        Dim ElementMin As HtmlElement = HTMLDoc.GetElementById("min")
        Dim ElementMax As HtmlElement = HTMLDoc.GetElementById("max")
        Dim ElementSubcat As HtmlElement = HTMLDoc.GetElementById("subcat")
        Dim Cities As ArrayList

        Cities = New ArrayList

        ElementCat = HTMLDoc.GetElementById("cat")

        If ElementKeyword IsNot Nothing Then
            If QueryNameValueList.ContainsKey("query") Then
                QueryNameValueList.Item("query") = ElementKeyword.DomElement.value
            Else
                QueryNameValueList.Add("query", ElementKeyword.DomElement.value)
            End If
        End If
        If ElementMin IsNot Nothing Then
            If QueryNameValueList.ContainsKey("minAsk") Then
                QueryNameValueList.Item("minAsk") = ElementMin.DomElement.value
            Else
                QueryNameValueList.Add("minAsk", ElementMin.DomElement.value)
            End If
        End If
        If ElementMax IsNot Nothing Then
            If QueryNameValueList.ContainsKey("maxAsk") Then
                QueryNameValueList.Item("maxAsk") = ElementMax.DomElement.value
            Else
                QueryNameValueList.Add("maxAsk", ElementMax.DomElement.value)
            End If
        End If
        If ElementSubcat IsNot Nothing Then
            If QueryNameValueList.ContainsKey("subcattext") Then
                QueryNameValueList.Item("subcattext") = ElementSubcat.DomElement(ElementSubcat.DomElement.selectedIndex).text
            Else
                QueryNameValueList.Add("subcattext", ElementSubcat.DomElement(ElementSubcat.DomElement.selectedIndex).text)
            End If
            If QueryNameValueList.ContainsKey("subcat") Then
                QueryNameValueList.Item("subcat") = ElementSubcat.DomElement(ElementSubcat.DomElement.selectedIndex).value
            Else
                QueryNameValueList.Add("subcat", ElementSubcat.DomElement(ElementSubcat.DomElement.selectedIndex).value)
            End If
        End If
        If ElementCat IsNot Nothing Then
            If QueryNameValueList.ContainsKey("cat") Then
                QueryNameValueList.Item("cat") = ElementCat.DomElement(ElementCat.DomElement.selectedIndex).text
            Else
                QueryNameValueList.Add("cat", ElementCat.DomElement(ElementCat.DomElement.selectedIndex).text)
            End If

        End If

        ' Any checked checkbox input on the page is counted, whatever its class.
        For Each e In HTMLDoc.GetElementsByTagName("input")
            If e.DomElement.type = "checkbox" Then
                If e.DomElement.checked Then
                    Cities.Add(e.DomElement.value)

                End If
            End If

        Next
        Return Cities
    End Function

    ''' <summary>
    ''' Finds the search record whose file child equals XMLFileName, writes its category, keyword,
    ''' prices and cities back into the form, and returns an HTML summary with every value encoded.
    ''' If no record matches, the form is left alone.
    ''' </summary>
    Public Function SetSearchCriteria(ByRef HTMLDoc As HtmlDocument, ByVal XMLFileName As String) As String

        Dim Citystring As String = ""
        Dim maxPrice As String
        Dim minPrice, cat, subcat, keyword, city As String
        Dim suboutput As String

        Dim e, Ecat, eKey, eMin, eMax, eSubCat As HtmlElement

        Dim xmlDoc As XmlDocument


        Dim xmlnode As XmlNode
        Dim subnode As XmlNode
        Dim catnode As XmlNode
        Dim keynode As XmlNode
        Dim minnode As XmlNode
        Dim maxnode As XmlNode

        xmlDoc = LoadHistory()
        xmlnode = xmlDoc.SelectSingleNode("//history/searches/search[file='" + XMLFileName + "']")
        If xmlnode IsNot Nothing Then
            subnode = xmlnode.Item("subcat")
            catnode = xmlnode.Item("cat")
            keynode = xmlnode.Item("query")
            minnode = xmlnode.Item("minask")
            maxnode = xmlnode.Item("maxask")
            city = xmlnode.Item("citystring").InnerText
            cat = catnode.InnerText
            subcat = subnode.InnerText
            keyword = keynode.InnerText
            minPrice = minnode.InnerText
            maxPrice = maxnode.InnerText

            Ecat = HTMLDoc.GetElementById("cat")

            If Ecat IsNot Nothing Then
                ' getSelectIndexByText returns -1 when no option text matches, which leaves the
                ' select with no choice. Calling onchange afterwards lets page script respond as
                ' if the user had chosen the category.
                Ecat.DomElement.selectedIndex = getSelectIndexByText(cat, Ecat)
                Ecat.InvokeMember("onchange")
            End If

            eKey = HTMLDoc.GetElementById("query")
            eMin = HTMLDoc.GetElementById("min")
            eMax = HTMLDoc.GetElementById("max")

            If eKey IsNot Nothing Then
                eKey.DomElement.value = keyword
            End If
            If eMin IsNot Nothing Then
                eMin.DomElement.value = minPrice
            End If
            If eMax IsNot Nothing Then
                eMax.DomElement.value = maxPrice
            End If

            ' All city checkboxes are cleared first. Then only those whose element id equals a
            ' saved city value are checked again.
            For Each e In HTMLDoc.GetElementsByTagName("input")
                If e.DomElement.className = "citycheckbox" Then
                    e.DomElement.checked = False
                End If
            Next

            For Each subnode In xmlnode.SelectNodes("city")

                ' For example, the cities "boston" and "denver" build "Boston, Denver, ", and the
                ' step below trims it to "Boston, Denver".
                Citystring = Citystring + StrConv(subnode.InnerText, VbStrConv.ProperCase) + ", "

                e = HTMLDoc.GetElementById(subnode.InnerText)
                If e IsNot Nothing Then
                    e.DomElement.checked = True
                End If
            Next

            ' Drops the trailing ", ". The record must contain at least one city element, because
            ' an empty string would make the length negative and Substring would throw.
            Citystring = Citystring.Substring(0, Citystring.Length - 2)


            eSubCat = HTMLDoc.GetElementById("subcat")

            If eSubCat IsNot Nothing Then
                ' Hands the saved subcategory text to page script so that the page can select it.
                suboutput = HTMLDoc.DomDocument.parentWindow.getSubcatSelected(subcat)
            End If

        End If
        subcat = StrConv(subcat, VbStrConv.ProperCase)


        ' The count shown comes from PublicGlobal.CLSResult as it is now, not from the totalresult
        ' saved in the record.
        Return "<br><b>" + PublicGlobal.CLSResult.ToString + "</b> results from <b>" + WebUtility.HtmlEncode(subcat) + "</b> in the following cities<br><b>" + WebUtility.HtmlEncode(Citystring) + "</b><br>" + "With Keyword = <b>'" + WebUtility.HtmlEncode(keyword) + "'</b>, Min = <b>" + WebUtility.HtmlEncode(minPrice) + "</b> and Max = <b>" + WebUtility.HtmlEncode(maxPrice) + "</b><br>"

    End Function

    ''' <summary>
    ''' Builds the same summary HTML as SetSearchCriteria from the stored record, but leaves the
    ''' page form untouched. HTMLDoc is not read.
    ''' </summary>
    Public Function getSearchSummaryString(ByRef HTMLDoc As HtmlDocument, ByVal XMLFileName As String) As String


        Dim Citystring As String = ""
        Dim maxPrice As String
        Dim minPrice, cat, subcat, keyword, city As String

        Dim Ecity As XmlNode
        Dim Ecat As XmlNode
        Dim Emin As XmlNode
        Dim Emax As XmlNode
        Dim Ekey As XmlNode
        Dim Esubcat As XmlNode

        Dim xmlDoc As XmlDocument
        Dim xmlnode As XmlNode

        xmlDoc = LoadHistory()
        xmlnode = xmlDoc.SelectSingleNode("//history/searches/search[file='" + XMLFileName + "']")
        If xmlnode IsNot Nothing Then
            Esubcat = xmlnode.Item("subcat")
            Ecat = xmlnode.Item("cat")
            Ekey = xmlnode.Item("query")
            Emin = xmlnode.Item("minask")
            Emax = xmlnode.Item("maxask")
            city = xmlnode.Item("citystring").InnerText
            cat = Ecat.InnerText
            subcat = Esubcat.InnerText
            keyword = Ekey.InnerText
            minPrice = Emin.InnerText
            maxPrice = Emax.InnerText


            For Each Ecity In xmlnode.SelectNodes("city")

                Citystring = Citystring + StrConv(Ecity.InnerText, VbStrConv.ProperCase) + ", "

            Next

            ' The same trim as in SetSearchCriteria, with the same need for at least one city
            ' element.
            Citystring = Citystring.Substring(0, Citystring.Length - 2)

        End If
        subcat = StrConv(subcat, VbStrConv.ProperCase)

        Return "<br><b>" + PublicGlobal.CLSResult.ToString + "</b> results from <b>" + WebUtility.HtmlEncode(subcat) + "</b> in the following cities<br><b>" + WebUtility.HtmlEncode(Citystring) + "</b><br>" + "With Keyword = <b>'" + WebUtility.HtmlEncode(keyword) + "'</b>, Min = <b>" + WebUtility.HtmlEncode(minPrice) + "</b> and Max = <b>" + WebUtility.HtmlEncode(maxPrice) + "</b><br>"

    End Function

    ''' <summary>
    ''' Compares option text, not value. It returns the first match, or -1 if none matches.
    ''' </summary>
    Public Function getSelectIndexByText(ByVal Value As String, ByVal SelectBox As HtmlElement) As Integer

        Dim intidx As Integer
        Dim i As Integer
        intidx = -1

        ' The options collection is walked by index from 0 to length - 1. An empty select
        ' therefore leaves the result at -1.
        For i = 0 To SelectBox.DomElement.options.length - 1 Step 1
            If SelectBox.DomElement.options(i).text = Value Then
                intidx = i
                Exit For
            End If
        Next

        Return intidx

    End Function

End Module

Imports System.IO
Imports System.Windows
Imports System.Runtime.InteropServices
Imports CLSearch.PictureInjection
Imports System.Windows.Forms
Imports System.Threading
Imports System.Web
Imports System.Xml
Imports System.Xml.XPath

<ComVisible(True)> Public Class Main

    Public StartTime As Date = Nothing
    Public EndTime As Date = Nothing
    Public TimeUsed As TimeSpan = Nothing

    ' Replace with your web server address to store your CSS,Javascript,Images and PHP files....
    ' Leave the links as is unless your want to create your own custom CSS,Javascript or Search page.
    Public CssURL As String

    Public JsURL As String


    Private Sub Main_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Grab the application path
        MainPath = Application.StartupPath & "\"

        ' Set the XML path
        XMLPath = MainPath & "xml\"

        ' Create the XML Directory
        Dim XMLFolder As New DirectoryInfo(XMLPath)

        ' Check if the XML dir exists
        If XMLFolder.Exists = False Then
            XMLFolder.Create()
        End If

        ' Home URL link
        HomeURL = "http://picturebrowser.example/craigslist/browser/1.30a/Craigslist-Browser.php"

        CssURL = "http://picturebrowser.example/craigslist/browser/1.30a/style.css"

        JsURL = "http://picturebrowser.example/craigslist/browser/1.30a/Injection.js"


        ' Add default address bar (The Pre-loaded Home URL)
        AddressBar.Items.Add("http://www.craigslist.org")

        ' Setup Usage XML file
        UsageFilePath = XMLPath & "CLBUsage.xml"

        ' Setup Favorite XML file
        FavoriteFilePath = XMLPath & "CLBFavorites.xml"

        ' Enable the startup timer
        StartTimer.Enabled = True

        ' Let the scripts in the web page call this form (window.external)
        WebBrowser1.ObjectForScripting = Me

    End Sub


    Private Sub WebBrowser1_DocumentCompleted(ByVal sender As Object, ByVal e As System.Windows.Forms.WebBrowserDocumentCompletedEventArgs) Handles WebBrowser1.DocumentCompleted

        ' Clear the status bar from any messages (If any)
        lblStatus.Text = ""

        ' Update the address bar location
        AddressBar.Text = WebBrowser1.Document.Url.OriginalString

        ' Check if address bar already have this url, else add it! (Address bar auto-complete drop down list)
        If AddressBar.Items.Contains(WebBrowser1.Document.Url.OriginalString) = False Then
            AddressBar.Items.Add(AddressBar.Text)
        End If

        ' Check if the current document is craigslist (Not the main site)
        If PictureInjection.isOnCraigslistCategorySite(AddressBar.Text) Then

            ' Set a Javascript injection of the bigger picture feature
            PictureInjection.JSInjection(JsURL, WebBrowser1.Document)

            ' Set a style injection of the CSS script that controls the style and design of the popup
            PictureInjection.StyleInjection(CssURL, WebBrowser1.Document)


            ' Check if CL Post Objs list is initiated, else initiate it! 
            If CLPostObjsList Is Nothing Then
                CLPostObjsList = New SortedList(Of String, CLPost)
            End If

            ' Create a temp sortedlist to add the anchors that was not injected and fetched already.....
            Dim tmpAnchors As New SortedList(Of String, HtmlElement)

            ' Create the available Anchor list base on craigslist websites.
            Anchors = PictureInjection.GetCurrentDocAnchors(WebBrowser1.Document)

            ' Loop thru all the Anchors in the sorted list and inject the picture if any available
            For Each key As String In Anchors.Keys

                If Not CLPostObjsList.IndexOfKey(key) >= 0 Then
                    'Add the result link to tmpAnchors for additional search
                    tmpAnchors.Add(key, Anchors(key))
                Else
                    If Not CLPostObjsList(key).Image = "" Then
                        ProgressPictureInjection(CLPostObjsList(key))
                    End If
                End If
            Next '( Inject next picture )

            ' Check if the TmpAnchors has any anchors left for additional search
            If tmpAnchors.Count > 0 Then

                ' Start fetch the result links (only if not fetched already)
                StartFetch(tmpAnchors)

            Else

                ' Announce result for cached results
                lblStatus.Text = Anchors.Count & " pictures was injected by cache (" & CLPostObjsList.Count & ")."

            End If

            ' Update the usage XML file
            Usage.IncrementCounter(AddressBar.Text, UsageFilePath)

            '==============================================================================================================================
            ' Check if this is the start page
        ElseIf AddressBar.Text = HomeURL And (e.Url.Host.ToLower).Contains("picturebrowser.example") Then

            ' Update the favorites list on the main page
            Dim favlinksElement As HtmlElement = WebBrowser1.Document.GetElementById("favsearches")
            ' Set the list its self
            Dim favlinks As String = Usage.GetFavoriteSearches(UsageFilePath)

            ' Check no favorites is set
            If Not favlinks = "" Then
                ' Replace the content
                favlinksElement.InnerHtml = favlinks
            End If

            ' Update the Favorite listing
            Dim ReplaceElement As HtmlElement = WebBrowser1.Document.GetElementById("replace")

            ' Get the html code for updaing favorites
            Dim listResults As String = Favorites.FavoriteSortByCategory()

            ' Check no favorites is set
            If Not listResults = "" Then

                ' Set the html code for the favorites listing
                ReplaceElement.InnerHtml = listResults
            End If
        End If

    End Sub

    '======================================================================================

    ' Web browser buttons

    Private Sub btnBack_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBack.Click

        ' Navigate back.
        WebBrowser1.GoBack()

    End Sub

    Private Sub btnForward_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnForward.Click

        ' Navigate forward.
        WebBrowser1.GoForward()

    End Sub

    Private Sub btnHome_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnHome.Click

        ' Navigate home 
        WebBrowser1.Navigate(HomeURL)

    End Sub

    Private Sub btnGo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnGo.Click

        ' Navigate to the address bar location.
        WebBrowser1.Navigate(AddressBar.Text.Trim)

    End Sub

    Private Sub StartTimer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles StartTimer.Tick

        ' Navigate to the default home page (simply to let the trace finish before a new page is loaded)
        WebBrowser1.Navigate(HomeURL)

        ' Disable the start timer
        StartTimer.Enabled = False

    End Sub

    ' Manual injection of the pictures features.....
    Private Sub btnPictureInjection_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        ' Check if picture injection is not already done....
        If PictureInjection.isOnCraigslistCategorySite(AddressBar.Text) Then

            ' Setup an anchors variable
            Anchors = PictureInjection.GetCurrentDocAnchors(WebBrowser1.Document)

            ' Check if already invoked
            If Anchors.Count > 0 AndAlso Anchors.Values(0).InnerHtml.Contains("clbrowserthumb") Then
                MsgBox("This page has already been injected with pictures.")
            Else
                StartFetch(Anchors)
            End If

            ' Inform user that the website is not supported for injection....
        Else
            MsgBox("This page is not supported by picture injection.")
        End If

    End Sub


    ' When called, start a Fetch on Craigslist for larger images for each of the post links in the arraylist ResultLinks (created by the ParseUpdate function)
    Public Function StartFetch(ByRef Anchors As SortedList(Of String, HtmlElement)) As Boolean

        ' Update the status label
        lblStatus.Text = "Please wait while we fetch information..."

        ' Setup the start time
        StartTime = Now

        ' Clean up the CityFetcher objects and resultLinks list to delete the objects it may contain
        If Not CityFetchers Is Nothing Then
            For Each o In CityFetchers
                o = Nothing
            Next
            For Each o In CityResultLinks
                o = Nothing
            Next
        End If

        ' Set cityfetchers and resultslink
        CityFetchers = Nothing
        CityResultLinks = Nothing

        ' Create new Cityfetches and Resultlink object
        CityFetchers = New ArrayList
        CityResultLinks = New ArrayList

        ' Get the current search city for fetching
        Dim SearchURL As String = AddressBar.Text

        ' Check if searchurl contains search string
        If SearchURL.Contains("search/") Then
            ' Remove it
            SearchURL = SearchURL.Replace("search/", "")
        End If

        ' Trim any search variables.....to avoid fetching random CL posts
        If SearchURL.Contains("?") Then
            SearchURL = SearchURL.Split("?")(0)
        End If

        ' Grab the craigslist category name to search on Craigslist for post ids for better precision
        Dim ICat As String

        ' Check if the search URL is in the default form without the search term included as part of the subcat.
        If SearchURL.Split("/").Length >= 5 Then

            ' Search URL has a default form without the search term, so grab if from index 3
            ICat = SearchURL.Split("/")(3)

            ' No, the search URL is not par of common craigslist category, meaning that 
            ' this is a search on a certain craigslist category (Most likely a search url from craigslist front page)
        Else

            ' Change the Search URL 
            ICat = SearchURL.Substring(SearchURL.LastIndexOf("/") + 1)

        End If

        ' Extract the city name from the search url
        Dim ICity As String = SearchURL.Substring(0, SearchURL.IndexOf(".")).Replace("http://", "")

        ' Load the XML String to get the Craigslist category code and subcategory code 
        Dim Cat As String = XMLStrings.getCat(ICat)
        Dim Subcat As String = XMLStrings.getSubcat(ICat)

        ' Setup a thread for each craigslist post link that needs to be fetched
        For Each Anchor As HtmlElement In Anchors.Values

            ' Set the post link needed to be fetched....
            Dim CityFetchWorker As New CityFetchWorker

            ' Set the post link needed to be fetched....
            CityFetchWorker.PostLink = Anchor.GetAttribute("href")

            ' Set the city 
            CityFetchWorker.City = ICity

            ' Set the cat 
            CityFetchWorker.Cat = Cat

            ' Set the subcat
            CityFetchWorker.Subcat = Subcat

            ' Add it to the thread
            Dim CityFetchThread As New System.Threading.Thread(AddressOf CityFetchWorker.CityFetch)

            ' Add thread to the CityFetchers arraylist
            CityFetchers.Add(CityFetchThread)

            ' Start the thread that need to open a post link and fetch the image to display
            CityFetchThread.Start()

        Next

        ' Start timer to check when the various city fetches have completed
        CheckCityFetcher.Enabled = True

        Return True


    End Function

    Private Sub CheckCityFetcher_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckCityFetcher.Tick

        ' First, check how many cityfetches we have at all
        Dim TotalFetchers As Integer = CityFetchers.Count

        ' handle too few to check and thus don't bother
        If TotalFetchers <= 0 Then
            CheckCityFetcher.Enabled = False
            Exit Sub
        End If

        ' handle cases where we may have a fetch to monitor
        Dim TotalStopped As Integer = 0
        Dim AnyFound As Boolean = False

        ' loop through all active fetch threads and look for any still pending
        For Each t As Thread In CityFetchers

            ' check if the thread is stopped / complete
            If t.ThreadState = ThreadState.Stopped Then
                TotalStopped = TotalStopped + 1
            Else
                AnyFound = True
            End If

        Next

        ' check if we found any city fetches pending
        If Not AnyFound Then

            ' disable the timer to look for completed threads
            CheckCityFetcher.Enabled = False

            ' Set the end time
            EndTime = Now()
            TimeUsed = EndTime - StartTime

            ' Update the status message
            lblStatus.Text = Convert.ToInt16(TimeUsed.TotalSeconds) & " seconds was used to fetch " & TotalStopped & " pictures while " & Anchors.Count - TotalStopped & " pictures was injected by cache (" & CLPostObjsList.Count & ")."

        End If

    End Sub

    Public Sub Add2Favorite(ByVal PID As String)

        ' Add the favorite post item to the pub SortedList
        Favorites.FavoriteAdd(PID)

    End Sub

    Public Sub RemoveFromFavorite(ByVal PID As String)

        ' Remove the favorite post from the pub sortedlist
        Favorites.FavoriteRemove(PID)

    End Sub

    Public Sub FavoriteSimpleView()

        Dim ReplaceElement As HtmlElement = WebBrowser1.Document.GetElementById("replace")

        ' Get the html code for updaing favorites
        ReplaceElement.InnerHtml = Favorites.FavoriteSortByCategory()

    End Sub

    Public Sub FavoriteDetailedView()

        Dim ReplaceElement As HtmlElement = WebBrowser1.Document.GetElementById("replace")

        ' Get the html code for updaing favorites
        ReplaceElement.InnerHtml = Favorites.FavoriteSortByCategory2()

    End Sub

    Public Sub RemoveFavLink(ByVal URL As String)

        ' Call for a removal of the favorite link
        Usage.RemoveFavoriteLink(URL, UsageFilePath)

    End Sub

End Class

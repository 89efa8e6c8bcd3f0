Imports System.Text.RegularExpressions

''' <summary>
''' One test a job of the program, each through its real Main window.
''' </summary>
Public Class JobTests
    ''' <summary>
    ''' The category address with its final slash; tests append a post ID and ".html" to it to get a
    ''' post address, such as Category &amp; "1000000001.html".
    ''' </summary>
    Private Const Category As String = "http://sfbay.craigslist.org/sss/"

    <Fact>
    Public Sub StartOpensTheHomePageAndMakesTheXmlFolder()
        ' Creating MainWindow deletes every file under XMLPath, clears CLPostObjsList and waits
        ' for the first page load, so each test starts on a fresh home page.
        Using window As New MainWindow()
            Assert.True(Directory.Exists(XMLPath))
            Assert.Equal(HomeURL, window.Form.AddressBar.Text)
            ' With no visits counted, the favorite-search area falls back to this message.
            Assert.Equal("No favorite searches yet.", window.Element("favsearches"))
        End Using
    End Sub

    <Fact>
    Public Sub BrowseGoesBackForwardAndHomeAndKeepsTheAddresses()
        Dim post As String = Category & "1000000001.html"
        Using window As New MainWindow()
            window.Go(post)
            Assert.Equal(post, window.Form.AddressBar.Text)
            ' The home page is the only earlier entry in the history, so Back lands on HomeURL.
            window.Press(window.Form.btnBack)
            Assert.Equal(HomeURL, window.Form.AddressBar.Text)
            window.Press(window.Form.btnForward)
            Assert.Equal(post, window.Form.AddressBar.Text)
            window.Press(window.Form.btnHome)
            Assert.Equal(HomeURL, window.Form.AddressBar.Text)
            ' Going home adds to the address bar's drop-down list without dropping the addresses
            ' already visited.
            Assert.True(window.Form.AddressBar.Items.Contains(post))
            Assert.True(window.Form.AddressBar.Items.Contains(HomeURL))
        End Using
    End Sub

    <Fact>
    Public Sub HomePageShowsTheFavoriteSearchesAndThePostsBySubcategory()
        Using window As New MainWindow()
            ' This is the only counted search, so its count of 1 is above its own average less one
            ' (1 > 0) and it is listed as a favorite search.
            Usage.IncrementCounter("http://sfbay.craigslist.org/bik/", UsageFilePath)
            Dim link As String = Category & "1000000001.html"
            ' FavoriteAdd looks the post up in CLPostObjsList by its ID, so the cache is filled
            ' directly with the post under its ID and the subcategory "bikes".
            CLPostObjsList = New SortedList(Of String, CLPost) From {{"1000000001", New CLPost(getHTMLContentGZip(link), link, "sfbay", "for sale", "bikes")}}
            Favorites.FavoriteAdd("1000000001")
            ' Home rebuilds the page, so it shows the usage and the favorite added after the first
            ' load.
            window.Press(window.Form.btnHome)
            Assert.Contains(">sfbay - for sale - bikes</a>", window.Element("favsearches"))
            Assert.Contains("bikes (1 Ads)", window.Element("replace"))
            Assert.Contains("src=""http://images.craigslist.org/bike.jpg""", window.Element("replace"))
        End Using
    End Sub

    <Fact>
    Public Sub CategoryPageGetsAPictureAndLinksForEachPostAndCountsTheVisit()
        Using window As New MainWindow()
            ' Without its final slash the address is redirected to the category page
            window.OpenCategory("http://sfbay.craigslist.org/sss")
            Assert.Equal(Category, window.Form.AddressBar.Text)
            ' The three posts are fetched, none come from the cache, and the total of three is
            ' shown in parentheses.
            Assert.Matches("^\d+ seconds was used to fetch 3 pictures while 0 pictures was injected by cache \(3\)\.$", window.Form.lblStatus.Text)
            Dim results As String = window.Element("results")
            ' Only two thumbnails appear because post 1000000003 has no picture, as RuleTests
            ' shows.
            Assert.Equal(2, Regex.Matches(results, "clbrowserthumb").Count)
            Assert.Contains("<img class=""clbrowserthumb"" src=""http://images.craigslist.org/couch.jpg""", results)
            ' Each post gets an anchor whose id is "A" followed by the post ID and whose link
            ' calls Add2Favorite with that ID.
            Assert.StartsWith("javascript:window.external.Add2Favorite('1000000001')", window.Link("A1000000001"))
            ' The visit is counted once even though the address was typed without its final slash.
            Assert.Equal(1, Regex.Matches(File.ReadAllText(UsageFilePath), "<count>1</count>").Count)
        End Using
    End Sub

    <Fact>
    Public Sub CategoryPageSeenAgainTakesItsPicturesFromTheCache()
        Using window As New MainWindow()
            window.OpenCategory(Category)
            window.Press(window.Form.btnHome)
            ' CLPostObjsList is kept between pages of the same window, so all three posts are
            ' found in the cache and the status has no fetch time.
            window.OpenCategory(Category)
            Assert.Equal("3 pictures was injected by cache (3).", window.Form.lblStatus.Text)
            Assert.Equal(2, Regex.Matches(window.Element("results"), "clbrowserthumb").Count)
        End Using
    End Sub

    <Fact>
    Public Sub AddToFavoriteStoresThePostAndRemoveMeTakesItOut()
        Using window As New MainWindow()
            window.OpenCategory(Category)
            window.Run(window.Link("A1000000001"))
            ' The favorite file stores the post ID inside a CDATA section.
            Assert.Contains("<![CDATA[1000000001]]>", File.ReadAllText(FavoriteFilePath))
            window.Press(window.Form.btnHome)
            ' The home page lists each favorite post with a "Remove Me" link, and running it
            ' deletes the post from the favorite file.
            window.Run(window.LinkNamed("Remove Me"))
            Assert.DoesNotContain("1000000001", File.ReadAllText(FavoriteFilePath))
        End Using
    End Sub

    <Fact>
    Public Sub FavoriteViewsShowThePostsAsThumbnailsOrWithTheirDetails()
        Using window As New MainWindow()
            window.OpenCategory(Category)
            window.Run(window.Link("A1000000001"))
            window.Run(window.Link("A1000000002"))
            window.Press(window.Form.btnHome)
            window.Run(window.LinkNamed("Detailed view"))
            ' The couch's title holds a quote as "&quot;": the preview call still gets four whole strings
            Const WholeCall As String = "^Y=mouseY\(\);X=mouseX\(\);ShowPreview2\(this(,""[^""]*""){4}\)$"
            ' A function rather than a value, so the preview call is read again from whichever
            ' view the page shows at the time.
            Dim preview As Func(Of String) = Function() window.Form.WebBrowser1.Document.GetElementById("D1000000002").GetElementsByTagName("img")(0).GetAttribute("onclick")
            Assert.Matches(WholeCall, preview())
            Dim detailed As String = window.Element("replace")
            ' Posts in the detailed view are numbered from 1, in the order they are shown.
            Assert.Contains("<div class=""postnum"">1</div>", detailed)
            ' The detail lines copy the post's fields as stored, so the leading spaces of
            ' CreateTime and Location stay in the output.
            Assert.Contains("<b>Date:</b>  2026-12-15, 10:12AM PST<br>", detailed)
            Assert.Contains("<b>City:</b> sfbay<br>", detailed)
            Assert.Contains("<b>Location:</b>  oakland<br>", detailed)
            Assert.Contains("<b>Age/Price</b>: $150 (oakland)<br>", detailed)
            Assert.Contains("<b>Email:</b> <a href=""mailto:sale-1000000001@craigslist.org?subject=Trek mountain bike"">sale-1000000001@craigslist.org</a>", detailed)
            window.Run(window.LinkNamed("Simple view"))
            ' The simple view shows each favorite as an image of class "thumb".
            Assert.Contains("<img class=""thumb"" src=""http://images.craigslist.org/bike.jpg""", window.Element("replace"))
            Assert.Matches(WholeCall, preview())
        End Using
    End Sub

    <Fact>
    Public Sub RemovingAFavoriteSearchTakesItOutOfTheUsageFile()
        Using window As New MainWindow()
            window.OpenCategory(Category)
            window.Press(window.Form.btnHome)
            ' Opening the category once counts it, and the label is built as city, category and
            ' subcategory, with "sss" naming both as "for sale".
            Assert.Contains(">sfbay - for sale - for sale</a>", window.Element("favsearches"))
            ' Running the "(X)" link deletes the search element from the usage file.
            window.Run(window.LinkNamed("(X)"))
            Assert.DoesNotContain("<search>", File.ReadAllText(UsageFilePath))
            ' The home page again, now with no favorite search left
            window.Press(window.Form.btnHome)
            Assert.Equal("No favorite searches yet.", window.Element("favsearches"))
        End Using
    End Sub
End Class

Imports System.Xml

''' <summary>
''' The rules that the jobs rest on: reading a post, the category names, which pages get pictures, the usage
''' counts and favourite searches, the favourite posts, and the gzip fetch.
''' </summary>
Public Class RuleTests

    ''' <summary>
    ''' Builds a post from its address under the sss category, with city "sfbay" and "for sale" as
    ''' both category and subcategory.
    ''' </summary>
    Private Shared Function Post(id As String) As CLPost
        Dim link As String = "http://sfbay.craigslist.org/sss/" & id & ".html"
        Return New CLPost(getHTMLContentGZip(link), link, "sfbay", "for sale", "for sale")
    End Function

    ''' <summary>
    ''' Path.GetTempFileName creates the file, so deleting it gives a path that does not exist yet
    ''' and the code under test must create the file itself.
    ''' </summary>
    Private Shared Function NewFile() As String
        Dim name As String = Path.GetTempFileName()
        File.Delete(name)
        Return name
    End Function

    ''' <summary>
    ''' Counts the address the given number of times in whichever file UsageFilePath points to at
    ''' the time.
    ''' </summary>
    Private Shared Sub Visit(url As String, times As Integer)
        For i As Integer = 1 To times
            Usage.IncrementCounter(url, UsageFilePath)
        Next
    End Sub

    <Fact>
    Public Sub PostGivesItsTitlePriceDatePictureLocationAndEmail()
        Dim bike As CLPost = Post("1000000001")
        Assert.Equal("1000000001", bike.ID)
        Assert.Equal("Trek mountain bike - $150 (oakland)", bike.Title)
        Assert.Equal("$150 (oakland)", bike.Age)
        ' The leading space taken from the post page is kept in CreateTime and in Location.
        Assert.Equal(" 2026-12-15, 10:12AM PST", bike.CreateTime)
        Assert.Equal(" oakland", bike.Location)
        Assert.Equal("http://images.craigslist.org/bike.jpg", bike.Image)
        ' Email holds the opening mailto anchor and its text, but not the closing tag.
        Assert.Equal("<a href=""mailto:sale-1000000001@craigslist.org?subject=Trek mountain bike"">sale-1000000001@craigslist.org", bike.Email)
    End Sub

    <Fact>
    Public Sub PostWithoutSrcTakesThePictureFromItsAddressAndAnEmptyLocationIsNotSupplied()
        ' The couch post has no src attribute, yet its picture address is still found.
        Assert.Equal("http://images.craigslist.org/couch.jpg", Post("1000000002").Image)
        Dim lamp As CLPost = Post("1000000003")
        Assert.Equal("", lamp.Image)
        ' An empty location is replaced by "Not Supplied", and a post without a picture gets an
        ' empty Image.
        Assert.Equal("Not Supplied", lamp.Location)
    End Sub

    <Fact>
    Public Sub CategoryNamesComeFromTheSubcategoryAbbreviationOrFallBack()
        Assert.Equal("housing", XMLStrings.getCat("apa"))
        Assert.Equal("apts / housing", XMLStrings.getSubcat("apa"))
        ' An unknown abbreviation falls back to fixed names instead of failing.
        Assert.Equal("Unspecific Cat", XMLStrings.getCat("ppp"))
        Assert.Equal("Unspecific Subcat", XMLStrings.getSubcat("ppp"))
    End Sub

    <Fact>
    Public Sub OnlyCategoryAndSearchPagesGetPictures()
        Assert.True(PictureInjection.isOnCraigslistCategorySite("http://sfbay.craigslist.org/sss/"))
        Assert.True(PictureInjection.isOnCraigslistCategorySite("http://example.org/search/sss?query=bike"))
        ' Without the final slash the category address is not a picture page.
        Assert.False(PictureInjection.isOnCraigslistCategorySite("http://sfbay.craigslist.org/sss"))
        Assert.False(PictureInjection.isOnCraigslistCategorySite("http://picturebrowser.example/craigslist/browser/1.30a/Craigslist-Browser.php"))
    End Sub

    <Fact>
    Public Sub VisitsAreCountedWithoutSlashSearchOrQueryAndDeeperAddressesAreRefused()
        ' A fresh usage file lets the counts start at zero.
        UsageFilePath = NewFile()
        Assert.True(Usage.IncrementCounter("http://sfbay.craigslist.org/search/sss?query=bike", UsageFilePath))
        Assert.True(Usage.IncrementCounter("http://sfbay.craigslist.org/sss/", UsageFilePath))
        ' A post page is deeper than a category, so it returns False and adds nothing; the two
        ' earlier addresses both reduce to ".../sss", giving one search counted twice.
        Assert.False(Usage.IncrementCounter("http://sfbay.craigslist.org/sss/1000000001.html", UsageFilePath))
        Dim usageDoc As New XmlDocument()
        usageDoc.Load(UsageFilePath)
        Assert.Equal(1, usageDoc.SelectNodes("//search").Count)
        Assert.Equal("2", usageDoc.SelectSingleNode("//search[url='http://sfbay.craigslist.org/sss']/count").InnerText)
    End Sub

    <Fact>
    Public Sub FavoriteSearchesAreVisitedMoreThanTheAverageLessOneOrMoreThanTwice()
        ' Counts 3, 9, 9 and 2 average 5.75, so a search needs more than 5 visits, or more than 2
        UsageFilePath = NewFile()
        Visit("http://sfbay.craigslist.org/sss/", 3)
        Visit("http://sfbay.craigslist.org/bik/", 9)
        Visit("http://sfbay.craigslist.org/fur/", 9)
        Visit("http://sfbay.craigslist.org/apa/", 2)
        Dim links As String = Usage.GetFavoriteSearches(UsageFilePath)
        ' The sss search has 3 visits, below the average, and is listed only because 3 is more
        ' than 2.
        Assert.Contains("sfbay - for sale - for sale", links)
        Assert.Contains("sfbay - for sale - bikes", links)
        ' The apa search has 2 visits, which pass neither rule.
        Assert.DoesNotContain("housing", links)
        ' Counts 2 and 1 average 1.5, so every search is a favourite
        UsageFilePath = NewFile()
        Visit("http://sfbay.craigslist.org/bik/", 2)
        Visit("http://sfbay.craigslist.org/apa/", 1)
        Assert.Contains("sfbay - housing - apts / housing", Usage.GetFavoriteSearches(UsageFilePath))
    End Sub

    <Fact>
    Public Sub AFavoritePostIsStoredOnce()
        ' A fresh favorite file, and the post is put in CLPostObjsList because FavoriteAdd reads
        ' it from there by ID.
        FavoriteFilePath = NewFile()
        CLPostObjsList = New SortedList(Of String, CLPost) From {{"1000000001", Post("1000000001")}}
        Favorites.FavoriteAdd("1000000001")
        ' Adding the same ID a second time is a duplicate and writes no second post.
        Favorites.FavoriteAdd("1000000001")
        Dim favoriteDoc As New XmlDocument()
        favoriteDoc.Load(FavoriteFilePath)
        Assert.Equal(1, favoriteDoc.SelectNodes("//post").Count)
    End Sub

    <Fact>
    Public Sub AnAnswerThatIsNotGzipReadsAsNothing()
        ' An image answer is not gzip data, so the fetch gives an empty string instead of an
        ' exception.
        Assert.Equal("", getHTMLContentGZip("http://images.craigslist.org/bike.jpg"))
    End Sub
End Class

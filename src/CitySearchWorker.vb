Public Class CitySearchWorker
    Public CityURL As String
    Public CityURLPrefix As String
    Public Sub CitySearch()
        getMatchInToArray2(getHTMLContent(CityURL), LinkREGEXPattern, CityResultLinks, CityURLPrefix)
    End Sub
End Class

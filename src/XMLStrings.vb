' Maps the subcategory abbreviations found in saved search URLs to readable names, using a
' category table embedded as an XML string in this module. GetFavoriteSearches in Usage takes the
' search segment of each favorite URL and calls both getCat and getSubcat with it to build the
' link text. Each lookup parses the table again into a new XmlDocument and only reads it, so the
' lookups share no mutable state and can be called in any order. UnformatXML is a separate text
' helper that does not touch the table.
Imports System.Xml

''' <summary>
''' The table nests craigslist, cats, cat, subcats, subcat, and each cat and subcat has a name and
''' an abbr child. Several categories also list themselves as their first subcategory, for example
''' ccc under community, so a category abbreviation can resolve through the subcat path.
''' </summary>
Module XMLStrings

    'XML Category List
    Public XMLCategoryString = "<craigslist><cats><cat><name>community</name><abbr>ccc</abbr><subcats><subcat><name>community</name><abbr>ccc</abbr></subcat><subcat><name>activities</name><abbr>act</abbr></subcat><subcat><name>artists</name><abbr>ats</abbr></subcat><subcat><name>childcare</name><abbr>kid</abbr></subcat><subcat><name>general</name><abbr>com</abbr></subcat><subcat><name>groups</name><abbr>grp</abbr></subcat><subcat><name>pets</name><abbr>pet</abbr></subcat><subcat><name>events</name><abbr>eee</abbr></subcat><subcat><name>lost+found</name><abbr>laf</abbr></subcat><subcat><name>musicians</name><abbr>muc</abbr></subcat><subcat><name>local news</name><abbr>vnn</abbr></subcat><subcat><name>politics</name><abbr>pol</abbr></subcat><subcat><name>rideshare</name><abbr>rid</abbr></subcat><subcat><name>volunteers</name><abbr>vol</abbr></subcat><subcat><name>classes</name><abbr>cal</abbr></subcat></subcats></cat><cat><name>gigs</name><abbr>ggg</abbr><subcats><subcat><name>gigs</name><abbr>ggg</abbr></subcat><subcat><name>computer</name><abbr>cpg</abbr></subcat><subcat><name>creative</name><abbr>crg</abbr></subcat><subcat><name>crew</name><abbr>cwg</abbr></subcat><subcat><name>domestic</name><abbr>dmg</abbr></subcat><subcat><name>event</name><abbr>evg</abbr></subcat><subcat><name>labor</name><abbr>lbg</abbr></subcat><subcat><name>writing</name><abbr>wrg</abbr></subcat><subcat><name>talent</name><abbr>tlg</abbr></subcat><subcat><name>adult</name><abbr>adg</abbr></subcat></subcats></cat><cat><name>housing</name><abbr>hhh</abbr><subcats><subcat><name>housing</name><abbr>hhh</abbr></subcat><subcat><name>apts / housing</name><abbr>apa</abbr></subcat><subcat><name>rooms / shared</name><abbr>roo</abbr></subcat><subcat><name>sublets / temporary</name><abbr>sub</abbr></subcat><subcat><name>housing wanted</name><abbr>hsw</abbr></subcat><subcat><name>housing swap</name><abbr>swp</abbr></subcat><subcat><name>vacation rentals</name><abbr>vac</abbr></subcat><subcat><name>parking / storage</name><abbr>prk</abbr></subcat><subcat><name>office / commercial</name><abbr>off</abbr></subcat><subcat><name>real estate for sale</name><abbr>rfs</abbr></subcat></subcats></cat><cat><name>jobs</name><abbr>jjj</abbr><subcats><subcat><name>jobs</name><abbr>jjj</abbr></subcat><subcat><name>accounting+finance</name><abbr>acc</abbr></subcat><subcat><name>admin / office</name><abbr>ofc</abbr></subcat><subcat><name>arch / engineering</name><abbr>egr</abbr></subcat><subcat><name>art / media / design</name><abbr>med</abbr></subcat><subcat><name>biotech / science</name><abbr>sci</abbr></subcat><subcat><name>business / mgmt</name><abbr>bus</abbr></subcat><subcat><name>customer service</name><abbr>csr</abbr></subcat><subcat><name>education</name><abbr>edu</abbr></subcat><subcat><name>food / bev / hosp</name><abbr>fbh</abbr></subcat><subcat><name>general labor</name><abbr>lab</abbr></subcat><subcat><name>government</name><abbr>gov</abbr></subcat><subcat><name>human resources</name><abbr>hum</abbr></subcat><subcat><name>internet engineers</name><abbr>eng</abbr></subcat><subcat><name>legal / paralegal</name><abbr>lgl</abbr></subcat><subcat><name>manufacturing</name><abbr>mnu</abbr></subcat><subcat><name>marketing / pr / ad</name><abbr>mar</abbr></subcat><subcat><name>medical / health</name><abbr>hea</abbr></subcat><subcat><name>nonprofit sector</name><abbr>npo</abbr></subcat><subcat><name>real estate</name><abbr>rej</abbr></subcat><subcat><name>retail / wholesale</name><abbr>ret</abbr></subcat><subcat><name>sales / biz dev</name><abbr>sls</abbr></subcat><subcat><name>salon / spa / fitness</name><abbr>spa</abbr></subcat><subcat><name>security</name><abbr>sec</abbr></subcat><subcat><name>skilled trade / craft</name><abbr>trd</abbr></subcat><subcat><name>software / qa / dba</name><abbr>sof</abbr></subcat><subcat><name>systems / network</name><abbr>sad</abbr></subcat><subcat><name>technical support</name><abbr>tch</abbr></subcat><subcat><name>transport</name><abbr>trp</abbr></subcat><subcat><name>tv / film / video</name><abbr>tfr</abbr></subcat><subcat><name>web / info design</name><abbr>web</abbr></subcat><subcat><name>writing / editing</name><abbr>wri</abbr></subcat><subcat><name>[ETC]</name><abbr>etc</abbr></subcat><subcat><name>[part time]</name><abbr><![CDATA[jjj?addFour=part-time&format=rss]]></abbr></subcat></subcats></cat><cat><name>personals</name><abbr>ppp</abbr><subcats><subcat><name>strictly platonic</name><abbr>stp</abbr></subcat><subcat><name>women seek women</name><abbr>w4w</abbr></subcat><subcat><name>women seeking men</name><abbr>w4m</abbr></subcat><subcat><name>men seeking women</name><abbr>m4w</abbr></subcat><subcat><name>men seeking men</name><abbr>m4m</abbr></subcat><subcat><name>misc romance</name><abbr>msr</abbr></subcat><subcat><name>casual encounters</name><abbr>cas</abbr></subcat><subcat><name>missed connections</name><abbr>mis</abbr></subcat><subcat><name>rants and raves</name><abbr>rnr</abbr></subcat></subcats></cat><cat><name>resumes</name><abbr>res</abbr><subcats><subcat><name>resumes</name><abbr>res</abbr></subcat></subcats></cat><cat><name>for sale</name><abbr>sss</abbr><subcats><subcat><name>for sale</name><abbr>sss</abbr></subcat><subcat><name>barter</name><abbr>bar</abbr></subcat><subcat><name>bikes</name><abbr>bik</abbr></subcat><subcat><name>boats</name><abbr>boa</abbr></subcat><subcat><name>books</name><abbr>bks</abbr></subcat><subcat><name>business</name><abbr>bfs</abbr></subcat><subcat><name>computer</name><abbr>sys</abbr></subcat><subcat><name>free</name><abbr>zip</abbr></subcat><subcat><name>furniture</name><abbr>fur</abbr></subcat><subcat><name>general</name><abbr>for</abbr></subcat><subcat><name>jewelry</name><abbr>jwl</abbr></subcat><subcat><name>material</name><abbr>mat</abbr></subcat><subcat><name>rvs</name><abbr>rvs</abbr></subcat><subcat><name>sporting</name><abbr>spo</abbr></subcat><subcat><name>tickets</name><abbr>tix</abbr></subcat><subcat><name>tools</name><abbr>tls</abbr></subcat><subcat><name>arts+crafts</name><abbr>art</abbr></subcat><subcat><name>auto parts</name><abbr>pts</abbr></subcat><subcat><name>baby+kids</name><abbr>bab</abbr></subcat><subcat><name>cars+trucks</name><abbr>car</abbr></subcat><subcat><name>cds/dvd/vhs</name><abbr>emd</abbr></subcat><subcat><name>clothes+acc</name><abbr>clo</abbr></subcat><subcat><name>collectibles</name><abbr>clt</abbr></subcat><subcat><name>electronics</name><abbr>ele</abbr></subcat><subcat><name>farm+garden</name><abbr>grd</abbr></subcat><subcat><name>games+toys</name><abbr>tag</abbr></subcat><subcat><name>garage sale</name><abbr>gms</abbr></subcat><subcat><name>household</name><abbr>hsh</abbr></subcat><subcat><name>motorcycles</name><abbr>mcy</abbr></subcat><subcat><name>music instr</name><abbr>msg</abbr></subcat><subcat><name>photo+video</name><abbr>pho</abbr></subcat><subcat><name>wanted</name><abbr>wan</abbr></subcat></subcats></cat><cat><name>services</name><abbr>bbb</abbr><subcats><subcat><name>services</name><abbr>bbb</abbr></subcat><subcat><name>beauty</name><abbr>bts</abbr></subcat><subcat><name>computer</name><abbr>cps</abbr></subcat><subcat><name>creative</name><abbr>crs</abbr></subcat><subcat><name>erotic</name><abbr>ers</abbr></subcat><subcat><name>event</name><abbr>evs</abbr></subcat><subcat><name>financial</name><abbr>fns</abbr></subcat><subcat><name>legal</name><abbr>lgs</abbr></subcat><subcat><name>lessons</name><abbr>lss</abbr></subcat><subcat><name>automotive</name><abbr>aos</abbr></subcat><subcat><name>household</name><abbr>hss</abbr></subcat><subcat><name>labor/move</name><abbr>lbs</abbr></subcat><subcat><name>skilled trade</name><abbr>sks</abbr></subcat><subcat><name>real estate</name><abbr>rts</abbr></subcat><subcat><name>sm biz ads</name><abbr>biz</abbr></subcat><subcat><name>therapeutic</name><abbr>ths</abbr></subcat><subcat><name>travel/vac</name><abbr>trv</abbr></subcat><subcat><name>write/ed/tr8</name><abbr>wet</abbr></subcat></subcats></cat></cats></craigslist>"
    ''' <summary>
    ''' Flattens XML text onto one line by deleting line feeds, carriage returns and tabs, but not
    ''' spaces. For example "&lt;a&gt;" &amp; vbCrLf &amp; vbTab &amp; "&lt;b/&gt;" &amp; vbCrLf
    ''' &amp; "&lt;/a&gt;" becomes "&lt;a&gt;&lt;b/&gt;&lt;/a&gt;". These characters are also
    ''' removed inside element text, so multi-line content is joined without a separator.
    ''' </summary>
    Public Function UnformatXML(ByVal xmlstring As String) As String
        ' Each Replace returns a new string, and the order of the three calls does not change the
        ' result. A Nothing argument throws rather than returning an empty string.
        Return xmlstring.Replace(vbLf, "").Replace(vbCr, "").Replace(vbTab, "")
    End Function

    ''' <summary>
    ''' Returns the display name of the subcategory whose abbr equals the argument. For example
    ''' "sys" gives "computer" and "apa" gives "apts / housing".
    ''' </summary>
    Public Function getSubcat(ByVal subcatstring As String) As String
        Dim xmlDoc As XmlDocument
        xmlDoc = New XmlDocument()
        ' The table is parsed on every call. This costs a full parse of the string per lookup, and
        ' GetFavoriteSearches makes two lookups per favorite.
        xmlDoc.LoadXml(XMLCategoryString)
        ' The abbreviation goes through XPathString before it is joined into the predicate, so the
        ' whole string is compared against abbr instead of being read as XPath syntax. The match
        ' must be exact. The part-time entry only matches its full text, including the question
        ' mark and the query. SelectSingleNode returns the first subcat in document order, so a
        ' duplicated abbreviation would resolve to the earliest one.
        Dim subcatnode As XmlNode = xmlDoc.SelectSingleNode("//cat/subcats/subcat[abbr=" & XPathString(subcatstring) & "]/name")
        ' Only the local reference is cleared. The selected node stays usable because it still
        ' belongs to its document.
        xmlDoc = Nothing
        ' Nothing means no subcat had that abbreviation, for example an empty string or a city
        ' name taken from a short URL.
        If Not subcatnode Is Nothing Then
            Return subcatnode.InnerText
        Else
            ' This fixed text appears in the favorite link in place of a name. Callers cannot tell
            ' it apart from a real name except by comparing against this literal.
            Return "Unspecific Subcat"
        End If
    End Function

    ''' <summary>
    ''' Takes the same subcategory abbreviation as getSubcat but returns the name of the category
    ''' that contains it. For example "sys" sits under "for sale", so it returns "for sale", and
    ''' "w4m" returns "personals".
    ''' </summary>
    Public Function getCat(ByVal subcatstring As String) As String
        Dim xmlDoc As XmlDocument
        xmlDoc = New XmlDocument()
        xmlDoc.LoadXml(XMLCategoryString)
        ' The query stops at the subcat element instead of its name, because the category name has
        ' to be reached by walking upward from it.
        Dim subcatnode As XmlNode = xmlDoc.SelectSingleNode("//cat/subcats/subcat[abbr=" & XPathString(subcatstring) & "]")
        ' Clearing the variable does not stop the walk below. The node keeps its parent chain
        ' after the local reference is gone.
        xmlDoc = Nothing
        If Not subcatnode Is Nothing Then
            ' The first ParentNode is the subcats element and the second is the enclosing cat.
            ' Indexing that cat by "name" picks its own name child, not the subcategory's name.
            ' For "apa": subcat, then subcats, then the housing cat, giving "housing".
            Return subcatnode.ParentNode.ParentNode("name").InnerText
        Else
            ' The separate fallback text lets the generated link show both "Unspecific Cat" and
            ' "Unspecific Subcat" for an unknown abbreviation.
            Return "Unspecific Cat"
        End If
    End Function
End Module

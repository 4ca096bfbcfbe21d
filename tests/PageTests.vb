Imports System.IO
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>
''' Every class in the "Site" collection shares the single running server, and the tests run one at
''' a time.
''' </summary>
<Collection("Site")>
Public Class PageTests
    Private ReadOnly site As Site

    ''' <summary>
    ''' xUnit passes in the shared Site fixture through this constructor.
    ''' </summary>
    Public Sub New(ByVal site As Site)
        Me.site = site
    End Sub

    Private Function Selected(ByVal page As String) As String
        ' If no option is selected, the failed match gives an empty string.
        Return Regex.Match(page, "<option selected=""selected"" value=""([^""]*)""").Groups(1).Value
    End Function

    <Fact>
    Public Sub SearchListsActiveWebGradesAndKeepsTheChosenOne()
        Dim b As New Browser(site)
        Dim page As String = b.Open("Search2.aspx")
        ' The grade list comes out in this order, and 01 is preselected on a fresh session.
        Assert.Equal({"0", "01", "02", "06", "K"}, Regex.Matches(page, "<option[^>]*value=""([^""]*)""").Cast(Of Match).Select(Function(m) m.Groups(1).Value))
        Assert.Equal("01", Selected(page))
        ' Setting __EVENTTARGET imitates the dropdown's auto-postback. The chosen grade then
        ' survives a new GET on the same session.
        b.Post("__EVENTTARGET=GradeDl", "GradeDl=06")
        Assert.Equal("06", Selected(b.Open("Search2.aspx")))
    End Sub

    <Fact>
    Public Sub FindListsTheStreetsAddressesNarrowedByHouseNumber()
        Dim b As New Browser(site)
        b.Open("Search2.aspx")
        ' The street search ignores case and returns four parcel links on MAIN ST.
        Dim page As String = b.Post("StreetTb=main", "FindBtn=Find")
        Assert.Equal(4, Regex.Matches(page, "<a href=Results2.aspx\?APN=101-00\d>\d+ MAIN ST</a>").Count)
        ' A house number narrows the match to the single parcel with that number.
        page = b.Post("HouseNumTb=103", "StreetTb=Main", "FindBtn=Find")
        Assert.Contains("<a href=Results2.aspx?APN=101-002>103 MAIN ST</a>", page)
        Assert.DoesNotContain("101 MAIN ST", page)
        Assert.Contains("A street name and grade level are required", b.Post("StreetTb=", "FindBtn=Find"))
    End Sub

    <Fact>
    Public Sub ResultsReportEachEligibilityAndMapTheAddress()
        Dim b As New Browser(site)
        b.Open("Search2.aspx")
        ' Each sample parcel gives one eligibility result: 101-003 is outside the district,
        ' 101-002 is within walking distance, and 101-001 gets bus stops.
        Assert.Contains("out of the district's boundary", b.Open("Results2.aspx?APN=101-003"))
        Dim page As String = b.Open("Results2.aspx?APN=101-002")
        Assert.Contains("within the school's walk boundary", page)
        Assert.Contains("Lincoln Elementary", page)
        page = b.Open("Results2.aspx?APN=101-001")
        Assert.Contains("is eligible for transportation", page)
        Assert.Matches("MAIN ST AT 101.*7:45 AM.*Bus 12.*MAIN ST AT 95.*3:05 PM.*Bus 7", page)
        Dim link As String = Regex.Match(page, "<a href=(Default\.aspx\?[^>]*)> Map Address").Groups(1).Value
        ' The map link passes both the parcel's APN and the school id, and opening it shows the
        ' map.
        Assert.Equal("Default.aspx?APN=101-001&ADDR_GG_SCHOOL=1", link)
        Assert.Contains("MapImage", b.Open(link))
    End Sub

    <Fact>
    Public Sub MapWritesItsImagesUnderTempAndRemovesOldOnes()
        Dim old As String = Path.Combine(site.Root, "src", "TEMP", "temp_old.gif")
        ' Creates a GIF stamped ten minutes old. Loading the map page has to delete it while
        ' writing its own new images.
        File.WriteAllText(old, "")
        File.SetLastWriteTime(old, Date.Now.AddMinutes(-10))
        Dim b As New Browser(site)
        Dim page As String = b.Open("Default.aspx")
        Dim images = Regex.Matches(page, "src=""\./TEMP/(temp_\w+\.gif)""")
        Assert.Equal(2, images.Count)
        For Each image As Match In images
            b.Open("/TEMP/" & image.Groups(1).Value)
            ' A real GIF begins with the bytes "GIF8".
            Assert.StartsWith("GIF8", b.Page)
        Next
        Assert.False(File.Exists(old))
    End Sub

    ' At the full extent pixel (75, 141) is 101 MAIN ST, which is eligible, and (300, 160) is a crossing.
    <Fact>
    Public Sub MapToolsChangeTheViewAndFullExtentRestoresIt()
        Dim b As New Browser(site)
        b.Open("Search2.aspx")
        b.Open("Default.aspx")
        ' The image is 600 by 320 pixels, so (300, 160) is its centre. Zooming in there pushes the
        ' parcel at (75, 141) out from under that pixel.
        b.ClickMap("ZoomIn", 300, 160)
        Assert.DoesNotContain("Transportation Information", b.ClickMap("Identify", 75, 141))
        b.Post("__EVENTTARGET=FullExtent")
        Assert.Contains("is eligible", b.ClickMap("Identify", 75, 141))
        b.Open("Default.aspx")
        ' Panning moves the clicked point to the centre, so the parcel is then found at (300,
        ' 160).
        b.ClickMap("Pan", 75, 141)
        Assert.Contains("is eligible", b.ClickMap("Identify", 300, 160))
        b.Open("Default.aspx")
        ' Zooming out by half about the centre moves the parcel's pixel from (75, 141) to (300 +
        ' (75 − 300) / 2, 160 + (141 − 160) / 2), which is about (187, 150).
        b.ClickMap("ZoomOut", 300, 160)
        Assert.Contains("is eligible", b.ClickMap("Identify", 187, 150))
    End Sub

    <Fact>
    Public Sub IdentifyWritesTheParcelsTransportation()
        Dim b As New Browser(site)
        b.Open("Search2.aspx")
        b.Open("Default.aspx")
        Dim page As String = b.ClickMap("Identify", 75, 141)
        Assert.Contains("Transportation Information", page)
        Assert.Matches("is eligible for transportation.*Lincoln Elementary.*MAIN ST AT 101.*Bus 12", page)
        ' The parcel at pixel (165, 141) lies outside the district.
        Assert.Contains("out of the district's boundary", b.ClickMap("Identify", 165, 141))
    End Sub

    <Fact>
    Public Sub AddressOpensZoomedWithStopsAndBadSchoolIdShowsTheError()
        Dim b As New Browser(site)
        b.Open("Search2.aspx")
        Dim legendHeight As String = "id=""LegendImage""[^>]*height=""(\d+)"""
        Dim plain As Integer = Regex.Match(b.Open("Default.aspx"), legendHeight).Groups(1).Value
        Dim page As String = b.Open("Default.aspx?APN=101-001&ADDR_GG_SCHOOL=1")
        Assert.DoesNotContain("Error in Procedure", page)
        ' Opening the map with a parcel and a school makes the legend taller than on a plain
        ' visit, and the view is centred on the parcel.
        Assert.True(CInt(Regex.Match(page, legendHeight).Groups(1).Value) > plain)
        Assert.Contains("is eligible", b.ClickMap("Identify", 300, 160))
        ' A non-numeric school id surfaces as an error reported by Page_Load.
        Assert.Contains("Error in Procedure: Page_Load", b.Open("Default.aspx?APN=101-001&ADDR_GG_SCHOOL=abc"))
    End Sub

    <Fact>
    Public Sub MenuGoesToSearchAndMapAndLogsOut()
        Dim b As New Browser(site)
        b.Open("Search2.aspx")
        ' The grade is set to K before leaving the search page, so the trip through the map can
        ' show that the grade is kept in the session.
        b.Post("__EVENTTARGET=GradeDl", "GradeDl=K")
        b.Post("NewBtn=New")
        Assert.EndsWith("/Default.aspx", b.Url.AbsolutePath)
        b.Post("SearchBtn=Search")
        Assert.EndsWith("/Search2.aspx", b.Url.AbsolutePath)
        Assert.Equal("K", Selected(b.Page))
        ' Logging out clears the session, so the next visit falls back to the default grade, 01.
        b.Post("LogOutBtn=Log out")
        Assert.Equal("01", Selected(b.Open("Search2.aspx")))
    End Sub

    <Fact>
    Public Sub BannerShowsTheDistrict()
        ' The banner markup is compared exactly, including its font tag and line breaks.
        Assert.Contains("<font size=1>Springfield Unified School District<br>100 Main Street<br>Springfield, IL. 62701<br>(555) 555-0100</font>", New Browser(site).Open("Search2.aspx"))
    End Sub
End Class

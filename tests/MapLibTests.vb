Imports System.IO
Imports System.Text
Imports AspMap
Imports Xunit

' MapLib and the page's public helpers, run on the sample layers in src/Maps.
Public Class MapLibTests

    ' Stands in for the page: Response is itself, and Write collects the HTML.
    Public Class FakePage
        ''' <summary>
        ''' Collects everything written through Response.Write, so the page's print helpers can be
        ''' checked as plain HTML text.
        ''' </summary>
        Public ReadOnly Html As New StringBuilder
        Public ReadOnly Property Response As FakePage
            Get
                ' Response returns the object itself, so a helper's call to page.Response.Write
                ' ends up in Html.
                Return Me
            End Get
        End Property
        Public Sub Write(ByVal s As String)
            Html.Append(s)
        End Sub
    End Class

    Private Shared Function MapsDir() As String
        Dim d = New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        ' Walks up from the test binary's folder until an ancestor holds src/Maps, so the tests
        ' find the sample layers however deep the build output is.
        Do Until Directory.Exists(Path.Combine(d.FullName, "src", "Maps"))
            d = d.Parent
        Loop
        Return Path.Combine(d.FullName, "src", "Maps")
    End Function

    ' As Page_Load and LoadMapLayers set it up: parcel200s at 0, streets at 1, dv at 2.
    Private Shared Function NewMap() As Map
        Dim m As New Map With {.MapUnit = MeasureUnit.miUnitFeet, .Width = 600, .Height = 320}
        ' The layers are added bottom first, so the last one added, parcel200s, ends up at index
        ' 0. The identify test's expected returns of 0, 1 and 2 depend on this order.
        For Each name In {"dv", "streets", "parcel200s"}
            AddMapLayer(m, Path.Combine(MapsDir(), name & ".shp"))
        Next
        ' Only layer 0, the parcels, gets a MaxScale of 25000, so zooming out far enough hides the
        ' parcels while the streets and the district stay visible.
        m.Layer(0).MaxScale = 25000
        Return m
    End Function

    Private Shared Function Pt(ByVal x As Double, ByVal y As Double) As AspMap.Point
        Return New AspMap.Point With {.X = x, .Y = y}
    End Function

    <Fact>
    Public Sub IdentifyFeatureGivesTheFirstVisibleLayerHit()
        Dim m = NewMap(), rs As AspMap.Recordset = Nothing
        ' IdentifyFeature returns the index of the layer it hit and fills rs with the matching
        ' records through the ByRef argument.
        Assert.Equal(0, CInt(IdentifyFeature(m, Pt(10500, 21100), rs)))
        Assert.Equal("101-001", rs.FieldValue("APN"))
        Assert.Equal("101 MAIN ST", rs.FieldValue("Address"))
        rs.MoveNext()
        Assert.True(rs.EOF)
        ' A street is found before the district under it.
        Assert.Equal(1, CInt(IdentifyFeature(m, Pt(12000, 21300), rs)))
        Assert.Equal("ELM ST", rs.FieldValue("NAME"))
        ' Zoomed out past the parcels' MaxScale, the parcel is skipped for the district.
        m.ZoomOut(m.Extent.Center)
        m.ZoomOut(m.Extent.Center)
        Assert.Equal(2, CInt(IdentifyFeature(m, Pt(10500, 21180), rs)))
        Assert.Equal("District", rs.FieldValue("NAME"))
        ' Empty ground.
        Assert.Equal(-1, CInt(IdentifyFeature(m, Pt(9000, 19000), rs)))
        ' On a miss, the recordset is set to Nothing as well as the -1 being returned.
        Assert.Null(rs)
    End Sub

    <Fact>
    Public Sub PrintRecordsetsWriteFieldNamesAndValues()
        Dim parcels = NewMap().Layer("parcel200s")
        Dim box As New AspMap.Rectangle With {.Left = 10300, .Top = 21250, .Right = 10950, .Bottom = 21000}
        Dim page As New FakePage
        ' The box intersects only the first two parcels. Moving off the first record beforehand
        ' checks that PrintRecordset rewinds on its own.
        Dim rs = parcels.SearchShape(box, SearchMethod.IntersectSearch)
        rs.MoveNext()
        PrintRecordset(page, rs, "#C0C0C0")
        Dim html = page.Html.ToString()
        Assert.Contains("<TH BGCOLOR=""#C0C0C0""><b>APN</b><TH BGCOLOR=""#C0C0C0""><b>Address</b>", html)
        ' Rewound to the first record, then one row each.
        Assert.Contains("<TR><TD BGCOLOR=""#C0C0C0"">101-001</TD><TD BGCOLOR=""#C0C0C0"">101 MAIN ST</TD></TR>" &
                        "<TR><TD BGCOLOR=""#C0C0C0"">101-002</TD><TD BGCOLOR=""#C0C0C0"">103 MAIN ST</TD></TR></TABLE>", html)
        ' Shows that the third parcel lies outside the search box.
        Assert.DoesNotContain("105 MAIN ST", html)
        ' PrintRecordset leaves the recordset at its end, so a caller that reuses it has to move
        ' it back first.
        Assert.True(rs.EOF)

        page = New FakePage
        PrintRecordset2(page, parcels.SearchShape(box, SearchMethod.IntersectSearch), "#FFFFFF")
        html = page.Html.ToString()
        ' Splitting on "<TABLE" gives one more piece than there are tables, so this counts two
        ' tables for the two records.
        Assert.Equal(2, html.Split({"<TABLE"}, StringSplitOptions.None).Length - 1)
        Assert.Contains("<TR><TD BGCOLOR=""#FFFFFF""><b>APN</b> </TD><TD BGCOLOR=""#FFFFFF"">101-002</TD></TR>", html)
        Assert.Contains("<TD BGCOLOR=""#FFFFFF""><b>Address</b> </TD><TD BGCOLOR=""#FFFFFF"">101 MAIN ST</TD>", html)
    End Sub

    <Fact>
    Public Sub AddMapLayerThrowsOnAMissingFile()
        Dim missing = Path.Combine(MapsDir(), "nosuch.shp")
        ' Assert.Throws needs the exact type, so AddMapLayer must raise a plain Exception, and its
        ' message must name the missing path.
        Dim ex = Assert.Throws(Of Exception)(Sub() AddMapLayer(New Map, missing))
        Assert.Contains(missing, ex.Message)
    End Sub

    <Fact>
    Public Sub GetColorFromSchemeWrapsByLength()
        ' Scheme names are matched whatever their case. Indexes past a scheme's end still give a
        ' colour, one of the scheme's own.
        Assert.Equal(RGB(165, 211, 148), CInt(GetColorFromScheme("Pastel", 0)))
        Assert.Equal(RGB(222, 199, 173), CInt(GetColorFromScheme("pastel", 18)))
        Assert.Equal(RGB(206, 219, 156), CInt(GetColorFromScheme("pastel", 25)))
        Assert.Equal(RGB(173, 174, 214), CInt(GetColorFromScheme("pastel", 19)))
        Assert.Equal(RGB(255, 115, 0), CInt(GetColorFromScheme("SUMMER", 1)))
        Assert.Equal(RGB(107, 138, 107), CInt(GetColorFromScheme("summer", 32)))
        Assert.Equal(RGB(255, 255, 255), CInt(GetColorFromScheme("winter", 1)))
    End Sub

    <Fact>
    Public Sub DrawScaleBarLeavesDrawingUnitsAtMapUnits()
        Dim m = NewMap()
        ' The drawing units start out as pixels. DrawScaleBar still ends with MapUnits, not with
        ' whatever value the map had before.
        m.DrawingUnits = DrawingUnits.PixelUnits
        DrawScaleBar(m, 100, MeasureUnit.Miles)
        Assert.Equal(DrawingUnits.MapUnits, m.DrawingUnits)
    End Sub

    <Fact>
    Public Sub IifAndGetDirString()
        Assert.Equal("a", iif(True, "a", "b"))
        Assert.Equal("b", iif(False, "a", "b"))
        Dim names = {"North", "Northeast", "East", "Southeast", "South", "Southwest", "West", "Northwest"}
        Dim dirs = {CompassDirection.North, CompassDirection.NorthEast, CompassDirection.East, CompassDirection.SouthEast,
                    CompassDirection.South, CompassDirection.SouthWest, CompassDirection.West, CompassDirection.NorthWest}
        For i = 0 To 7
            Assert.Equal(names(i), GetDirString(dirs(i)))
        Next
        ' A value outside the eight compass points gives Nothing rather than an error.
        Assert.Null(GetDirString(CType(99, CompassDirection)))
    End Sub

    <Fact>
    Public Sub PageHelpersPickTheLabelFieldAndMeasureDistance()
        Dim page As New WebForm1()
        Dim parcels = NewMap().Layer("parcel200s")
        Dim rs = parcels.SearchExpression("APN = ""101-001""")
        Assert.Equal("Address", page.GetLabelField(rs, "Address"))
        ' With no preferred field and no column containing "name", the layer's first field is
        ' used.
        Assert.Equal("APN", page.GetLabelField(rs, ""))
        ' Related columns follow the layer's own; the first holding "name" in any case wins.
        Dim t As New System.Data.DataTable
        t.Columns.Add("APN") : t.Columns.Add("SchoolName") : t.Columns.Add("STREETNAME")
        parcels.AddRelate("APN", New ADODB.Recordset With {.Rows = t}, "APN")
        rs = parcels.SearchExpression("APN = ""101-001""")
        Assert.Equal("SchoolName", page.GetLabelField(rs, ""))
        ' 600 pixels are the full extent's 4000 feet, an arc of 4000 * 0.3048 m over the earth's radius.
        Assert.Equal(4000 * 0.3048 / 6371008.8 * 180 / Math.PI, page.GetDistance(NewMap(), 600), 6)
    End Sub

End Class

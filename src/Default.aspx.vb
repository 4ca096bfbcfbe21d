' Renders a street and parcel map with AspMap, lets the user zoom, pan or identify a parcel by
' clicking the map image, and reports school transportation eligibility and bus stops from Access
' databases. Page_Load builds a fresh map and its three shapefile layers on every request. On a
' postback it restores the extent saved in ViewState; on the first request it may zoom to a parcel
' given by the APN query value or plot stops given by ADDR_GG_SCHOOL. Click handlers then change
' the extent or write identify results straight into the response. Page_PreRender saves the
' extent, styles the layers, builds the legend and writes both images into TEMP, and Page_Unload
' disposes the map and removes temporary images.
Imports System.Drawing
Imports AspMap
Imports System.Runtime.InteropServices
Imports ADODB
Imports AspMap.DynamicPoints
Imports System.Xml.XPath
Imports System.Xml.Serialization
Imports System.IO
Imports System.Web
Imports System.Web.UI.WebControls


Public Class WebForm1
    Inherits System.Web.UI.Page

    Protected WithEvents LegendImage As System.Web.UI.WebControls.ImageButton
    Protected WithEvents FullExtent As System.Web.UI.WebControls.LinkButton
    Protected WithEvents Button1 As System.Web.UI.WebControls.Button
    Protected WithEvents ZoomIn As System.Web.UI.WebControls.RadioButton
    Protected WithEvents parcelTB As System.Web.UI.WebControls.TextBox
    Protected WithEvents ResultsLbl As System.Web.UI.WebControls.Label


    Protected WithEvents ZoomOut As System.Web.UI.WebControls.RadioButton
    Protected WithEvents Form5 As System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents Submit1 As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents Form1 As System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents MapImage As System.Web.UI.WebControls.ImageButton
    Protected WithEvents Pan As System.Web.UI.WebControls.RadioButton
    Protected WithEvents Form4 As System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents Identify As System.Web.UI.WebControls.RadioButton
    Protected WithEvents Form3 As System.Web.UI.HtmlControls.HtmlForm


    ''' <summary>
    ''' Created anew in every Page_Load; each handler, PreRender and Unload work on this same
    ''' instance, so anything that touches it must run after Page_Load.
    ''' </summary>
    Dim map As AspMap.Map
    ''' <summary>
    ''' Holds the last parcel search, from APNFound or an Identify click; once AddRelation has run,
    ''' its records also carry the related student and school columns.
    ''' </summary>
    Public IdentifyRS As AspMap.Recordset
    ''' <summary>
    ''' These public fields are filled field by field inside the Identify loop and by SetSchoolInfo.
    ''' A field that a record or query does not supply keeps its value from the previous record.
    ''' </summary>
    Public strGRADEGROUP As String
    Public strSCHOOL As String
    Public strELIGIBILITY As String
    Public strSchName As String
    Public strSchAddr As String
    Public strSchPhone As String
    Public lngADDR_GG_SCHOOL_ID As Long
    ''' <summary>
    ''' Each lookup method replaces this and the connection helper with a new instance; most set it
    ''' to Nothing when done, so no method can rely on an earlier one's instance.
    ''' </summary>
    Private d As Data
    Private cnn As CnnString
    ''' <summary>
    ''' Opened in AddRelation and kept open until Page_Unload closes it, since the page lifecycle is
    ''' the only point that outlives that method.
    ''' </summary>
    Private drWRRouting As DataReader

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.

        Dim strError As String = ""
        ' Any runtime error jumps to ErrHandler, which writes a fixed message into the response
        ' and resumes at ExitHandler, so the request continues instead of failing; the same
        ' pattern appears in most methods below.
        On Error GoTo ErrHandler

        InitializeComponent()

ExitHandler:
        Exit Sub

ErrHandler:
        strError = "Error in Procedure: Page_Init of Module: Default.aspx.vb.  "
        Me.Page.Response.Write(strError)
        Resume ExitHandler
    End Sub

#End Region

    ''' <summary>
    ''' The order matters: the map and its layers must exist before the extent is restored, before
    ''' APNFound searches the parcels layer and before STOPFound adds the stops layer.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim lngAddrGGSchool As Long
        Dim strError As String = ""
        On Error GoTo ErrHandler

        '** ASPMap Map is created with a license. The lincese key should be set '
        '** to Map, Layers or Recordset immediately after their creation.       '
        map = New AspMap.Map
        map.SetLicenseKey("YOUR_ASPMAP_LICENSE_KEY")
        '**                                                                    '

        map.MapUnit = AspMap.MeasureUnit.miUnitFeet
        ' These pixel sizes are also copied onto MapImage in PreRender, so the rendered image and
        ' the clickable control have the same dimensions.
        map.Width = 600
        map.Height = 320
        map.BackColor = RGB(225, 225, 225)

        ' Load layers
        LoadMapLayers()

        ' Restore the map extent
        If Page.IsPostBack Then
            ' ASP.NET raises control events after Load, so restoring the extent here lets the
            ' click handlers zoom or pan relative to the view the user last saw.
            RestoreMapExtent()
        Else
            ' Both query values are checked independently, so a first request may carry an APN and
            ' an ADDR_GG_SCHOOL value and get both the parcel zoom and the stop layer.
            Dim strAPN As String = Request.QueryString("APN")
            If Not strAPN = "" Then
                APNFound(strAPN)
            End If
            If Not Request.QueryString("ADDR_GG_SCHOOL") = "" Then
                ' The query string text is converted implicitly to Long; a non-numeric value
                ' raises an error, the handler writes its message, and STOPFound is not called.
                lngAddrGGSchool = Request.QueryString("ADDR_GG_SCHOOL")
                STOPFound(lngAddrGGSchool)
            End If
        End If


ExitHandler:
        Exit Sub

ErrHandler:
        strError = "Error in Procedure: Page_Load of Module: Default.aspx.vb.  "
        Me.Page.Response.Write(strError)
        Resume ExitHandler
    End Sub
    ''' <summary>
    ''' Runs after the page has rendered, so the map images have already been written and the open
    ''' data reader from AddRelation is no longer needed.
    ''' </summary>
    Public Sub Page_Unload(ByVal source As Object, ByVal e As EventArgs) Handles MyBase.Unload
        map.Dispose()
        If Not drWRRouting Is Nothing Then
            drWRRouting.Close()
        End If
        drWRRouting = Nothing
        ' Uses the same TEMP folder that PreRender passes when saving the map and legend images.
        RemoveTempImageFiles(Me, "./TEMP")
    End Sub

    Private Sub FullExtent_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FullExtent.Click
        ' The full extent set here is what PreRender then saves to ViewState and draws.
        map.ZoomFull()
    End Sub

    ''' <summary>
    ''' Runs after every click handler, so the extent saved and the image drawn reflect the
    ''' handler's changes.
    ''' </summary>
    Public Sub Page_PreRender(ByVal source As Object, ByVal e As EventArgs) Handles MyBase.PreRender
        Dim strError As String = ""
        On Error GoTo ErrHandler

        SaveMapExtent()

        ' Legend is used to display the map's legend.
        Dim legend As AspMap.Legend
        legend = New AspMap.Legend

        ' Set the legend back color to the map back color
        legend.Background.FillColor = map.BackColor

        ' Set the border color of the legend to the same color as the back color
        legend.Background.LineColor = legend.Background.FillColor

        '** Set the legend font's color to blue                                  **
        '** A CFont object must be passed to the Map. To set Map's font color,   **
        '** you should set map.ForeColor.                                        **
        legend.Font.Color = RGB(0, 102, 204)

        ' Layer styling depends on MapScale, so it must come after the final extent is known and
        ' before the map image is saved.
        SetLayerProperties(map, legend)

        ' Set the web control's properties to display the map and its legend
        MapImage.ImageUrl = SaveImageToTempFile(Me, map, "./TEMP")
        MapImage.Width = Unit.Pixel(map.Width)
        MapImage.Height = Unit.Pixel(map.Height)

        LegendImage.ImageUrl = SaveImageToTempFile(Me, legend, "./TEMP")

        LegendImage.Attributes.Add("width", legend.Width)
        LegendImage.Attributes.Add("height", legend.Height)

ExitHandler:
        Exit Sub

ErrHandler:
        strError = "Error in Procedure: PreRender of Module: Default.aspx.vb.  "
        Me.Page.Response.Write(strError)
        Resume ExitHandler
    End Sub

    ' following code is used to restore and save properties of the map
    Sub RestoreMapExtent()
        ' The four values are written together by SaveMapExtent in the previous request's
        ' PreRender, which is what makes them present on a postback.
        Dim mapExtent As New AspMap.Rectangle

        mapExtent.Top = ViewState("Top")
        mapExtent.Left = ViewState("Left")
        mapExtent.Right = ViewState("Right")
        mapExtent.Bottom = ViewState("Bottom")
        map.Extent = mapExtent
    End Sub

    ''' <summary>
    ''' Only the four edges are kept in ViewState; the map itself is rebuilt on each request, so
    ''' this is the only map state that survives a postback.
    ''' </summary>
    Sub SaveMapExtent()
        ViewState("Top") = map.Extent.Top
        ViewState("Left") = map.Extent.Left
        ViewState("Right") = map.Extent.Right
        ViewState("Bottom") = map.Extent.Bottom
    End Sub

    ' The following code is used to set layer's properties 

    Sub LoadMapLayers()
        Dim path As String = "Maps/"
        ' Layers are found later by name ("streets", "parcel200s"), so those lookups depend on
        ' these file names.
        map.AddLayer(Server.MapPath(path & "dv.shp"))
        map.AddLayer(Server.MapPath(path & "streets.shp"))
        map.AddLayer(Server.MapPath(path & "parcel200s.shp"))
        ' STOPFound also reads index 0 right after AddLayer as the layer just added; here the
        ' layer at that index gets a MaxScale of 25000.
        map.Layer(0).MaxScale = 25000
    End Sub
    ''' <summary>
    ''' Styles the streets, parcels and, when present, stops layers, and adds one legend item for
    ''' each one styled.
    ''' </summary>
    Sub SetLayerProperties(ByRef Map As Map, ByVal Legend As Legend)
        Dim Layer As Layer

        ' Get the layer
        Layer = Map.Layer("streets")
        Layer.LabelField = "NAME"
        Layer.labelfont.Size = 10
        Layer.ShowLabels = True
        Layer.Symbol.linestyle = 7
        Layer.symbol.linecolor = RGB(171, 158, 137)
        Layer.symbol.innercolor = RGB(255, 255, 255)

        ' Example: at a MapScale of 500000 streets draw at size 3 without labels; at 250000, size
        ' 4 with outlined labels; at 50000, size 5 with outlined labels.
        If Map.MapScale >= 400000 Then
            Layer.symbol.size = 3
            Layer.ShowLabels = False
        ElseIf Map.MapScale >= 100000 Then
            Layer.symbol.size = 4
            Layer.ShowLabels = True
            Layer.labelfont.outline = True
        Else
            Layer.symbol.size = 5
            Layer.ShowLabels = True
            Layer.labelfont.outline = True
        End If

        ' Add the legend item if the layer is visibled
        If Map.IsLayerVisible("streets") Then
            AddLegendItem(Legend, Layer.layertype, Layer.symbol, "Streets")
        End If

        ' Get the layer
        Layer = Map.Layer("parcel200s")
        Layer.LabelField = "Address"
        Layer.labelfont.Size = 10
        Layer.Symbol.FillColor = RGB(84, 60, 255)
        ' Because AddLegendItem inserts at the top, the legend finally lists Stops, then Parcels,
        ' then Streets when all three are added.
        AddLegendItem(Legend, Layer.layertype, Layer.symbol, "Parcels")


        ' Get the layer
        Layer = Map.Layer("SelStops")
        ' The stops layer is there only when STOPFound added it.
        If Layer Is Nothing Then Exit Sub
        ' These settings take effect through the renderer feature with value "stop" that STOPFound
        ' added to this layer.
        Layer.Symbol.PointStyle = AspMap.PointStyle.miPointStyleCircle
        Layer.Symbol.Size = 16
        Layer.Symbol.FillColor = RGB(255, 0, 0)
        AddLegendItem(Legend, Layer.layertype, Layer.symbol, "Stops")
    End Sub

    ''' <summary>
    ''' Attaches student grade-group rows to the parcels layer by APN, so parcel searches return
    ''' GRADEGROUP, SCHOOL, ELIGIBILITY and ADDR_GG_SCHOOL_ID alongside the shape attributes.
    ''' </summary>
    Public Sub AddRelation(ByVal Map As Map, ByVal strGG As String)
        Dim strError As String = ""
        On Error GoTo ErrHandler
        cnn = New CnnString
        Dim strDBCnnWR As String = cnn.GetWRDBCnnString()
        d = New Data(strDBCnnWR)


        Dim strDBWRRoutingPath As String = cnn.GetDBPath("WRROUTING") & "WRRouting.mdb"
        ' Single quotes in the grade group are doubled for the SQL literal, so a value such as O'K
        ' becomes 'O''K'.
        Dim sql As String = "SELECT ADDR.APN, ADDR_GG_SCHOOL.GRADEGROUP, ADDR_GG_SCHOOL.SCHOOL, ADDR_GG_SCHOOL.ELIGIBILITY, ADDR_GG_SCHOOL.ID as ADDR_GG_SCHOOL_ID FROM ADDR INNER JOIN ADDR_GG_SCHOOL ON ADDR.INT_STUID = ADDR_GG_SCHOOL.INT_STUID Where ADDR_GG_SCHOOL.GRADEGROUP='" & Replace(strGG, "'", "''") & "'"

        drWRRouting = d.GetDataReader(sql)
        Dim rs As ADODB.Recordset = New ADODB.Recordset
        rs.CursorLocation = CursorLocationEnum.adUseClient
        ' The relate uses this ADODB recordset, opened through the Jet provider on WRRouting.mdb
        ' from the WRROUTING path, with a client-side cursor and read-only keyset.
        rs.Open(sql, "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & strDBWRRoutingPath, CursorTypeEnum.adOpenKeyset, LockTypeEnum.adLockReadOnly, CommandTypeEnum.adCmdText)

        ' Joins parcel APN to the recordset's APN column; the Identify loop reads the joined
        ' columns by name.
        map.Layer("parcel200s").AddRelate("APN", rs, "APN")


ExitHandler:
        Exit Sub

ErrHandler:
        strError = strError & "Error in Procedure: AddRelation of Module: Default.aspx.vb.<br>  "
        strError = strError & "Error #" & Err.Number & " - " & Server.HtmlEncode(Err.Description)
        Me.Page.Response.Write(strError)
        Resume ExitHandler
    End Sub
    ''' <summary>
    ''' Returns the GRADEGROUP of the last matching row. If no row matches, or an error occurs, the
    ''' function returns its default Nothing.
    ''' </summary>
    Public Function GetGradeGroup(ByVal GRADE As String) As String
        Dim strError As String = ""
        On Error GoTo ErrHandler
        cnn = New CnnString
        Dim strDBCnn As String = cnn.GetDBCnnString()
        d = New Data(strDBCnn)

        Dim sql As String = "SELECT GRADE.GRADE, GRADE.GRADEGROUP, GRADEGROUP.GIS_DISTRICTBNDRYFILENAME, GRADEGROUP.GIS_WALKBNDRYFILENAME FROM GRADEGROUP INNER JOIN grade ON GRADEGROUP.GRADEGROUP = grade.GRADEGROUP WHERE grade.GRADE= '" & Replace(GRADE, "'", "''") & "'"
        Dim dr As DataReader = d.GetDataReader(sql)

        ' Every row overwrites the result, so with several matches only the last one counts.
        While dr.Read
            GetGradeGroup = dr.GetStr("GRADEGROUP")
        End While
        dr.Close()
        dr = Nothing
        d = Nothing

ExitHandler:
        Exit Function

ErrHandler:
        strError = "Error in Procedure: GetGradeGroup of Module: Default.aspx.vb.  "
        Me.Page.Response.Write(strError)
        Resume ExitHandler
    End Function
    ''' <summary>
    ''' Fills strSchName, strSchAddr and strSchPhone from the last matching SCHOOL row. When nothing
    ''' matches, the three fields keep whatever values they already had.
    ''' </summary>
    Public Sub SetSchoolInfo(ByVal SCHOOL As String)
        Dim strError As String = ""
        On Error GoTo ErrHandler
        cnn = New CnnString
        Dim strDBCnn As String = cnn.GetDBCnnString()
        d = New Data(strDBCnn)

        Dim sql As String = "SELECT SCHOOL.* FROM SCHOOL WHERE SCHOOL.SCHOOL= '" & Replace(SCHOOL, "'", "''") & "'"
        Dim dr As DataReader = d.GetDataReader(sql)

        While dr.Read
            strSchName = dr.GetStr("SCHOOLNAME")
            strSchAddr = dr.GetStr("ADDR1")
            strSchPhone = dr.GetStr("PHONE")
        End While
        dr.Close()
        dr = Nothing
        d = Nothing

ExitHandler:
        Exit Sub

ErrHandler:
        strError = "Error in Procedure: SetSchoolInfo of Module: Default.aspx.vb.  "
        Me.Page.Response.Write(strError)
        Resume ExitHandler
    End Sub
    ''' <summary>
    ''' Writes an HTML table directly into the response, with a header row and one row per stop
    ''' record for the given ID, ordered by TRIPTYPE.CATEGORY. Because this runs during click
    ''' handling, the table appears ahead of the page's own markup.
    ''' </summary>
    Public Sub SetStops(ByVal ADDR_GG_SCHOOL_ID As String)
        Dim strError As String = ""
        Dim bgColor As String = "#C0C0C0"
        On Error GoTo ErrHandler
        cnn = New CnnString
        Dim strDBCnn As String = cnn.GetWRDBCnnString()
        d = New Data(strDBCnn)

        ' The ID is placed into the SQL unquoted, so it must be numeric text; the caller passes a
        ' Long that is converted implicitly.
        Dim sql As String = "SELECT ADDR_TT.ADDR_GG_SCHOOL_ID, ADDR_TT.TRIPTYPE, ADDR_TT.INT_STOPID, ADDR_TT.COMMENT, STOP_TRIPTYPE.RUN, STOP_TRIPTYPE.TIME_AT_STOP, STOP_TRIPTYPE.NUM_STUDENTS, STOP.STOPID, STOP.SCHOOL, STOP.DESCRIPTION, STOP.ADDR1, RUN.INT_ROUTEID, ROUTE.ROUTEID, ROUTE.ROUTENAME, ROUTE.VEHICLE, ROUTE.EMPNUM, TRIPTYPE.CATEGORY FROM TRIPTYPE INNER JOIN (STOP INNER JOIN ((ADDR_TT INNER JOIN STOP_TRIPTYPE ON (ADDR_TT.INT_STOPID = STOP_TRIPTYPE.INT_STOPID) AND (ADDR_TT.TRIPTYPE = STOP_TRIPTYPE.TRIPTYPE)) INNER JOIN (ROUTE INNER JOIN RUN ON ROUTE.INT_ROUTEID = RUN.INT_ROUTEID) ON STOP_TRIPTYPE.RUN = RUN.RUN) ON STOP.INT_STOPID = STOP_TRIPTYPE.INT_STOPID) ON TRIPTYPE.TRIPTYPE = STOP_TRIPTYPE.TRIPTYPE WHERE (((ADDR_TT.ADDR_GG_SCHOOL_ID)= " & ADDR_GG_SCHOOL_ID & ")) order by TRIPTYPE.CATEGORY"
        Dim dr As DataReader = d.GetDataReader(sql)

        ' If the query returns no rows, only the header row is written.
        Response.Write("<TABLE CELLPADDING=2 CELLSPACING=2 border=0>")
        Me.Page.Response.Write("<TR><TD>Closest Stop</TD><TD>Time</TD><TD>Bus</TD></TR>")
        While dr.Read
            Me.Page.Response.Write("<TR>")
            Me.Page.Response.Write("<TD BGCOLOR=""" & bgColor & """><b>" & dr.GetStr("DESCRIPTION") & "</b> </TD>")
            Me.Page.Response.Write("<TD BGCOLOR=""" & bgColor & """>" & dr.GetDate("TIME_AT_STOP") & "</TD>")
            Me.Page.Response.Write("<TD BGCOLOR=""" & bgColor & """>" & dr.GetStr("VEHICLE") & "</TD>")
            Me.Page.Response.Write("</TR>")
        End While
        Me.Page.Response.Write("</TABLE>")
        dr.Close()
        dr = Nothing
        d = Nothing

ExitHandler:
        Exit Sub

ErrHandler:
        strError = "Error in Procedure: SetStopInfo of Module: Default.aspx.vb.  "
        Me.Page.Response.Write(strError)
        Resume ExitHandler
    End Sub
    ' GetDistance returns map distance based from the center of the map
    Function GetDistance(ByRef Map As Map, ByVal Width As Integer) As Double
        Dim pt As AspMap.Point
        Dim pt2 As AspMap.Point
        Dim dDistance As Double
        Dim dDegrees As Double

        pt = Map.Extent.Center
        pt2 = New AspMap.Point
        pt2.X = pt.X + 1
        pt2.Y = pt.Y

        dDegrees = Map.ConvertDegrees(pt, pt2)
        ' Convert width to map distance

        dDistance = Map.ToMapDistance(Width) * dDegrees

        GetDistance = dDistance
    End Function

    ' The following code is used to get labelField field
    Public Function GetLabelField(ByRef rs As AspMap.Recordset, ByVal defField As String) As Object
        Dim i As Integer

        ' With an empty default, the first field whose lower-case name contains "name" wins, e.g.
        ' STREETNAME. If none qualifies, the result is field 0; a non-empty default is returned
        ' unchanged.
        If Len(defField) = 0 Then
            For i = 0 To rs.FieldCount - 1
                If InStr(LCase(rs.FieldName(i)), "name") Then
                    GetLabelField = rs.FieldName(i)
                    Exit Function
                End If
            Next
        Else
            GetLabelField = defField
            Exit Function
        End If
        GetLabelField = rs.FieldName(0)
    End Function
    ''' <summary>
    ''' Zooms the map to the parcel whose APN matches and puts the parcel's address in a callout at
    ''' the resulting center. If nothing matches, the map is left unchanged.
    ''' </summary>
    Public Sub APNFound(ByVal APN As String)
        Dim strError As String = ""
        Dim sBgColor As String = "#C0C0C0"
        Dim sColor As String = """"
        Dim iWhite As Integer = 0
        On Error GoTo ErrHandler

        ' Default: Highlight parcel and stop
        strGRADEGROUP = GetGradeGroup(Session.Contents("Search.Grade"))

        strError = "Section 1-"
        ' Add relation so we could get DISTRICT information
        AddRelation(map, strGRADEGROUP)

        strError = "Section 2-"
        ' An APN containing the string delimiter cannot be matched as a literal
        If InStr(APN, """") > 0 Then
            Exit Sub
        End If
        ' The APN is wrapped in double quotes inside the expression, so 123-45 becomes APN =
        ' "123-45".
        IdentifyRS = map.Layer("parcel200s").SearchExpression("APN = """ & APN & """")
        strError = "Section 3-"

        ' Only the first matching record is used: its extent sets the view and its Address field
        ' becomes the callout text.
        If Not IdentifyRS.EOF Then
            ' Zoom the extent saved in IdentifyRS, which is the RecordExtent
            ' of the current record of resultset
            map.Extent = IdentifyRS.RecordExtent
            strError = "Section 4-"
            ' Zoom out the map to show details
            Dim pt As New AspMap.Point
            ' Each ZoomOut is centered on the current center, so the view widens four steps around
            ' the parcel without shifting away from it.
            pt.X = map.Extent.Center.X
            pt.Y = map.Extent.Center.Y

            map.ZoomOut(pt)
            pt.X = map.Extent.Center.X
            pt.Y = map.Extent.Center.Y
            map.ZoomOut(pt)

            pt.X = map.Extent.Center.X
            pt.Y = map.Extent.Center.Y
            map.ZoomOut(pt)

            pt.X = map.Extent.Center.X
            pt.Y = map.Extent.Center.Y
            map.ZoomOut(pt)
            strError = "Section 5-"
            ' Show the selected parcel attributes

            ' Add the name to the callout
            Dim c As Callout
            ' After the last zoom, pt still holds the center of the view, which is the parcel's
            ' center, so the callout sits on the parcel.
            c = map.Callouts.Add
            c.X = pt.X
            c.Y = pt.Y
            c.Text = IdentifyRS.FieldValue("Address")
            c.Font.Size = 16
            strError = "Section 6-"

        End If


ExitHandler:
        Exit Sub

ErrHandler:
        strError = "Error in Procedure: APNFound of Module: Default.aspx.vb.<br>  "
        strError = strError & "Error #" & Err.Number & " - " & Server.HtmlEncode(Err.Description)
        Me.Page.Response.Write(strError)
        Resume ExitHandler
    End Sub

    ''' <summary>
    ''' Plots the stops for one student grade-group record as a new point layer named SelStops,
    ''' which SetLayerProperties later styles and adds to the legend.
    ''' </summary>
    Public Sub STOPFound(ByVal lngADDR_GG_SCHOOL As Long)
        Dim strError As String = ""
        On Error GoTo ErrHandler
        'Code to highlight a stop
        'http://localhost/Streetmap/Default.aspx?ADDR_GG_SCHOOL=13841

        Dim sAddr As String
        Dim dXPos As Double
        Dim dYPos As Double

        Dim dpStop As DynamicPoints
        dpStop = New DynamicPoints
        cnn = New CnnString
        Dim strDBCnn As String = cnn.GetWRDBCnnString()
        d = New Data(strDBCnn)

        ' This is the same join as in SetStops, with STOP.XPos and STOP.YPos added; the Long ID is
        ' placed into the SQL as a number.
        Dim sql As String = "SELECT ADDR_TT.ADDR_GG_SCHOOL_ID, ADDR_TT.TRIPTYPE, ADDR_TT.INT_STOPID, ADDR_TT.COMMENT, STOP_TRIPTYPE.RUN, STOP_TRIPTYPE.TIME_AT_STOP, STOP_TRIPTYPE.NUM_STUDENTS, STOP.STOPID, STOP.SCHOOL, STOP.DESCRIPTION, STOP.ADDR1, STOP.XPos, STOP.YPos, RUN.INT_ROUTEID, ROUTE.ROUTEID, ROUTE.ROUTENAME, ROUTE.VEHICLE, ROUTE.EMPNUM, TRIPTYPE.CATEGORY FROM TRIPTYPE INNER JOIN (STOP INNER JOIN ((ADDR_TT INNER JOIN STOP_TRIPTYPE ON (ADDR_TT.INT_STOPID = STOP_TRIPTYPE.INT_STOPID) AND (ADDR_TT.TRIPTYPE = STOP_TRIPTYPE.TRIPTYPE)) INNER JOIN (ROUTE INNER JOIN RUN ON ROUTE.INT_ROUTEID = RUN.INT_ROUTEID) ON STOP_TRIPTYPE.RUN = RUN.RUN) ON STOP.INT_STOPID = STOP_TRIPTYPE.INT_STOPID) ON TRIPTYPE.TRIPTYPE = STOP_TRIPTYPE.TRIPTYPE WHERE (((ADDR_TT.ADDR_GG_SCHOOL_ID)= " & lngADDR_GG_SCHOOL & ")) order by TRIPTYPE.CATEGORY"
        Dim dr As DataReader = d.GetDataReader(sql)

        ' Each row adds one point at its XPos and YPos, with ADDR1 as text and "stop" as its
        ' value; with no rows the layer is still added, but empty.
        While dr.Read
            sAddr = dr.GetStr("ADDR1")
            dXPos = dr.GetDbl("XPos")
            dYPos = dr.GetDbl("YPos")
            dpStop.AddPoint(dXPos, dYPos, sAddr, "stop")
        End While
        ' Adding this layer changes the layer indexes, which is why SetLayerProperties looks
        ' layers up by name.
        map.AddLayer(dpStop)

        ' Get the layer
        Dim layer As AspMap.Layer
        ' Index 0 is taken to be the layer just added; the name set next is what
        ' SetLayerProperties looks up.
        layer = map.Layer(0)

        layer.Name = "SelStops"
        layer.ShowLabels = False

        ' Add a new feature
        Dim f As AspMap.Feature
        ' The renderer feature's value "stop" matches the value given to every point, so all
        ' points share the symbol set in SetLayerProperties.
        f = layer.Renderer.Add()
        f.Value = "stop"
        dr.Close()
        dr = Nothing
        d = Nothing

ExitHandler:
        Exit Sub

ErrHandler:
        strError = strError & "Error in Procedure: STOPFound of Module: Default.aspx.vb.<br>  "
        strError = strError & "Error #" & Err.Number & " - " & Server.HtmlEncode(Err.Description)
        Me.Page.Response.Write(strError)
        Resume ExitHandler
    End Sub

    ' The following code is used to create a new legend
    Public Sub AddLegendItem(ByVal legend As Legend, ByVal itype As Integer, ByVal symbol As Symbol, ByVal text As String)
        ' Add a legend item at position 0
        legend.insertitem(0)

        ' Set the item's text/symbol
        legend.ItemType(0) = itype
        ' Every call inserts at index 0, so the item added last appears first in the legend.
        legend.ItemText(0) = text
        legend.ItemSymbol(0) = symbol
    End Sub

    ''' <summary>
    ''' Converts the clicked pixel into map coordinates using the extent already restored in
    ''' Page_Load.
    ''' </summary>
    Private Sub MapImage_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles MapImage.Click
        Dim pt As AspMap.Point = map.ToMapPoint(e.X, e.Y)

        ' Only the first checked mode runs, in the order ZoomIn, ZoomOut, Pan, Identify.
        If ZoomIn.Checked Then
            map.ZoomIn(pt)
        ElseIf ZoomOut.Checked Then
            map.ZoomOut(pt)
        ElseIf Pan.Checked Then
            map.CenterAt(pt)
        ElseIf Identify.Checked Then
            ' The relation must be attached before the search, otherwise the records would lack
            ' the eligibility and school columns read below.
            strGRADEGROUP = GetGradeGroup(Session.Contents("Search.Grade"))
            ' Add relation so we could get DISTRICT information
            AddRelation(map, strGRADEGROUP)

            ' Finds the parcel whose shape contains the clicked point; the callout is placed at
            ' the click, not at the parcel center.
            IdentifyRS = map.Layer("parcel200s").SearchShape(pt, AspMap.SearchMethod.miSearchShape)

            If Not IdentifyRS.EOF Then
                ' Add the name to the callout
                Dim c As Callout
                c = map.Callouts.Add
                c.X = pt.X
                c.Y = pt.Y
                c.Text = "Selected: " + IdentifyRS.FieldValue("Address")
                c.Font.Size = 16

                Response.Write("<b>Transportation Information:</b><br>")
                Dim i As Integer = 0
                ' Rewinds to the first record, then reads one record per pass, picking related
                ' columns by name.
                IdentifyRS.MoveFirst()
                While Not IdentifyRS.EOF
                    Dim FieldName As String
                    For i = 0 To IdentifyRS.FieldCount - 1
                        FieldName = IdentifyRS.FieldName(i)
                        ' A column absent from a record leaves its field holding the previous
                        ' record's value.
                        If FieldName = "GRADEGROUP" Then
                            strGRADEGROUP = IdentifyRS.FieldValue(i)
                        ElseIf FieldName = "SCHOOL" Then
                            strSCHOOL = IdentifyRS.FieldValue(i)
                        ElseIf FieldName = "ELIGIBILITY" Then
                            strELIGIBILITY = IdentifyRS.FieldValue(i)
                        ElseIf FieldName = "ADDR_GG_SCHOOL_ID" Then
                            lngADDR_GG_SCHOOL_ID = IdentifyRS.FieldValue(i)
                        End If
                    Next
                    ' An OUT_DISTRICT record ends the loop, so output already written for earlier
                    ' records stays and later records are not shown.
                    If strELIGIBILITY = "OUT_DISTRICT" Then
                        Response.Write("<b>The address you entered is not eligible for transportation, it is out of the district's boundary.</b><br>")
                        Exit While
                    End If
                    ' The school text is built before the WALKZONE check because both the
                    ' walk-zone and the eligible branches print it.
                    SetSchoolInfo(strSCHOOL)
                    Dim schoolInfo As String = "<p>The school is:"
                    schoolInfo = schoolInfo & "<br>" & strSchName
                    schoolInfo = schoolInfo & "<br>" & strSchAddr
                    schoolInfo = schoolInfo & "<br>" & strSchPhone & "</p>"
                    ' A WALKZONE record prints the school and ends the loop; otherwise the record
                    ' is eligible, its school and stop table are printed, and the loop moves to
                    ' the next record.
                    If strELIGIBILITY = "WALKZONE" Then
                        Response.Write("<p>The address you entered is not eligible for transportation, it is within the school's walk boundary.</p><br>")
                        Response.Write(schoolInfo)
                        Exit While
                    End If
                    Response.Write("<p>The address you entered is eligible for transportation.</p><br>")
                    Response.Write(schoolInfo)
                    ' The Long ID is converted implicitly to the string parameter of SetStops,
                    ' which places it in its SQL.
                    SetStops(lngADDR_GG_SCHOOL_ID)
                    IdentifyRS.MoveNext()
                End While
            End If
        End If
    End Sub

End Class

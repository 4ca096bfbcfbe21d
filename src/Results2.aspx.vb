''' <summary>
''' Shows the transportation eligibility report for one address, given its APN in the query string
''' and the grade saved in session by the search page. Page_Load turns the grade into its grade
''' group with GetGradeGroup, then FindELIG joins the address to its grade-group school row and
''' branches on the ELIGIBILITY value. For an eligible address, FindELIG calls SetSchoolInfo, which
''' fills the shared school fields, and SetStopInfo, which builds a stop table using FormatTIME.
''' Each query method recreates the shared cnn and d fields. Each error handler writes a message to
''' the response and resumes at its exit label.
''' </summary>
Public Class Results2
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Protected WithEvents ResultsLbl As System.Web.UI.WebControls.Label

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' Shared by all methods: each database method assigns a new Data and sets it to Nothing at its
    ''' end, so the calls nested inside FindELIG replace the object FindELIG created.
    ''' </summary>
    Dim d As Data
    Dim cnn As CnnString

    ''' <summary>
    ''' SetSchoolInfo writes these and FindELIG reads them right after the call; when the school
    ''' query returns no rows they keep whatever values they already held in this request.
    ''' </summary>
    Dim strSchName, strSchAddr As String
    Dim strSchPhone As String

    Dim strSTOPAddr As String
    Dim dblSTOPx, dblSTOPy As Double

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim APN As String
        Dim strGradeGroup As String
        Dim strreport As String

        ' A missing APN parameter returns Nothing, and VB compares Nothing as an empty string, so
        ' APN stays empty and the check below skips the whole report.
        If Request.QueryString("APN") <> Nothing Then
            APN = Request.QueryString("APN")
        End If


        If APN <> "" Then
            strGradeGroup = GetGradeGroup(Session("Search.Grade"))

            strreport = FindELIG(APN, strGradeGroup)
            ResultsLbl.Visible = True
            ResultsLbl.Text = strreport

        End If

    End Sub

    ''' <summary>
    ''' Reads every row for the grade and keeps the GRADEGROUP of the last one, so an unknown grade
    ''' returns Nothing; on error it returns whatever was read before the failure.
    ''' </summary>
    Public Function GetGradeGroup(ByVal GRADE As String) As String
        'returns string of GRADEGROUP of given GRADE
        'tied to page Search2.aspx (DoFind function)

        On Error GoTo PROC_ERR

        Dim ErrMsg As String = ""
        Dim strConn As String
        Dim strgradegroup As String

        Dim strSQL As String
        Dim dr As DataReader

        cnn = New CnnString
        strConn = cnn.GetDBCnnString 'get current server/db connection string
        d = New Data(strConn) 'new db connection object for all db access

        'get grade group from grade tbl
        strSQL = "SELECT GRADE.GRADE, GRADE.GRADEGROUP, GRADEGROUP.GIS_DISTRICTBNDRYFILENAME, GRADEGROUP.GIS_WALKBNDRYFILENAME" & _
        " FROM GRADEGROUP INNER JOIN grade ON GRADEGROUP.GRADEGROUP = grade.GRADEGROUP WHERE grade.GRADE= '" & GRADE & "'"

        dr = d.GetDataReader(strSQL)
        While dr.Read
            strgradegroup = dr.GetStr("GRADEGROUP")

        End While

        dr.Close()

        dr = Nothing
        d = Nothing

PROC_EXIT:
        Return strgradegroup
PROC_ERR:
        ErrMsg = "Error in Procedure: GetGradeGroup" & _
        " of Module: Results2.aspx.vb.  "
        Page.Response.Write(ErrMsg)
        Resume PROC_EXIT
    End Function

    ''' <summary>
    ''' Returns the report HTML for one APN and grade group. OUT_DISTRICT gives the refusal text
    ''' plus the map link; WALKZONE gives the refusal text and the school block, but no map link;
    ''' any other value gives the eligible text, the school block, the stop table and the map link.
    ''' </summary>
    Public Function FindELIG(ByVal APN As String, ByVal GradeGroup As String) As String
        On Error GoTo PROC_CATCH_ERR

        Dim strresults As String
        Dim SCHOOL As String
        Dim ELIG As String
        Dim ADDR_GG_SCHOOL_ID As Long
        Dim ErrMsg As String = ""


        Dim strConn As String
        Dim strSQL As String
        Dim dr As DataReader

        Dim strSchoolReport As String


        strSTOPAddr = ""
        dblSTOPx = 0
        dblSTOPy = 0

        cnn = New CnnString
        strConn = cnn.GetWRDBCnnString 'get current server/db connection string
        d = New Data(strConn) 'new db connection object for all db access


        ' Doubling single quotes keeps an APN that contains a quote inside its SQL string literal.
        strSQL = "SELECT ADDR.APN, ADDR.ADDR1, ADDR.INT_STUID, ADDR_GG_SCHOOL.GRADEGROUP, ADDR_GG_SCHOOL.SCHOOL, ADDR_GG_SCHOOL.ELIGIBILITY, ADDR_GG_SCHOOL.DISTSCHOOL, ADDR_GG_SCHOOL.ID as ADDR_GG_SCHOOL_ID " & _
                    "FROM ADDR INNER JOIN ADDR_GG_SCHOOL ON ADDR.INT_STUID = ADDR_GG_SCHOOL.INT_STUID " & _
                    "WHERE (ADDR.APN='" & Replace(APN, "'", "''") & "' AND ADDR_GG_SCHOOL.GRADEGROUP='" & GradeGroup & "');"
        dr = d.GetDataReader(strSQL)
        While dr.Read()
            ' Each row restarts strresults with the heading, so when several rows match, only the
            ' last row's text is returned.
            strresults = "<b>Transportation Information for: Grade - " & Session("Search.Grade") & " at <br>" & dr.GetStr("ADDR1") & "</b><br>"


            SCHOOL = dr.GetStr("SCHOOL")
            ELIG = dr.GetStr("ELIGIBILITY")
            ' Kept after the loop for the map link; with no rows it stays 0, giving
            ' ADDR_GG_SCHOOL=0 in the link.
            ADDR_GG_SCHOOL_ID = dr.GetLng("ADDR_GG_SCHOOL_ID")

            If ELIG = "OUT_DISTRICT" Then 'address is out of district boundary
                strresults &= "<p>The address you entered is not eligible for transportation, it is out of the district's boundary.</p><br>"
                dr.Close()
                dr = Nothing
                ' The reader is closed here because the jump skips the close after the loop;
                ' PROC_EXIT still appends the map link.
                GoTo PROC_EXIT
            End If

            SetSchoolInfo(SCHOOL)
            strSchoolReport = "<p>The school is:"
            strSchoolReport &= "<br><b>" & strSchName & "</b>"
            strSchoolReport &= "<br>" & strSchAddr
            strSchoolReport &= "<br>" & strSchPhone & "</p>"

            If ELIG = "WALKZONE" Then 'address is within school's walk boundary

                strresults &= "<p>The address you entered is not eligible for transportation, it is within the school's walk boundary.</p><br>"
                strresults &= strSchoolReport

                dr.Close()
                dr = Nothing
                ' Jumping to PROC_ERR passes over PROC_EXIT, so walk-zone results carry no map
                ' link; no error message is written on this path.
                GoTo PROC_ERR
            End If

            strresults &= "<p>The address you entered is eligible for transportation.</p>"
            strresults &= strSchoolReport

            strresults &= SetStopInfo(CStr(ADDR_GG_SCHOOL_ID))
        End While

        dr.Close()

        dr = Nothing
PROC_EXIT:
        ' Also reached by falling out of the loop, so an APN with no matching rows returns only
        ' this link.
        strresults &= "<p><a href=Default.aspx?APN=" & Server.UrlEncode(APN) & "&ADDR_GG_SCHOOL=" & ADDR_GG_SCHOOL_ID & "> Map Address </a>"

' Reached by falling through from PROC_EXIT and as the error handler's resume target, so after a
' failure the caller gets whatever text was built before it.
PROC_ERR:
        d = Nothing

        Return strresults

PROC_CATCH_ERR:
        ErrMsg = "Error in Procedure: FindELIG" & _
        " of Module: Search2.aspx.vb.<br>  " & "Error #" & Err.Number & _
        " - " & Err.Description
        Page.Response.Write(ErrMsg)
        'except that is returned for out_district, no eligibility
        Resume PROC_ERR

    End Function

    ''' <summary>
    ''' Stores the school's name, address and phone in the shared fields instead of returning them;
    ''' the last matching row wins.
    ''' </summary>
    Public Sub SetSchoolInfo(ByVal SCHOOL As String)
        On Error GoTo PROC_ERR

        Dim ErrMsg As String = ""
        Dim strConn As String

        Dim strSQL As String
        Dim dr As DataReader


        cnn = New CnnString
        strConn = cnn.GetDBCnnString 'get current server/db connection string
        d = New Data(strConn) 'new db connection object for all db access

        strSQL = "SELECT SCHOOL.* FROM SCHOOL WHERE SCHOOL.SCHOOL= '" & SCHOOL & "'"
        dr = d.GetDataReader(strSQL)
        While dr.Read

            strSchName = dr.GetStr("SCHOOLNAME")
            strSchAddr = dr.GetStr("ADDR1")
            strSchPhone = dr.GetStr("PHONE")
        End While

        dr.Close()

        dr = Nothing

        d = Nothing

PROC_EXIT:
        Return

PROC_ERR:
        ErrMsg = "Error in Procedure: SetSchoolInfo" & _
        " of Module: Results2.aspx.vb.  "
        Page.Response.Write(ErrMsg)
        Resume PROC_EXIT
    End Sub

    ''' <summary>
    ''' Builds an HTML table with one row per joined stop record for the given ADDR_GG_SCHOOL ID,
    ''' showing stop description, time and vehicle, ordered by trip type category.
    ''' </summary>
    Public Function SetStopInfo(ByVal ADDR_GG_SCHOOL_ID As String) As String

        On Error GoTo PROC_ERR

        Dim strBgCol As String = "#C0C0C0"

        Dim ErrMsg As String = ""
        Dim strConn As String

        Dim strSQL As String
        Dim dr As DataReader
        Dim tempstr As String
        Dim strresults As String
        Dim STOPstrresults As String

        ' tempstr holds the last step reached, so the error message is prefixed with it, for
        ' example "After set dr" when the read fails.
        tempstr = "B4 DB Cnn"

        cnn = New CnnString
        strConn = cnn.GetWRDBCnnString 'get current server/db connection string

        tempstr = "After GetWRDBCnnString"

        d = New Data(strConn) 'new db connection object for all db access
        tempstr = "After new data"

        strSql = "SELECT ADDR_TT.ADDR_GG_SCHOOL_ID, ADDR_TT.TRIPTYPE, ADDR_TT.INT_STOPID, ADDR_TT.COMMENT, STOP_TRIPTYPE.RUN, STOP_TRIPTYPE.TIME_AT_STOP, STOP_TRIPTYPE.NUM_STUDENTS, STOP.STOPID, STOP.SCHOOL, STOP.DESCRIPTION, STOP.ADDR1, STOP.XPos, STOP.YPos, RUN.INT_ROUTEID, ROUTE.ROUTEID, ROUTE.ROUTENAME, ROUTE.VEHICLE, ROUTE.EMPNUM, TRIPTYPE.CATEGORY FROM TRIPTYPE INNER JOIN (STOP INNER JOIN ((ADDR_TT INNER JOIN STOP_TRIPTYPE ON (ADDR_TT.INT_STOPID = STOP_TRIPTYPE.INT_STOPID) AND (ADDR_TT.TRIPTYPE = STOP_TRIPTYPE.TRIPTYPE)) INNER JOIN (ROUTE INNER JOIN RUN ON ROUTE.INT_ROUTEID = RUN.INT_ROUTEID) ON STOP_TRIPTYPE.RUN = RUN.RUN) ON STOP.INT_STOPID = STOP_TRIPTYPE.INT_STOPID) ON TRIPTYPE.TRIPTYPE = STOP_TRIPTYPE.TRIPTYPE WHERE (((ADDR_TT.ADDR_GG_SCHOOL_ID)= " & ADDR_GG_SCHOOL_ID & ")) order by TRIPTYPE.CATEGORY"
        tempstr = "After strsql"

        dr = d.GetDataReader(strSql)

        tempstr = "After set dr"

        'build html table for grid display of vehicle runs at closest
        strresults = "<TABLE CELLPADDING=2 CELLSPACING=2 border=0>"
        strresults = strresults & "<TR><TD>Closest Stop</TD><TD>Time</TD><TD>Bus</TD></TR>"
        While dr.Read
            strresults = strresults & "<TR>"

            strresults = strresults & "<TD BGCOLOR=""" & strBgCol & """><b>" & dr.GetStr("DESCRIPTION") & "</b> </TD>"
            strresults = strresults & "<TD BGCOLOR=""" & strBgCol & """>" & FormatTIME(dr.GetDate("TIME_AT_STOP")) & "</TD>"
            strresults = strresults & "<TD BGCOLOR=""" & strBgCol & """>" & dr.GetStr("VEHICLE") & "</TD>"

            strresults = strresults & "</TR>"
        End While
        strresults = strresults & "</TABLE>"
        tempstr = "built strresults"

        STOPstrresults = strresults
        tempstr = "After setstopinfo=strresulss"
        dr.Close()

        dr = Nothing
        d = Nothing

        tempstr = "After dr.lose"

PROC_EXIT:
        ' After an error STOPstrresults is still unset, so FindELIG appends nothing for the stops.
        Return STOPstrresults


PROC_ERR:
        ErrMsg = "Error in Procedure: SetStopInfo" & _
        " of Module: Results2.aspx.vb.  " & "Error #" & Err.Number & _
        " - " & Err.Description
        Page.Response.Write(tempstr & ErrMsg)
        Resume PROC_EXIT
    End Function

    ''' <summary>
    ''' Cuts at the last colon and re-adds the last two characters: "7:45:00 AM" becomes "7:45"
    ''' &amp; " " &amp; "AM" = "7:45 AM". With no colon, Left gets a length of -1 and raises an
    ''' error, so the handler runs and the function returns Nothing.
    ''' </summary>
    Public Function FormatTIME(ByVal strTIME As String) As String
        On Error GoTo PROC_ERR

        Dim strHHMM As String
        Dim ErrMsg As String = ""

        strHHMM = Left(strTIME, InStrRev(strTIME, ":") - 1) & " " & Right(strTIME, 2)

        FormatTIME = strHHMM

PROC_EXIT:
        Exit Function

PROC_ERR:
        ErrMsg = "Error in Procedure: FormatTIME" & _
        " of Module: Results2.aspx.vb.  "
        Page.Response.Write(ErrMsg)
        Resume PROC_EXIT

    End Function

End Class

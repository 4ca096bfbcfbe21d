Imports System.Data.OleDb
Imports System.Web.UI.WebControls

''' <summary>
''' Lets a user pick a grade and search addresses by street and house number, listing matches as
''' links to Results2.aspx.
''' </summary>
Public Class Search2
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Protected WithEvents ErrMsgLbl As System.Web.UI.WebControls.Label
    Protected WithEvents HouseNumTb As System.Web.UI.WebControls.TextBox
    Protected WithEvents StreetTb As System.Web.UI.WebControls.TextBox
    Protected WithEvents FindBtn As System.Web.UI.WebControls.Button
    Protected WithEvents Form1 As System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents GradeDl As System.Web.UI.WebControls.DropDownList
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
    ''' Page_Load and DoFind recreate these for each query and set d to Nothing afterwards.
    ''' </summary>
    Dim d As Data
    Dim cnn As CnnString

    Dim strSchName, strSchAddr As String
    Dim strSchPhone As String

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim strSql As String
        Dim strConn As String
        Dim dr As DataReader


        ' The grade query runs only while the list's selected value is "0"; once a grade such as
        ' "01" is selected, later loads skip it.
        If GradeDl.SelectedValue = "0" Then
            cnn = New CnnString
            strConn = cnn.GetDBCnnString 'get current server/db connection string
            d = New Data(strConn) 'new db connection object for all db access

            strSql = "SELECT Grade, Grade FROM Grade WHERE Active=TRUE AND WEBGRADE=TRUE ORDER BY Grade"
            dr = d.GetDataReader(strSql)
            While dr.Read
                ' A ListItem built from one string uses it as both text and value, so
                ' SelectedValue can be set to a Grade code.
                GradeDl.Items.Add(New ListItem(dr.GetStr("Grade")))
            End While
            dr.Close()
            dr = Nothing
            d = Nothing

            ' Restores the grade saved in session, or defaults to "01" and saves it, so Results2
            ' has a grade even if the list never changes.
            If Session("Search.Grade") <> "" Then
                GradeDl.SelectedValue = Session("Search.Grade")
            Else
                GradeDl.SelectedValue = "01" 'set default to smallest selection
                Session("Search.Grade") = "01"
            End If
        End If
    End Sub

    Private Sub FindBtn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FindBtn.Click
        DoFind()
    End Sub

    ''' <summary>
    ''' Builds a WHERE clause from the street and house number text, lists each matching ADDR row as
    ''' a link carrying its APN, and shows the table in ResultsLbl.
    ''' </summary>
    Public Sub DoFind()
        On Error GoTo PROC_ERR
        Dim strBgCol As String = "#C0C0C0"

        Dim ErrMsg As String = ""
        Dim strConn As String

        Dim strSQL As String
        Dim dr As DataReader
        Dim intLen As Integer
        Dim strWHERE As String


        Dim strresults As String

        If StreetTb.Text <> "" Then
            ' The street text may appear anywhere in ADDR1; quotes are doubled so the text stays
            ' inside the SQL literal.
            strWHERE = "where ((instr(1,[ADDR]![ADDR1],'" & Replace(StreetTb.Text, "'", "''") & "')>0)"
            If HouseNumTb.Text = "" Then
                strWHERE &= ")"
            Else
                intLen = Len(HouseNumTb.Text)
                ' The house number must begin ADDR1: for street "Main" and number "12", both "12
                ' Main St" and "123 Main St" pass, since InStr returns 1 for each.
                strWHERE &= " and (InStr(1,[ADDR]![ADDR1],'" & Replace(HouseNumTb.Text, "'", "''") & "')=1));"
            End If
        Else
            ' Only the street box is checked; an empty street shows this prompt and returns before
            ' any database work.
            strresults = "A street name and grade level are required to look up transportation eligibilty.  Please enter this information above and try again."
            ResultsLbl.Visible = True
            ResultsLbl.Text = strresults
            Exit Sub
        End If

        cnn = New CnnString
        strConn = cnn.GetWRDBCnnString 'get current server/db connection string
        d = New Data(strConn) 'new db connection object for all db access

        strSQL = "SELECT ADDR.* FROM ADDR " & strWHERE

        dr = d.GetDataReader(strSQL)
        strresults = "<TABLE CELLPADDING=2 CELLSPACING=2 border=0>"
        ' This first Read both chooses the heading and consumes the first row, so that row is
        ' written here and the loop starts at the second.
        If Not dr.Read() Then
            strresults &= "<TR><TD>The address you entered may be incorrect or out of our map area.  There are no possible address matches.  Please check the address and try again.</TD><TD></TD></TR>"
        Else
            strresults &= "<TR><TD>Possible Address Matches</TD><TD></TD></TR>"
            strresults &= "<TR>"
            ' Results2 reads APN from this query string and takes the grade from session.
            strresults &= "<TD BGCOLOR=""" & strBgCol & """><a href=Results2.aspx?APN=" & dr.GetStr("APN") & ">" & dr.GetStr("ADDR1") & "</a></TD>"
            strresults &= "</TR>"
        End If


        While dr.Read
            strresults &= "<TR>"
            strresults &= "<TD BGCOLOR=""" & strBgCol & """><a href=Results2.aspx?APN=" & dr.GetStr("APN") & ">" & dr.GetStr("ADDR1") & "</a></TD>"
            strresults &= "</TR>"
        End While
        strresults &= "</TABLE>"

        ResultsLbl.Visible = True
        ResultsLbl.Text = strresults
        dr.Close()
        dr = Nothing
        d = Nothing

PROC_EXIT:
        Exit Sub

' Errors write this message to the response and end the click without building the table.
PROC_ERR:
        ErrMsg = "Error in Procedure: DoFind" & _
        " of Module: Search.aspx.vb.  " & "Error #" & Err.Number & _
        " - " & Err.Description
        Page.Response.Write(ErrMsg)
        Resume PROC_EXIT
    End Sub


    Private Sub GradeDl_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles GradeDl.SelectedIndexChanged
        ' Saves the chosen grade for Results2, which reads Session("Search.Grade") to find the
        ' grade group.
        Session("Search.Grade") = GradeDl.SelectedValue
    End Sub

    Private Sub Page_Unload(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Unload

    End Sub
End Class

' A user control that, on every load, fills DistrictLbl with the district's name, address and
' phone from the first row of the District table in the routing database. Get_DistrictBanner gets
' the connection string from CnnString, reads through Data and DataReader, joins the non-null
' fields with <br>, and wraps the result in a small font tag.
Imports System.Web.UI

Namespace WebRoutes

    Public MustInherit Class BannerModule
        Inherits System.Web.UI.UserControl


#Region " Web Form Designer Generated Code "

        'This call is required by the Web Form Designer.
        <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

        End Sub

        Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
            'CODEGEN: This method call is required by the Web Form Designer
            'Do not modify it using the code editor.
            InitializeComponent()
        End Sub

#End Region

        Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
            DistrictLbl.Text = Get_DistrictBanner()
        End Sub

        Private Function Get_DistrictBanner() As String
            Dim strSQL As String
            Dim strBanner As String
            Dim rv As String
            Dim cs As CnnString = New CnnString
            Dim cnString As String = cs.GetDBCnnString()
            Dim clsDb As Data
            Dim dr As DataReader

            clsDb = New Data(cnString)

            ' Get the Banner info
            strSQL = "SELECT DistName, Addr1, Addr2, City, State, Zip, Phone FROM District"
            dr = clsDb.GetDataReader(strSQL)
            ' With no row, strBanner stays Nothing and rv becomes just "<font size=1></font>".
            If dr.Read() Then
                strBanner = dr.GetStr(0)
                If Not dr.IsDBNull(1) Then strBanner = strBanner & "<br>" & dr.GetStr(1)
                If Not dr.IsDBNull(2) Then strBanner = strBanner & "<br>" & dr.GetStr(2)
                ' The city, state and zip line is added only when all three are non-null.
                If Not dr.IsDBNull(3) And Not dr.IsDBNull(4) And Not dr.IsDBNull(5) Then
                    strBanner = strBanner & "<br>" & dr.GetStr(3) & ", " _
                    & dr.GetStr(4) & ". " & dr.GetStr(5)
                End If
                If Not dr.IsDBNull(6) Then strBanner = strBanner & "<br>" & dr.GetStr(6)
            End If


            rv = "<font size=1>" + strBanner + "</font>"

            ' Closing the reader also closes its connection, because GetDataReader opens the
            ' reader with CloseConnection.
            dr.Close()
            dr = Nothing
            clsDb = Nothing

            Get_DistrictBanner = rv
        End Function

    End Class

End Namespace

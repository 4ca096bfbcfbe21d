Partial Class Menu
    Inherits System.Web.UI.UserControl

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
    End Sub

    '******************************************************************************
    'Procedure:  SearchBtn_Click()
    'Purpose:    This function redirect page to Road/Street Search page 
    '******************************************************************************
    Private Sub SearchBtn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SearchBtn.Click
        ' Response.Redirect ends the current response. The relative URL resolves against the
        ' hosting page, so Search2.aspx must sit in the same folder as that page.
        Response.Redirect("Search2.aspx")
    End Sub

    Private Sub NewBtn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles NewBtn.Click
        ' Default.aspx is resolved relative to the hosting page, the same way as Search2.aspx.
        Response.Redirect("Default.aspx")
    End Sub

    Private Sub LogOutBtn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LogOutBtn.Click
        Session.Abandon()
        Response.Redirect("Default.aspx")
    End Sub
End Class

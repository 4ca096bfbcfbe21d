Namespace WebRoutes

Partial Public MustInherit Class BannerModule

    '''<summary>
    '''DistrictLbl control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents DistrictLbl As Global.System.Web.UI.WebControls.Label
End Class
End Namespace

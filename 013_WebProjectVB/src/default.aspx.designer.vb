Partial Public Class _default

    '''<summary>
    '''CMSRepeater1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents CMSRepeater1 As Global.Kentico.CMS.CMSControls.QueryRepeater

    '''<summary>
    '''CMSViewer1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents CMSViewer1 As Global.Kentico.CMS.CMSControls.CMSViewer

    '''<summary>
    '''QueryDataList1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents QueryDataList1 As Global.Kentico.CMS.CMSControls.QueryDataList

    '''<summary>
    '''CMSEditModeButtons1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents CMSEditModeButtons1 As Global.Kentico.CMS.CMSControls.CMSEditModeButtons

    '''<summary>
    '''CMSEditModeButtons2 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents CMSEditModeButtons2 As Global.Kentico.CMS.CMSControls.CMSEditModeButtons
End Class

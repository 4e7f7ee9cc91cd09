Public Class example2
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents Menu1 As Kentico.CMS.skmMenuControl.Menu

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' This runs on every request, including postbacks, because there is no IsPostBack check, so
    ''' the menu is reloaded each time.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here

        Menu1.DataSource = Server.MapPath("menu.xml")
        ' DataBind comes after the DataSource assignment because the items are read from that file
        ' path.
        Menu1.DataBind()
        Menu1.CssClass = "menuclass"
        Menu1.HighlightTopMenu = True

    End Sub


End Class

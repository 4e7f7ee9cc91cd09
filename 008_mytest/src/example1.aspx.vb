Public Class example1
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
    ''' Items are added on every load with no IsPostBack check, so the whole menu is rebuilt on each
    ''' request.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here

        Dim xxx1 As Kentico.CMS.skmMenuControl.MenuItem
        Dim xxx2 As Kentico.CMS.skmMenuControl.MenuItem
        ' The doubled quotes are VB escapes, and the caption holds raw HTML so the image shows
        ' before the text.
        xxx1 = New Kentico.CMS.skmMenuControl.MenuItem("<img src=""menublip.gif"" align=""absmiddle"">Dynamic Item 1", "")
        xxx1.SubItems.Add(New Kentico.CMS.skmMenuControl.MenuItem("Sub Item 1", "page1.html"))
        xxx1.SubItems.Add(New Kentico.CMS.skmMenuControl.MenuItem("Sub Item 2", "page2.html"))
        Menu1.Items.Add(xxx1)
        xxx2 = New Kentico.CMS.skmMenuControl.MenuItem("<img src=""menublip.gif"" align=""absmiddle"">Dynamic Item 2", "")
        ' The two extra arguments give this sub-item its own tooltip and CSS class.
        xxx2.SubItems.Add(New Kentico.CMS.skmMenuControl.MenuItem("Sub Item 1", "page3.html", "tooltip1", "class1"))
        xxx2.SubItems.Add(New Kentico.CMS.skmMenuControl.MenuItem("Sub Item 2", "page4.html", "tooltip2", "class2"))
        Menu1.Items.Add(xxx2)
        Menu1.CssClass = "menuclass"
        Menu1.HighlightTopMenu = True


    End Sub


End Class

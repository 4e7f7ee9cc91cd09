Imports System

Imports System.Web.UI

Public Class runSample
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()

    End Sub

    Protected WithEvents ltlResult As System.Web.UI.WebControls.Literal
    Protected WithEvents lblHeader As System.Web.UI.WebControls.Label

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

#Region " Example methods "

    Private Function GetResult(ByVal example As String) As String
        ' ToLower makes the match case-insensitive, so every Case label must be written in
        ' lower case.
        Select Case example.ToLower()
            Case "treeproviderselectsinglenode"
                Return TreeProviderSelectSingleNode.Run()

            Case "treeproviderselectnodes"
                Return TreeProviderSelectNodes.Run()

            Case "treenodeinsert"
                Return TreeNodeInsert.Run()

            Case "treenodeupdate"
                Return TreeNodeUpdate.Run()

            Case "treenodedelete"
                Return TreeNodeDelete.Run()

            Case "contentprovidergetsinglenodecontent"
                Return ContentProviderGetSingleNodeContent.Run()
            Case "treesecurityproviderisauthorizedperclass"
                Return TreeSecurityProviderIsAuthorizedPerClass.Run()

            ' An unknown name yields Nothing, which leaves the result block empty instead of
            ' raising an error.
            Case Else
                Return Nothing

        End Select
    End Function

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Concat with an empty string turns a missing example parameter from Nothing into an
        ' empty string, so one test covers both cases.
        Dim example As String = String.Concat(Me.Request.QueryString("example"), "")
        If (example = "") Then
            lblHeader.Text = "Please choose some example in the left menu."
        Else
            lblHeader.Text = "Example: " + Server.HtmlEncode(example)
            ' Results are HTML-encoded and wrapped in pre, so the vbNewLine breaks from the
            ' examples show as line breaks.
            ltlResult.Text = "<pre>" + Server.HtmlEncode(Me.GetResult(example)) + "</pre>"
        End If
    End Sub

End Class

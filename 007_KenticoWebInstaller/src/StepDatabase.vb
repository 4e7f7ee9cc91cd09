''' <summary>
''' Wizard step where the user either names a new database to create or picks an existing one, and
''' chooses whether to create database objects. The radio buttons decide which name textbox is
''' enabled and which one DatabaseName reads. IsValid checks the name against the server using
''' connection settings already held in Installer. Only on success does it copy the name and flags
''' into Installer.
''' </summary>
Public Class StepDatabase
    Inherits AbstractStep

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

#Region "Public Properties"

    Public ReadOnly Property CreateDatabase() As Boolean
        Get
            Return radCreateNew.Checked
        End Get
    End Property


    ''' <summary>
    ''' Reads only the textbox that matches the selected radio, so text left in the other box is
    ''' ignored.
    ''' </summary>
    Public ReadOnly Property DatabaseName() As String
        Get
            If radCreateNew.Checked = True Then
                Return txtNewDatabaseName.Text.Trim()
            Else
                Return txtExistingDatabaseName.Text.Trim()
            End If
        End Get
    End Property


    Public ReadOnly Property CreateDatabaseObjects() As Boolean
        Get
            Return chkCreateDatabaseObjects.Checked()
        End Get
    End Property


    Public Overrides ReadOnly Property StepLabel() As String
        Get
            Return ResMan.GetString("StepDatabase.Label")
        End Get
    End Property


    Public Overrides ReadOnly Property StepDescription() As String
        Get
            Return ResMan.GetString("StepDatabase.Description")
        End Get
    End Property

#End Region

#Region "Local Events"

    Private Sub radUseExisting_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles radUseExisting.CheckedChanged
        txtExistingDatabaseName.Enabled = True
        txtNewDatabaseName.Enabled = False
    End Sub


    Private Sub radCreateNew_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles radCreateNew.CheckedChanged
        txtExistingDatabaseName.Enabled = False
        txtNewDatabaseName.Enabled = True
    End Sub

#End Region

#Region "Inherited Methods"

    Private Sub StepDatabase_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        radCreateNew.Text = ResMan.GetString("StepDatabase.radCreateNew")
        radUseExisting.Text = ResMan.GetString("StepDatabase.radUseExisting")
        lblExistingDatabaseName.Text = ResMan.GetString("StepDatabase.lblExistingDatabaseName")
        lblNewDatabaseName.Text = ResMan.GetString("StepDatabase.lblNewDatabaseName")
        chkCreateDatabaseObjects.Text = ResMan.GetString("StepDatabase.chkCreateDatabaseObjects")

        ' Clears the existing-name box when the step loads, so it starts empty.
        txtExistingDatabaseName.Text = ""
    End Sub


    ''' <summary>
    ''' Stops at the first failed check, shows a message box and returns False. Installer is updated
    ''' only after every check for the chosen option passes.
    ''' </summary>
    Public Overrides Function IsValid() As Boolean
        Dim msg As String

        If Me.CreateDatabase Then

            If (txtNewDatabaseName.Text.Trim() = "") Then
                MsgBox(ResMan.GetString("StepDatabase.ErrorNoDatabaseName"))
                Return False
            End If

            ' A non-empty result is taken as the error text and shown as is. An empty result lets
            ' creation go ahead.
            msg = Functions.DatabaseExists(Installer.AuthenticationMode, Installer.ServerName, txtNewDatabaseName.Text.Trim(), Installer.UserName, Installer.Password)
            If (msg <> "") Then
                MsgBox(msg)
                Return False
            End If
        Else

            If (txtExistingDatabaseName.Text.Trim() = "") Then
                MsgBox("Please enter some database name.")
                Return False
            End If

            ' A non-empty result is shown under two localized heading lines and a blank line,
            ' followed by the original message.
            msg = Functions.TestConnection(Installer.AuthenticationMode, Installer.ServerName, DatabaseName, Installer.UserName, Installer.Password)
            If (msg <> "") Then
                MsgBox(ResMan.GetString("StepDatabase.ErrorConnection") & vbNewLine & ResMan.GetString("StepDatabase.ErrorConnectionOriginalError") & vbNewLine & vbNewLine & msg)
                Return False
            End If
        End If

        ' Written only after validation, so this step never stores a name that failed the checks
        ' above.
        Installer.DatabaseName = Me.DatabaseName
        Installer.CreateNewDatabase = Me.CreateDatabase
        Installer.CreateDatabaseObjects = Me.CreateDatabaseObjects

        Return True
    End Function
#End Region

    Private Sub chkCreateDatabaseObjects_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkCreateDatabaseObjects.CheckedChanged

    End Sub
End Class

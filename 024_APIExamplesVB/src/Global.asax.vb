Imports System
Imports System.ComponentModel
Imports System.Web
Imports System.Web.SessionState


''' <summary>
''' Every application and session handler here is empty, so the application adds no per-request
''' or per-session behaviour of its own.
''' </summary>
Public Class [Global]
    Inherits System.Web.HttpApplication

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

#Region " Component Designer generated code "

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.  Do not modify it
    'using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
    End Sub

#End Region

    Sub Application_Start(ByVal sender As Object, ByVal e As EventArgs)

        ' Fires when the application is started
    End Sub


    Sub Session_Start(ByVal sender As Object, ByVal e As EventArgs)

        ' Fires when the session is started
    End Sub


    Sub Application_BeginRequest(ByVal sender As Object, ByVal e As EventArgs)

        ' Fires at the beginning of each request
    End Sub


    Sub Application_AuthenticateRequest(ByVal sender As Object, ByVal e As EventArgs)

        ' Fires upon attempting to authenticate the use
    End Sub


    ''' <summary>
    ''' Nothing is handled here, so exceptions from the examples fall through to the default
    ''' ASP.NET error handling.
    ''' </summary>
    Sub Application_Error(ByVal sender As Object, ByVal e As EventArgs)

        ' Fires when an error occurs
    End Sub


    Sub Session_End(ByVal sender As Object, ByVal e As EventArgs)

        ' Fires when the session ends
    End Sub


    Sub Application_End(ByVal sender As Object, ByVal e As EventArgs)

        ' Fires when the application ends
    End Sub

End Class

''' <summary>
''' Summary of AbstractStep.
''' </summary>
Partial Public Class AbstractStep

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Subclasses can read this field directly, without going through the overridable property.
    ''' </summary>
    Protected _Installer As Kentico.WebInstaller.Installer

    ''' <summary>
    ''' Step label.
    ''' </summary>
    Public Overridable ReadOnly Property StepLabel() As String
        Get
            ' These defaults leave a step's label and description empty unless a subclass
            ' overrides them.
            Return ""
        End Get
    End Property

    ''' <summary>
    ''' Step description.
    ''' </summary>
    Public Overridable ReadOnly Property StepDescription() As String
        Get
            Return ""
        End Get
    End Property

    ''' <summary>
    ''' Return true if the current step data are correct, false otherwise.
    ''' </summary>
    Public Overridable Function IsValid() As Boolean
        ' A step that does not override this never blocks moving forward.
        Return True
    End Function

    ''' <summary>
    ''' Installer.
    ''' </summary>
    Public Overridable Property Installer() As Kentico.WebInstaller.Installer
        Get
            Return _Installer
        End Get
        Set(ByVal value As Kentico.WebInstaller.Installer)
            _Installer = value
        End Set
    End Property
End Class

''' <summary>
''' One page of the import wizard.
''' </summary>
Partial Public Class AbstractStep

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Step label.
    ''' </summary>
    Public Overridable ReadOnly Property StepLabel() As String
        Get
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
        Return True
    End Function

    ''' <summary>
    ''' The import that all steps of the wizard share.
    ''' </summary>
    Public Property Importer() As SQLImport.Importer
End Class

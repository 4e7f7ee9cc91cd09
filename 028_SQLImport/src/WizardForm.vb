''' <summary>
''' Runs the five steps in order. Next leaves a step only when its IsValid accepts it; the
''' summary is filled when it is shown, and showing the last step runs the import.
''' </summary>
Public Class WizardForm

    Private mImporter As New Importer
    Private mSteps() As AbstractStep = {New StepQuery, New StepTarget, New StepMapFields, New StepSummary, New StepProcess}
    Private mCurrent As Integer

    Public Sub New()
        MyBase.New()
        InitializeComponent()

        For Each s As AbstractStep In mSteps
            s.Importer = mImporter
        Next
    End Sub

    Private Sub WizardForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Text = ResMan.GetString("Wizard.Title")
        btnBack.Text = ResMan.GetString("Wizard.Back")
        btnCancel.Text = ResMan.GetString("Wizard.Cancel")
        ShowStep(0)
    End Sub

    ''' <summary>
    ''' Shows the step of the given index. The import cannot be gone back from.
    ''' </summary>
    Private Sub ShowStep(ByVal index As Integer)
        Dim s As AbstractStep = mSteps(index)
        mCurrent = index
        pnlStep.Controls.Clear()
        pnlStep.Controls.Add(s)
        lblStepLabel.Text = s.StepLabel
        lblStepDescription.Text = s.StepDescription
        btnBack.Enabled = index > 0 AndAlso index < mSteps.Length - 1
        If index = mSteps.Length - 1 Then
            btnNext.Text = ResMan.GetString("Wizard.Finish")
        Else
            btnNext.Text = ResMan.GetString("Wizard.Next")
        End If
        If TypeOf s Is StepSummary Then
            CType(s, StepSummary).ShowSummary()
        ElseIf TypeOf s Is StepProcess Then
            btnNext.Enabled = False
            btnCancel.Enabled = False
            Try
                mImporter.Import(CType(s, StepProcess))
            Catch ex As Exception
                MsgBox(ex.Message)
            End Try
            btnNext.Enabled = True
            btnCancel.Enabled = True
        End If
    End Sub

    Private Sub btnNext_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnNext.Click
        If Not mSteps(mCurrent).IsValid() Then
            Return
        End If
        If mCurrent = mSteps.Length - 1 Then
            Close()
        Else
            ShowStep(mCurrent + 1)
        End If
    End Sub

    Private Sub btnBack_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnBack.Click
        ShowStep(mCurrent - 1)
    End Sub

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Close()
    End Sub

End Class

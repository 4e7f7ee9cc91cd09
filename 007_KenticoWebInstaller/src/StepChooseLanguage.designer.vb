Partial Class StepChooseLanguage
    Inherits Kentico.WebInstaller.AbstractStep

    'Form overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'Required by the Windows Form Designer
    'Do not modify it
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.lblChooseLanguage = New System.Windows.Forms.Label()
        Me.radVB = New System.Windows.Forms.RadioButton()
        Me.RadioButton2 = New System.Windows.Forms.RadioButton()
        Me.SuspendLayout()
        '
        'lblChooseLanguage
        '
        Me.lblChooseLanguage.Location = New System.Drawing.Point(16, 16)
        Me.lblChooseLanguage.Name = "lblChooseLanguage"
        Me.lblChooseLanguage.Size = New System.Drawing.Size(320, 23)
        Me.lblChooseLanguage.TabIndex = 0
        Me.lblChooseLanguage.Text = "Please choose your preferred programming language:"
        '
        'radVB
        '
        Me.radVB.Checked = True
        Me.radVB.Location = New System.Drawing.Point(24, 48)
        Me.radVB.Name = "radVB"
        Me.radVB.Size = New System.Drawing.Size(232, 24)
        Me.radVB.TabIndex = 1
        Me.radVB.TabStop = True
        Me.radVB.Text = "Visual Basic .NET"
        '
        'RadioButton2
        '
        Me.RadioButton2.Location = New System.Drawing.Point(24, 80)
        Me.RadioButton2.Name = "RadioButton2"
        Me.RadioButton2.TabIndex = 2
        Me.RadioButton2.Text = "C#"
        '
        'StepChooseLanguage
        '
        Me.Controls.Add(Me.RadioButton2)
        Me.Controls.Add(Me.radVB)
        Me.Controls.Add(Me.lblChooseLanguage)
        Me.Name = "StepChooseLanguage"
        Me.Size = New System.Drawing.Size(600, 300)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents radVB As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButton2 As System.Windows.Forms.RadioButton
    Friend WithEvents lblChooseLanguage As System.Windows.Forms.Label

End Class

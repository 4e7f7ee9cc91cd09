Imports System.Windows.Forms

' The forms run on the thread of their test, and the tests change the working directory: one
' test at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Drives the real forms as a user does: controls found by name, buttons clicked, and the message
''' boxes that a click opens answered with their default button.
''' </summary>
Friend Module FormDriver

    Public Function Find(Of T As Control)(ByVal parent As Control, ByVal name As String) As T
        Return CType(parent.Controls.Find(name, True)(0), T)
    End Function

    ''' <summary>
    ''' Runs the action; each message box it opens is closed, and their texts are returned.
    ''' </summary>
    Public Function AnsweringMessageBoxes(ByVal action As Action) As List(Of String)
        Dim texts As New List(Of String)
        Dim timer As New Timer With {.Interval = 100}
        AddHandler timer.Tick, Sub()
                                   For Each f As Form In New System.Collections.ArrayList(Application.OpenForms)
                                       If f.GetType().Name = "MessageBoxForm" Then
                                           texts.Add(CStr(f.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(f)))
                                           f.Close()
                                       End If
                                   Next
                               End Sub
        timer.Start()
        Try
            action()
        Finally
            timer.Dispose()
        End Try
        Return texts
    End Function

End Module

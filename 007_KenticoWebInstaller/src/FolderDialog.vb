Option Strict On

Imports System
Imports System.Windows.Forms.Design.FolderNameEditor
Imports System.ComponentModel

''' <summary>
''' Summary of FolderDialog.
''' </summary>
Public Class FolderDialog
    Inherits System.Windows.Forms.Design.FolderNameEditor

    ''' <summary>
    ''' FolderBrowser is a nested type of FolderNameEditor, reachable here through inheritance.
    ''' </summary>
    Private fDialog As New FolderBrowser

    ''' <summary>
    ''' This parameterless overload returns a DialogResult boxed as Object.
    ''' </summary>
    Public Overloads Function EditValue() As Object
        ' Just call our other function
        Return DisplayDialog(ResMan.GetString("FolderDialog.Description"))
    End Function

    Public Function DisplayDialog(ByVal strDescription As String) As DialogResult
        ' Set the Description to the passed string
        fDialog.Description = strDescription

        ' Show the dialog to the user and get a response
        Return fDialog.ShowDialog
    End Function

    ''' <summary>
    ''' Path should be read after DisplayDialog returns OK.
    ''' </summary>
    Public ReadOnly Property Path() As Object
        Get
            Return fDialog.DirectoryPath
        End Get
    End Property
End Class

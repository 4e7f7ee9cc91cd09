Imports System.Resources

''' <summary>
''' The strings of the wizard (strings.resx).
''' </summary>
Public Class ResMan
    Private Shared _rm As New ResourceManager("SQLImport.strings", GetType(ResMan).Assembly)

    Public Shared Function GetString(ByVal stringName As String) As String
        Return _rm.GetString(stringName)
    End Function
End Class

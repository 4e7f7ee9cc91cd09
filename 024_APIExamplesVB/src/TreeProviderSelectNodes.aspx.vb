Imports System
Imports System.Data
Imports Kentico.CMS.TreeEngine

Public Class TreeProviderSelectNodes
    Public Shared Function Run() As String
        ' Get the initialized instance of the TreeProvider
        Dim tree As New TreeProvider()

        ' Get the dataset with the phone documents
        Dim myDataSet As DataSet = tree.SelectNodes("/products/nokia/%", TreePathTypeEnum.AllCultures, "mobilestore.phone")

        ' result starts as Nothing. String + treats it as empty, so the loop can append
        ' directly. With no matching rows, Run returns Nothing.
        Dim result As String

        ' Loop through all trees records
        For Each myDataRow As DataRow In myDataSet.Tables(0).Rows
            result = result + "Phone: " + CStr(myDataRow("NodeName"))
            ' Each phone ends with vbNewLine, so every record sits on its own line.
            result = result + " Price: " + CStr(myDataRow("PhonePrice")) + vbNewLine
        Next

        Return result
    End Function
End Class

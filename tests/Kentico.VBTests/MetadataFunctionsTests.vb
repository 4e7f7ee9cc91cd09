Imports Kentico.CMS.MetadataEngine

Public Class MetadataFunctionsTests

    <Fact>
    Public Sub EmptyFolderSettingFallsBackToMetadata()
        ' Outside a web request the folder is not mapped to a physical path.
        Assert.Equal("metadata", MetadataFunctions.GetMetadataPath())
    End Sub

End Class

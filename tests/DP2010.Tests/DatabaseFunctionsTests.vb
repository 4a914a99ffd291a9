Imports Xunit

Public Class DatabaseFunctionsTests

    <Fact>
    Public Sub RelativeDataSourceIsResolvedAgainstThePresentationFolder()
        ' Resolved from the presentation's folder C:\a\b: ..\data\x.mdb becomes C:\a\data\x.mdb.
        Assert.Equal("C:\a\data\x.mdb", ReplaceSystemFolders("..\data\x.mdb", "C:\a\b\p.pptx"))
        ' Inside a connection string the key comes back as DATA SOURCE with the resolved path and
        ' a trailing semicolon.
        Assert.Equal("Provider=Microsoft.Jet.OLEDB.4.0;DATA SOURCE=C:\a\b\x.mdb;",
                     ReplaceSystemFolders("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=x.mdb", "C:\a\b\p.pptx"))
    End Sub

    <Fact>
    Public Sub UrlsAndAbsolutePathsStayAsTheyAre()
        ' URLs and UNC paths come back unchanged.
        Assert.Equal("https://example.org/x.xml", ReplaceSystemFolders("https://example.org/x.xml", "C:\a\p.pptx"))
        Assert.Equal("\\server\share\x.mdb", ReplaceSystemFolders("\\server\share\x.mdb", "C:\a\p.pptx"))
    End Sub

End Class

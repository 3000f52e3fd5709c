' Issue: the site starts, InitModule runs at start-up through modData and the SQL Server stand-in, a first page is served.
Public Class StartupTests

    <Fact>
    Public Sub InitModuleRanAtStartAndFirstPageIsServed()
        Dim b As New Browser(0)
        Assert.Contains("<form", b.GetPage("/iProject/Pickers/PleaseWait.aspx"))
        Assert.Equal("\Projects", NZStr(ExecSQLScalar("SELECT Description FROM tblPJTLookup WHERE LookupCat='PJTConfig' AND LookupKey='PJTDir'")))
        Assert.Equal("1", NZStr(ExecSQLScalar("SELECT Description FROM tblPJTLookup WHERE LookupCat='PJTConfig' AND LookupKey='PJTDirRootID'")))
    End Sub

End Class

' The site starts, InitModule runs at start-up through modData and the SQL Server stand-in, a first page is served.
' The sign-in module refuses pages to nobody signed in and to logins the page's access rows leave out.
Imports System.Net
Public Class StartupTests

    <Fact>
    Public Sub InitModuleRanAtStartAndFirstPageIsServed()
        Dim b As New Browser(1)
        Assert.Contains("<form", b.GetPage("/iProject/Pickers/PleaseWait.aspx"))
        Assert.Equal("\Projects", NZStr(ExecSQLScalar("SELECT Description FROM tblPJTLookup WHERE LookupCat='PJTConfig' AND LookupKey='PJTDir'")))
        Assert.Equal("1", NZStr(ExecSQLScalar("SELECT Description FROM tblPJTLookup WHERE LookupCat='PJTConfig' AND LookupKey='PJTDirRootID'")))
    End Sub

    <Fact>
    Public Sub PagesAnswerOnlySignedInLoginsTheyLetIn()
        Assert.Equal("403 Not signed in.", Refusal(New Browser(0), "/iProject/Projects/SalesOutlook.aspx"))
        Assert.Equal("403 Not signed in.", Refusal(New Browser(99), "/iProject/Projects/ProjectPicker.asmx"))
        Assert.StartsWith("403 ", Refusal(New Browser(4), "/iProject/Projects/SalesListing(Admin).aspx?Type=Sales"))
        Assert.Contains("You are not signed in.", New Browser(0).GetPage("/iProject/Projects/JSON.ashx"))
    End Sub

    Private Function Refusal(ByVal b As Browser, ByVal Path As String) As String
        Dim ex As WebException = Assert.Throws(Of WebException)(Sub() b.GetPage(Path))
        Using r As New IO.StreamReader(ex.Response.GetResponseStream())
            Return CInt(CType(ex.Response, HttpWebResponse).StatusCode) & " " & r.ReadToEnd()
        End Using
    End Function

End Class

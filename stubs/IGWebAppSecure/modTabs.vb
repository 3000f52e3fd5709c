' Stand-in for the tab configuration part of the IGWebAppSecure security module: tab rows of a
' module from tblMainTabs.
Imports System.Data

Namespace IGWebAppSecure

    Public Module modTabs

        ''' <summary>Fills dt with the enabled tab rows of tblMainTabs whose Module is ModuleName & "." & ModuleID
        ''' (e.g. "PJ.iProject", "BPConv.Q"), in DispOrder. DataID and ForMSTR do not change the rows.</summary>
        Public Sub GetTabs(ByRef dt As DataTable, ByVal ModuleName As String, ByVal ModuleID As String, ByVal DataID As String, _
                Optional ByVal ForMSTR As Boolean = False)
            dt = StubTable("SELECT Module, TabKey, TabName, Url, Disabled, Css, Js, DispOrder, CustomData1, CustomData2" & _
                " FROM tblMainTabs WHERE Module = @p0 ORDER BY DispOrder, TabKey", ModuleName & "." & ModuleID)
            ' Disabled is tested here, so it works whether the column holds a bit, a boolean or a number.
            For i As Integer = dt.Rows.Count - 1 To 0 Step -1
                If Not IsDBNull(dt.Rows(i)("Disabled")) AndAlso CBool(dt.Rows(i)("Disabled")) Then dt.Rows.RemoveAt(i)
            Next
        End Sub

    End Module

End Namespace

' Stand-in for the ZenmeRiaMain library of the product family: modMainTblCols, the grid-column
' configuration of a module for a SlickGrid, read from tblMainTblCols (db/50-BizCubeMain.sql, the same
' table that BizCubeMain.modMainTblCol reads).
Imports System.Data

Namespace ZenmeRiaMain

    Public Module modMainTblCols

        ''' <summary>ModuleKey is "Module.SubModule" (e.g. "PJT.Listing"). Returns the SELECT column list
        ''' (DBColName of the configured columns in DispOrder, comma-separated); "" when none is configured
        ''' (no access). VisibleCols gets the DBColNames of the columns shown (Visible <> 0), comma-separated.</summary>
        Public Function GetModuleSlickGridColNames(ByVal ModuleKey As String, ByRef VisibleCols As String) As String
            Dim sCols As String = ""
            VisibleCols = ""
            Try
                Dim sKey() As String = Split(ModuleKey & "", ".", 2)
                Dim dt As DataTable = StubTable("SELECT DBColName, Visible FROM tblMainTblCols WHERE Module=@p0" &
                    " AND SubModule=@p1 ORDER BY DispOrder, ColID", sKey(0), IIf(sKey.Length > 1, sKey(sKey.Length - 1), ""))
                For Each dr As DataRow In dt.Rows
                    sCols &= IIf(Len(sCols) > 0, ", ", "") & CStr(dr("DBColName"))
                    If Val(dr("Visible") & "") <> 0 Then VisibleCols &= IIf(Len(VisibleCols) > 0, ",", "") & CStr(dr("DBColName"))
                Next
            Catch ex As Exception
                sCols = ""
                VisibleCols = ""
            End Try
            Return sCols
        End Function

    End Module

End Namespace

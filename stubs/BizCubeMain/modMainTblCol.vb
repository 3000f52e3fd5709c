' Stand-in for the BizCubeMain library of the product family: modMainTblCol, the grid-column
' configuration of a module (table tblMainTblCols, db/50-BizCubeMain.sql): one row per column with
' DBColName (the column or expression selected), ColTitle (header), OtherData1 (name of the stored
' procedure that saves an edited cell of that column; empty = read-only), Visible and DispOrder.
Imports System.Data

Namespace BizCubeMain

    Public Module modMainTblCol

        ''' <summary>Fills dtCols with the configured columns of Module/SubModule in display order (columns
        ''' ColID, DBColName, ColTitle, OtherData1, Visible, DispOrder) and strCols with their SELECT list
        ''' (DBColNames, comma-separated; "" when none is configured). Errors go to Msg.</summary>
        ''' <param name="Flag">Not used by the stand-in.</param>
        Public Sub GetModuleTableColsAndNames(ByRef dtCols As DataTable, ByVal ModuleName As String, ByVal SubModule As String,
                                              ByRef strCols As String, ByVal Flag As Boolean, ByRef Msg As String)
            strCols = ""
            Try
                dtCols = StubTable("SELECT ColID, DBColName, ColTitle, OtherData1, Visible, DispOrder FROM tblMainTblCols " &
                    "WHERE Module=@p0 AND SubModule=@p1 ORDER BY DispOrder, ColID", ModuleName, SubModule)
                For Each dr As DataRow In dtCols.Rows
                    strCols &= IIf(Len(strCols) > 0, ", ", "") & CStr(dr("DBColName"))
                Next
            Catch ex As Exception
                strCols = ""
                Msg &= "Grid columns of " & ModuleName & "." & SubModule & " could not be read: " & ex.Message
            End Try
        End Sub

    End Module

End Namespace

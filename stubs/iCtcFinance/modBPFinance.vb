' Stand-in for the iCtcFinance library of the product family: modBPFinance, the business-process
' (quote/invoice) record calls of PJTStatus. Records are tblBPRecMain/tblBPRecItems (db/10-schema.sql),
' their security tblBPRecTypeSecurity (RecType, TagName, Permission) against the login's role tags.
' A record opened for editing in the business-record editor is first checked out into a temp record
' (tblBPRecMainTemp/tblBPRecItemsTemp, db/50-iCtcFinance.sql), whose TempID the editor is given.
Imports System.Data

Namespace iCtcFinance

    Public Module modBPFinance

        ''' <summary>True when one of the current login's role tags has the permission on the record type:
        ''' AddEdit or DraftOnly exactly; ViewOnly is given by any of the three. (The security rows have no
        ''' finance center, so FinCenter does not narrow it.)</summary>
        Public Function CanAccess(ByVal RecType As String, ByVal FinCenter As String, ByVal Perm As SecPermission) As Boolean
            Try
                Dim sPerm As String
                If Perm = SecPermission.ViewOnly Then
                    sPerm = "BPS.Permission IN (1, 2, 3)"
                Else
                    sPerm = "BPS.Permission = @p2"
                End If
                Return CInt(StubScalar("SELECT COUNT(*) FROM tblBPRecTypeSecurity BPS " &
                    "INNER JOIN tblCtcRoleTags RT ON RT.TagName = BPS.TagName " &
                    "INNER JOIN tblCtcRoles R ON R.RoleID = RT.RoleID " &
                    "INNER JOIN tblCtcPersons P ON P.PersonID = R.PersonID " &
                    "WHERE BPS.RecType = @p0 AND " & sPerm & " AND P.LoginID = @p1", RecType, StubLoginID(), CInt(Perm))) > 0
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>Sets the record's status (one of the tblBPLookup '&lt;RecType&gt;Status' keys) as of
        ''' EffDate (Nothing = now); a quote/invoice row of the record (tblBPQuotes) follows.</summary>
        ''' <param name="Reserved">Not used by the stand-in (nor is Flag).</param>
        Public Function UpdateStatus(ByVal RecID As String, ByVal NewStatus As String, ByVal EffDate As Object, ByVal Reserved As Object,
                                     ByVal Flag As Boolean, Optional ByRef strError As String = "") As Boolean
            Try
                Dim RecType As Object = StubScalar("SELECT RecType FROM tblBPRecMain WHERE RecID = @p0", RecID)
                If RecType Is Nothing OrElse IsDBNull(RecType) Then
                    strError &= "Record " & RecID & " not found."
                    Return False
                End If
                If CInt(StubScalar("SELECT COUNT(*) FROM tblBPLookup WHERE LookupCat = @p0" &
                        " AND LookupKey = @p1", CStr(RecType) & "Status", NewStatus)) = 0 Then
                    strError &= "'" & NewStatus & "' is not a status of " & CStr(RecType) & " records."
                    Return False
                End If
                Dim sDate As String = "GETDATE()"
                Dim dEff As Object = Nothing
                If EffDate IsNot Nothing AndAlso Not IsDBNull(EffDate) AndAlso IsDate(EffDate) Then sDate = "@p2" : dEff = CDate(EffDate)
                StubExec("UPDATE tblBPRecMain SET Status = @p0, StatusDate = " & sDate &
                    ", LastModifiedDate = GETDATE() WHERE RecID = @p1", NewStatus, RecID, dEff)
                StubExec("UPDATE tblBPQuotes SET Status = @p0 WHERE RecID = @p1", NewStatus, RecID)
                Return True
            Catch ex As Exception
                strError &= "UpdateStatus Err (" & RecID & "): " & ex.Message
                Return False
            End Try
        End Function

        ''' <summary>Checks record RecID (often a template) out into a new temp record with its items and
        ''' returns the TempID (0 on failure). AsNew: the temp record is a new record (no RecID, no status)
        ''' rather than an edit of RecID.</summary>
        ''' <param name="Reserved">Not used by the stand-in.</param>
        Public Function CheckOutRecord(ByVal RecID As String, ByVal AsNew As Boolean, ByVal Reserved As Boolean, Optional ByRef strError As String = "") As Integer
            Return CheckOut(RecID, Nothing, AsNew, False, strError)
        End Function

        ''' <summary>Checks record RecID out into a temp record for conversion into a new record of the target
        ''' type under the finance center FinCenter (ConvertFrom = RecID); returns the TempID (0 on failure).</summary>
        Public Function CheckOutAndConvertRecord(ByVal RecID As String, ByVal FinCenter As String, Optional ByRef strError As String = "") As Integer
            Return CheckOut(RecID, FinCenter, True, True, strError)
        End Function

        ''' <summary>Ties temp record TempID to project ProjectID and target role TargetID. Returns the project's
        ''' type in ProjectType and the target's display name in TargetObject (also the temp's Recipient).</summary>
        ''' <param name="Reserved1">Not used by the stand-in (nor is Reserved2).</param>
        Public Function TempRecordUpdate1(ByVal TempID As Integer, ByVal Reserved1 As Object, ByVal ProjectID As String, ByVal Reserved2 As Object,
                                          ByRef ProjectType As String, ByRef TargetObject As String, ByVal TargetID As Integer,
                                          Optional ByRef strError As String = "") As Boolean
            Try
                ProjectType = StubStr(StubScalar("SELECT Type FROM tblPJTProjectJobs WHERE ProjectID = @p0 AND Job = N''", ProjectID))
                TargetObject = ""
                If TargetID > 0 Then TargetObject = StubStr(StubScalar("SELECT DisplayName FROM vwCtcPRoles WHERE RoleID = @p0", TargetID))
                If StubExec("UPDATE tblBPRecMainTemp SET ProjectID = @p0, ProjectType = @p1, TargetID = @p2, TargetObject = @p3" &
                        IIf(TargetID > 0, ", Recipient = @p3", "") & " WHERE TempID = @p4", ProjectID, ProjectType, TargetID, TargetObject, TempID) = 0 Then
                    strError &= "Temp record " & TempID & " not found."
                    Return False
                End If
                StubExec("UPDATE tblBPRecItemsTemp SET ProjectID = @p0 WHERE TempID = @p1 AND ISNULL(ProjectID, N'') = N''", ProjectID, TempID)
                Return True
            Catch ex As Exception
                strError &= "TempRecordUpdate1 Err (" & TempID & "): " & ex.Message
                Return False
            End Try
        End Function

        ' Copies the header and items of RecID into a new temp record. FinCenter Nothing = the record's own.
        Private Function CheckOut(ByVal RecID As String, ByVal FinCenter As String, ByVal AsNew As Boolean, ByVal Convert As Boolean, ByRef strError As String) As Integer
            Try
                Dim dt As DataTable = StubTable("SELECT RecID, RecType, FinCenter, RecTitle, Recipient, ProjectID, Status FROM tblBPRecMain WHERE RecID = @p0", RecID)
                If dt.Rows.Count = 0 Then
                    strError &= "Record " & RecID & " not found."
                    Return 0
                End If
                Dim dr As DataRow = dt.Rows(0)
                Dim sKey As String = "TMP:" & Guid.NewGuid().ToString("N")
                ' A conversion takes its target type: as the caller is not told which conversion was chosen, the
                ' first conversion of the record's type (tblMainTabs 'BPConv.<RecType>', target in CustomData1) to
                ' a type the login may add under FinCenter.
                Dim RecType As Object = dr("RecType")
                If Convert Then RecType = StubScalar("SELECT TOP 1 CustomData1 FROM tblMainTabs WHERE Module = @p0" &
                    " AND LEN(dbo.fnBP_CanAccessRecType(CustomData1, @p1, 2, @p2)) > 0 ORDER BY DispOrder, TabKey", "BPConv." & StubStr(dr("RecType")), FinCenter, StubLoginID())
                ' The stand-in of SQL Server returns no identity values, so the new row is found by a
                ' unique key held in CheckOutKey.
                StubExec("INSERT INTO tblBPRecMainTemp (CheckOutKey, SrcRecID, RecID, ConvertFrom, RecType, FinCenter, RecTitle, Recipient, ProjectID, Status, CheckedOutBy, CheckedOutDate) VALUES (" &
                    "@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, GETDATE())",
                    sKey, RecID, IIf(AsNew, "", RecID), IIf(Convert, RecID, Nothing), RecType, IIf(FinCenter Is Nothing, dr("FinCenter"), FinCenter),
                    dr("RecTitle"), dr("Recipient"), dr("ProjectID"), IIf(AsNew, Nothing, dr("Status")), StubLoginID())
                Dim TempID As Integer = CInt(StubScalar("SELECT TempID FROM tblBPRecMainTemp WHERE CheckOutKey = @p0", sKey))
                StubExec("INSERT INTO tblBPRecItemsTemp (TempID, ProjectID, Description, Amount) " &
                    "SELECT @p0, ProjectID, Description, Amount FROM tblBPRecItems WHERE RecID = @p1 ORDER BY ItemID", TempID, RecID)
                Return TempID
            Catch ex As Exception
                strError &= "Check-out of " & RecID & " failed: " & ex.Message
                Return 0
            End Try
        End Function

    End Module

End Namespace

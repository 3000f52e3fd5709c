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
                    sPerm = "BPS.Permission = " & CInt(Perm)
                End If
                Return CInt(StubScalar("SELECT COUNT(*) FROM tblBPRecTypeSecurity BPS " &
                    "INNER JOIN tblCtcRoleTags RT ON RT.TagName = BPS.TagName " &
                    "INNER JOIN tblCtcRoles R ON R.RoleID = RT.RoleID " &
                    "INNER JOIN tblCtcPersons P ON P.PersonID = R.PersonID " &
                    "WHERE BPS.RecType = " & StubQuote(RecType) & " AND " & sPerm & " AND P.LoginID = " & StubLoginID())) > 0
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
                Dim RecType As Object = StubScalar("SELECT RecType FROM tblBPRecMain WHERE RecID = " & StubQuote(RecID))
                If RecType Is Nothing OrElse IsDBNull(RecType) Then
                    strError &= "Record " & RecID & " not found."
                    Return False
                End If
                If CInt(StubScalar("SELECT COUNT(*) FROM tblBPLookup WHERE LookupCat = " & StubQuote(CStr(RecType) & "Status") &
                        " AND LookupKey = " & StubQuote(NewStatus))) = 0 Then
                    strError &= "'" & NewStatus & "' is not a status of " & CStr(RecType) & " records."
                    Return False
                End If
                Dim sDate As String = "GETDATE()"
                If EffDate IsNot Nothing AndAlso Not IsDBNull(EffDate) AndAlso IsDate(EffDate) Then sDate = "'" & Format(CDate(EffDate), "yyyy-MM-dd HH:mm:ss") & "'"
                StubExec("UPDATE tblBPRecMain SET Status = " & StubQuote(NewStatus) & ", StatusDate = " & sDate &
                    ", LastModifiedDate = GETDATE() WHERE RecID = " & StubQuote(RecID))
                StubExec("UPDATE tblBPQuotes SET Status = " & StubQuote(NewStatus) & " WHERE RecID = " & StubQuote(RecID))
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
                ProjectType = StubStr(StubScalar("SELECT Type FROM tblPJTProjectJobs WHERE ProjectID = " & StubQuote(ProjectID) & " AND Job = N''"))
                TargetObject = ""
                If TargetID > 0 Then TargetObject = StubStr(StubScalar("SELECT DisplayName FROM vwCtcPRoles WHERE RoleID = " & TargetID))
                If StubExec("UPDATE tblBPRecMainTemp SET ProjectID = " & StubQuote(ProjectID) & ", ProjectType = " & StubQuote(ProjectType) &
                        ", TargetID = " & TargetID & ", TargetObject = " & StubQuote(TargetObject) &
                        IIf(TargetID > 0, ", Recipient = " & StubQuote(TargetObject), "") & " WHERE TempID = " & CInt(TempID)) = 0 Then
                    strError &= "Temp record " & TempID & " not found."
                    Return False
                End If
                StubExec("UPDATE tblBPRecItemsTemp SET ProjectID = " & StubQuote(ProjectID) & " WHERE TempID = " & CInt(TempID) & " AND ISNULL(ProjectID, N'') = N''")
                Return True
            Catch ex As Exception
                strError &= "TempRecordUpdate1 Err (" & TempID & "): " & ex.Message
                Return False
            End Try
        End Function

        ' Copies the header and items of RecID into a new temp record. FinCenter Nothing = the record's own.
        Private Function CheckOut(ByVal RecID As String, ByVal FinCenter As String, ByVal AsNew As Boolean, ByVal Convert As Boolean, ByRef strError As String) As Integer
            Try
                Dim dt As DataTable = StubTable("SELECT RecID, RecType, FinCenter, RecTitle, Recipient, ProjectID, Status FROM tblBPRecMain WHERE RecID = " & StubQuote(RecID))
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
                If Convert Then RecType = StubScalar("SELECT TOP 1 CustomData1 FROM tblMainTabs WHERE Module = " & StubQuote("BPConv." & StubStr(dr("RecType"))) &
                    " AND LEN(dbo.fnBP_CanAccessRecType(CustomData1, " & StubQuote(FinCenter) & ", 2, " & StubLoginID() & ")) > 0 ORDER BY DispOrder, TabKey")
                ' The stand-in of SQL Server returns no identity values, so the new row is found by a
                ' unique key held in CheckOutKey.
                StubExec("INSERT INTO tblBPRecMainTemp (CheckOutKey, SrcRecID, RecID, ConvertFrom, RecType, FinCenter, RecTitle, Recipient, ProjectID, Status, CheckedOutBy, CheckedOutDate) VALUES (" &
                    StubQuote(sKey) & ", " & StubQuote(RecID) & ", " &
                    IIf(AsNew, "N''", StubQuote(RecID)) & ", " &
                    IIf(Convert, StubQuote(RecID), "NULL") & ", " &
                    StubQuote(RecType) & ", " &
                    StubQuote(IIf(FinCenter Is Nothing, dr("FinCenter"), FinCenter)) & ", " &
                    StubQuote(dr("RecTitle")) & ", " & StubQuote(dr("Recipient")) & ", " & StubQuote(dr("ProjectID")) & ", " &
                    IIf(AsNew, "NULL", StubQuote(dr("Status"))) & ", " & StubLoginID() & ", GETDATE())")
                Dim TempID As Integer = CInt(StubScalar("SELECT TempID FROM tblBPRecMainTemp WHERE CheckOutKey = " & StubQuote(sKey)))
                StubExec("INSERT INTO tblBPRecItemsTemp (TempID, ProjectID, Description, Amount) " &
                    "SELECT " & TempID & ", ProjectID, Description, Amount FROM tblBPRecItems WHERE RecID = " & StubQuote(RecID) & " ORDER BY ItemID")
                Return TempID
            Catch ex As Exception
                strError &= "Check-out of " & RecID & " failed: " & ex.Message
                Return 0
            End Try
        End Function

    End Module

End Namespace

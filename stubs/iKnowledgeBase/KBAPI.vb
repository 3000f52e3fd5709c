' Stand-in for the iKnowledgeBase library of the product family: KBAPI, the knowledge-base nugget and
' file API that iProject calls (PJTFiles, PJTFiles2, iProject.KBFileDeletion). A nugget is a row of
' tblKBNuggets (InfoID); its files are rows of tblKBFiles (db/50-iKnowledgeBase.sql), stored under the
' folder of web.config appSettings "KBFileDir" (app-relative, default ~/App_Data/KBFiles).
Imports System.Configuration
Imports System.Data
Imports System.IO
Imports System.Web
Imports System.Web.Hosting

Namespace iKnowledgeBase

    Public Module KBAPI

        ''' <summary>The version of the nugget that new files go to (tblKBNuggets.Version); "" if none.</summary>
        Public Function GetLatestVersion(ByVal InfoID As Integer) As String
            Try
                Dim v As Object = StubScalar("SELECT Version FROM tblKBNuggets WHERE InfoID=@p0", InfoID)
                If v Is Nothing OrElse IsDBNull(v) Then Return ""
                Return CStr(v)
            Catch ex As Exception
                Return ""
            End Try
        End Function

        ''' <summary>Fills dt with the files of the nugget's version Ver ("" = its latest version).
        ''' Columns: FileID, InfoID, Version, FileName, Details, FileSize, CreatedDate, CreatedBy,
        ''' TotalDLs, DName (last downloader's name), LastDate (last download).</summary>
        Public Function GetNuggetFilesDT2(ByVal InfoID As Integer, ByRef dt As DataTable, Optional ByVal Ver As String = "") As Integer
            Dim sql As String = "SELECT F.FileID, F.InfoID, F.Version, F.FileName, F.Details, F.FileSize, F.CreatedDate, F.CreatedBy, " &
                "ISNULL(F.TotalDLs, 0) AS TotalDLs, ISNULL(L.DispName, L.UserName) AS DName, F.LastDate " &
                "FROM tblKBFiles F LEFT OUTER JOIN tblSecLogins L ON L.LoginID = F.LastDLBy " &
                "WHERE F.InfoID = @p0 AND F.Version = "
            If Len(Ver) > 0 Then
                sql &= "@p1"
            Else
                sql &= "(SELECT N.Version FROM tblKBNuggets N WHERE N.InfoID = @p0)"
            End If
            dt = StubTable(sql & " ORDER BY F.FileName, F.FileID", InfoID, Ver)
            Return dt.Rows.Count
        End Function

        ''' <summary>Updates the nugget's header (Summary is cut to 1500 characters).</summary>
        Public Function UpdateNugget(ByVal InfoID As Integer, ByVal Title As String, ByVal Keywords As String, ByVal Summary As String, Optional ByRef strError As String = "") As Boolean
            Try
                Return StubExec("UPDATE tblKBNuggets SET Title=@p0, Keywords=@p1, Summary=@p2" &
                    ", ModifiedBy=@p3, ModifiedDate=GETDATE() WHERE InfoID=@p4",
                    StubStr(Title), StubStr(Keywords), Left(StubStr(Summary), 1500), StubLoginID(), InfoID) > 0
            Catch ex As Exception
                strError &= "KB UpdateNugget Err: " & ex.Message
                Return False
            End Try
        End Function

        ''' <summary>Sends the stored file to the browser as an attachment (inline if Inline) and counts
        ''' the download (TotalDLs, LastDLBy, LastDate). Ends the response when the file is sent.</summary>
        Public Sub DownloadFile(ByVal FileID As Integer, Optional ByVal Inline As Boolean = False, Optional ByRef strError As String = "")
            Dim dt As DataTable
            Dim sPath As String
            Dim sName As String
            Try
                dt = StubTable("SELECT FileName, StoredName FROM tblKBFiles WHERE FileID=@p0", FileID)
                If dt.Rows.Count = 0 Then
                    strError &= "File not found."
                    Exit Sub
                End If
                sName = CStr(dt.Rows(0)("FileName"))
                sPath = Path.Combine(KBFileFolder(), CStr(dt.Rows(0)("StoredName")))
                If Not File.Exists(sPath) Then
                    strError &= "The stored file of " & sName & " is missing."
                    Exit Sub
                End If
                StubExec("UPDATE tblKBFiles SET TotalDLs=ISNULL(TotalDLs,0)+1, LastDLBy=@p0, LastDate=GETDATE() WHERE FileID=@p1", StubLoginID(), FileID)
            Catch ex As Exception
                strError &= "KB DownloadFile Err: " & ex.Message
                Exit Sub
            End Try

            Dim Response As HttpResponse = HttpContext.Current.Response
            Response.Clear()
            Response.ContentType = "application/octet-stream"
            Response.AddHeader("Content-Disposition", IIf(Inline, "inline", "attachment") & "; filename=""" & Replace(sName, """", "") & """; filename*=UTF-8''" & Uri.EscapeDataString(sName))
            Response.WriteFile(sPath)
            Response.End()
        End Sub

        ''' <summary>Deletes one file (row and stored file) of the nugget.</summary>
        Public Function DelNuggetFile(ByVal InfoID As Integer, ByVal FileID As Integer, Optional ByRef strError As String = "") As Boolean
            Try
                Return DeleteFiles("InfoID=@p0 AND FileID=@p1", InfoID, FileID) > 0
            Catch ex As Exception
                strError &= "KB DelNuggetFile Err: " & ex.Message
                Return False
            End Try
        End Function

        ''' <summary>Deletes all files of version Ver of the nugget. True when none is left.</summary>
        Public Function DelAllVerFiles(ByVal InfoID As Integer, ByVal Ver As String, Optional ByRef strError As String = "") As Boolean
            Try
                DeleteFiles("InfoID=@p0 AND Version=@p1", InfoID, StubStr(Ver))
                Return True
            Catch ex As Exception
                strError &= "KB DelAllVerFiles Err: " & ex.Message
                Return False
            End Try
        End Function

        ''' <summary>Deletes version Ver of the nugget: its files, and the version itself when it is the
        ''' nugget's latest one (the nugget then falls back to the highest version that still has files).
        ''' True when the nugget exists.</summary>
        Public Function DelNuggetVersion(ByVal InfoID As Integer, ByVal Ver As String, Optional ByRef strError As String = "") As Boolean
            Try
                If Not DelAllVerFiles(InfoID, Ver, strError) Then Return False
                StubExec("UPDATE tblKBNuggets SET Version=ISNULL((SELECT MAX(F.Version) FROM tblKBFiles F WHERE F.InfoID=@p0), Version) " &
                    "WHERE InfoID=@p0 AND Version=@p1", InfoID, StubStr(Ver))
                Return CInt(StubScalar("SELECT COUNT(*) FROM tblKBNuggets WHERE InfoID=@p0", InfoID)) > 0
            Catch ex As Exception
                strError &= "KB DelNuggetVersion Err: " & ex.Message
                Return False
            End Try
        End Function

        ''' <summary>Deletes the nugget with any files it still has.</summary>
        Public Function DeleteNugget(ByVal InfoID As Integer, Optional ByRef strError As String = "") As Boolean
            Try
                DeleteFiles("InfoID=@p0", InfoID)
                Return StubExec("DELETE FROM tblKBNuggets WHERE InfoID=@p0", InfoID) > 0
            Catch ex As Exception
                strError &= "KB DeleteNugget Err: " & ex.Message
                Return False
            End Try
        End Function

        ' ---- used by QuickAttachFile ----

        ''' <summary>Creates a nugget (version "1") and returns its InfoID, 0 on failure.</summary>
        Friend Function CreateNugget(ByVal Title As String, ByRef strError As String) As Integer
            Try
                Dim LoginID As Integer = StubLoginID()
                Dim sKey As String = "KB:" & Guid.NewGuid().ToString("N")
                ' The stand-in of SQL Server returns no identity values, so the new row is found by a
                ' unique key put into Keywords and then replaced by the real keywords (empty).
                StubExec("INSERT INTO tblKBNuggets (Title, Keywords, Summary, Version, CreatedBy, CreatedDate) VALUES (" &
                    "@p0, @p1, N'', N'1', @p2, GETDATE())", StubStr(Title), sKey, LoginID)
                Dim InfoID As Integer = CInt(StubScalar("SELECT InfoID FROM tblKBNuggets WHERE Keywords=@p0", sKey))
                StubExec("UPDATE tblKBNuggets SET Keywords=N'' WHERE InfoID=@p0", InfoID)
                Return InfoID
            Catch ex As Exception
                strError &= "KB CreateNugget Err: " & ex.Message
                Return 0
            End Try
        End Function

        ''' <summary>Stores an uploaded file in the nugget's latest version. A file of the same name in
        ''' that version is replaced (its download count kept). Returns the FileID, 0 on failure.</summary>
        Friend Function AddNuggetFile(ByVal InfoID As Integer, ByVal PostedFile As HttpPostedFile, ByVal Details As String, ByRef strError As String) As Integer
            Dim sStored As String = ""
            Try
                Dim sName As String = Path.GetFileName(PostedFile.FileName)
                Dim Ver As String = GetLatestVersion(InfoID)
                If Len(Ver) = 0 Then
                    strError &= "Knowledge-base item " & InfoID & " does not exist."
                    Return 0
                End If
                Dim LoginID As Integer = StubLoginID()
                sStored = Guid.NewGuid().ToString("N") & Path.GetExtension(sName)
                PostedFile.SaveAs(Path.Combine(KBFileFolder(), sStored))

                Dim dtOld As DataTable = StubTable("SELECT FileID, StoredName FROM tblKBFiles WHERE InfoID=@p0" &
                    " AND Version=@p1 AND FileName=@p2", InfoID, Ver, sName)
                If dtOld.Rows.Count > 0 Then
                    StubExec("UPDATE tblKBFiles SET StoredName=@p0, FileSize=@p1" &
                        IIf(Len(Details) > 0, ", Details=@p4", "") &
                        ", CreatedBy=@p2, CreatedDate=GETDATE() WHERE FileID=@p3", sStored, PostedFile.ContentLength, LoginID, CInt(dtOld.Rows(0)("FileID")), Details)
                    RemoveStoredFile(CStr(dtOld.Rows(0)("StoredName")))
                    Return CInt(dtOld.Rows(0)("FileID"))
                End If

                StubExec("INSERT INTO tblKBFiles (InfoID, Version, FileName, Details, StoredName, FileSize, CreatedBy, CreatedDate, TotalDLs) VALUES (" &
                    "@p0, @p1, @p2, @p3, @p4, @p5, @p6, GETDATE(), 0)", InfoID, Ver, sName, StubStr(Details), sStored, PostedFile.ContentLength, LoginID)
                Return CInt(StubScalar("SELECT FileID FROM tblKBFiles WHERE StoredName=@p0", sStored))
            Catch ex As Exception
                strError &= "KB AddNuggetFile Err: " & ex.Message
                If Len(sStored) > 0 Then RemoveStoredFile(sStored)
                Return 0
            End Try
        End Function

        ''' <summary>Physical folder of the stored files (created if missing).</summary>
        Friend Function KBFileFolder() As String
            Dim sDir As String = ConfigurationManager.AppSettings("KBFileDir")
            If Len(sDir) = 0 Then sDir = "~/App_Data/KBFiles"
            ' An app-relative or virtual folder is mapped; an existing physical folder is taken as it is.
            If sDir.StartsWith("~") OrElse Not Directory.Exists(sDir) Then sDir = HostingEnvironment.MapPath(sDir)
            If Not Directory.Exists(sDir) Then Directory.CreateDirectory(sDir)
            Return sDir
        End Function

        ' Deletes the file rows matching the predicate (with its parameters) and their stored files; returns the rows deleted.
        Private Function DeleteFiles(ByVal Where As String, ByVal ParamArray Params() As Object) As Integer
            Dim dt As DataTable = StubTable("SELECT StoredName FROM tblKBFiles WHERE " & Where, Params)
            Dim n As Integer = StubExec("DELETE FROM tblKBFiles WHERE " & Where, Params)
            For Each dr As DataRow In dt.Rows
                RemoveStoredFile(CStr(dr("StoredName")))
            Next
            Return n
        End Function

        Private Sub RemoveStoredFile(ByVal StoredName As String)
            On Error Resume Next
            File.Delete(Path.Combine(KBFileFolder(), StoredName))
        End Sub

    End Module

End Namespace

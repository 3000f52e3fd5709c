' Stand-in for the BizCubeMain library of the product family: modMainSpread, filling a FarPoint spread
' from a column configuration (see modMainTblCol) and a data table, and sending a DataTable to the
' browser as a download (CSV, or an HTML table that Excel opens under an .xls name).
Imports System.Data
Imports System.Text
Imports System.Web
Imports System.Web.UI.WebControls
Imports FarPoint.Web.Spread

Namespace BizCubeMain

    Public Module modMainSpread

        ''' <summary>Shows dtData in the spread's active sheet, one spread column per row of dtCols (header
        ''' ColTitle, else DBColName; values from the dtData column named DBColName, else the one at the same
        ''' position). Columns without an update procedure (OtherData1) are locked. AddNewSheet: start from a
        ''' new, empty sheet (else the active sheet is refilled). FontName/FontSize (points) set the grid's font.</summary>
        ''' <param name="Reserved1">Not used by the stand-in (as are Reserved2, Reserved3 and Reserved4).</param>
        Public Sub PopulateSpread(ByVal fps As FpSpread, ByVal dtCols As DataTable, ByVal dtData As DataTable,
                                  ByVal Reserved1 As Object, ByVal Reserved2 As Object, ByVal Reserved3 As Object,
                                  ByVal FontName As String, ByVal FontSize As Integer, ByVal Reserved4 As Integer, ByVal AddNewSheet As Boolean)
            If AddNewSheet Then
                fps.Sheets.Count = 0
                fps.ActiveSheetViewIndex = 0
            End If
            Dim sheet As SheetView = fps.ActiveSheetView
            If Len(FontName) > 0 Then fps.Font.Name = FontName
            If FontSize > 0 Then fps.Font.Size = FontUnit.Point(FontSize)

            Dim nCols As Integer = 0
            If dtCols IsNot Nothing Then nCols = dtCols.Rows.Count
            sheet.RowCount = 0
            sheet.ColumnCount = nCols
            For c As Integer = 0 To nCols - 1
                Dim dr As DataRow = dtCols.Rows(c)
                Dim sTitle As String = CellText(dr, "ColTitle")
                sheet.ColumnHeader.Cells(0, c).Text = IIf(Len(sTitle) > 0, sTitle, CellText(dr, "DBColName"))
                sheet.Columns(c).Locked = (Len(CellText(dr, "OtherData1")) = 0)
            Next

            If dtData Is Nothing Then Exit Sub
            sheet.RowCount = dtData.Rows.Count
            For c As Integer = 0 To nCols - 1
                Dim iData As Integer = dtData.Columns.IndexOf(CellText(dtCols.Rows(c), "DBColName"))
                If iData < 0 Then iData = c
                For r As Integer = 0 To dtData.Rows.Count - 1
                    If iData < dtData.Columns.Count Then
                        sheet.Cells(r, c).Value = dtData.Rows(r)(iData)
                    Else
                        sheet.Cells(r, c).Value = Nothing
                    End If
                Next
            Next
        End Sub

        ''' <summary>Sends dt as a CSV attachment named FileName (UTF-8; a header row of column names when
        ''' Header) and ends the response.</summary>
        Public Sub SendCSV(ByVal dt As DataTable, ByVal FileName As String, Optional ByVal Header As Boolean = True)
            Dim sb As New StringBuilder
            If Header Then
                For c As Integer = 0 To dt.Columns.Count - 1
                    sb.Append(IIf(c > 0, ",", "")).Append(CsvField(dt.Columns(c).ColumnName))
                Next
                sb.Append(vbCrLf)
            End If
            For Each dr As DataRow In dt.Rows
                For c As Integer = 0 To dt.Columns.Count - 1
                    sb.Append(IIf(c > 0, ",", "")).Append(CsvField(ValueText(dr(c))))
                Next
                sb.Append(vbCrLf)
            Next
            SendText(sb.ToString(), "text/csv", FileName)
        End Sub

        ''' <summary>Sends dt as an HTML table (header row of column names) in an attachment named FileName
        ''' (e.g. "SPExport.xls", which Excel opens) and ends the response.</summary>
        Public Sub SendHTML(ByVal dt As DataTable, ByVal FileName As String)
            Dim sb As New StringBuilder
            sb.Append("<html><head><meta http-equiv=""Content-Type"" content=""text/html; charset=utf-8""></head><body><table border=""1""><tr>")
            For Each dc As DataColumn In dt.Columns
                sb.Append("<th>").Append(HttpUtility.HtmlEncode(dc.ColumnName)).Append("</th>")
            Next
            sb.Append("</tr>")
            For Each dr As DataRow In dt.Rows
                sb.Append("<tr>")
                For c As Integer = 0 To dt.Columns.Count - 1
                    sb.Append("<td>").Append(HttpUtility.HtmlEncode(ValueText(dr(c)))).Append("</td>")
                Next
                sb.Append("</tr>")
            Next
            sb.Append("</table></body></html>")
            SendText(sb.ToString(), "application/vnd.ms-excel", FileName)
        End Sub

        Private Sub SendText(ByVal Text As String, ByVal ContentType As String, ByVal FileName As String)
            Dim Response As HttpResponse = HttpContext.Current.Response
            Dim enc As New UTF8Encoding(True)
            Response.Clear()
            Response.ContentType = ContentType
            Response.ContentEncoding = enc
            Response.AddHeader("Content-Disposition", "attachment; filename=""" & Replace(FileName, """", "") & """")
            Response.BinaryWrite(enc.GetPreamble())
            Response.Write(Text)
            ' Mono can lose Response.End's abort when the caller catches it; the page would then render after the
            ' file. So the file goes out now and later output is dropped.
            Response.Flush()
            Response.SuppressContent = True
            Response.End()
        End Sub

        Private Function CsvField(ByVal s As String) As String
            If s.IndexOfAny(New Char() {","c, """"c, ControlChars.Cr, ControlChars.Lf}) >= 0 Then Return """" & s.Replace("""", """""") & """"
            Return s
        End Function

        Private Function ValueText(ByVal v As Object) As String
            If v Is Nothing OrElse IsDBNull(v) Then Return ""
            If TypeOf v Is Date Then Return CDate(v).ToString("yyyy-MM-dd HH:mm:ss")
            Return Convert.ToString(v, System.Globalization.CultureInfo.InvariantCulture)
        End Function

        Private Function CellText(ByVal dr As DataRow, ByVal Column As String) As String
            If Not dr.Table.Columns.Contains(Column) OrElse IsDBNull(dr(Column)) Then Return ""
            Return CStr(dr(Column))
        End Function

    End Module

End Namespace

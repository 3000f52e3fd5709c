' Stand-in for the BizCubeMain library of the product family: modMainText, message templates. A
' template is a text file (UTF-8) in the folder of web.config appSettings "TemplateDir" (app-relative,
' default ~/iProject/Templates/) whose ««token»» placeholders are replaced by values.
Imports System.Configuration
Imports System.IO
Imports System.Web.Hosting

Namespace BizCubeMain

    Public Module modMainText

        ''' <summary>The text of template FileName with each Tokens(i) (e.g. "««ClientName»»") replaced by
        ''' Values(i). Folder: the template folder to use instead of TemplateDir (Nothing or "" = TemplateDir).
        ''' On error returns "" and appends the message to strError.</summary>
        ''' <param name="Reserved">Not used by the stand-in.</param>
        Public Function GetFileTextAndProcessTokens(ByVal FileName As String, ByVal Tokens() As String, ByVal Values() As String,
                                                    Optional ByVal Folder As String = Nothing, Optional ByVal Reserved As String = "",
                                                    Optional ByRef strError As String = "") As String
            Try
                If Len(Folder) = 0 Then Folder = ConfigurationManager.AppSettings("TemplateDir")
                If Len(Folder) = 0 Then Folder = "~/iProject/Templates/"
                ' An app-relative or virtual folder is mapped; an existing physical folder is taken as it is.
                If Folder.StartsWith("~") OrElse Not Directory.Exists(Folder) Then Folder = HostingEnvironment.MapPath(Folder)
                Dim sPath As String = Path.Combine(Folder, FileName)
                If Not File.Exists(sPath) Then
                    strError &= "Template file " & FileName & " not found."
                    Return ""
                End If
                Dim sText As String = File.ReadAllText(sPath, Text.Encoding.UTF8)
                If Tokens IsNot Nothing Then
                    For i As Integer = 0 To Tokens.Length - 1
                        If Len(Tokens(i)) = 0 Then Continue For
                        Dim sValue As String = ""
                        If Values IsNot Nothing AndAlso i < Values.Length AndAlso Values(i) IsNot Nothing Then sValue = Values(i)
                        sText = sText.Replace(Tokens(i), sValue)
                    Next
                End If
                Return sText
            Catch ex As Exception
                strError &= "Template file " & FileName & " could not be read: " & ex.Message
                Return ""
            End Try
        End Function

    End Module

End Namespace

Imports iProject.modData
Imports System.Web.UI.Page
Imports System.Web.Services
Imports System.Web.Script.Services
Imports System.Web.Services.WebService
Imports System.Web.Script.Serialization
Imports JsonFx

Imports IGWebAppSecure
Imports IGWebAppSecure.Main

Imports iKnowledgeBase.KBAPI
Imports iKnowledgeBase.modData


''' <summary>
''' Opens a project's file folders in an embedded frame. Page_Load fills the ProjectID and Param2
''' fields from the query string on every request before calling LoadData. LoadData checks view
''' permission for the current login. It then either points ifrmViewFolders at the path
''' GetFilePathForProjectID builds, or registers a script that alerts the user and closes the top
''' window.
''' </summary>
Public Class PJTFilesMgmt
    Inherits System.Web.UI.Page

    Dim ProjectID As String = ""
    Dim Param2 As String = ""

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ProjectID = HttpUtility.UrlDecode(Request.QueryString("PID"))
        Param2 = HttpUtility.UrlDecode(NZStr(Request.QueryString("Param2"), ""))
        LoadData()
    End Sub

    Private Function LoadData() As Boolean
        If HavePermission(ProjectID, GetCurrentLoginID(), Permission.View) Then
            ifrmViewFolders.Attributes.Add("src", GetFilePathForProjectID(ProjectID, "../../", Param2))
            Return True
        End If
        ClientScript.RegisterClientScriptBlock(GetType(String), "nopermission", "<script>alert('You do not have permission to view this record.');top.close();</script>")
        Return False
    End Function

End Class

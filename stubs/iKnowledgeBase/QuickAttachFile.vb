' Stand-in for the iKnowledgeBase library of the product family: QuickAttachFile, the upload control
' bound to a knowledge-base nugget (InfoID). It renders a file input, a details box and an Upload
' button. On upload it creates the nugget first when InfoID is 0 or less (raising OnInfoIDChange),
' stores the file through KBAPI and raises OnFileUploaded. InfoID round-trips in ViewState.
Imports System.Web.UI
Imports System.Web.UI.WebControls

Namespace iKnowledgeBase

    <ToolboxData("<{0}:QuickAttachFile runat=server></{0}:QuickAttachFile>")>
    Public Class QuickAttachFile
        Inherits CompositeControl

        Public Event OnFileUploaded As EventHandler
        Public Event OnInfoIDChange As EventHandler

        Private fuFile As FileUpload
        Private txtDetails As TextBox
        Private WithEvents btnUpload As Button
        Private lblError As Label

        ''' <summary>The nugget the files attach to; 0 or less = none yet (created on the first upload).</summary>
        Public Property InfoID() As Integer
            Get
                Dim v As Object = ViewState("InfoID")
                If v Is Nothing Then Return 0
                Return CInt(v)
            End Get
            Set(ByVal Value As Integer)
                ViewState("InfoID") = Value
            End Set
        End Property

        Protected Overrides ReadOnly Property TagKey() As HtmlTextWriterTag
            Get
                Return HtmlTextWriterTag.Span
            End Get
        End Property

        Protected Overrides Sub CreateChildControls()
            Controls.Clear()
            fuFile = New FileUpload With {.ID = "fuFile"}
            txtDetails = New TextBox With {.ID = "txtDetails", .MaxLength = 500}
            txtDetails.Attributes("placeholder") = "Details"
            btnUpload = New Button With {.ID = "btnUpload", .Text = "Upload", .CausesValidation = False}
            lblError = New Label With {.ID = "lblError", .ForeColor = Drawing.Color.Red, .EnableViewState = False}
            Controls.Add(fuFile)
            Controls.Add(New LiteralControl(" "))
            Controls.Add(txtDetails)
            Controls.Add(New LiteralControl(" "))
            Controls.Add(btnUpload)
            Controls.Add(New LiteralControl(" "))
            Controls.Add(lblError)
        End Sub

        Protected Overrides Sub OnPreRender(ByVal e As EventArgs)
            MyBase.OnPreRender(e)
            ' A file input only posts its file in a multipart form.
            If Page IsNot Nothing AndAlso Page.Form IsNot Nothing Then Page.Form.Enctype = "multipart/form-data"
        End Sub

        Private Sub btnUpload_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnUpload.Click
            Dim strError As String = ""
            If Not fuFile.HasFile Then
                lblError.Text = "Please choose a file to upload."
                Exit Sub
            End If
            If InfoID <= 0 Then
                Dim NewID As Integer = KBAPI.CreateNugget(IO.Path.GetFileName(fuFile.PostedFile.FileName), strError)
                If NewID <= 0 Then
                    lblError.Text = strError
                    Exit Sub
                End If
                InfoID = NewID
                RaiseEvent OnInfoIDChange(Me, EventArgs.Empty)
            End If
            If KBAPI.AddNuggetFile(InfoID, fuFile.PostedFile, txtDetails.Text, strError) > 0 Then
                txtDetails.Text = ""
                RaiseEvent OnFileUploaded(Me, EventArgs.Empty)
            Else
                lblError.Text = strError
            End If
        End Sub

    End Class

End Namespace

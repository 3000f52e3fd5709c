' Stand-in for Telerik UI for ASP.NET AJAX (Telerik.Web.UI): RadDatePicker, RadDateTimePicker and their DateInput,
' rendered as one plain text input whose text is parsed back into SelectedDate on postback.
Imports System.ComponentModel
Imports System.Globalization
Imports System.Web.UI
Imports System.Web.UI.WebControls

Namespace Telerik.Web.UI

    Public Class RadDatePicker
        Inherits WebControl
        Implements IPostBackDataHandler

        Private _dateInput As DateInput

        Public Sub New()
            MyBase.New(HtmlTextWriterTag.Input)
        End Sub

        ' Format used when neither DateInput.DateFormat nor DateInput.DisplayDateFormat is set.
        Friend Overridable ReadOnly Property DefaultFormat As String
            Get
                Return "d MMM yyyy"
            End Get
        End Property

        Friend ReadOnly Property State As StateBag
            Get
                Return ViewState
            End Get
        End Property

        ' The chosen date; Nothing when the input is empty or its text is not a date.
        Public Property SelectedDate As Date?
            Get
                Dim v As Object = ViewState("SelectedDate")
                If v Is Nothing Then Return Nothing
                Return CDate(v)
            End Get
            Set(value As Date?)
                If value.HasValue Then
                    ViewState("SelectedDate") = value.Value
                Else
                    ViewState.Remove("SelectedDate")
                End If
                ViewState.Remove("Text")
            End Set
        End Property

        Public ReadOnly Property IsEmpty As Boolean
            Get
                Return Not SelectedDate.HasValue
            End Get
        End Property

        <PersistenceMode(PersistenceMode.InnerProperty), DesignerSerializationVisibility(DesignerSerializationVisibility.Content)>
        Public ReadOnly Property DateInput As DateInput
            Get
                If _dateInput Is Nothing Then _dateInput = New DateInput(Me)
                Return _dateInput
            End Get
        End Property

        Protected Overrides Sub AddAttributesToRender(writer As HtmlTextWriter)
            If Page IsNot Nothing Then Page.VerifyRenderingInServerForm(Me)
            writer.AddAttribute(HtmlTextWriterAttribute.Type, "text")
            writer.AddAttribute(HtmlTextWriterAttribute.Name, UniqueID)
            writer.AddAttribute(HtmlTextWriterAttribute.Value, DateInput.Text)
            MyBase.AddAttributesToRender(writer)
        End Sub

        Protected Overrides Sub RenderContents(writer As HtmlTextWriter)
        End Sub

        Public Function LoadPostData(postDataKey As String, postCollection As Specialized.NameValueCollection) As Boolean Implements IPostBackDataHandler.LoadPostData
            Dim oldDate As Date? = SelectedDate
            DateInput.Text = postCollection(postDataKey)
            Return Not Nullable.Equals(oldDate, SelectedDate)
        End Function

        Public Sub RaisePostDataChangedEvent() Implements IPostBackDataHandler.RaisePostDataChangedEvent
        End Sub
    End Class

    Public Class RadDateTimePicker
        Inherits RadDatePicker

        Friend Overrides ReadOnly Property DefaultFormat As String
            Get
                Return "d MMM yyyy HH:mm"
            End Get
        End Property
    End Class

    ' The text part of a picker. Its settings live in the owning picker's ViewState.
    Public Class DateInput
        Private ReadOnly _owner As RadDatePicker

        Friend Sub New(owner As RadDatePicker)
            _owner = owner
        End Sub

        ' Format of the text while editing; also tried first when parsing.
        <NotifyParentProperty(True)>
        Public Property DateFormat As String
            Get
                Return CStr(_owner.State("DateFormat"))
            End Get
            Set(value As String)
                _owner.State("DateFormat") = value
            End Set
        End Property

        ' Format the date is shown in.
        <NotifyParentProperty(True)>
        Public Property DisplayDateFormat As String
            Get
                Return CStr(_owner.State("DisplayDateFormat"))
            End Get
            Set(value As String)
                _owner.State("DisplayDateFormat") = value
            End Set
        End Property

        Public ReadOnly Property SelectedDate As Date?
            Get
                Return _owner.SelectedDate
            End Get
        End Property

        ' The text shown: the text last set or posted when it was a date, else the selected date formatted.
        ' Setting it parses it into SelectedDate (Nothing when empty or not a date).
        Public Property Text As String
            Get
                Dim s As Object = _owner.State("Text")
                If s IsNot Nothing Then Return CStr(s)
                If Not _owner.SelectedDate.HasValue Then Return ""
                Return _owner.SelectedDate.Value.ToString(ShowFormat(), CultureInfo.InvariantCulture)
            End Get
            Set(value As String)
                Dim d As Date? = ParseText(value)
                _owner.SelectedDate = d
                If d.HasValue Then _owner.State("Text") = value
            End Set
        End Property

        Private Function ShowFormat() As String
            If Len(DisplayDateFormat) > 0 Then Return DisplayDateFormat
            If Len(DateFormat) > 0 Then Return DateFormat
            Return _owner.DefaultFormat
        End Function

        Private Function ParseText(s As String) As Date?
            Dim d As Date
            If Len(Trim(s)) = 0 Then Return Nothing
            Dim formats As New List(Of String)
            For Each f As String In New String() {DateFormat, DisplayDateFormat, _owner.DefaultFormat, "d MMM yyyy"}
                If Len(f) > 0 AndAlso Not formats.Contains(f) Then formats.Add(f)
            Next
            If Date.TryParseExact(s.Trim(), formats.ToArray(), CultureInfo.InvariantCulture, DateTimeStyles.AllowWhiteSpaces, d) Then Return d
            If Date.TryParse(s, CultureInfo.InvariantCulture, DateTimeStyles.AllowWhiteSpaces, d) Then Return d
            If Date.TryParse(s, CultureInfo.CurrentCulture, DateTimeStyles.AllowWhiteSpaces, d) Then Return d
            Return Nothing
        End Function
    End Class

End Namespace

' Host shim: a RadioButtonList that honours ListItem.Enabled as .NET's does (Mono 6.8's renders a disabled item
' as a live button and accepts it on postback). SalesListing(Admin)2 relies on it: the view types a login may not
' use stay disabled.
Public Class ItemEnabledRadioButtonList
    Inherits RadioButtonList

    ' A disabled item renders its button disabled.
    Protected Overrides Sub RenderItem(ByVal itemType As ListItemType, ByVal repeatIndex As Integer, ByVal repeatInfo As RepeatInfo, ByVal writer As HtmlTextWriter)
        If Items(repeatIndex).Enabled Then
            MyBase.RenderItem(itemType, repeatIndex, repeatInfo, writer)
        Else
            Dim sw As New IO.StringWriter
            MyBase.RenderItem(itemType, repeatIndex, repeatInfo, New HtmlTextWriter(sw))
            writer.Write(Replace(sw.ToString(), "<input ", "<input disabled=""disabled"" ", 1, 1))
        End If
    End Sub

    ' A posted disabled item is not taken; the selection stays as it was.
    Protected Overrides Function LoadPostData(ByVal postDataKey As String, ByVal postCollection As Specialized.NameValueCollection) As Boolean
        Dim item As ListItem = Items.FindByValue(NZStr(postCollection(postDataKey), ""))
        If item IsNot Nothing AndAlso Not item.Enabled Then Return False
        Return MyBase.LoadPostData(postDataKey, postCollection)
    End Function
End Class

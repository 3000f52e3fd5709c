' Stand-in for the autocomplete text box of the IGWebAppSecure security module of the product family:
' a text box, a hidden key field and a hidden postback button. The suggestions come from
' SELECT TOP n strDisplay, strKeyField FROM strFrom WHERE strWhere AND strDisplay LIKE 'text%', which
' the control answers itself when its page is requested with ?__ACTB=<UniqueID>&__ACTBQ=<text>
' (a JSON array of {"Txt":..,"Val":..}). On postback it reads the text and key back and raises Change
' when the key has changed.
Imports System.Collections.Specialized
Imports System.Data
Imports System.Data.SqlClient
Imports System.Text
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Namespace IGWebAppSecure

    Public Class AdvAutoCompleteTextBox
        Inherits WebControl
        Implements IPostBackDataHandler

        Public Enum Matching
            StartsWith = 0
            Contains = 1
        End Enum

        Public Enum Position
            AboveList = 0
            BelowList = 1
        End Enum

        Public Event Change As EventHandler

        ' Set by the owner on every request (markup or code), so not kept in ViewState.
        Public Property AutoPostBack As Boolean
        Public Property Match As Matching = Matching.StartsWith
        Public Property ResultReturn As Integer = 10
        Public Property strDisplay As String = ""
        Public Property strFrom As String = ""
        Public Property strWhere As String = ""
        Public Property strDirectAssignFrom As String = ""
        Public Property strKeyField As String = ""
        Public Property connStr As String = ""
        Public Property ScriptPath As String = ""
        Public Property AppendScript As String = ""
        Public Property AdditionalRowDisplay As String = ""
        Public Property AdditionalRowPosition As Position = Position.BelowList
        Public Property NoSelectionCssClass As String = ""
        Public Property ItemSelectedCssClass As String = ""
        Public Property ListItemCssClass As String = ""
        Public Property ListItemHoverCssClass As String = ""

        Private KeyAssigned As Boolean

        ''' <summary>The text shown in the box.</summary>
        Public Property Text As String
            Get
                Return ViewState("Text") & ""
            End Get
            Set(ByVal Value As String)
                ViewState("Text") = Value
            End Set
        End Property

        ''' <summary>The key (strKeyField value) of the chosen row; "" when nothing is chosen. Setting it
        ''' in code fills Text from strDirectAssignFrom before rendering.</summary>
        Public Property KeyField As String
            Get
                Return ViewState("Key") & ""
            End Get
            Set(ByVal Value As String)
                ViewState("Key") = Value
                KeyAssigned = True
            End Set
        End Property

        Public ReadOnly Property Actb_ClientID As String
            Get
                Return ClientID & "_txt"
            End Get
        End Property
        Public ReadOnly Property hfld_ClientID As String
            Get
                Return ClientID & "_hfld"
            End Get
        End Property
        Public ReadOnly Property PBbtn_ClientID As String
            Get
                Return ClientID & "_pb"
            End Get
        End Property
        ''' <summary>Name of the client object (GetValue(), AddNewBtn, ViewBtn).</summary>
        Public ReadOnly Property JsID As String
            Get
                Return "actb_" & ClientID
            End Get
        End Property

        Protected Overrides Sub OnInit(ByVal e As EventArgs)
            MyBase.OnInit(e)
            ' Suggestions are answered once every control has initialised (the owner sets the SQL in its OnInit).
            If Page IsNot Nothing Then AddHandler Page.InitComplete, AddressOf AnswerSuggestions
        End Sub

        Private Sub AnswerSuggestions(ByVal sender As Object, ByVal e As EventArgs)
            Dim Req As HttpRequest = Page.Request
            If Req.QueryString("__ACTB") <> UniqueID Then Exit Sub
            Dim dt As DataTable = Query("SELECT TOP " & ResultReturn & " " & strDisplay & " AS Txt, " & strKeyField & " AS Val FROM " & strFrom & _
                " WHERE " & WhereClause(strDisplay & " LIKE " & Quote(IIf(Match = Matching.Contains, "%", "") & Req.QueryString("__ACTBQ") & "%")) & _
                " ORDER BY 1")
            Dim sb As New StringBuilder("[")
            For Each r As DataRow In dt.Rows
                If sb.Length > 1 Then sb.Append(",")
                sb.Append("{""Txt"":""" & HttpUtility.JavaScriptStringEncode(r("Txt") & "") & """,""Val"":""" & HttpUtility.JavaScriptStringEncode(r("Val") & "") & """}")
            Next
            sb.Append("]")
            Page.Response.Clear()
            Page.Response.ContentType = "application/json"
            Page.Response.Write(sb.ToString())
            Page.Response.End()
        End Sub

        ' strWhere (the owner may leave a trailing AND) joined with Cond.
        Private Function WhereClause(ByVal Cond As String) As String
            Dim w As String = Trim(strWhere)
            If UCase(w).EndsWith(" AND") Then w = Trim(w.Substring(0, w.Length - 4))
            If w = "" Then Return Cond
            Return "(" & w & ") AND " & Cond
        End Function

        Private Function Query(ByVal SQL As String) As DataTable
            Dim dt As New DataTable
            Using da As New SqlDataAdapter(SQL, If(connStr <> "", connStr, StubConnStr()))
                da.Fill(dt)
            End Using
            Return dt
        End Function

        Private Shared Function Quote(ByVal s As String) As String
            Return "N'" & Replace(s, "'", "''") & "'"
        End Function

        Public Function LoadPostData(ByVal postDataKey As String, ByVal postCollection As NameValueCollection) As Boolean Implements IPostBackDataHandler.LoadPostData
            Text = postCollection(UniqueID) & ""
            Dim NewKey As String = postCollection(UniqueID & "$hfld") & ""
            KeyAssigned = False
            If NewKey = KeyField Then Return False
            ViewState("Key") = NewKey
            Return True
        End Function

        Public Sub RaisePostDataChangedEvent() Implements IPostBackDataHandler.RaisePostDataChangedEvent
            RaiseEvent Change(Me, EventArgs.Empty)
        End Sub

        Protected Overrides Sub OnPreRender(ByVal e As EventArgs)
            MyBase.OnPreRender(e)
            ' A key set in code shows its display text.
            If KeyAssigned Then
                Text = ""
                If KeyField <> "" AndAlso strDisplay <> "" Then
                    Dim dt As DataTable = Query("SELECT TOP 1 " & strDisplay & " AS Txt FROM " & IIf(strDirectAssignFrom <> "", strDirectAssignFrom, strFrom) & _
                        " WHERE " & strKeyField & " = " & Quote(KeyField))
                    If dt.Rows.Count > 0 Then Text = dt.Rows(0)("Txt") & ""
                End If
            End If
        End Sub

        Protected Overrides Sub Render(ByVal w As HtmlTextWriter)
            Dim Css As String = IIf(KeyField <> "", ItemSelectedCssClass, NoSelectionCssClass)
            If CssClass <> "" Then Css = Trim(CssClass & " " & Css)
            Dim Style As String = ""
            If Not Width.IsEmpty Then Style &= "width:" & Width.ToString() & ";"
            If Not Height.IsEmpty Then Style &= "height:" & Height.ToString() & ";"
            w.Write("<span id=""" & ClientID & """>")
            w.Write("<input type=""text"" id=""" & Actb_ClientID & """ name=""" & UniqueID & """ value=""" & HttpUtility.HtmlAttributeEncode(Text) & """ autocomplete=""off""" & _
                IIf(Css <> "", " class=""" & Css & """", "") & IIf(Style <> "", " style=""" & Style & """", "") & IIf(Enabled, "", " disabled=""disabled""") & " />")
            w.Write("<input type=""hidden"" id=""" & hfld_ClientID & """ name=""" & UniqueID & "$hfld"" value=""" & HttpUtility.HtmlAttributeEncode(KeyField) & """ />")
            w.Write("<input type=""submit"" id=""" & PBbtn_ClientID & """ name=""" & UniqueID & "$pb"" value="""" style=""display:none"" />")
            w.Write("</span>")
            If ScriptPath <> "" Then w.Write("<script type=""text/javascript"" src=""" & ResolveUrl(ScriptPath) & """></script>")
            ' After the form's other controls (e.g. the owner's add and view buttons that AppendScript reaches).
            Page.ClientScript.RegisterStartupScript(GetType(AdvAutoCompleteTextBox), ClientID, ClientScript() & AppendScript, True)
        End Sub

        ' The client object: fetches suggestions while typing, shows them under the box, puts the chosen
        ' text and key into the inputs and, with AutoPostBack, clicks the postback button.
        Private Function ClientScript() As String
            Dim s As New StringBuilder
            s.Append("var " & JsID & "=(function(){")
            s.Append("var t=document.getElementById('" & Actb_ClientID & "'),h=document.getElementById('" & hfld_ClientID & "'),b=document.getElementById('" & PBbtn_ClientID & "');")
            s.Append("var o={AddNewBtn:null,ViewBtn:null,GetValue:function(){return h.value;}},last=t.value,timer=null;")
            s.Append("var d=document.createElement('div');d.style.cssText='position:absolute;z-index:1000;background:#fff;border:1px solid #999;display:none';")
            s.Append("t.parentNode.appendChild(d);")
            s.Append("function css(k){var c=k?'" & JsStr(ItemSelectedCssClass) & "':'" & JsStr(NoSelectionCssClass) & "';if(c)t.className=c;}")
            s.Append("function pick(x,v){t.value=x;h.value=v;last=x;d.style.display='none';css(v);if(o.ViewBtn)o.ViewBtn.style.display=v?'':'none';")
            s.Append(IIf(AutoPostBack, "b.click();", "") & "}")
            s.Append("function row(html,cls,fn){var r=document.createElement('div');r.innerHTML=html;if(cls)r.className=cls;r.style.cursor='pointer';")
            s.Append("r.onmouseover=function(){if('" & JsStr(ListItemHoverCssClass) & "')r.className='" & JsStr(ListItemHoverCssClass) & "';};")
            s.Append("r.onmouseout=function(){r.className=cls||'';};r.onmousedown=fn;d.appendChild(r);}")
            s.Append("function extra(){var a='" & JsStr(AdditionalRowDisplay) & "';if(a)row(a,'',function(){d.style.display='none';if(o.AddNewBtn)o.AddNewBtn.click();});}")
            s.Append("function show(list){d.innerHTML='';d.style.left=t.offsetLeft+'px';d.style.top=(t.offsetTop+t.offsetHeight)+'px';d.style.minWidth=t.offsetWidth+'px';")
            s.Append(IIf(AdditionalRowPosition = Position.AboveList, "extra();", ""))
            s.Append("for(var i=0;i<list.length;i++){(function(it){var e=document.createElement('span');e.appendChild(document.createTextNode(it.Txt));")
            s.Append("row(e.innerHTML,'" & JsStr(ListItemCssClass) & "',function(){pick(it.Txt,it.Val);});})(list[i]);}")
            s.Append(IIf(AdditionalRowPosition = Position.BelowList, "extra();", ""))
            s.Append("d.style.display=d.childNodes.length?'':'none';}")
            s.Append("function fetch(){var q=t.value;if(!q){d.style.display='none';return;}var x=new XMLHttpRequest();")
            s.Append("x.open('GET',location.pathname+location.search+(location.search?'&':'?')+'__ACTB=" & HttpUtility.UrlEncode(UniqueID) & "&__ACTBQ='+encodeURIComponent(q),true);")
            s.Append("x.onreadystatechange=function(){if(x.readyState==4&&x.status==200&&t.value==q)show(JSON.parse(x.responseText));};x.send();}")
            s.Append("t.onkeyup=function(ev){if((ev||window.event).keyCode==27){d.style.display='none';return;}if(t.value==last)return;last=t.value;")
            s.Append("if(h.value){h.value='';css('');if(o.ViewBtn)o.ViewBtn.style.display='none';}clearTimeout(timer);timer=setTimeout(fetch,200);};")
            s.Append("t.onblur=function(){setTimeout(function(){d.style.display='none';},200);};")
            s.Append("return o;})();")
            Return s.ToString()
        End Function

        Private Shared Function JsStr(ByVal s As String) As String
            Return HttpUtility.JavaScriptStringEncode(s & "")
        End Function

    End Class

End Namespace

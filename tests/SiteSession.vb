Imports System.Net
Imports System.Net.Http
Imports System.Text.RegularExpressions

''' <summary>A user's browser on the running site (System.Web's helpers are left alone: on Mono they turn the test's configuration into the site's): it keeps the session cookie and posts the page's form back as the browser does.</summary>
Public Class SiteSession
    Public Shared ReadOnly BaseUrl As String = If(Environment.GetEnvironmentVariable("SITE_URL"), "http://127.0.0.1:8080/")
    Private ReadOnly Client As New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer()}) With {.BaseAddress = New Uri(BaseUrl)}
    Public Property Html As String
    Public Property Url As Uri
    Public ReadOnly Property Form As New Dictionary(Of String, String)

    ''' <summary>Signs in through the sign-in stand-in as user U1 of store ST1, and opens the page (with Query).</summary>
    Public Shared Function SignIn(ByVal HoCode As String, Optional ByVal HoName As String = "", Optional ByVal Query As String = "") As SiteSession
        Dim Session As New SiteSession
        Session.Open("SignIn.axd?UserCode=U1&StoreCounter=ST1&HoCode=" & HoCode & "&HoName=" & Uri.EscapeDataString(HoName) & "&ReturnUrl=" & Uri.EscapeDataString("StoreReturnDirect.aspx" & Query))
        Return Session
    End Function

    Public Sub Open(ByVal Path As String)
        Take(Client.GetAsync(Path).Result)
    End Sub

    ''' <summary>Posts the form back with Fields (name, value, ...; a footer field by the end of its name) changed, raising the control whose name ends in Target (Index-th of them).</summary>
    Public Sub PostBack(ByVal Target As String, ByVal Index As Integer, ByVal ParamArray Fields() As String)
        For Field As Integer = 0 To Fields.Length - 1 Step 2
            Form(FieldName(Fields(Field))) = Fields(Field + 1)
        Next
        Form("__EVENTTARGET") = Regex.Matches(Html, "__doPostBack\(&#39;([^&]*" & Regex.Escape(Target) & ")&#39;").Cast(Of Match)().Select(Function(M) M.Groups(1).Value).Distinct().ElementAt(Index)
        Take(Client.PostAsync("StoreReturnDirect.aspx" & Url.Query, New FormUrlEncodedContent(Form)).Result)
    End Sub

    ''' <summary>Calls a page method as the page's script does, and gives its answer.</summary>
    Public Function PageMethod(ByVal Name As String, ByVal Json As String) As String
        Dim Answer As HttpResponseMessage = Client.PostAsync("StoreReturnDirect.aspx/" & Name, New StringContent(Json, Text.Encoding.UTF8, "application/json")).Result
        Return Regex.Unescape(Regex.Match(Answer.Content.ReadAsStringAsync().Result, "^\{""d"":""(.*)""\}$").Groups(1).Value)
    End Function

    ''' <summary>The footer's fields as a click on the item search's row of issue SiNo fills them (getItemDetails), with the quantity Qty.</summary>
    Public Function FooterFromIssue(ByVal SiNo As String, ByVal Qty As String) As String()
        Dim Row As String = Regex.Match(PageMethod("BindItem", "{""Oucode"":""OU1"",""itemCode"":"""",""dType"":""Y"",""dayVal"":20}"), "<tr[^>]*data-issue='" & SiNo & "'.*?</tr>").Value
        Dim Data = Function(Name As String) Regex.Match(Row, "data-" & Name & "='([^']*)'", RegexOptions.IgnoreCase).Groups(1).Value
        Dim Hidden = Function(Id As String) Regex.Match(Row, "id='" & Id & "' value='([^']*)'").Groups(1).Value
        Dim Rate As String = Hidden("hiditemmrprate")
        Return {"hidFooterItemCode", Hidden("hiditemitcode"), "txtFooterItemDesc", Regex.Matches(Row, "<td>([^<]*)").Cast(Of Match)().ElementAt(3).Groups(1).Value.Trim(),
            "txtFooterIssno", SiNo, "txtFooterIssueDt", Data("issudate"), "txtFooterBatchName", Data("batchno"), "hidFooterBatchCode", Data("batchno"), "hid_batch", Data("batchno"),
            "txtFooterExpDate", Data("exdate"), "hidFooterExpDate", Data("exdate"), "hdnbatchMandatory", Data("batchrqd"), "hidfooterbatchrqd", Data("batchrqd"),
            "hidfooterdoctype", Data("doctype"), "hidfooterdocno", Data("docno"), "hidfooteritcslno", Data("itcslno"), "hidfooterdocdt", Data("docdate"),
            "hidfooterprate", Data("prate"), "hidfooterPQoh", Data("issuqty"), "hidfooterbatchqty", Data("issuqty"), "hidfootermrprate", Rate,
            "txtFooterRate", Rate, "txtFooterQty", Qty, "txtFooterAmt", CStr(Val(Qty) * Val(Rate))}
    End Function

    ''' <summary>The value of the form field whose name ends in Name.</summary>
    Public Function Field(ByVal Name As String) As String
        Return Form(FieldName(Name))
    End Function

    Private Function FieldName(ByVal Name As String) As String
        Return If(Form.Keys.FirstOrDefault(Function(Key) Key = Name OrElse Key.EndsWith("$" & Name)), Name)
    End Function

    Private Sub Take(ByVal Answer As HttpResponseMessage)
        Url = Answer.RequestMessage.RequestUri
        Html = Answer.Content.ReadAsStringAsync().Result
        Form.Clear()
        For Each Tag As Match In Regex.Matches(Html, "<input\b[^>]*>|<textarea\b[^>]*>[^<]*")
            Dim Attribute = Function(Name As String) WebUtility.HtmlDecode(Regex.Match(Tag.Value, "\b" & Name & "=""([^""]*)""").Groups(1).Value)
            If Attribute("name") <> "" AndAlso Attribute("type") <> "button" Then Form(Attribute("name")) = If(Tag.Value.StartsWith("<textarea"), WebUtility.HtmlDecode(Tag.Value.Substring(Tag.Value.IndexOf(">") + 1)), Attribute("value"))
        Next
    End Sub
End Class

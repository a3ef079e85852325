' Stand-in for the sign-in, which is another program's and is not rebuilt here.
' GET SignIn.axd?UserCode=..&HoCode=..&HoName=..&StoreCounter=..&ReturnUrl=.. signs in without a password:
' it fills those Session values (HoName only when given) and sends the user back to ReturnUrl.
' Without a UserCode it shows a form that asks for them.
Imports System.Web
Imports System.Web.SessionState

Public Class SignIn
    Implements IHttpHandler, IRequiresSessionState

    Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
        Get
            Return True
        End Get
    End Property

    Public Sub ProcessRequest(ByVal Context As HttpContext) Implements IHttpHandler.ProcessRequest
        Dim Query As Specialized.NameValueCollection = Context.Request.QueryString
        Dim ReturnUrl As String = If(Query("ReturnUrl"), "StoreReturnDirect.aspx")
        If String.IsNullOrEmpty(Query("UserCode")) Then
            Context.Response.Write("<html><body><h3>Sign in (stand-in)</h3><form method='get'><input type='hidden' name='ReturnUrl' value='" & HttpUtility.HtmlAttributeEncode(ReturnUrl) & "'/>" &
                "User <input name='UserCode' value='U1'/> Clinic <input name='HoCode' value='MH1'/> Clinic name <input name='HoName'/> Store <input name='StoreCounter' value='ST1'/> <input type='submit' value='Sign in'/></form></body></html>")
            Return
        End If
        Context.Session.Clear()
        For Each Name As String In {"UserCode", "HoCode", "HoName", "StoreCounter"}
            If Not String.IsNullOrEmpty(Query(Name)) Then Context.Session(Name) = Query(Name)
        Next
        Context.Response.Redirect(ReturnUrl)
    End Sub
End Class

Imports System.Globalization
Imports System.IO
Imports System.Web
Imports System.Web.UI

Namespace Cylaza.Mediware.CAS.Core
    Public Class GenFunction
        ''' <summary>Sends a request without a signed-in user to the sign-in page (setting SignInUrl), which sends it back.</summary>
        Public Sub CheckSession()
            Dim Context As HttpContext = HttpContext.Current
            If Context.Session("UserCode") Is Nothing Then
                Context.Response.Redirect(ConfigurationManager.AppSettings("SignInUrl") & "?ReturnUrl=" & HttpUtility.UrlEncode(Context.Request.RawUrl))
            End If
        End Sub

        ''' <summary>Runs Script in the browser when the page (or its update panel) arrives; OnReady waits for the document to be ready.</summary>
        Public Sub RunScript(ByVal Page As Page, ByVal Script As String, ByVal OnReady As Boolean)
            ScriptManager.RegisterStartupScript(Page, Page.GetType(), Script, If(OnReady, "$(function(){" & Script & "});", Script), True)
        End Sub

        Public Function GetDateString(ByVal Value As Date, ByVal Format As String) As String
            Return Value.ToString(Format, CultureInfo.InvariantCulture)
        End Function

        Public Function ConvertToDate(ByVal Value As String, ByRef Result As Date, ByVal Format As String) As Boolean
            Return Date.TryParseExact(Value, Format, CultureInfo.InvariantCulture, DateTimeStyles.None, Result)
        End Function

        ''' <summary>Appends the message and the exception to App_Data/Error.log.</summary>
        Public Sub AddToLogFile(ByVal Message As String, ByVal ex As Exception, ByVal UserCode As String, ByVal Remarks As String)
            Dim Folder As String = Path.Combine(HttpRuntime.AppDomainAppPath, "App_Data")
            Directory.CreateDirectory(Folder)
            File.AppendAllText(Path.Combine(Folder, "Error.log"), Date.Now.ToString("s") & " " & Message & " " & UserCode & " " & Remarks & Environment.NewLine & ex.ToString() & Environment.NewLine)
        End Sub
    End Class
End Namespace

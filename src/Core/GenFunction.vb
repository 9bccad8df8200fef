Namespace Cylaza.Mediware.CAS.Core
    Public Class GenFunction
        ''' <summary>Sends a request whose session has no user to the sign-in page (appSettings SignInUrl), which returns to it after.</summary>
        Public Sub CheckSession()
            Dim context As HttpContext = HttpContext.Current
            If context.Session("UserCode") Is Nothing Then
                context.Response.Redirect(ConfigurationManager.AppSettings("SignInUrl") & "?ReturnUrl=" & HttpUtility.UrlEncode(context.Request.RawUrl))
            End If
        End Sub

        Public Function ConvertToDate(ByVal sText As String, ByRef dtResult As DateTime, ByVal sFormat As String) As Boolean
            Return DateTime.TryParseExact(sText, sFormat, CultureInfo.InvariantCulture, DateTimeStyles.None, dtResult)
        End Function

        Public Function ConvertToTime(ByVal sText As String, ByRef dtResult As DateTime, ByVal sFormat As String) As Boolean
            Return ConvertToDate(sText, dtResult, sFormat)
        End Function

        ''' <summary>Runs a script in the browser, also after a partial postback: at the end of the form when bAtEnd, else before its controls.</summary>
        Public Sub RunScript(ByVal page As System.Web.UI.Page, ByVal sScript As String, ByVal bAtEnd As Boolean)
            Dim sKey As String = Guid.NewGuid().ToString()
            If bAtEnd Then
                System.Web.UI.ScriptManager.RegisterStartupScript(page, page.GetType(), sKey, sScript, True)
            Else
                System.Web.UI.ScriptManager.RegisterClientScriptBlock(page, page.GetType(), sKey, sScript, True)
            End If
        End Sub

        ''' <summary>Appends the message and the exception to App_Data/ErrorLog.txt.</summary>
        Public Sub AddToLogFile(ByVal sMessage As String, ByVal ex As Exception, ByVal sUserCode As String, ByVal sModule As String)
            Dim sFolder As String = HttpContext.Current.Server.MapPath("~/App_Data")
            Directory.CreateDirectory(sFolder)
            File.AppendAllText(Path.Combine(sFolder, "ErrorLog.txt"), String.Join(" | ", DateTime.Now.ToString("s"), sUserCode, sModule, sMessage, ex.ToString()) & Environment.NewLine)
        End Sub
    End Class
End Namespace

Imports System.Configuration
Imports System.Globalization
Imports System.IO
Imports System.Web
Imports System.Web.UI

Namespace Cylaza.Sysatro.CAS.Core

    Public Class GenFunction

        ''' <summary>Sends a request whose session has no UserCode to the sign-in page (appSettings LoginPage), which sends it back here.</summary>
        Public Sub CheckSession()
            Dim ctx As HttpContext = HttpContext.Current
            ' A missing key and an empty value both count as signed out.
            If ctx.Session("UserCode") Is Nothing OrElse ctx.Session("UserCode").ToString = "" Then
                ' The raw URL, URL-encoded, goes in ReturnUrl. Redirect ends the response by
                ' default, so nothing after this runs for such requests.
                ctx.Response.Redirect(VirtualPathUtility.ToAbsolute(ConfigurationManager.AppSettings("LoginPage")) & "?ReturnUrl=" & HttpUtility.UrlEncode(ctx.Request.RawUrl))
            End If
        End Sub

        ''' <summary>
        ''' With addScriptTag, the script is wrapped to run on jQuery's document ready. The key
        ''' joins the current second with a random number, so blocks registered within one second
        ''' usually get distinct keys.
        ''' </summary>
        Public Sub RunScript(ByVal Page As Page, ByVal Script As String, Optional ByVal addScriptTag As Boolean = False)
            If addScriptTag Then
                Script = "$(document).ready(function() {   " & Script & "});"
            End If
            ScriptManager.RegisterClientScriptBlock(Page, Page.GetType(), DateTime.Now.ToString("yyyyMMddHHmmss") & CStr(Rnd(1500)), Script, True)
        End Sub

        ''' <summary>
        ''' Parses only the exact sFormat under the invariant culture. On failure it returns False
        ''' and leaves dDate at DateTime.MinValue; for example, "31/02/2030" with "dd/MM/yyyy"
        ''' fails.
        ''' </summary>
        Public Function ConvertToDate(ByVal sDate As String, ByRef dDate As DateTime, ByVal sFormat As String) As Boolean
            Return DateTime.TryParseExact(sDate, sFormat, CultureInfo.InvariantCulture, DateTimeStyles.None, dDate)
        End Function

        Public Function GetDateString(ByVal dDate As DateTime, ByVal sFormat As String) As String
            Return dDate.ToString(sFormat, CultureInfo.InvariantCulture)
        End Function

        ''' <summary>Appends the message and the exception to App_Data/ErrorLog.txt.</summary>
        Public Sub AddToLogFile(ByVal Message As String, ByVal ex As Exception, ByVal UserCode As String, ByVal Remarks As String)
            ' Creates the folder if it is absent, then appends a timestamped line and ex.ToString.
            ' Because ex.ToString is called, ex must not be Nothing.
            Dim sFolder As String = HttpContext.Current.Server.MapPath("~/App_Data")
            Directory.CreateDirectory(sFolder)
            File.AppendAllText(Path.Combine(sFolder, "ErrorLog.txt"), DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) & " " & Message & " " & UserCode & " " & Remarks & Environment.NewLine & ex.ToString & Environment.NewLine)
        End Sub

    End Class

End Namespace

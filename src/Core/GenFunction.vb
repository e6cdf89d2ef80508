Imports System.Globalization
Imports System.IO
Imports System.Configuration

Namespace Cylaza.Mediware.CAS.Core
    Public Class GenFunction

        ''' <summary>Parses text exactly in the given format; False and value unchanged on empty or bad text.</summary>
        Public Function ConvertToDate(ByVal text As String, ByRef value As Date, ByVal format As String) As Boolean
            Dim parsed As Date
            If String.IsNullOrEmpty(text) OrElse Not Date.TryParseExact(text.Trim(), format, CultureInfo.InvariantCulture, DateTimeStyles.None, parsed) Then
                Return False
            End If
            value = parsed
            Return True
        End Function

        Public Function GetDateString(ByVal value As Date, ByVal format As String) As String
            Return value.ToString(format, CultureInfo.InvariantCulture)
        End Function

        ''' <summary>Appends one line to the log file named by the LogFile setting.</summary>
        Public Sub AddToLogFile(ByVal message As String, ByVal ex As Exception, ByVal detail1 As String, ByVal detail2 As String)
            Dim logPath As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, ConfigurationManager.AppSettings("LogFile"))
            File.AppendAllText(logPath, String.Join(vbTab, Date.Now.ToString("yyyy-MM-dd HH:mm:ss"), message, Convert.ToString(ex), detail1, detail2).Replace(vbCrLf, " ").Replace(vbLf, " ") & Environment.NewLine)
        End Sub

        ''' <summary>Sends a request whose session has no UserCode to the sign-in page.</summary>
        Public Sub CheckSession()
            Dim context As HttpContext = HttpContext.Current
            If context.Session("UserCode") Is Nothing Then
                context.Response.Redirect(ConfigurationManager.AppSettings("SignInUrl") & "?ReturnUrl=" & HttpUtility.UrlEncode(context.Request.RawUrl))
            End If
        End Sub
    End Class
End Namespace

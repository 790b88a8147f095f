Namespace Cylaza.Mediware.CAS.Core
    ''' <summary>Functions the pages share: the session check, the error log and date parsing.</summary>
    Public Class GenFunction
        Private Shared ReadOnly LogLock As New Object

        ''' <summary>Sends a visitor with no signed-in user to the hospital system's sign-in, with the way back.</summary>
        Public Sub CheckSession()
            Dim context As HttpContext = HttpContext.Current
            If String.IsNullOrEmpty(CStr(context.Session("UserCode"))) Then
                context.Response.Redirect("~/Login.aspx?ReturnUrl=" & HttpUtility.UrlEncode(context.Request.RawUrl))
            End If
        End Sub

        ''' <summary>Appends the message, any further details and the exception to ErrorLog.txt in the data directory (App_Data).</summary>
        Public Sub AddToLogFile(message As String, ex As Exception, ParamArray details() As String)
            Dim entry As String = String.Join(" ", {Date.Now.ToString("yyyy-MM-dd HH:mm:ss"), message}.Concat(details.Where(Function(d) d <> ""))) & vbLf & ex.ToString() & vbLf
            SyncLock LogLock
                File.AppendAllText(Path.Combine(CStr(AppDomain.CurrentDomain.GetData("DataDirectory")), "ErrorLog.txt"), entry)
            End SyncLock
        End Sub

        ''' <summary>Parses <paramref name="text"/> in exactly <paramref name="format"/>; False when it does not fit.</summary>
        Public Function ConvertToDate(text As String, ByRef value As Date, format As String) As Boolean
            Return Date.TryParseExact(text, format, CultureInfo.InvariantCulture, DateTimeStyles.None, value)
        End Function
    End Class
End Namespace

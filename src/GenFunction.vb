Imports System.Globalization
Imports System.IO
Imports System.Web.Hosting
Imports System.Web.UI

Namespace Cylaza.Mediware.CAS

    ' Helpers shared by the store's pages.
    Public Class GenFunction

        ' Has the script run in the browser after a full or an UpdatePanel postback:
        ' as a startup script, or with atStartup False as a script block ahead of the form's controls.
        ' A full page writes the scripts one after another: each ends its own line.
        Public Sub RunScript(ByVal page As Page, ByVal script As String, ByVal atStartup As Boolean)
            If atStartup Then
                ScriptManager.RegisterStartupScript(page, page.GetType(), script, script + Environment.NewLine, True)
            Else
                ScriptManager.RegisterClientScriptBlock(page, page.GetType(), script, script + Environment.NewLine, True)
            End If
        End Sub

        ' Appends a line, and the exception if there is one, to the site's log file App_Data/ErrorLog.txt.
        Public Sub AddToLogFile(ByVal message As String, ByVal ex As Exception, Optional ByVal userCode As String = "", Optional ByVal formName As String = "")
            Dim line As String = Date.Now.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) + " " + userCode + " " + formName + " " + message + Environment.NewLine
            If ex IsNot Nothing Then line += ex.ToString() + Environment.NewLine
            File.AppendAllText(HostingEnvironment.MapPath("~/App_Data/ErrorLog.txt"), line)
        End Sub

        ' A date given as Date, date text or DBNull, in the format given; "" when there is none.
        Public Function GetDateString(ByVal value As Object, ByVal format As String) As String
            Dim d As Date
            If TypeOf value Is Date Then
                d = value
            ElseIf IsDBNull(value) OrElse Not Date.TryParse(CStr(value), d) Then
                Return ""
            End If
            Return d.ToString(format, CultureInfo.InvariantCulture)
        End Function

        ' Reads text written in the format given into value; False, and value left as it was, when it is no such date.
        Public Function ConvertToDate(ByVal text As String, ByRef value As Date, ByVal format As String) As Boolean
            Dim d As Date
            If Not Date.TryParseExact(text, format, CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then Return False
            value = d
            Return True
        End Function

    End Class

End Namespace

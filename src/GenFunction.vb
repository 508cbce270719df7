Imports System.IO
Imports System.Web
Imports System.Web.UI

Public Class GenFunction

    ''' <summary>
    ''' Without a UserCode in the session the request goes to the login page; passing False to
    ''' Redirect ends no thread, and CompleteRequest then skips the rest of the pipeline to
    ''' EndRequest.
    ''' </summary>
    Public Sub CheckSession()
        If HttpContext.Current.Session("UserCode") Is Nothing Then
            HttpContext.Current.Response.Redirect("~/Login.aspx", False)
            HttpContext.Current.ApplicationInstance.CompleteRequest()
        End If
    End Sub

    ' Registered with the ScriptManager, so the script also runs after the UpdatePanel's partial postbacks.
    Public Sub RunScript(ByVal objPage As Page, ByVal sScript As String, ByVal bAddScriptTags As Boolean)
        ' sScript is also the registration key, so the same script text registered twice for one
        ' page is emitted only once.
        ScriptManager.RegisterStartupScript(objPage, objPage.GetType(), sScript, sScript, bAddScriptTags)
    End Sub

    Public Sub AddToLogFile(ByVal sMessage As String, ByVal ex As Exception, ByVal sPageName As String, ByVal sUserCode As String)
        Dim sFolder As String = HttpContext.Current.Server.MapPath("~/App_Data")
        Directory.CreateDirectory(sFolder)
        ' Each entry is one header line (local 24-hour time, page, user, message) followed by the
        ' exception's full text; CreateDirectory does nothing when the folder already exists.
        File.AppendAllText(Path.Combine(sFolder, "ErrorLog.txt"), Date.Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & sPageName & " " & sUserCode & " " & sMessage & Environment.NewLine & ex.ToString & Environment.NewLine)
    End Sub

    Public Function GetDateString(ByVal dtValue As Object, ByVal sFormat As String) As String
        ' sFormat is a .NET date format string such as yyyy-MM-dd; a string dtValue is parsed by
        ' CDate with the current culture.
        Return CDate(dtValue).ToString(sFormat)
    End Function
End Class

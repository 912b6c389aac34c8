Namespace Cylaza.Sysatro.CAS.Core
    Public Class GenFunction
        ''' <summary>
        ''' The format is a .NET date format string applied under the current culture, so both
        ''' standard letters and custom patterns work.
        ''' </summary>
        Public Function GetDateString(ByVal dateValue As Date, ByVal format As String) As String
            Return dateValue.ToString(format)
        End Function

        ''' <summary>
        ''' Appends the message and the exception to App_Data/ErrorLog.txt under the web root.
        ''' </summary>
        Public Sub AddToLogFile(ByVal message As String, ByVal ex As Exception, ByVal pageName As String, ByVal userCode As String)
            Dim folder As String = HttpContext.Current.Server.MapPath("~/App_Data")
            ' CreateDirectory does nothing when App_Data already exists, so the first logged error
            ' also creates the folder.
            Directory.CreateDirectory(folder)
            ' Each entry is a timestamped line of message, page and user, followed by the
            ' exception's full text; AppendAllText creates the file when it is absent.
            File.AppendAllText(Path.Combine(folder, "ErrorLog.txt"), DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss ") & message & " " & pageName & " " & userCode & Environment.NewLine & ex.ToString() & Environment.NewLine)
        End Sub
    End Class
End Namespace

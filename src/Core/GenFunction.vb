Namespace Cylaza.Mediware.CAS.Core
    ''' <summary>General helpers of the page: the error log and date text.</summary>
    Public Class GenFunction
        ''' <summary>Appends the message and the exception to App_Data/ErrorLog.txt.</summary>
        Public Sub AddToLogFile(ByVal message As String, ByVal ex As Exception, ByVal source As String, ByVal extra As String)
            Dim folder As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "App_Data")
            IO.Directory.CreateDirectory(folder)
            IO.File.AppendAllText(IO.Path.Combine(folder, "ErrorLog.txt"), Date.Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & message & " " & source & " " & extra & vbLf & If(ex Is Nothing, "", ex.ToString() & vbLf))
        End Sub

        ''' <summary>Parses text in exactly the given format; blank or unreadable text leaves the date as it was.</summary>
        Public Sub ConvertToDate(ByVal text As String, ByRef value As Date, ByVal format As String)
            If String.IsNullOrWhiteSpace(text) Then Return
            Dim parsed As Date
            If Date.TryParseExact(text.Trim(), format, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, parsed) Then value = parsed
        End Sub

        Public Function GetDateString(ByVal value As Object, ByVal format As String) As String
            If value Is Nothing OrElse IsDBNull(value) Then Return ""
            Return CDate(value).ToString(format, Globalization.CultureInfo.InvariantCulture)
        End Function
    End Class
End Namespace

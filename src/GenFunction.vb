Namespace CylazaFx
    Public Class GenFunction

        ' Parses strDate in exactly the format given; text that doesn't fit leaves dtDate as it was.
        Public Sub ConvertToDate(ByVal strDate As String, ByRef dtDate As DateTime, ByVal strFormat As String)
            Dim dtParsed As DateTime
            If DateTime.TryParseExact(strDate, strFormat, CultureInfo.InvariantCulture, DateTimeStyles.None, dtParsed) Then
                dtDate = dtParsed
            End If
        End Sub

        ' Appends one entry to App_Data/ErrorLog.txt; a failure to write is swallowed.
        Public Sub AddToLogFile(ByVal strMessage As String, ByVal ex As Exception, ByVal strInfo1 As String, ByVal strInfo2 As String)
            Try
                Dim stEntry As New StringBuilder
                stEntry.AppendLine(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & strMessage)
                If ex IsNot Nothing Then stEntry.AppendLine(ex.ToString())
                If Len(strInfo1) > 0 Then stEntry.AppendLine(strInfo1)
                If Len(strInfo2) > 0 Then stEntry.AppendLine(strInfo2)
                File.AppendAllText(Path.Combine(HttpRuntime.AppDomainAppPath, "App_Data", "ErrorLog.txt"), stEntry.ToString())
            Catch
            End Try
        End Sub

    End Class
End Namespace

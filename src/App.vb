Imports System.Environment
Module App
    Public Enum Result
        Ok
        Failed
    End Enum

    ''' <summary>
    ''' Every Result member needs an entry here, or ResultText throws KeyNotFoundException.
    ''' </summary>
    Private ReadOnly EnumToStringMap As New Dictionary(Of Result, String) From {
    {Result.Ok, "OK"},
    {Result.Failed, "Failed"}
        }

    Public Function ResultText(res As Result) As String
        Return EnumToStringMap(res)
    End Function
    Public Function RecordRow(message As String, result As Result) As String
        ' The dots end the result at column 80. A 10-character message with "OK" gets 68 dots.
        ' A message too long for that still gets three dots.
        Dim Pad As Integer = Math.Max(80 - ResultText(result).Length, message.Length + 3)
        Return message.PadRight(Pad, "."c) & ResultText(result)
    End Function

    Public Sub Close(errMessage As String, Optional toConsole As String = vbNullChar)
        ' vbNullChar marks an omitted argument. The event log always receives errMessage, even
        ' when the console gets different text.
        If toConsole = vbNullChar Then
            Console.Error.WriteLine(errMessage)
        Else
            Console.Error.WriteLine(toConsole)
        End If
        WriteToLog(errMessage, EventLogEntryType.Error)
        [Exit](Result.Failed)
    End Sub

    Public Sub WriteToLog(eventMessage As String, eventType As EventLogEntryType)
        ' Any failure to open or write the event log is caught here and reported on standard
        ' error.
        Try
            Dim ev As New EventLog("Application") With {
            .Source = "Application"
        }
            ev.WriteEntry($"WAPI-TXT: {eventMessage}", eventType)
        Catch ex As Exception
            Console.Error.WriteLine($"[Logging]: {ex.Message}")
            [Exit](1)
        End Try
    End Sub

End Module

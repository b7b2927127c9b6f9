''' <summary>
''' The process log: one line per message at or above Level (time, level, text), written to standard error.
''' </summary>
Public Class Logger

    Public Enum LogLevel
        Debug
        Information
        Warn
        [Error]
        Critical
        Fatal
    End Enum

    Private Shared ReadOnly WriteLock As New Object

    Public Shared Property Level As LogLevel = LogLevel.Information

    Public Shared Sub Log(Level As LogLevel, Format As String, ParamArray Args() As Object)
        LogIt(Level, Format, Args)
    End Sub

    ''' <summary>
    ''' Logs like Log and also hands the line to the attached trace listeners.
    ''' </summary>
    Public Shared Sub DiagnosticsLog(Level As LogLevel, Format As String, ParamArray Args() As Object)
        Dim line = LogIt(Level, Format, Args)
        If line IsNot Nothing Then Trace.WriteLine(line)
    End Sub

    ''' <summary>
    ''' Writes the message when Level is at or above the process level; returns the line written, else Nothing.
    ''' </summary>
    Public Shared Function LogIt(Level As LogLevel, Format As String, ParamArray Args() As Object) As String
        If Level < Logger.Level Then Return Nothing
        Dim text = If(Args Is Nothing OrElse Args.Length = 0, Format, String.Format(Format, Args))
        Dim line = String.Format("{0:yyyy-MM-dd HH:mm:ss.fff} {1,-11} {2}", Date.Now, Level, text)
        SyncLock WriteLock
            Console.Error.WriteLine(line)
        End SyncLock
        Return line
    End Function

    ''' <summary>
    ''' The exception's type and message, followed by those of each inner exception.
    ''' </summary>
    Public Shared Function ErrEx(ex As Exception) As String
        Dim parts As New List(Of String)
        Do While ex IsNot Nothing
            parts.Add(ex.GetType().Name & ": " & ex.Message)
            ex = ex.InnerException
        Loop
        Return String.Join(" --> ", parts)
    End Function

End Class

''' <summary>
''' Settings of the running process.
''' </summary>
Public Class NAProcess

    ''' <summary>
    ''' The level the process runs at: the one named on the command line as /LogLevel:&lt;name&gt;,
    ''' else the one given.
    ''' </summary>
    Public Shared Function ResolveLogLevel(Level As Logger.LogLevel) As Logger.LogLevel
        Const SWITCH As String = "/LogLevel:"
        Dim named As Logger.LogLevel

        For Each arg As String In Environment.GetCommandLineArgs()
            If arg.StartsWith(SWITCH, StringComparison.OrdinalIgnoreCase) AndAlso
                [Enum].TryParse(arg.Substring(SWITCH.Length), True, named) Then
                Return named
            End If
        Next

        Return Level
    End Function

End Class

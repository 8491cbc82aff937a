''' <summary>
''' WlanRSSI.exe started under Mono as the README starts it, on the given adapters, with stdin open
''' for taps and menu choices and its stdout read line by line.
''' </summary>
Friend Class RunningProgram
    Implements IDisposable

    Public ReadOnly Process As Process
    Private ReadOnly lines As New BlockingCollection(Of String)

    Public Sub New(ByVal adapters As Adapters)
        Dim info As New ProcessStartInfo("mono", "WlanRSSI.exe") With {
            .WorkingDirectory = AppDomain.CurrentDomain.BaseDirectory,
            .UseShellExecute = False,
            .RedirectStandardInput = True,
            .RedirectStandardOutput = True,
            .StandardOutputEncoding = Text.Encoding.UTF8}
        info.EnvironmentVariables("WLANRSSI_PROC") = adapters.Folder
        Process = Process.Start(info)
        AddHandler Process.OutputDataReceived, Sub(sender, e) If e.Data IsNot Nothing Then lines.Add(e.Data)
        Process.BeginOutputReadLine()
    End Sub

    Public Function NextLine() As String
        Dim line As String = Nothing
        If Not lines.TryTake(line, 20000) Then
            Throw New TimeoutException("no more output")
        End If
        Return line
    End Function

    ''' <summary>
    ''' Skips lines up to the first one that starts with start, and returns it.
    ''' </summary>
    Public Function WaitFor(ByVal start As String) As String
        Dim line As String = NextLine()
        Do Until line.StartsWith(start, StringComparison.Ordinal)
            line = NextLine()
        Loop
        Return line
    End Function

    Public Sub Send(ByVal line As String)
        Process.StandardInput.WriteLine(line)
        Process.StandardInput.Flush()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not Process.HasExited Then
            Process.Kill()
        End If
        Process.Dispose()
    End Sub

End Class

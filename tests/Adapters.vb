''' <summary>
''' A folder laid out like /proc (net/dev, net/wireless) that the coredll stand-in reads through
''' WLANRSSI_PROC, with the adapters and levels that a test gives.
''' </summary>
Friend Class Adapters
    Implements IDisposable

    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())

    Public Sub New(ByVal devices As String(), ByVal wireless As String())
        Directory.CreateDirectory(Path.Combine(Folder, "net"))
        Dim lines As String = "Inter-|   Receive |  Transmit" & vbLf & " face |bytes packets|bytes packets" & vbLf
        For Each name As String In devices
            lines &= "  " & name & ":       0       0        0       0" & vbLf
        Next
        File.WriteAllText(Path.Combine(Folder, "net", "dev"), lines)
        SetWireless(wireless)
    End Sub

    ''' <summary>
    ''' Each entry is "name level", such as "wlan0 -56".
    ''' </summary>
    Public Sub SetWireless(ByVal ParamArray wireless As String())
        Dim lines As String = "Inter-| sta-|   Quality        | WE" & vbLf & " face | tus | link level noise | 22" & vbLf
        For Each entry As String In wireless
            Dim parts As String() = entry.Split(" "c)
            lines &= " " & parts(0) & ": 0000   54.  " & parts(1) & ".  -256        0" & vbLf
        Next
        File.WriteAllText(Path.Combine(Folder, "net", "wireless"), lines)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Folder, True)
    End Sub

End Class

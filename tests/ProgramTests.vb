''' <summary>
''' What the program does, through the program as it runs.
''' </summary>
Public Class ProgramTests

    ''' <summary>
    ''' Every adapter appears in net/dev, but only entries passed to SetWireless give one a level,
    ''' so wlan0 can gain or lose a level without the device list changing.
    ''' </summary>
    Private Shared ReadOnly Wired As String() = {"lo", "eth0", "wlan0"}

    <Fact>
    Public Sub StartOpensTheDriverAndAddsTheTrayIconWithTipLevel()
        Using adapters As New Adapters(Wired, {}), program As New RunningProgram(adapters)
            Assert.Equal("driver UIO1: opened", program.NextLine())
            Assert.Matches("^tray add: icon 0x[0-9a-f]+, tip ""LEVEL""$", program.NextLine())
        End Using
    End Sub

    <Fact>
    Public Sub AnAdapterThatAppearsLaterIsFound()
        Using adapters As New Adapters(Wired, {}), program As New RunningProgram(adapters)
            program.WaitFor("tray add:")
            ' The level is written only after the program has run for a while with none, so the
            ' test shows that it keeps looking rather than checking once at start.
            Threading.Thread.Sleep(1500)
            adapters.SetWireless("wlan0 -56")
            Assert.Equal("tray modify: tip ""-56db""", program.WaitFor("tray modify: tip"))
        End Using
    End Sub

    <Fact>
    Public Sub TheIconFollowsTheLevelAndChangesOnlyWithIt()
        Using adapters As New Adapters(Wired, {"wlan0 -56"}), program As New RunningProgram(adapters)
            ' From "tray add: icon 0x1f, tip ..." the split keeps "tray add: icon 0x1f", and
            ' Substring(10) drops "tray add: " to leave "icon 0x1f" for comparing with later
            ' modify lines.
            Dim first As String = program.WaitFor("tray add:").Split(","c)(0).Substring(10)
            Dim good As String = program.NextLine()
            Assert.StartsWith("tray modify: icon ", good)
            Assert.NotEqual("tray modify: " & first, good)
            ' The tip line comes again with the same level while no icon line comes between, which
            ' shows the icon is sent only when its band changes.
            Assert.Equal("tray modify: tip ""-56db""", program.NextLine())
            Assert.Equal("tray modify: tip ""-56db""", program.NextLine())

            adapters.SetWireless("wlan0 -85")
            Dim weak As String = program.WaitFor("tray modify: icon ")
            Assert.NotEqual(good, weak)
            Assert.Equal("tray modify: tip ""-85db""", program.NextLine())

            ' With no wireless entries there is no level, and the icon goes back to the one shown
            ' at start.
            adapters.SetWireless()
            Assert.Equal("tray modify: " & first, program.WaitFor("tray modify: icon "))
        End Using
    End Sub

    <Fact>
    Public Sub TapOpensTheMenuAndAnotherLineClosesIt()
        Using adapters As New Adapters(Wired, {"wlan0 -56"}), program As New RunningProgram(adapters)
            program.WaitFor("tray add:")
            program.Send("tap")
            Assert.Equal("menu at (240, 294), flags 0x28:", program.WaitFor("menu at "))
            Assert.Equal("  1. WlanRSSI の終了", program.NextLine())
            ' "2" is not an item, so the menu closes and polling goes on.
            program.Send("2")
            program.WaitFor("menu closed")
            program.WaitFor("tray modify: tip")
            Assert.False(program.Process.HasExited)
        End Using
    End Sub

    <Fact>
    Public Sub ChoosingTheItemEndsTheProgram()
        Using adapters As New Adapters(Wired, {"wlan0 -56"}), program As New RunningProgram(adapters)
            program.WaitFor("tray add:")
            program.Send("tap")
            program.WaitFor("  1. ")
            program.Send("1")
            ' Ending closes the driver, then removes the tray icon, then destroys the menu, in
            ' that order.
            Assert.Equal("driver UIO1: closed", program.WaitFor("driver"))
            Assert.Equal("tray delete", program.NextLine())
            Assert.Equal("menu destroyed", program.NextLine())
            Assert.True(program.Process.WaitForExit(20000))
            Assert.Equal(0, program.Process.ExitCode)
        End Using
    End Sub

End Class

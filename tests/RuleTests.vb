''' <summary>
''' The rules inside Form1 that the program rests on: the signal bands and the walk over the bindings.
''' </summary>
Public Class RuleTests

    <Theory>
    <InlineData(0, 0)>
    <InlineData(-40, 4)>
    <InlineData(-60, 3)>
    <InlineData(-80, 2)>
    <InlineData(-100, 1)>
    <InlineData(-101, 0)>
    Public Sub GetSignalIndexMapsEachBandToItsIcon(ByVal signal As Integer, ByVal index As Integer)
        Dim getSignalIndex As MethodInfo = GetType(Form1).GetMethod("GetSignalIndex", BindingFlags.NonPublic Or BindingFlags.Instance)
        Using form As New Form1()
            Assert.Equal(index, getSignalIndex.Invoke(form, New Object() {signal}))
        End Using
    End Sub

    ''' <summary>
    ''' Loads a Form1 as the program does, which opens the driver and walks the bindings.
    ''' </summary>
    Private Shared Function DeviceNameOn(ByVal adapters As Adapters) As String
        Environment.SetEnvironmentVariable("WLANRSSI_PROC", adapters.Folder)
        Using form As New Form1()
            form.Show()
            form.Close()
            Return form.DeviceName
        End Using
    End Function

    <Fact>
    Public Sub TheWalkSkipsWiredBindingsAndKeepsTheFirstWirelessOne()
        Using adapters As New Adapters({"lo", "eth0", "wlan0", "wlan1"}, {"wlan1 -40", "wlan0 -70"})
            Assert.Equal("wlan0", DeviceNameOn(adapters))
        End Using
    End Sub

    <Fact>
    Public Sub TheWalkEndsAfterTheLastBindingWithNoWirelessAdapter()
        Using adapters As New Adapters({"lo", "eth0"}, {})
            Assert.Equal("", DeviceNameOn(adapters))
        End Using
    End Sub

End Class

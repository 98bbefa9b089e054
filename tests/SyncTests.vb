''' <summary>
''' Covers opening, syncing and closing. One fact lists the ports that two StandIn processes expose.
''' One opens a port and checks each value the sync reads against the options given to its StandIn.
''' One closes the port twice.
''' </summary>
Public Class SyncTests

    <Fact>
    Public Sub PortsListTheStandInAndAnUnlistedNameIsRefused()
        Using first As New StandIn("/dev/ttyUSB0"), second As New StandIn("/dev/ttyUSB1")
            Dim device As New SmartTrak.SmartTrak()
            ' SystemPorts is a table whose Name column holds the port paths, so the StandIn links
            ' show up there as well as in SystemPortsString.
            Dim listed = device.SystemPorts.Rows.Cast(Of DataRow)().Select(Function(row) CStr(row("Name")))
            Assert.Contains("/dev/ttyUSB0", listed)
            Assert.Contains("/dev/ttyUSB1", listed)
            Assert.Contains("/dev/ttyUSB1", device.SystemPortsString)
            ' One of the two differs from the port's default name.
            For Each port In {"/dev/ttyUSB0", "/dev/ttyUSB1"}
                device.ComportName = port
                Assert.Equal(port, device.ComportName)
            Next
            ' A name that is not in the list is refused: ComportName keeps the last accepted port,
            ' and the message shows the name upper-cased.
            device.ComportName = "/dev/ttyUSB98"
            Assert.Equal("/dev/ttyUSB1", device.ComportName)
            Assert.Equal("Invalid comport selected: /DEV/TTYUSB98", device.Messages)
        End Using
    End Sub

    <Fact>
    Public Sub OpenComSyncsAndReadsTheDevice()
        Using standIn As New StandIn("/dev/ttyUSB0", "--serial", "SN-77", "--firmware", "3.2", "--type", "M100", "--date", "2026-11-30",
                                     "--gas", "4", "--fullscale", "150", "--setpoint", "12.5", "--source", "2", "--output", "3",
                                     "--unit", "5", "--valve", "1", "--password", "42")
            Dim device As New SmartTrak.SmartTrak(7, "/dev/ttyUSB0")
            Dim completedFor As Object = Nothing
            AddHandler device.SyncCompleted, Sub(index) completedFor = index
            ' Before OpenCom the values read as -1 or empty, the same markers a dropped link
            ' leaves behind.
            Assert.Equal(-1, device.Flow)
            Assert.Equal("", device.SerialNumber)
            Assert.Equal("-1", device.GasTable(0))
            Assert.Equal("-1", device.Password)
            Try
                device.OpenCom()
                ' The port is open as soon as OpenCom returns, but the sync needs pumped messages.
                Assert.True(device.IsOpen)
                Assert.True(StandIn.Pump(Function() completedFor IsNot Nothing))
                Assert.Equal(7, completedFor)
                Assert.Equal(100, device.SyncProgress)
                Assert.True(device.Synced)
                Assert.Equal("SmartTrak 2", device.DeviceName)
                Assert.Equal("M100", device.Device)
                Assert.Equal("SN-77", device.SerialNumber)
                Assert.Equal("3.2", device.Firmware)
                Assert.Equal("2026-11-30", device.CalibrationDate)
                ' Option 4 reads back as index 3, the fourth gas Ar, whose full scale at the
                ' StandIn is 200.
                Assert.Equal(3, device.GasIndex)
                Assert.Equal("Air", device.GasTable(0))
                Assert.Equal("Ar", device.GasTable(3))
                Assert.Equal(200, device.FactoryFullScale)
                Assert.Equal(150, device.UserFullScale)
                Assert.Equal(12.5, device.SetPoint)
                ' Source 2, output 3, unit 5 and valve 1 map to these enum members.
                Assert.Equal(SmartTrak.SmartTrak.SetPointSources.Volts_0_to_5, device.SetPointSource)
                Assert.Equal(SmartTrak.SmartTrak.AnalogOutputTypes.Volts_1_To_5_or_4_To_20_mA, device.AnalogOutputType)
                Assert.Equal(SmartTrak.SmartTrak.FlowUnits.Ncc_m, device.FlowUnit)
                Assert.Equal(SmartTrak.SmartTrak.ValvePositions.Automatic, device.ValveMode)
                ' The StandIn pads the password to 0042, and the library reads it back as 42.
                Assert.Equal("42", device.Password)
                Assert.True(StandIn.Pump(Function() device.Flow = 12.5))
            Finally
                device.CloseCom()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub CloseComClosesOnceAndForgetsTheDevice()
        Using standIn As New StandIn("/dev/ttyUSB0")
            Dim device As New SmartTrak.SmartTrak()
            ' WithSynced closes the port when its job ends, so the checks below see the state
            ' CloseCom leaves.
            standIn.WithSynced(Sub(synced) device = synced)
            Assert.False(device.IsOpen)
            Assert.False(device.Synced)
            Assert.EndsWith("Closed", device.Messages)
            device.CloseCom()
            Assert.Equal("/dev/ttyUSB0 Already Closed", device.Messages)
        End Using
    End Sub
End Class

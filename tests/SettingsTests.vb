''' <summary>
''' Checks that each writable setting reaches a StandIn as a frame and reads back from its answers.
''' Values out of range, locked factory values and bad passwords are refused with a message and no
''' frame. Each fact writes a property, then pumps messages until the library's read-back, or a line
''' the StandIn printed for a frame it received, shows the change. A fixed half-second pump comes
''' before each check that a frame was not sent.
''' </summary>
Public Class SettingsTests

    <Fact>
    Public Sub SetPointReachesTheDeviceAndTheFlowFollows()
        Using standIn As New StandIn("/dev/ttyUSB0")
            standIn.WithSynced(Sub(device)
                                   device.SetPoint = 30
                                   ' The StandIn halves the gap to the setpoint every 100 ms and
                                   ' snaps to it once the gap is below 0.0005. From 10 to 30 that
                                   ' takes 16 steps, about 1.6 s, so exact equality with 30 does
                                   ' arrive.
                                   Assert.True(StandIn.Pump(Function() device.SetPoint = 30 AndAlso device.Flow = 30))
                                   Assert.True(standIn.Printed("got !Setr30"))
                                   ' With True the same value goes out under the Sinv tag instead
                                   ' of Setr; the StandIn stores both under Sinv.
                                   device.SetPoint(True) = 0.5
                                   Assert.True(StandIn.Pump(Function() device.SetPoint = 0.5 AndAlso device.Flow = 0.5))
                                   Assert.True(standIn.Printed("got !Sinv0.5"))
                               End Sub)
        End Using
    End Sub

    <Fact>
    Public Sub ValveModeClosesAndReopensTheFlow()
        Using standIn As New StandIn("/dev/ttyUSB0", "--setpoint", "10")
            standIn.WithSynced(Sub(device)
                                   device.ValveMode = SmartTrak.SmartTrak.ValvePositions.Closed
                                   ' Closed has to reach the StandIn as valve code 2, the only
                                   ' code it answers with a target flow of 0; the valve counts it
                                   ' reports are the flow times 100, rounded.
                                   Assert.True(StandIn.Pump(Function() device.ValveMode = SmartTrak.SmartTrak.ValvePositions.Closed AndAlso device.Flow = 0 AndAlso device.ValveDACCounts = 0))
                                   device.ValveMode = SmartTrak.SmartTrak.ValvePositions.Automatic
                                   ' The flow goes back to the setpoint of 10, so the counts read
                                   ' 10 × 100 = 1000.
                                   Assert.True(StandIn.Pump(Function() device.ValveMode = SmartTrak.SmartTrak.ValvePositions.Automatic AndAlso device.Flow = 10 AndAlso device.ValveDACCounts = 1000))
                               End Sub)
        End Using
    End Sub

    <Fact>
    Public Sub SettingsReachTheDeviceAndReadBack()
        Using standIn As New StandIn("/dev/ttyUSB0", "--gas", "1")
            standIn.WithSynced(Sub(device)
                                   ' Send drops a frame still queued, so each setting waits for the one before it.
                                   device.SetPointSource = SmartTrak.SmartTrak.SetPointSources.mA_4_to_20
                                   Assert.True(StandIn.Pump(Function() device.SetPointSource = SmartTrak.SmartTrak.SetPointSources.mA_4_to_20))
                                   device.AnalogOutputType = SmartTrak.SmartTrak.AnalogOutputTypes.Volts_0_To_5_or_0_To_20_mA
                                   ' Settings go out with a leading ! and the enum's number: 4 for
                                   ' this output type here, and 27 for kg_H below.
                                   Assert.True(StandIn.Pump(Function() standIn.Printed("got !Outi4")))
                                   device.FlowUnit = SmartTrak.SmartTrak.FlowUnits.kg_H
                                   Assert.True(StandIn.Pump(Function() standIn.Printed("got !Unti27")))
                                   device.GasIndex = 9
                                   ' Index 9 goes out as Gasi10, one above the index, and selects
                                   ' the StandIn's tenth gas, N2O.
                                   Assert.True(StandIn.Pump(Function() device.GasIndex = 9))
                                   Assert.Equal(SmartTrak.SmartTrak.AnalogOutputTypes.Volts_0_To_5_or_0_To_20_mA, device.AnalogOutputType)
                                   Assert.Equal(SmartTrak.SmartTrak.FlowUnits.kg_H, device.FlowUnit)
                                   Assert.Equal("N2O", device.GasTable())
                                   device.GasIndex = 12
                                   ' 12 lies outside the ten gases, so the index stays 9 and no
                                   ' frame is sent.
                                   StandIn.Pump(Function() False, 0.5)
                                   Assert.Equal(9, device.GasIndex)
                                   Assert.False(standIn.Printed("got !Gasi13"))
                               End Sub)
        End Using
    End Sub

    <Fact>
    Public Sub UserFullScaleStaysBelowTheFactoryOneWhichIsLocked()
        Using standIn As New StandIn("/dev/ttyUSB0", "--gas", "1", "--fullscale", "80")
            standIn.WithSynced(Sub(device)
                                   ' Gas 1 is the StandIn's first gas, whose full scale of 100
                                   ' becomes the factory value.
                                   Assert.Equal(100, device.FactoryFullScale)
                                   ' A decimal comma culture still sends a dot.
                                   Dim culture = Thread.CurrentThread.CurrentCulture
                                   Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
                                   Try
                                       device.UserFullScale = 60.5
                                   Finally
                                       Thread.CurrentThread.CurrentCulture = culture
                                   End Try
                                   Assert.True(StandIn.Pump(Function() standIn.Printed("got !Fscl60.5")))
                                   ' 150 is above the factory value of 100, so the user full scale
                                   ' keeps 60.5 and nothing is sent.
                                   device.UserFullScale = 150
                                   Assert.Equal(60.5, device.UserFullScale)
                                   ' Factory values and the gas table are locked: both writes only
                                   ' leave a message, as the later reads of 100 and N2 show.
                                   device.FactoryFullScale = 5
                                   Assert.Equal("Factory Functions Not Availible", device.Messages)
                                   device.GasTable(1) = "Xe"
                                   Assert.Equal("Factory Functions Not Availible", device.Messages)
                                   StandIn.Pump(Function() False, 0.5)
                                   Assert.False(standIn.Printed("got !Fscl150"))
                                   Assert.Equal(60.5, device.UserFullScale)
                                   Assert.Equal(100, device.FactoryFullScale)
                                   Assert.Equal("N2", device.GasTable(1))
                               End Sub)
        End Using
    End Sub

    <Fact>
    Public Sub PasswordTakesFourDigitsOnly()
        Using standIn As New StandIn("/dev/ttyUSB0", "--password", "1234")
            standIn.WithSynced(Sub(device)
                                   ' Two digits are accepted and sent zero-padded to four as
                                   ' Xwrd0042, with no leading !, while the property reads back
                                   ' 42.
                                   device.Password = "42"
                                   Assert.Equal("Password changed", device.Messages)
                                   Assert.True(StandIn.Pump(Function() device.Password = "42"))
                                   Assert.True(StandIn.Pump(Function() standIn.Printed("got Xwrd0042")))
                                   ' The four-digit form is refused too, with a message different
                                   ' from the one for 12345, which lies beyond 0000 to 9999.
                                   device.Password = "0042"
                                   Assert.Equal("Failed to change password, invalid combination", device.Messages)
                                   device.Password = "12345"
                                   Assert.Equal("Failed to change password, out of range (0000 - 9999)", device.Messages)
                               End Sub)
        End Using
    End Sub

    <Fact>
    Public Sub VersionAndDescription()
        ' Runs without any port or StandIn.
        Dim device As New SmartTrak.SmartTrak()
        Assert.Equal("SmartTrak Communication Version 1.1.0.0", device.Version)
        Assert.Equal("64", device.Version(True))
        device.SmartTrakDescription = "Line 3 inlet"
        Assert.Equal("Line 3 inlet", device.SmartTrakDescription)
    End Sub
End Class

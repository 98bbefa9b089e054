''' <summary>
''' Tests how the library loses and regains a device. Each fact opens a StandIn process, silences it
''' with a quiet command or changes the port, and pumps the test thread's messages until the
''' library's state changes. Silence longer than ResyncTimeOut clears the device's values, and a
''' resync then runs and raises SyncCompleted. A timeout of 0 stops that resync, and a SmartTrak 1
''' ends its sync with a notice.
''' </summary>
Public Class LinkTests

    <Fact>
    Public Sub DroppedLinkClearsTheDeviceAndResyncsWhenItSpeaksAgain()
        Using standIn As New StandIn("/dev/ttyUSB0", "--serial", "SN-1", "--setpoint", "10")
            standIn.WithSynced(Sub(device)
                                   Dim completions = 0
                                   AddHandler device.SyncCompleted, Sub(index) completions += 1
                                   ' The StandIn now neither sends nor reads frames for 4 s, twice
                                   ' the default 2000 ms timeout, so the library has to notice the
                                   ' gap while it lasts.
                                   standIn.Say("quiet 4000")
                                   Assert.True(StandIn.Pump(Function() Not device.Synced))
                                   Assert.Equal(-1, device.Flow)
                                   Assert.Equal("", device.SerialNumber)
                                   ' The StandIn starts sending again once the quiet spell ends;
                                   ' the 20 s pump deadline covers the 4 s wait.
                                   Assert.True(StandIn.Pump(Function() completions = 1))
                                   Assert.Equal("SN-1", device.SerialNumber)
                                   ' The StandIn keeps moving its flow during the silence and only
                                   ' stops sending it, so the flow it sends after the resync is
                                   ' already at the setpoint of 10.
                                   Assert.True(StandIn.Pump(Function() device.Flow = 10))
                               End Sub)
        End Using
    End Sub

    <Fact>
    Public Sub ResyncTimeOutSetsTheTimeoutAndZeroSwitchesAutoResyncOff()
        Using standIn As New StandIn("/dev/ttyUSB0", "--setpoint", "10")
            standIn.WithSynced(Sub(device)
                                   Dim completions = 0
                                   AddHandler device.SyncCompleted, Sub(index) completions += 1
                                   device.ResyncTimeOut = -5
                                   Assert.Equal("Invalid value for ReSyncTimeout", device.Messages)
                                   Assert.Equal(2000, device.ResyncTimeOut)
                                   device.ResyncTimeOut = 500
                                   ' 0 is not stored as the timeout, because the 500 set before
                                   ' still reads back; the rest of the fact checks that 0 switched
                                   ' automatic resync off.
                                   device.ResyncTimeOut = 0
                                   Assert.Equal(500, device.ResyncTimeOut)
                                   Assert.True(StandIn.Pump(Function() device.Flow = 10))
                                   ' Silent for less than the default 2000 ms, more than the 500 ms set.
                                   standIn.Say("quiet 1500")
                                   ' Flow falls to -1 once 500 ms pass without frames, yet Synced
                                   ' stays True, and during one more second of pumping no sync
                                   ' starts and SyncCompleted never fires.
                                   Assert.True(StandIn.Pump(Function() device.Flow = -1))
                                   Assert.True(device.Synced)
                                   Assert.True(StandIn.Pump(Function() device.Flow = 10))
                                   StandIn.Pump(Function() False, 1)
                                   Assert.False(device.SyncInProgress)
                                   Assert.Equal(0, completions)
                               End Sub)
        End Using
    End Sub

    <Fact>
    Public Sub SyncRunsANewSyncToItsEnd()
        Using standIn As New StandIn("/dev/ttyUSB0")
            standIn.WithSynced(Sub(device)
                                   Dim completions = 0
                                   AddHandler device.SyncCompleted, Sub(index) completions += 1
                                   ' Sync changes both flags before it returns, without any
                                   ' message pumping; the completion comes later.
                                   device.Sync()
                                   Assert.True(device.SyncInProgress)
                                   Assert.False(device.Synced)
                                   Assert.True(StandIn.Pump(Function() completions = 1))
                                   Assert.False(device.SyncInProgress)
                                   Assert.True(device.Synced)
                                   Assert.Equal(100, device.SyncProgress)
                               End Sub)
        End Using
    End Sub

    <Fact>
    Public Sub RenamingAnOpenPortSyncsWithTheOtherDevice()
        Using first As New StandIn("/dev/ttyUSB0", "--serial", "SN-1"), second As New StandIn("/dev/ttyUSB1", "--serial", "SN-2")
            first.WithSynced(Sub(device)
                                 Assert.Equal("SN-1", device.SerialNumber)
                                 ' Renaming keeps the port open and moves it to the second
                                 ' StandIn; SN-2 can only come from that process.
                                 device.ComportName = "/dev/ttyUSB1"
                                 Assert.True(device.IsOpen)
                                 Assert.Equal("/dev/ttyUSB1", device.ComportName)
                                 Assert.True(StandIn.Pump(Function() device.Synced))
                                 Assert.Equal("SN-2", device.SerialNumber)
                             End Sub)
        End Using
    End Sub

    <Fact>
    Public Sub SmartTrak1SyncShowsItsNotice()
        Using standIn As New StandIn("/dev/ttyUSB0", "--family", "1", "--serial", "ID-9")
            Dim device As New SmartTrak.SmartTrak(3, "/dev/ttyUSB0")
            Dim completedFor As Object = Nothing
            Dim notices As New List(Of String)
            ' SyncCompleted hands back the index given to the constructor, even when the sync ends
            ' in a notice.
            AddHandler device.SyncCompleted, Sub(index) completedFor = index
            ' Closes each message box as it shows, noting its text (held by Mono's MessageBoxForm).
            Dim closer As New Windows.Forms.Timer With {.Interval = 100}
            AddHandler closer.Tick, Sub()
                                        For Each box In Application.OpenForms.Cast(Of Form)().Where(Function(form) form.GetType().Name = "MessageBoxForm").ToList()
                                            notices.Add(CStr(box.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(box)))
                                            box.Close()
                                        Next
                                    End Sub
            ' A message box waits for a click, so this timer keeps the pump below from stalling on
            ' it.
            closer.Start()
            Try
                device.OpenCom()
                Assert.True(StandIn.Pump(Function() notices.Count = 1))
                Assert.Equal("Cannot Sync: SmartTrak 1 not yet supported.", notices(0))
                Assert.Equal(3, completedFor)
                Assert.Equal("SmartTrak 1", device.DeviceName)
                Assert.Equal("ID-9", device.SerialNumber)
                device.SetPoint = 7
                ' The SmartTrak 1 setpoint goes out as Sinv with no leading !, unlike the !Setr
                ' frame a SmartTrak 2 gets.
                Assert.True(StandIn.Pump(Function() standIn.Printed("got Sinv7")))
            Finally
                ' Runs even when an assertion throws, before Using ends the StandIn process.
                closer.Stop()
                device.CloseCom()
            End Try
        End Using
    End Sub
End Class

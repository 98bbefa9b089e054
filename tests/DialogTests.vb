''' <summary>
''' Tests the port dialog on the test thread itself. Choose starts a Windows Forms timer before
''' calling SelectComPort and pumps no messages of its own, so the timer can only tick while
''' SelectComPort runs. Each tick looks for the ComSelector form; once it finds it, it picks a port
''' in the list and clicks OK or Cancel. The fact uses this to show that Cancel keeps the earlier
''' port name and OK takes the chosen one.
''' </summary>
Public Class DialogTests

    ' Shows the dialog and, once it is up, picks the port in its list and presses OK or Cancel.
    Private Shared Sub Choose(device As SmartTrak.SmartTrak, port As String, accept As Boolean)
        Dim listed As New List(Of String)
        Dim person As New Windows.Forms.Timer With {.Interval = 200}
        AddHandler person.Tick, Sub()
                                    Dim dialog = Application.OpenForms.OfType(Of SmartTrak.ComSelector)().FirstOrDefault()
                                    If dialog Is Nothing Then Exit Sub
                                    ' Stopped before the click, so a tick that comes while the
                                    ' dialog closes does not act on it again.
                                    person.Stop()
                                    Dim list = CType(dialog.Controls.Find("cmbComPort", True)(0), ComboBox)
                                    listed.AddRange(list.Items.Cast(Of Object)().Select(Function(item) list.GetItemText(item)))
                                    list.SelectedIndex = list.FindStringExact(port)
                                    Dim button = If(accept, dialog.AcceptButton, dialog.CancelButton)
                                    button.PerformClick()
                                End Sub
        person.Start()
        device.SelectComPort()
        person.Stop()
        ' Both sides are sorted, so only the set of names has to match the library's port list,
        ' not their order.
        Assert.Equal(device.SystemPortsString.OrderBy(Function(name) name), listed.OrderBy(Function(name) name))
    End Sub

    <Fact>
    Public Sub SelectComPortTakesTheChosenPortOnOkOnly()
        Using first As New StandIn("/dev/ttyUSB0"), second As New StandIn("/dev/ttyUSB1")
            Dim device As New SmartTrak.SmartTrak()
            device.ComportName = "/dev/ttyUSB0"
            Choose(device, "/dev/ttyUSB1", accept:=False)
            Assert.Equal("/dev/ttyUSB0", device.ComportName)
            Choose(device, "/dev/ttyUSB1", accept:=True)
            Assert.Equal("/dev/ttyUSB1", device.ComportName)
        End Using
    End Sub
End Class

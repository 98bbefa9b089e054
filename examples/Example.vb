' Example: opens a SmartTrak, waits for its sync, prints what it is, sets a setpoint and watches the flow.
' Usage: mono Example.exe [port [setpoint]]; without a port, a dialog offers the system's ports.
Module Example
    Sub Main(args As String())
        Dim device As New SmartTrak.SmartTrak()
        If args.Length > 0 Then device.ComportName = args(0) Else device.SelectComPort()
        Dim setPoint = If(args.Length > 1, Val(args(1)), 10)
        Dim synced = False
        AddHandler device.SyncCompleted, Sub(index) synced = True

        device.OpenCom()
        Console.WriteLine(device.Messages)
        If Not Pump(30, Function() synced) Then
            Console.WriteLine("No sync with a device on " & device.ComportName)
            Environment.Exit(1)
        End If

        Console.WriteLine("Device:           " & device.DeviceName & " " & device.Device)
        Console.WriteLine("Serial number:    " & device.SerialNumber)
        Console.WriteLine("Firmware:         " & device.Firmware)
        Console.WriteLine("Calibration date: " & device.CalibrationDate)
        Console.WriteLine("Gas:              " & device.GasTable())
        Console.WriteLine("Full scale:       factory " & device.FactoryFullScale & ", user " & device.UserFullScale)

        device.SetPoint = setPoint
        Console.WriteLine("Setpoint:         " & setPoint)
        For i = 1 To 5
            Pump(0.5)
            Console.WriteLine("Flow:             " & device.Flow)
        Next
        device.CloseCom()
    End Sub

    ' The library works on Windows Forms timers, so this thread handles its messages while it waits:
    ' until done() holds (True), or for the given seconds (False).
    Private Function Pump(seconds As Double, Optional done As Func(Of Boolean) = Nothing) As Boolean
        Dim deadline = Date.Now.AddSeconds(seconds)
        Do Until done IsNot Nothing AndAlso done()
            If Date.Now > deadline Then Return False
            Application.DoEvents()
            Thread.Sleep(10)
        Loop
        Return True
    End Function
End Module

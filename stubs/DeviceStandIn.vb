' Stand-in for the mass flow controller, not the device: it plays one SmartTrak on a pseudo-terminal
' so that the library, its tests and its example run on a machine without the device. It answers as
' ../shared/device-protocol.md describes.
'
' Usage: mono DeviceStandIn.exe /dev/ttyUSB0 [--family 1] [--serial S] [--firmware F] [--type T]
'        [--maker M] [--date D] [--gas 1-10] [--span S] [--fullscale F] [--setpoint F] [--source N]
'        [--output N] [--unit N] [--valve N] [--password NNNN]
' Standard input: "quiet <ms>" sends and hears nothing for that long; "exit" removes the link and ends.
' Standard output: "ready <path>" once the link stands, then "got <frame>" for each frame received.
Module DeviceStandIn
    <DllImport("libc", SetLastError:=True)> Private Function posix_openpt(flags As Integer) As Integer
    End Function
    <DllImport("libc")> Private Function grantpt(fd As Integer) As Integer
    End Function
    <DllImport("libc")> Private Function unlockpt(fd As Integer) As Integer
    End Function
    <DllImport("libc")> Private Function ptsname(fd As Integer) As IntPtr
    End Function
    <DllImport("libc", EntryPoint:="open")> Private Function OpenPath(path As String, flags As Integer) As Integer
    End Function
    <DllImport("libc")> Private Function read(fd As Integer, buffer As Byte(), count As IntPtr) As IntPtr
    End Function
    <DllImport("libc")> Private Function write(fd As Integer, buffer As Byte(), count As IntPtr) As IntPtr
    End Function
    <DllImport("libc")> Private Function symlink(target As String, link As String) As Integer
    End Function
    <DllImport("libc")> Private Function unlink(path As String) As Integer
    End Function
    <DllImport("libc")> Private Function tcgetattr(fd As Integer, termios As Byte()) As Integer
    End Function
    <DllImport("libc")> Private Sub cfmakeraw(termios As Byte())
    End Sub
    <DllImport("libc")> Private Function tcsetattr(fd As Integer, action As Integer, termios As Byte()) As Integer
    End Function
    <DllImport("libc")> Private Function ioctl(fd As Integer, request As Integer, ByRef count As Integer) As Integer
    End Function
    <DllImport("libc")> Private Function tcflush(fd As Integer, queue As Integer) As Integer
    End Function

    Private Const O_RDWR As Integer = 2, O_NOCTTY As Integer = &H100, FIONREAD As Integer = &H541B

    Private Master, Slave, Family As Integer
    Private LinkPath As String
    Private ReadOnly Held As New Dictionary(Of String, String) From {
        {"Srnm", "ST2-4711"}, {"Vern", "2.1.3"}, {"Mfgn", "100-0815"}, {"Type", "C100L"},
        {"Date", "2026-08-01"}, {"Gasi", "1"}, {"Gass", "1"}, {"Fscl", "80"}, {"Sinv", "10"},
        {"Sini", "1"}, {"Outi", "1"}, {"Unti", "17"}, {"Vlvi", "1"}, {"Xwrd", "1234"}}
    Private ReadOnly OptionTags As New Dictionary(Of String, String) From {
        {"serial", "Srnm"}, {"firmware", "Vern"}, {"maker", "Mfgn"}, {"type", "Type"}, {"date", "Date"},
        {"gas", "Gasi"}, {"span", "Gass"}, {"fullscale", "Fscl"}, {"setpoint", "Sinv"}, {"source", "Sini"},
        {"output", "Outi"}, {"unit", "Unti"}, {"valve", "Vlvi"}, {"password", "Xwrd"}}
    Private ReadOnly GasNames As String() = {"Air", "N2", "O2", "Ar", "CO2", "He", "H2", "CH4", "C2H6", "N2O"}
    Private ReadOnly GasFullScales As Double() = {100, 100, 50, 200, 20, 500, 1000, 10, 5, 2}
    Private ReadOnly Outgoing As New BlockingCollection(Of Byte())
    Private ReadOnly Lock As New Object
    Private QuietUntil As Date
    Private Streaming As Boolean = True
    Private ActualFlow As Double

    Sub Main(args As String())
        LinkPath = args(0)
        Family = 2
        For i = 1 To args.Length - 2 Step 2
            Dim name = args(i).TrimStart("-"c)
            If name = "family" Then Family = CInt(args(i + 1)) Else Held(OptionTags(name)) = args(i + 1)
        Next
        Held("Xwrd") = CInt(Held("Xwrd")).ToString("0000")
        OpenTerminal()
        StartThread(AddressOf ReadFrames)
        StartThread(AddressOf WriteFrames)
        StartThread(AddressOf ReadCommands)
        Console.WriteLine("ready " & LinkPath)
        Do
            Thread.Sleep(100)
            If Family = 2 Then Stream()
        Loop
    End Sub

    Private Sub StartThread(work As ThreadStart)
        Dim worker As New Thread(work)
        worker.IsBackground = True
        worker.Start()
    End Sub

    ' A pseudo-terminal in raw mode, its slave side held open and linked at LinkPath.
    Private Sub OpenTerminal()
        Master = posix_openpt(O_RDWR Or O_NOCTTY)
        If Master < 0 OrElse grantpt(Master) <> 0 OrElse unlockpt(Master) <> 0 Then Throw New IOException("No pseudo-terminal: error " & Marshal.GetLastWin32Error())
        Dim slavePath = Marshal.PtrToStringAnsi(ptsname(Master))
        Slave = OpenPath(slavePath, O_RDWR Or O_NOCTTY)
        Dim termios(255) As Byte
        tcgetattr(Slave, termios)
        cfmakeraw(termios)
        tcsetattr(Slave, 0, termios)
        unlink(LinkPath)
        If symlink(slavePath, LinkPath) <> 0 Then Throw New IOException("Cannot link " & LinkPath & " to " & slavePath)
    End Sub

    Private Function Quiet() As Boolean
        Return Date.Now < QuietUntil
    End Function

    ' CRC-16, polynomial &H1021, start &HFFFF, most significant bit first; a byte of 0 or 13 is raised by one.
    Private Function Crc(data As Byte(), count As Integer) As Byte()
        Dim value As Integer = &HFFFF
        For i = 0 To count - 1
            value = value Xor (CInt(data(i)) << 8)
            For bit = 1 To 8
                value = If((value And &H8000) <> 0, (value << 1) Xor &H1021, value << 1) And &HFFFF
            Next
        Next
        Dim high = value >> 8, low = value And &HFF
        If high = 0 OrElse high = 13 Then high += 1
        If low = 0 OrElse low = 13 Then low += 1
        Return {CByte(high), CByte(low)}
    End Function

    Private Sub Answer(text As String)
        Dim body = Encoding.GetEncoding(1252).GetBytes(text)
        Outgoing.Add(body.Concat(Crc(body, body.Length)).Concat({CByte(13)}).ToArray())
    End Sub

    ' Writes each frame a byte at a time, about a millisecond apart as on a 9600 baud line, so a
    ' reader may find part of a frame. Bytes that nobody reads are lost, as on a line whose port is closed.
    Private Sub WriteFrames()
        For Each frame In Outgoing.GetConsumingEnumerable()
            If Quiet() Then Continue For
            Dim waiting As Integer
            If ioctl(Slave, FIONREAD, waiting) = 0 AndAlso waiting > 2048 Then tcflush(Slave, 0)
            For Each piece In frame
                write(Master, {piece}, New IntPtr(1))
                Thread.Sleep(1)
            Next
        Next
    End Sub

    Private Sub ReadFrames()
        Dim buffer(255) As Byte, frame As New List(Of Byte)
        Do
            Dim count = read(Master, buffer, New IntPtr(buffer.Length)).ToInt32()
            If count <= 0 Then Thread.Sleep(10) : Continue Do
            For i = 0 To count - 1
                If buffer(i) <> 13 Then frame.Add(buffer(i)) : Continue For
                Dim bytes = frame.ToArray()
                frame.Clear()
                If bytes.Length < 3 OrElse Quiet() Then Continue For
                Dim check = Crc(bytes, bytes.Length - 2)
                If check(0) <> bytes(bytes.Length - 2) OrElse check(1) <> bytes(bytes.Length - 1) Then Continue For
                Dim text = Encoding.GetEncoding(1252).GetString(bytes, 0, bytes.Length - 2)
                Console.WriteLine("got " & text)
                SyncLock Lock
                    If Family = 1 Then Command1(text) Else Command2(text)
                End SyncLock
            Next
        Loop
    End Sub

    Private Sub ReadCommands()
        Do
            Dim line = Console.ReadLine()
            If line Is Nothing Then Exit Sub
            Dim words = line.Split(" "c)
            If words(0) = "quiet" Then QuietUntil = Date.Now.AddMilliseconds(CDbl(words(1)))
            If words(0) = "exit" Then unlink(LinkPath) : Environment.Exit(0)
        Loop
    End Sub

    Private Function Number(value As Double) As String
        Return value.ToString("0.###", CultureInfo.InvariantCulture)
    End Function

    Private Function SelectedGas() As Integer
        Return CInt(Held("Gasi")) - 1
    End Function

    Private Function BridgeAndValve() As String
        Return "Ttda" & Number(2000 + ActualFlow * 10) & "," & Number(ActualFlow * 10) & ",25," & CInt(Math.Round(ActualFlow * 100))
    End Function

    ' SmartTrak 1: answers ?Sync and takes a setpoint; it does not stream.
    Private Sub Command1(text As String)
        If text = "?Sync" Then
            For Each reply In {"Sync", "Idsn" & Held("Srnm"), "Vers" & Held("Vern"), "Type$30", "Fsmx" & Number(GasFullScales(SelectedGas()))}
                Answer(reply)
            Next
        ElseIf text.StartsWith("Sinv") Then
            Held("Sinv") = text.Substring(4)
            Answer(text)
        End If
    End Sub

    Private Sub Command2(text As String)
        If text.StartsWith("?") Then
            If text = "?Sync" Then
                For Each key In {"Srnm", "Vern", "Mfgn", "Type", "Date", "Gasi", "Gass", "Fscl", "Sinv", "Sini", "Outi", "Unti", "Vlvi", "Xwrd"}
                    Answer(key & Held(key))
                Next
                For slot = 0 To 9
                    Answer("Gasn" & slot & GasNames(slot))
                Next
            ElseIf text.StartsWith("?Gasf") AndAlso Val(text.Substring(5)) >= 0 AndAlso Val(text.Substring(5)) <= 9 Then
                Answer("Gasf" & Number(GasFullScales(CInt(Val(text.Substring(5))))))
            ElseIf text = "?Ttda" Then
                Answer(BridgeAndValve())
            End If
            Return
        End If
        text = text.TrimStart("!"c)
        If text.Length < 4 Then Return
        Dim tag = text.Substring(0, 4), value = text.Substring(4)
        Select Case tag
            Case "Setr", "Sinv"
                Held("Sinv") = value
                Answer("Sinv" & value)
            Case "Vlvi", "Sini", "Outi", "Unti", "Gasi", "Fscl", "Xwrd"
                Held(tag) = value
                Answer(tag & value)
            Case "Strm"
                Streaming = (value = "On")
                Answer(text)
            Case "Ttda"
                Answer(BridgeAndValve())
        End Select
    End Sub

    ' Every 100 ms the flow moves half way to where the valve mode takes it; while streaming, it is sent.
    Private Sub Stream()
        SyncLock Lock
            Dim target = Val(Held("Sinv"))
            If Held("Vlvi") = "2" Then target = 0
            If Held("Vlvi") = "3" Then target = GasFullScales(SelectedGas())
            ActualFlow += (target - ActualFlow) / 2
            If Math.Abs(target - ActualFlow) < 0.0005 Then ActualFlow = target
            If Streaming And Not Quiet() Then
                Answer("Flsd" & Number(ActualFlow) & "," & Number(Val(Held("Sinv"))))
                Answer(BridgeAndValve())
            End If
        End SyncLock
    End Sub
End Module

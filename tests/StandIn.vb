' Test helpers: the device stand-in of stubs/ as a child process, and a pump for the library's
' Windows Forms timers, which tick only while the thread that made them handles its messages.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class StandIn
    Implements IDisposable

    Public ReadOnly Port As String
    Private ReadOnly Child As Process
    Private ReadOnly Lines As New List(Of String)

    Public Sub New(port As String, ParamArray options As String())
        Me.Port = port
        Dim info As New ProcessStartInfo("mono", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DeviceStandIn.exe") & " " & port & " " & String.Join(" ", options))
        info.UseShellExecute = False
        info.RedirectStandardInput = True
        info.RedirectStandardOutput = True
        Child = Process.Start(info)
        AddHandler Child.OutputDataReceived, Sub(sender, e)
                                                 SyncLock Lines
                                                     If e.Data IsNot Nothing Then Lines.Add(e.Data)
                                                 End SyncLock
                                             End Sub
        Child.BeginOutputReadLine()
        Assert.True(Pump(Function() Printed("ready " & port)), "The stand-in did not start on " & port)
    End Sub

    ' True once the stand-in has printed this line, such as "got !Setr30" for a frame it received.
    Public Function Printed(line As String) As Boolean
        SyncLock Lines
            Return Lines.Contains(line)
        End SyncLock
    End Function

    Public Sub Say(line As String)
        Child.StandardInput.WriteLine(line)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Say("exit")
        If Not Child.WaitForExit(5000) Then Child.Kill()
    End Sub

    ' Handles the thread's messages until the condition holds; False if the deadline passed first.
    Public Shared Function Pump(condition As Func(Of Boolean), Optional seconds As Double = 20) As Boolean
        Dim deadline = Date.Now.AddSeconds(seconds)
        Do Until condition()
            If Date.Now > deadline Then Return False
            Application.DoEvents()
            Thread.Sleep(5)
        Loop
        Return True
    End Function

    ' Runs a job on a library that has opened this stand-in's port and synced, and closes it after.
    Public Sub WithSynced(job As Action(Of SmartTrak.SmartTrak))
        Dim device As New SmartTrak.SmartTrak(0, port)
        Try
            device.OpenCom()
            Assert.True(Pump(Function() device.Synced), "No sync on " & port)
            job(device)
        Finally
            device.CloseCom()
        End Try
    End Sub
End Class

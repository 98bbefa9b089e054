' Drives a flow device over a serial port with a line-based protocol. Each command gets a
' two-character checksum from CRC100 and a carriage return, and each reply frame is checked the
' same way before dataprocessor stores its value by its four-letter tag. A 25 ms WinForms timer,
' or calls to the external timer methods, runs DataReader on every tick and counts ticks without a
' valid frame to detect a dropped link and react as ReSyncAuto says. Sync clears the cached values
' and starts SyncTimer, whose ticks send queries until the SyncTable flags for the needed replies
' are set, then turn streaming on and raise SyncCompleted. Public getters return cached values
' only while Synced, else a -1, "-1" or empty placeholder; some setters only send a command and
' wait for the device's reply to update the cache, others also update it at once.
Imports System.IO
Imports System.IO.Ports
Imports System.Windows.Forms


''' <summary>
''' One instance owns one serial port and talks to one device; MeIndex is handed back in
''' SyncCompleted so a caller holding several instances can tell which one finished.
''' </summary>
Public Class SmartTrak
    'Interface Variables and Enumerations
    '---------------------------------------------------------------------------------------------------------------------------------------------------
    Private Vers As String = "SmartTrak Communication Version 1.1.0.0"
    ''' <summary>
    ''' Returned as text by Version(True) instead of the version string.
    ''' </summary>
    Private Build As Integer = 64
    Private Descr As String = "Dynamic Link Layer for SmartTrak2 100 Series Communication and Control"

    ''' <summary>
    ''' Counts read ticks that brought no valid frame, plus frames with a bad checksum. Multiplied
    ''' by ReadOutTimer.Interval it is compared with ReSyncTimeOutTime: at 25 ms and 2000 ms the
    ''' link counts as dropped after 81 empty ticks, since 81 * 25 = 2025 &gt; 2000.
    ''' </summary>
    Private ErrorCounter As Integer
    ''' <summary>
    ''' Set False at the start of each _TimerTick and True by DataReader when a frame passes the
    ''' checksum.
    ''' </summary>
    Private DataReceived As Boolean
    ''' <summary>
    ''' Holds a StreamModes value taken from device replies (Flsd sets Stream_ON, Strm sets Off or
    ''' Echo); ClearVariable sets it to 0, which matches no mode.
    ''' </summary>
    Private StrMode As Integer
    ''' <summary>
    ''' Gates the factory properties and setters; it is assigned only in New.
    ''' </summary>
    Private FactoryUnlocked As Boolean

    ''' <summary>
    ''' What _TimerTick does when frames come back after a timeout: Auto raises ResyncHandler,
    ''' Notify shows an abort, retry or ignore box.
    ''' </summary>
    Public Enum ReSyncOptions
        Auto = 1
        None = 2
        Notify = 3
    End Enum

    ''' <summary>
    ''' The number is sent after "!Sini" and read back from "Sini" replies into SetpointSourceIDX.
    ''' </summary>
    Public Enum SetPointSources
        RS232 = 1
        Volts_0_to_5 = 2
        Volts_0_to_10 = 3
        Volts_1_to_5 = 4
        mA_4_to_20 = 5
        mA_0_to_20 = 6
    End Enum

    ''' <summary>
    ''' The number is sent after "!Outi" and read back from "Outi" replies into OutputIdx.
    ''' </summary>
    Public Enum AnalogOutputTypes
        Volts_0_To_5_or_4_To_20_mA = 1
        Volts_0_To_10_or_4_To_20_mA = 2
        Volts_1_To_5_or_4_To_20_mA = 3
        Volts_0_To_5_or_0_To_20_mA = 4
        Volts_0_To_10_or_0_To_20_mA = 5
        Volts_1_To_5_or_0_To_20_mA = 6
    End Enum

    ''' <summary>
    ''' The number is sent after "!Vlvi"; "Vlvi" and "Vlvf" replies both store it in ValveModeIDX.
    ''' </summary>
    Public Enum ValvePositions
        Automatic = 1
        Closed = 2
        Purge = 3
    End Enum

    ''' <summary>
    ''' The number is sent after "!Unti" and read back from "Unti" replies into FlowUnitIDX.
    ''' </summary>
    Public Enum FlowUnits
        scc_s = 1
        scc_m = 2
        scc_H = 3
        Ncc_s = 4
        Ncc_m = 5
        Ncc_H = 6
        SCF_s = 7
        SCF_m = 8
        SCF_H = 9
        NM3_s = 10
        NM3_m = 11
        NM3_H = 12
        SM3_s = 13
        SM3_m = 14
        SM3_H = 15
        sl_s = 16
        sl_m = 17
        sl_H = 18
        NL_s = 19
        NL_m = 20
        NL_H = 21
        g_s = 22
        g_m = 23
        g_H = 24
        kg_s = 25
        kg_m = 26
        kg_H = 27
    End Enum

    Private ComName As String
    ''' <summary>
    ''' Configured in ComSettings; its PortName is set through the ComportName setter, which
    ''' resolves the system's spelling of the name.
    ''' </summary>
    Private Com As New System.IO.Ports.SerialPort
    Private Description As String
    Private DeviceType As String
    Private DeviceSerie As String
    Private DeviceFamily As Integer
    Private ComData(3) As String
    ''' <summary>
    ''' Holds the pieces of the last buffer split in DataReader; the last piece is the unfinished
    ''' frame.
    ''' </summary>
    Private SplitReceived() As String
    Private DeviceIDNumber As Integer = 1
    ''' <summary>
    ''' Single status slot: many methods overwrite it, Messages returns it, and WriteLog writes it
    ''' to the log file and then empties it, so only the latest text survives between reads.
    ''' </summary>
    Private Message As String
    Private MessageToLog As String
    ''' <summary>
    ''' Last text logged from _TimerTick, so an unchanged message is not written again on every
    ''' tick.
    ''' </summary>
    Private MessagePrevious As String
    ''' <summary>
    ''' Empty means no logging; it is set only by the MessageLog setter after the StreamWriter
    ''' opened.
    ''' </summary>
    Private LogFilePath As String
    Private LogFileWriter As StreamWriter

    'Timer and sync table variables
    '---------------------------------------------------------------------------------------------------------------------------------------------------
    Private ReadOutTimer As New Timer
    ''' <summary>
    ''' Ticks only while a sync runs in internal-timer mode: Sync starts it and _SyncTimerTick stops
    ''' it when the device is fully read or is of family 1.
    ''' </summary>
    Private SyncTimer As New Timer
    ''' <summary>
    ''' When True the internal timers stay stopped, ticks come through ExternalTimer25ms and
    ''' ExternalResyncTimer2000ms, and SyncStarted stands in for SyncTimer.Enabled.
    ''' </summary>
    Private ExtTimer As Boolean = False
    ''' <summary>
    ''' External-timer counterpart of SyncTimer.Enabled: set by Sync, cleared when _SyncTimerTick
    ''' completes the sync.
    ''' </summary>
    Private SyncStarted As Boolean
    ''' <summary>
    ''' Indices 1 to 40 are used, each set True by dataprocessor when the reply with one tag arrives
    ''' (Fscl sets 7, Gasn with digit n sets 11 + n); index 0 stays unused. Sync and ClearVariable
    ''' reset all of them.
    ''' </summary>
    Private SyncTable(40) As Boolean
    ''' <summary>
    ''' Percentage 0 to 100 for display; within one sync it only rises, and ClearVariable or Sync
    ''' resets it to 0.
    ''' </summary>
    Public SyncProgress As Integer = 0

    'Device Variables
    '---------------------------------------------------------------------------------------------------------------------------------------------------
    Private MeIndex As Integer
    ''' <summary>
    ''' Holds a ReSyncOptions value; ResyncTimeOut set to 0 switches it to None.
    ''' </summary>
    Private ReSyncAuto As Integer = ReSyncOptions.Auto
    ''' <summary>
    ''' Milliseconds without a valid frame before the link counts as dropped; compared with
    ''' ErrorCounter times the readout interval.
    ''' </summary>
    Private ReSyncTimeOutTime As Double = 2000
    Private CalDate As String
    Private ActualFlow As Double
    Private ActualSetPoint As Double
    Private UFS As Double
    Private FFS As Double
    ''' <summary>
    ''' One-based, as the device reports it in "Gasi" replies; GasIndex and the Gasf query subtract
    ''' one.
    ''' </summary>
    Private selectedgasindex As Integer
    ''' <summary>
    ''' Gas names for slots 0 to 9 from "Gasn" replies; the one-digit slot in the reply cannot reach
    ''' slot 10.
    ''' </summary>
    Private GasTabel(10) As String
    ''' <summary>
    ''' A non-empty Serial is one of the two conditions for Synced; the Notify path blanks it while
    ''' its message box is open.
    ''' </summary>
    Private Serial As String
    Private SerialTime As Date 'Used to check against IDSN
    Private SerialPrevious As String
    Private OutputIdx As Integer
    Private SetpointSourceIDX As Integer
    Private BridgeTot As Double
    Private BridgeDiff As Double
    Private BridgeCur As Double
    Private ValveDAC As Integer
    Private ValveModeIDX As Integer
    Private Pswrd As Integer
    Private DeviceZero As Double
    Private FlowUnitIDX As Integer
    Private DeviceFirmWare As String
    Private MFCIndex As Integer
    Private GasSpan As Double
    Private ManufacturerNum As String

    Private ReceivedData As String
    Private DataProcessorData As String

    'SystemPorts function variables
    '---------------------------------------------------------------------------------------------------------------------------------------------------
    Private PortsList As System.Enum
    ''' <summary>
    ''' Rebuilt on every SystemPorts read and then replaced by the sorted copy from its DefaultView.
    ''' </summary>
    Private Prtn As New DataTable
    Private prtnRow As DataRow

    'Communication functions variables
    '---------------------------------------------------------------------------------------------------------------------------------------------------
    Private BeginTijd As Double
    ''' <summary>
    ''' Set for the whole of DataReader so a tick raised during a read does not start a second read.
    ''' </summary>
    Private ReaderBusy As Boolean
    Private Teller As Integer
    Private Iteration As Integer = 0
    ''' <summary>
    ''' Set when the timeout message is raised so it is raised once per drop; cleared when frames
    ''' return, which starts the action chosen by ReSyncAuto.
    ''' </summary>
    Private TellerExceeded As Boolean
    ''' <summary>
    ''' Byte count seen at the start of the last read; -1 after ClearVariable.
    ''' </summary>
    Private InBuffer As Integer
    Private ComSelector As New Form
    ''' <summary>
    ''' Raised with MeIndex when a family 2 sync finishes, and also when a family 1 device ends the
    ''' sync without support.
    ''' </summary>
    Public Event SyncCompleted(ByVal MFCIndex As Object)


    ' Sub new method
    '---------------------------------------------------------------------------------------------------------------------------------------------------
    Public Sub New(Optional MFCIndex As Integer = -1, Optional ByVal ComPortName As String = "")
        Dim _ExtTimer As Boolean = False
        Dim _LogPath As String = ""

        'variables for my lose mode
        Dim mystate As Integer

        mystate = 0
        If mystate = 0 Then
            FactoryUnlocked = False
        Else
            FactoryUnlocked = True
        End If
        If _LogPath <> "" Then MessageLog = _LogPath
        ' Serial settings and timer intervals are applied first; in internal mode the 25 ms
        ' ReadOutTimer is already running when the handlers below are attached.
        ComSettings()
        TimerSettings()
        ' ReadOutTimer ticks run _TimerTick and SyncTimer ticks run _SyncTimerTick; the private
        ' events route logging, resync and clearing to their handlers.
        AddHandler ReadOutTimer.Tick, AddressOf _TimerTick
        AddHandler SyncTimer.Tick, AddressOf _SyncTimerTick
        AddHandler WriteLogs, AddressOf WriteLog
        AddHandler ResyncHandler, AddressOf Sync
        AddHandler ClearVariables, AddressOf ClearVariable
        ' OpenCom opens ComName.
        If ComPortName <> "" Then
            ComName = ComPortName
        End If

        ' In external-timer mode the port name is taken as given and a sync is requested at once.
        If _ExtTimer Then
            ExtTimer = True
            Com.PortName = ComPortName
            ComName = ComPortName
            RaiseEvent ResyncHandler()
        End If
        ' Stored so SyncCompleted can report which instance finished.
        MeIndex = MFCIndex
    End Sub

    ' Public properties
    '---------------------------------------------------------------------------------------------------------------------------------------------------

    'Version
    '---------------------------------------------------------------------------------------------------------------------------------------------------
    Public ReadOnly Property Version(Optional ByVal ShowBuild As Boolean = False) As String
        Get
            ' With ShowBuild only the build number is returned, without the version text.
            If ShowBuild Then Return Build.ToString
            Return Vers
        End Get
    End Property

    'Firmware
    '---------------------------------------------------------------------------------------------------------------------------------------------------
    Public ReadOnly Property Firmware() As String
        Get
            ' Firmware comes from a "Vers" or "Vern" reply.
            If Synced Then Return DeviceFirmWare
            Return ""
        End Get
    End Property

    'Calibration Date
    '---------------------------------------------------------------------------------------------------------------------------------------------------
    Public ReadOnly Property CalibrationDate() As String
        Get
            ' Text taken unchanged from the "Date" reply.
            If Synced Then Return CalDate
            Return ""
        End Get
    End Property

    'Flow
    '---------------------------------------------------------------------------------------------------------------------------------------------------
    Public ReadOnly Property Flow() As Double
        Get
            If Synced Then
                ' Stale readings count as missing: with a 25 ms interval and 2000 ms timeout, 80
                ' empty ticks still return ActualFlow, 81 or more return -1.
                If (ErrorCounter * ReadOutTimer.Interval) < ReSyncTimeOutTime Then
                    Return ActualFlow
                End If
            End If
            ' -1 marks either an unsynced device or a link without recent valid frames.
            Return -1
        End Get
    End Property

    'Serial Number
    '---------------------------------------------------------------------------------------------------------------------------------------------------
    Public ReadOnly Property SerialNumber() As String
        Get
            ' Serial comes from an "Idsn" or "Srnm" reply.
            If Synced Then Return Serial
            Return ""
        End Get
    End Property

    'Setpoint
    '---------------------------------------------------------------------------------------------------------------------------------------------------
    Public Property SetPoint(Optional StoreInFlash As Boolean = False) As Double
        Get
            If Synced Then Return ActualSetPoint
            Return -1
        End Get
        Set(value As Double)
            ' Compared with the device's last reported setpoint, so setting the current value
            ' sends nothing.
            If value = ActualSetPoint Then Exit Property
            If Synced Then
                ' ToString follows the current culture, so a comma decimal separator is turned
                ' into a dot before sending.
                Dim Nval = value.ToString
                If Nval.IndexOf(",") > -1 Then Nval = Nval.Replace(",", ".")
                ' Values below 1 go through Val and back to text; that conversion can bring back
                ' the culture's comma, hence the replace that follows. Example: 0.5 in a comma
                ' culture gives "0,5", then "0.5", Val 0.5, then again "0,5" and "0.5".
                If Val(Nval) < 1 Then Nval = Val(Nval)
                If Nval.IndexOf(",") > -1 Then Nval = Nval.Replace(",", ".")
                ' Only families 1 and 2 get a command; while the family is unknown the value is
                ' dropped.
                Select Case DeviceFamily
                    Case 1
                        Send("Sinv" & Nval)
                    Case 2
                        If StoreInFlash = False Then
                            ' ActualSetPoint is not changed here; the next "Flsd" or "Sinv" reply
                            ' updates it. StoreInFlash True selects "!Sinv", otherwise "!Setr".
                            Send("!Setr" & Nval)
                        Else
                            Send("!Sinv" & Nval)
                        End If
                End Select
            End If
        End Set
    End Property

    'Factory Bridge Readout
    '---------------------------------------------------------------------------------------------------------------------------------------------------
    Private ReadOnly Property FactoryBridgeTotal() As Double
        Get
            ' Bridge values come from "Ttda" replies; without FactoryUnlocked these always return
            ' -1.
            If FactoryUnlocked And Synced Then Return BridgeTot
            Return -1
        End Get
    End Property
    Private ReadOnly Property FactoryBridgeDifferential() As Double
        Get
            If FactoryUnlocked And Synced Then Return BridgeDiff
            Return -1
        End Get
    End Property
    Private ReadOnly Property FactoryBridgeCurrent() As Double
        Get
            If FactoryUnlocked And Synced Then Return BridgeCur
            Return -1
        End Get
    End Property

    'ValveDACCounts
    '--------------------------------------------------------------------------------------------------------------------------------------------------
    Public ReadOnly Property ValveDACCounts() As Integer
        Get
            ' Valve counts come from "Cpid" replies or the fourth field of "Ttda".
            If Synced Then Return ValveDAC
            Return -1
        End Get
    End Property

    'AnalogOutputType
    '--------------------------------------------------------------------------------------------------------------------------------------------------
    Public Property AnalogOutputType() As AnalogOutputTypes
        Get
            ' OutputIdx holds the number from the "Outi" reply, returned as the enum.
            If Synced Then Return OutputIdx
            Return -1
        End Get
        Set(value As AnalogOutputTypes)
            If value = OutputIdx Then Exit Property
            If Synced Then
                ' The enum's number goes straight after the command text, for example
                ' Volts_1_To_5_or_4_To_20_mA sends "!Outi3"; the cache is updated at once rather
                ' than from a reply.
                Send("!Outi" & value)
                OutputIdx = value
            End If
        End Set
    End Property

    'StreamingMode
    '---------------------------------------------------------------------------------------------------------------------------------------------------
    Private Enum StreamModes
        Stream_ON = 1
        Stream_OFF = 2
        Stream_Echo = 3
    End Enum

    Private Property StreamingMode() As StreamModes
        Get
            If Synced Then Return StrMode
            ' Nothing converts to 0 here, which matches no StreamModes member.
            Return Nothing
        End Get
        Set(value As StreamModes)
            ' StrMode is not changed by the setter; it follows the "Flsd" and "Strm" replies.
            If value = StrMode Then Exit Property
            If Synced Then
                Select Case value
                    Case StreamModes.Stream_ON
                        Send("!StrmOn")
                    Case StreamModes.Stream_OFF
                        Send("!StrmOff")
                    Case StreamModes.Stream_Echo
                        Send("!StrmEcho")
                    Case Else
                        ' An unknown mode only sets the status message; nothing is sent.
                        Message = "Invalid Stream Mode"
                End Select
            End If
        End Set
    End Property

    'Valve Mode
    '---------------------------------------------------------------------------------------------------------------------------------------------------
    Public Property ValveMode() As ValvePositions
        Get
            If Synced Then Return ValveModeIDX
            Return -1
        End Get
        Set(value As ValvePositions)
            If value = ValveModeIDX Then Exit Property
            ' ValveModeIDX follows only the "Vlvi" or "Vlvf" reply.
            If Synced Then Send("!Vlvi" & value)
        End Set
    End Property

    'SetPointSource
    '---------------------------------------------------------------------------------------------------------------------------------------------------
    Public Property SetPointSource() As SetPointSources
        Get
            If Synced Then Return SetpointSourceIDX
            Return -1
        End Get
        Set(value As SetPointSources)
            If value = SetpointSourceIDX Then Exit Property
            ' SetpointSourceIDX follows only the "Sini" reply.
            If Synced Then Send("!Sini" & value)
        End Set
    End Property

    'Password Not for SmartTrak 1
    '--------------------------------------------------------------------------------------------------------------------------------------------------
    Public Property Password() As String
        Get
            ' The integer Pswrd becomes its decimal text, so a stored 42 reads as "42"; it is -1
            ' after ClearVariable.
            If Synced Then Return Pswrd
            Return "-1"
        End Get
        Set(value As String)
            ' Compared through the getter, which yields "-1" while unsynced.
            If value = Password Then Exit Property
            If Synced Then
                Dim Temp As Integer
                ' The round trip through Val accepts only plain decimal text: "42" passes, "0042"
                ' fails because Val gives 42 and "42" differs, and "abc" fails because Val gives
                ' 0.
                If Val(value).ToString = value Then
                    Temp = Val(value)
                    If Temp > -1 And Temp <= 9999 Then
                        ' Formatted to four digits, so 42 sends "Xwrd0042", without the "!"
                        ' prefix; Pswrd changes only when an "Xwrd" reply comes back.
                        Send("Xwrd" & Temp.ToString("0000"))
                        Message = "Password changed"
                    Else
                        Message = "Failed to change password, out of range (0000 - 9999)"
                    End If
                Else
                    Message = "Failed to change password, invalid combination"
                End If
            End If
        End Set
    End Property

    'GasZero
    '--------------------------------------------------------------------------------------------------------------------------------------------------
    Private Property GasUnitZero() As Double
        Get
            ' DeviceZero comes from a "Gasz" reply; the setter below does nothing.
            If Synced Then Return DeviceZero
            Return -1
        End Get
        Set(value As Double)

        End Set
    End Property

    'GasTable
    '--------------------------------------------------------------------------------------------------------------------------------------------------
    Public Property GasIndex() As Integer
        Get
            If Synced Then
                ' Converts the device's one-based index to zero-based, so a "Gasi3" reply reads as
                ' 2.
                Return selectedgasindex - 1
            End If
            Return -1
        End Get
        Set(value As Integer)
            If value = GasIndex Then Exit Property
            If Synced Then
                ' Only 0 to 9 are sent, as one-based numbers: 0 sends "!Gasi1", 9 sends "!Gasi10";
                ' other values are dropped silently, and selectedgasindex waits for the "Gasi"
                ' reply.
                If value >= 0 And value <= 9 Then
                    Send("!Gasi" & (value + 1).ToString)
                End If
            End If
        End Set
    End Property

    Public Property GasTable(Optional ByVal Index As Integer = -1) As String
        Get
            ' An omitted index means the selected gas; while unsynced GasIndex is -1, so the
            ' result falls through to "-1".
            If Index < 0 Then Index = GasIndex
            If Synced Then
                If Index >= 0 And Index <= 9 Then
                    Return GasTabel(Index)
                End If
                Return "-1"
            End If
            Return "-1"
        End Get
        Set(X As String)
            If FactoryUnlocked And Synced Then

            Else
                Message = "Factory Functions Not Availible"
            End If
        End Set
    End Property

    'Sensor Full Scale
    '--------------------------------------------------------------------------------------------------------------------------------------------------
    Public Property FactoryFullScale() As Double
        Get
            ' FFS comes from "Gasf" or "Fsmx" replies.
            If Synced Then Return FFS
            Return -1
        End Get
        Set(value As Double)
            If FactoryUnlocked And Synced Then

            Else
                Message = "Factory Functions Not Availible"
            End If
        End Set
    End Property

    'userFullScale
    '--------------------------------------------------------------------------------------------------------------------------------------------------
    Public Property UserFullScale() As Double
        Get
            If Synced Then Return UFS
            Return -1
        End Get
        Set(value As Double)
            ' Guards in order: same value, not synced, above FFS, FFS unknown. Example: with FFS
            ' 100, setting 150 is dropped without a message, while 80 sends "!Fscl80" and UFS
            ' becomes 80 at once.
            If value = UFS Then Exit Property
            If Not Synced Then Exit Property
            If value > FFS Then Exit Property
            If FFS < 0 Then Exit Property
            ' Invariant culture keeps a dot as decimal separator whatever the machine's culture.
            Send("!Fscl" & value.ToString(Globalization.CultureInfo.InvariantCulture))
            UFS = value
        End Set
    End Property

    'massflow poll frequency
    '--------------------------------------------------------------------------------------------------------------------------------------------------
    Private Property TimerInterval As Double
        Get
            ' Changing the readout interval also scales the timeout test, which multiplies
            ' ErrorCounter by this value.
            Return ReadOutTimer.Interval
        End Get
        Set(value As Double)
            ReadOutTimer.Interval = value
        End Set
    End Property

    'SmartTrak Description
    '--------------------------------------------------------------------------------------------------------------------------------------------------
    Public Property SmartTrakDescription As String
        Get
            Return Description
        End Get
        Set(value As String)
            ' Kept locally only; it is never sent to the device, and ClearVariable empties it.
            If value = Description Then Exit Property
            Description = value
        End Set
    End Property

    'Message log and Message
    '--------------------------------------------------------------------------------------------------------------------------------------------------
    Public ReadOnly Property Messages() As String
        Get
            ' The message is cleared by reading only when no log file is open; with logging,
            ' WriteLog empties it after writing.
            Dim MSend As String = Message
            If LogFilePath = "" Then Message = ""
            Return MSend
        End Get
    End Property

    Private Property MessageLog(Optional LogPath As Object = "") As String
        Get
            Return LogFilePath.ToString()
        End Get
        Set(value As String)
            Try
                ' StreamWriter with a path creates or overwrites that file; LogFilePath is set
                ' only after the open succeeded, and a failure is thrown on to the caller.
                LogFileWriter = New StreamWriter(value)
                LogFilePath = value
            Catch ex As Exception
                Throw ex
            End Try
        End Set
    End Property

    'FlowUnit
    '--------------------------------------------------------------------------------------------------------------------------------------------------
    Public Property FlowUnit() As FlowUnits
        Get
            If Synced Then Return FlowUnitIDX
            Return -1
        End Get
        Set(value As FlowUnits)
            If value = FlowUnitIDX Then Exit Property
            If Synced Then
                ' The cache is updated at once, without waiting for an "Unti" reply.
                Send("!Unti" & value)
                FlowUnitIDX = value
            End If
        End Set
    End Property

    'ReSync
    '--------------------------------------------------------------------------------------------------------------------------------------------------
    Private Property ReSync() As ReSyncOptions
        Get
            Return ReSyncAuto
        End Get
        Set(value As ReSyncOptions)
            ReSyncAuto = value
        End Set
    End Property

    ''' <summary>
    ''' Milliseconds; 0 turns automatic recovery off by setting ReSyncAuto to None and leaves the
    ''' stored time unchanged, while negative values only set a message.
    ''' </summary>
    Public Property ResyncTimeOut() As Double
        Get
            Return ReSyncTimeOutTime
        End Get
        Set(value As Double)
            If value = ReSyncTimeOutTime Then Exit Property
            If value > 0 Then
                ReSyncTimeOutTime = value
            ElseIf value = 0 Then
                ReSyncAuto = ReSyncOptions.None
            Else
                Message = "Invalid value for ReSyncTimeout"
            End If
        End Set
    End Property

    'SmartTrak Device Name
    '--------------------------------------------------------------------------------------------------------------------------------------------------
    Public ReadOnly Property Device() As String
        Get
            ' "Controller" or "Meter" for the two family 1 type codes, otherwise the raw code from
            ' the "Type" reply.
            If Synced Then Return DeviceType
            Return ""
        End Get
    End Property

    Public ReadOnly Property DeviceName() As String
        Get
            If Synced Then
                ' The family is taken from the reply tags dataprocessor has seen, so it can change
                ' as replies arrive.
                If DeviceFamily = 1 Then Return "SmartTrak 1"
                If DeviceFamily = 2 Then Return "SmartTrak 2"
                Return ""
            End If
            Return ""
        End Get
    End Property

    'Set Com Device Settings
    '---------------------------------------------------------------------------------------------------------------------------------------------------
    Private Sub ComSettings()
        ' The port runs at 9600 baud, 8 data bits, no parity, one stop bit and no handshake.
        ' Code page 1252, the one in which CRC100 makes the CRC characters with Chr and Asc.
        Com.Encoding = System.Text.Encoding.GetEncoding(1252)
        ' The port runs at 9600 baud, 8 data bits, no parity, one stop bit and no handshake.
        Com.BaudRate = 9600
        Com.DataBits = 8
        Com.DtrEnable = False
        Com.Handshake = Handshake.None
        Com.Parity = Parity.None
        Com.ReadBufferSize = 4096
        ' No read timeout is needed, because DataReader only reads when BytesToRead reports
        ' waiting bytes.
        Com.ReadTimeout = -1
        Com.RtsEnable = False
        Com.StopBits = StopBits.One
        Com.WriteBufferSize = 2048
        Com.WriteTimeout = -1
        ' Carriage return matches the frame terminator, though Send appends Chr(13) itself and
        ' reads split on it by hand.
        Com.NewLine = Chr(13)
    End Sub

    'Activate and set the timers
    '---------------------------------------------------------------------------------------------------------------------------------------------------
    Private Sub TimerSettings()
        ' Internal mode: the 25 ms readout timer runs from the start and SyncTimer stays stopped
        ' until Sync starts it.
        If ExtTimer = False Then
            ReadOutTimer.Interval = 25
            ReadOutTimer.Enabled = True
            ReadOutTimer.Start()
            SyncTimer.Interval = 500
            SyncTimer.Enabled = False
            SyncTimer.Stop()
        Else
            ' External mode: both timers stay stopped, but the intervals still feed the timeout
            ' arithmetic; with 2500 ms and a 2000 ms timeout a single missed external tick (1 *
            ' 2500 > 2000) already counts as a drop.
            ReadOutTimer.Interval = 2500
            ReadOutTimer.Enabled = False
            ReadOutTimer.Stop()
            SyncTimer.Interval = 20000
            SyncTimer.Enabled = False
            SyncTimer.Stop()
        End If
    End Sub

    'Port and Port State
    '--------------------------------------------------------------------------------------------------------------------------------------------------
    Public ReadOnly Property IsOpen() As Boolean
        Get
            Return Com.IsOpen
        End Get
    End Property

    'Com Settings Port name
    '--------------------------------------------------------------------------------------------------------------------------------------------------
    Public Property ComportName() As String
        Get
            Return Com.PortName
        End Get

        Set(value As String)
            ' Names are compared in upper case against GetPortNames, which keeps the system's spelling.
            value = UCase(value)
            ' With the port closed, only a name found in the system list is taken, in the system's
            ' spelling; an unknown name leaves the setting and sets a message.
            If Com.IsOpen = False Then
                Dim _ComName As String = ComPortCheckedName(value)
                If _ComName <> "" Then
                    Com.PortName = _ComName
                    ComName = _ComName
                End If

            Else
                ' With the port open, a different name closes the port, stores the new name
                ' unchecked and reopens, and OpenCom then validates it.
                If UCase(Com.PortName) = value Then Exit Property
                CloseCom()
                ComName = value
                OpenCom()
            End If
        End Set
    End Property

    'Return Available Comports
    '--------------------------------------------------------------------------------------------------------------------------------------------------
    Public ReadOnly Property SystemPorts() As DataTable
        Get
            ' Returns a one-column table of port names in numeric order, or Nothing when the
            ' system has no ports.
            Dim _SystemPorts As String() = SerialPort.GetPortNames
            If _SystemPorts.Length >= 1 Then
                Dim counter As Integer
                Prtn.Clear()
                If Prtn.Columns.Contains("Name") Then Prtn.Columns.Remove("Name")
                If Prtn.Columns.Contains("SortName") Then Prtn.Columns.Remove("SortName")
                Prtn.Columns.Add("Name")
                Prtn.Columns.Add("SortName")
                For counter = 0 To (_SystemPorts.Length - 1)
                    prtnRow = Prtn.NewRow()
                    ' The sort key pads the number after the first three letters to three digits,
                    ' so "COM2" becomes "COM002" and "COM10" becomes "COM010" and text sorting
                    ' gives numeric order.
                    prtnRow("SortName") = _SystemPorts(counter).Substring(0, 3) & Val(_SystemPorts(counter).Substring(3, Len(_SystemPorts(counter)) - 3)).ToString("000")
                    prtnRow("Name") = _SystemPorts(counter)
                    Prtn.Rows.Add(prtnRow)
                Next
                Prtn.DefaultView.Sort = "SortName ASC"
                ' ToTable makes a new table in the view's sort order; the key column is then
                ' dropped so only "Name" remains.
                Prtn = Prtn.DefaultView.ToTable
                Prtn.Columns.Remove("SortName")
                Return Prtn
            End If
            Return Nothing
        End Get
    End Property

    'Returns available comports in string list
    '--------------------------------------------------------------------------------------------------------------------------------------------------
    Public ReadOnly Property SystemPortsString() As String()
        Get
            ' Same names as SystemPorts, unsorted, or Nothing when none exist.
            Dim _SystemPorts As String() = SerialPort.GetPortNames
            If _SystemPorts.Length >= 1 Then
                Return _SystemPorts
            End If
            Return Nothing
        End Get
    End Property

    'External Timer functions
    '--------------------------------------------------------------------------------------------------------------------------------------------------
    Private Sub ExternalTimer25ms()
        ' Raises TimerTick, which runs _TimerTick, so in external mode each call counts as one
        ' readout tick.
        If ExtTimer Then
            RaiseEvent TimerTick()
        Else
            Message = "ExternalTimer25ms not allowed, internal timer is active"
        End If
    End Sub

    Private Sub ExternalResyncTimer2000ms()
        If ExtTimer Then
            ' Raises SyncTimerTick, which runs one step of the sync state machine in
            ' _SyncTimerTick.
            RaiseEvent SyncTimerTick()
        Else
            Message = "ExternalResyncTimer2000ms not allowed, internal timer is active"
        End If
    End Sub

    Public ReadOnly Property SyncInProgress As Boolean
        Get
            ' Internal mode reports whether SyncTimer is running; external mode reports
            ' SyncStarted.
            If ExtTimer = False Then Return SyncTimer.Enabled
            Return SyncStarted
        End Get
    End Property

    ' Delegate for double function redirect
    Private Delegate Function CRCDelegate(ByVal CRCText As String)

    '--------------------------------------------------------------------------------------------------------------------------------------------------


    'Return the CRC 
    '--------------------------------------------------------------------------------------------------------------------------------------------------
    Private Function CRC(ByVal CRCText As String)
        ' Returns the two checksum characters computed by CRC100.
        Return CRC100(CRCText)
    End Function

    '     Send data to SmartTrak device 
    '--------------------------------------------------------------------------------------------------------------------------------------------------
    Private Sub Send(ByVal Command As String) 'Send Command to SmartTrak device
        ' Pending output is discarded, then the command is sent with its two checksum characters
        ' and a carriage return, e.g. "?Sync" becomes eight characters; on a closed port nothing
        ' happens and no message is set.
        Dim SText As String
        If Com.IsOpen Then
            Com.DiscardOutBuffer()
            SText = Command & CRC(Command) & Chr(13)
            Com.Write(SText)
        End If
    End Sub

    '     Resync Function 
    '--------------------------------------------------------------------------------------------------------------------------------------------------
    Public Sub Sync() Handles Me.ResyncHandler
        Dim I As Integer
        ' Starts reading the device from scratch, or marks a sync as running when one is already
        ' under way.
        Message = ComportName & " Sync Started"
        If ExtTimer = False Then
            ' Cached values are cleared only when no sync is running, so calling Sync during a
            ' sync keeps the replies already gathered.
            ReadOutTimer.Enabled = True
            If Not SyncTimer.Enabled Then
                RaiseEvent ClearVariables()
                SyncProgress = 0
            End If
        End If
        ' On success OpenCom raises ResyncHandler, so Sync can be re-entered from here; the inner
        ' call starts SyncTimer and the outer call then takes the branch for a running sync.
        If Not Com.IsOpen Then OpenCom()
        If Not ExtTimer And Not SyncTimer.Enabled Then
            ' Indices 1 to 40 are the ones dataprocessor sets; index 0 is not used.
            For I = 1 To 40
                SyncTable(I) = False
            Next I
            SyncTimer.Enabled = True
            ' The first step runs at once through the raised event rather than after the interval;
            ' the tick handler changes the interval as phases advance.
            SyncTimer.Interval = 4000
            SyncTimer.Start()
            RaiseEvent SyncTimerTick()
        Else
            ' In external mode the caller's resync ticks do the work; SyncStarted keeps Synced
            ' False until completion.
            SyncStarted = True
        End If
    End Sub

    'SyncTimer event
    '--------------------------------------------------------------------------------------------------------------------------------------------------
    Private Sub _SyncTimerTick() Handles Me.SyncTimerTick
        Dim i As Integer
        Dim SyncFinished As Boolean = True
        Dim SyncCounter As Integer = 0
        ' Each tick is written to the log when a log file is open.
        Message = "SYNC TIMER TICKED"
        RaiseEvent WriteLogs()
        Select Case DeviceFamily
            Case 1
                ' Family 1 ends the sync at once: the timer stops, SyncCompleted is raised and a
                ' message box is shown on every such tick.
                SyncTimer.Stop()
                SyncTimer.Enabled = False
                RaiseEvent SyncCompleted(MeIndex)
                MsgBox("Cannot Sync: SmartTrak 1 not yet supported.")
            Case 2
                Dim FullSync As Boolean = True
                ' The "Fscl" reply (flag 7) is the first gate: until it arrives, "?Sync" is resent
                ' every 500 ms.
                If SyncTable(7) = False Then
                    Send("?Sync")
                    SyncTimer.Interval = 500
                    FullSync = False
                Else
                    SyncCounter += 1
                    ' The first tick after flag 7 only lengthens the interval to 2000 ms so the
                    ' remaining replies have time to arrive; the counter stops at 1 here.
                    If SyncTimer.Interval = 500 Then
                        SyncTimer.Interval = 2000
                    Else
                        SyncCounter += 1
                        ' The flags checked are for Gasi, Gass, Sinv, Sini, Outi, Unti, Vern or
                        ' Vers, Srnm, Date, Mfgn, Type and Xwrd replies; Gass (flag 34) is
                        ' required but adds nothing to the counter.
                        If SyncTable(10) = False Then FullSync = False Else SyncCounter += 1
                        If SyncTable(34) = False Then FullSync = False
                        If SyncTable(6) = False Then FullSync = False Else SyncCounter += 1
                        If SyncTable(24) = False Then FullSync = False Else SyncCounter += 1
                        If SyncTable(23) = False Then FullSync = False Else SyncCounter += 1
                        If SyncTable(32) = False Then FullSync = False Else SyncCounter += 1
                        If SyncTable(33) = False Then FullSync = False Else SyncCounter += 1
                        If SyncTable(22) = False Then FullSync = False Else SyncCounter += 1
                        If SyncTable(2) = False Then FullSync = False Else SyncCounter += 1
                        If SyncTable(35) = False Then FullSync = False Else SyncCounter += 1
                        If SyncTable(26) = False Then FullSync = False Else SyncCounter += 1
                        If SyncTable(30) = False Then FullSync = False Else SyncCounter += 1
                        ' Flags 11 to 20 are the ten gas names from "Gasn" replies.
                        For i = 0 To 9
                            If SyncTable(11 + i) = False Then FullSync = False Else SyncCounter += 1
                        Next i
                        ' While any required reply is missing, "?Sync" is resent every 2000 ms.
                        If FullSync = False Then
                            Send("?Sync")
                        Else
                            ' Second phase: with every reply present the interval drops back to
                            ' 500 ms and the last two replies are fetched one after another.
                            SyncTimer.Interval = 500
                            SyncCounter += 1
                            If SyncTable(9) = False Then
                                ' Asks for the full scale of the selected gas with the one-based
                                ' index minus one, e.g. a "Gasi3" reply gives "?Gasf2"; clearing
                                ' flag 5 forces a fresh "Flsd" reply before completion.
                                Send("?Gasf" & (selectedgasindex - 1).ToString)
                                FullSync = False
                                SyncTable(5) = False
                                SyncCounter += 1
                            Else
                                If SyncTable(5) = False Then
                                    ' Flag 5 is set by an "Flsd" reply; until one arrives "?Ttda"
                                    ' is sent on each 500 ms tick.
                                    Send("?Ttda")
                                    FullSync = False
                                    SyncCounter += 1
                                Else
                                    If FullSync = True Then
                                        ' Completion: streaming is switched on, the sync state is
                                        ' cleared so Synced becomes True, and SyncCompleted
                                        ' reports MeIndex.
                                        Send("!StrmOn")
                                        SyncFinished = True
                                        SyncStarted = False
                                        SyncTimer.Stop()
                                        SyncTimer.Enabled = False
                                        If ExtTimer = True Then
                                            Message = "Sync Completed"
                                            RaiseEvent WriteLogs()
                                        End If
                                        RaiseEvent SyncCompleted(MeIndex)
                                        SyncCounter += 1
                                    End If

                                End If
                            End If
                        End If
                    End If
                End If
            ' An unknown family, as after ClearVariable with DeviceFamily -1, only sends "?Sync"
            ' until a reply classifies the device.
            Case Else
                Send("?Sync")
        End Select
        If SyncCounter > -1 AndAlso DeviceFamily <> 1 Then
            If DeviceFamily = 2 Then
                ' Scales the step count to a percentage: a full run counts 25 steps, 25 / 6 * 25 =
                ' 104.17 is stored as 104 and later capped at 100; two steps give 8.33, stored as
                ' 8.
                SyncCounter = 25 / 6 * SyncCounter
            Else
                ' Families other than 1 and 2 report no progress.
                SyncProgress = 0
            End If
        End If

        ' Progress only rises, so the lower counts of a repeated phase do not move it back.
        If SyncProgress < SyncCounter And SyncCounter > -1 Then
            SyncProgress = SyncCounter
        ElseIf SyncCounter = -1 Then
            SyncProgress = 0
        End If
        ' Keeps the published value within 0 to 100.
        If SyncProgress > 100 Then SyncProgress = 100
        If SyncProgress < 0 Then SyncProgress = 0

    End Sub

    ' Synced functional call
    '--------------------------------------------------------------------------------------------------------------------------------------------------
    Public ReadOnly Property Synced As Boolean
        Get

            ' Synced needs a serial number from an "Idsn" or "Srnm" reply and no sync in progress,
            ' checked with SyncTimer or SyncStarted depending on the timer mode.
            If Not ExtTimer Then
                If Serial <> "" And Not SyncTimer.Enabled Then Return True
                Return False
            ElseIf ExtTimer Then
                If Serial <> "" And Not SyncStarted Then Return True
                Return False
            End If
        End Get
    End Property

    Public Sub OpenCom()
        ' The stored name must exist among the system ports; an empty or unknown name stops here
        ' with a message.
        If ComPortCheckedName(ComName) = "" Then
            Message = ComName & " Unavailible"
            Exit Sub
        End If
        ' Going through the ComportName setter while closed replaces ComName's spelling with the
        ' system's and sets Com.PortName.
        If ComName <> "" And Not Com.IsOpen Then ComportName = ComName
        If Com.IsOpen Then
            Message = ComportName & " Already Opened"
            Exit Sub
        End If
        Try
            ' Opening clears every cached value and raises ResyncHandler, so each successful open
            ' starts a sync.
            Com.Open()
            Message = ComportName & " Opened"
            ClearVariable()
            RaiseEvent ResyncHandler()
        Catch ex As Exception
            ' The full exception text becomes the status message; nothing is thrown.
            Message = ex.ToString
        End Try
    End Sub


    Public Sub CloseCom()
        If Com.IsOpen Then
            Try
                ' Closing clears all cached values, so Synced turns False and getters return
                ' placeholders.
                Com.Close()
                ClearVariable()
                Message = ComportName & " Closed"
            Catch ex As Exception
                Message = ex.ToString
                ' The error text is stored first, then the exception is thrown on to the caller.
                Throw ex
            End Try
        Else
            Message = ComportName & " Already Closed"
        End If
    End Sub

    ''' <summary>
    ''' Case-insensitive lookup: "com3" returns "COM3" when the system lists it, otherwise an empty
    ''' string and a status message.
    ''' </summary>
    Private Function ComPortCheckedName(ByVal Comport As String)
        Dim _Comport As String
        Dim _SystemPorts As String() = SerialPort.GetPortNames
        Dim Counter As Integer
        _Comport = ""
        For Counter = 0 To (_SystemPorts.Length - 1)
            If UCase(Comport) = UCase(_SystemPorts(Counter)) Then _Comport = _SystemPorts(Counter)
        Next
        If _Comport = "" Then Message = "Invalid comport selected: " & Comport
        Return _Comport
    End Function

    ' CRC100 Function 
    '--------------------------------------------------------------------------------------------------------------------------------------------------
    Private Function CRC100(ByVal CRCText As String) As String 'Calculates CRC for SmartTrak2
        ' Computes a 16-bit checksum of the text and returns it as two characters, high byte
        ' first.
        Dim T As Byte, I As Integer, L As Integer, CRC As Double, CRCFF As Integer, Tsum As Integer
        L = Len(CRCText)
        CRC = 65535
        For I = 1 To L
            ' Asc of the first character, which is then removed, walks the text one character per
            ' pass.
            T = Asc(CRCText)
            CRCText = CRCText.Remove(0, 1)
            ' Each character is folded into the high byte of the running value, which starts at
            ' 65535.
            CRC = CRC Xor T * 256
            For Tsum = 1 To 8
                ' Eight shift steps per character: when the top bit (32768) is set, the doubled
                ' value is XORed with 4129.
                If CRC And 32768 Then
                    CRC = (CRC * 2) Xor 4129
                Else
                    CRC = CRC * 2
                End If
                ' Masking the doubled value with 131070 and halving it keeps only the low 16 bits.
                CRC = (CRC * 2 And 131070) / 2
            Next Tsum
        Next I
        ' Neither checksum character may be a carriage return (13) or zero, since 13 would end the
        ' frame early. Example: a value of 3393 has high byte 13, so 256 is added to give 3649,
        ' sent as characters 14 and 65.
        If (CRC And 65280) = 3328 Then CRC = CRC + 256
        If (CRC And 65280) = 0 Then CRC = CRC + 256
        If (CRC And 255) = 13 Then CRC = CRC + 1
        If (CRC And 255) = 0 Then CRC = CRC + 1
        ' Fix of the value over 256 is the high byte; the rest is the low byte.
        CRCFF = Fix(CRC / 256)
        Return Chr(CRCFF) & Chr(CRC - CRCFF * 256) 'Return CRC as integers in string with 2 characters of value 0 to 255
    End Function

    'Comselector show dialog functions
    '--------------------------------------------------------------------------------------------------------------------------------------------------
    Public Sub SelectComPort()
        ' The port list comes from SystemPorts, shown and returned by its "Name" column.
        Dim comsel As New ComSelector
        comsel.cmbComPort.DataSource = SystemPorts
        comsel.cmbComPort.DisplayMember = "Name"
        comsel.cmbComPort.ValueMember = "Name"
        comsel.ShowDialog()
        If comsel.DialogResult = DialogResult.OK Then
            ' Goes through the ComportName setter, so an open port is closed and reopened on the
            ' chosen name.
            ComportName = comsel.cmbComPort.SelectedValue
            comsel.Close()
        Else
            comsel.Close()
        End If
        comsel.Dispose()
    End Sub

    ' _TimerTick event handled by ReadOutTimer.Tick
    '--------------------------------------------------------------------------------------------------------------------------------------------------
    Private Sub _TimerTick() Handles Me.TimerTick

        Dim res As MsgBoxResult
        Dim CurSerial As String
        DataReceived = False
        ' ReadData runs DataReader at once, and it sets DataReceived when a valid frame arrived
        ' during this tick.
        If Not ReaderBusy Then
            RaiseEvent ReadData()
        End If

        If Not DataReceived Then
            ErrorCounter += 1
        Else
            ErrorCounter = 0
        End If
        ' Raised once per drop: TellerExceeded blocks repeats until frames return.
        If ErrorCounter * ReadOutTimer.Interval > ReSyncTimeOutTime And Not TellerExceeded Then
            Message = ComportName & " Sync timeout raised, connection dropped"
            TellerExceeded = True
            ' Only a streaming device under Auto has its cached values cleared on a drop, which
            ' blanks Serial so getters return placeholders.
            If StreamingMode = StreamModes.Stream_ON And ReSyncAuto = ReSyncOptions.Auto Then
                RaiseEvent ClearVariables()
            End If
        End If

        ' DataReader resets ErrorCounter to 0 on a valid frame, so the first tick after a drop
        ' that brings data comes here.
        If ErrorCounter * ReadOutTimer.Interval < ReSyncTimeOutTime And TellerExceeded Then
            TellerExceeded = False
            ErrorCounter = 0
            ' ReSyncAuto holds a ReSyncOptions value. None only clears the flag.
            If ReSyncAuto = ReSyncOptions.Auto Then
                Message = "Communication interrupted on: " & ComportName & " Auto Resync Started"
                RaiseEvent ResyncHandler()
            ElseIf ReSyncAuto = ReSyncOptions.Notify Then
                ' The timer is stopped while the modal box is open so ticks do not pile up behind
                ' it.
                ReadOutTimer.Enabled = False
                CurSerial = Serial
                ' Blanking the serial makes Synced False while the user decides.
                Serial = ""
                res = MsgBox("Communication interrupted on: " & ComportName & vbNewLine & "Device SN:" & CurSerial, vbAbortRetryIgnore, "Communication Interupted")
                ReadOutTimer.Enabled = True
                Select Case res
                    Case MsgBoxResult.Abort
                        ' Abort clears the values, closes the port and leaves the readout timer
                        ' stopped.
                        ClearVariable()
                        CloseCom()
                        ReadOutTimer.Enabled = False
                    Case MsgBoxResult.Retry
                        ' Retry clears the values and starts a new sync.
                        ClearVariable()
                        ReadOutTimer.Enabled = True
                        RaiseEvent ResyncHandler()
                    Case MsgBoxResult.Ignore
                        ' Ignore restores the serial, so Synced and the cached values are usable
                        ' again.
                        Serial = CurSerial
                        ReadOutTimer.Enabled = True
                        Message = "Communication interruption ignored"
                End Select
            End If
        End If
        ' Logs a status text once when it changes, and only when the log file is still writable.
        If MessagePrevious <> Message And Message <> "" Then
            If LogFilePath <> "" Then
                If LogFileWriter.BaseStream.CanWrite Then
                    MessagePrevious = Message
                    RaiseEvent WriteLogs()
                End If
            End If
        End If

    End Sub

    ' Write to logfile 
    '--------------------------------------------------------------------------------------------------------------------------------------------------
    Private Sub WriteLog() Handles Me.WriteLogs
        ' Without a log path nothing is written and Message stays for Messages to return.
        If LogFilePath = "" Then Exit Sub
        Try
            If Not LogFileWriter.BaseStream.CanWrite Then Exit Sub
        Catch ex As Exception
            Throw ex
        End Try
        Try
            ' Each entry is the current date and time, a tab and the message; Flush writes it at
            ' once.
            LogFileWriter.Write(Date.Now.ToString & vbTab & Message & vbNewLine)
            LogFileWriter.Flush()
            ' Emptied after writing so the same text is not logged twice.
            Message = ""
        Catch ex As Exception
            Throw ex
        End Try
    End Sub
    ' DataReader 
    '--------------------------------------------------------------------------------------------------------------------------------------------------
    Private Sub DataReader() Handles Me.ReadData
        Dim CRCTest As String
        Dim MySplitReceived As String
        Dim I As Integer
        ' Frames are parsed only here; a reentrant call returns without reading.
        If ReaderBusy Then
            Exit Sub
        End If
        If Not Com.IsOpen Then Exit Sub
        ReaderBusy = True
        MySplitReceived = ""
        InBuffer = Com.BytesToRead
        ' More than 3000 waiting bytes are thrown away unread, and the partial text in
        ' ReceivedData stays.
        If InBuffer > 3000 Then
            Com.DiscardInBuffer()
            ReaderBusy = False
            Exit Sub
        End If
        ' Mono's ReadExisting blocks while nothing waits, so it is called only when bytes wait.
        If InBuffer > 0 Then ReceivedData = ReceivedData & Com.ReadExisting

        ' Only complete frames are parsed. The text after the last carriage return stays in
        ' ReceivedData and is joined with the next read.
        If ReceivedData.Contains(vbCr) Then
            ' Splitting on carriage return leaves the unfinished tail as the last element, which
            ' is why the loop stops at Length - 2.
            SplitReceived = ReceivedData.Split(Chr(13))
            ReceivedData = ReceivedData.Substring(ReceivedData.LastIndexOf(Chr(13)) + 1)
            Dim ItLim As Integer
            ItLim = SplitReceived.Length - 2
            ' At most eleven frames are parsed per tick; any further complete frames in the same
            ' read are not parsed, since ReceivedData keeps only the tail.
            If ItLim > 10 Then ItLim = 10
            For I = 0 To ItLim
                MySplitReceived = SplitReceived(I)
                ' A frame needs at least seven characters: a four-letter tag, one data character
                ' and two checksum characters.
                If Len(MySplitReceived) > 6 Then
                    CRCTest = MySplitReceived.Substring(0, Len(MySplitReceived) - 2)
                    CRCTest = CRC100(CRCTest)
                    ' The last two characters must equal CRC100 of the rest.
                    If MySplitReceived.Substring(Len(MySplitReceived) - 2, 2) = CRCTest Then
                        DataReceived = True
                        ErrorCounter = 0
                        Message = "Received: " & MySplitReceived.Substring(0, Len(MySplitReceived) - 2)
                        RaiseEvent WriteLogs()
                        ' The tag and data without the checksum go to dataprocessor.
                        dataprocessor(MySplitReceived.Substring(0, Len(MySplitReceived) - 2))
                    Else
                        ' A bad checksum counts like a missed tick towards the timeout.
                        ErrorCounter += 1
                    End If
                End If
            Next
        End If
        ReaderBusy = False
    End Sub

    'DataReceived processor 
    '--------------------------------------------------------------------------------------------------------------------------------------------------
    Private Sub dataprocessor(ByVal Command As String)
        ' Frames from DataReader always have at least five characters, so the four-letter tag
        ' below exists.
        If Command = "" Then Exit Sub
        Dim Data(), Data2() As String
        ' Each tag stores its value, sets its SyncTable flag and, for some tags, sets
        ' DeviceFamily; the last tag received decides the family.
        Select Case Command.Substring(0, 4)

            '   SmartTrak Family Discovery/Classification
            '  *Some values set family classifications to predict valid future commands*

            Case "Sync"
                DeviceFamily = 1

            Case "Date"
                CalDate = Command.Substring(4, Len(Command) - 4)
                SyncTable(2) = True

            Case "Flow"
                ' Val reads the leading number with a dot as decimal separator and stops at the
                ' first character it cannot use.
                ActualFlow = Val(Command.Substring(4, Len(Command) - 4))
                SyncTable(3) = True
                ' While streaming (StrMode Stream_ON), each Flow reply requests the bridge readout
                ' with !Ttda.
                If StrMode = StreamModes.Stream_ON Then
                    Send("!Ttda")
                    Message = "Advanced streammode activated"
                End If

            Case "Cpid"
                DeviceFamily = 1
                ValveDAC = Val(Command.Substring(4, Len(Command) - 4))
                SyncTable(4) = True

            Case "Flsd"
                DeviceFamily = 2
                StrMode = StreamModes.Stream_ON
                ' The data is "flow,setpoint", e.g. "Flsd12.5,20" gives ActualFlow 12.5 and
                ' ActualSetPoint 20; it also sets streaming on, so later "Flow" replies request
                ' "!Ttda".
                Data = Command.Substring(4, Len(Command) - 4).Split(",")
                ActualFlow = Val(Data(0))
                ActualSetPoint = Val(Data(1))
                SyncTable(5) = True

            Case "Sinv"
                ActualSetPoint = Val(Command.Substring(4, Len(Command) - 4))
                SyncTable(6) = True

            Case "Fscl"
                UFS = Val(Command.Substring(4, Len(Command) - 4))
                SyncTable(7) = True

            Case "Fsmx"
                DeviceFamily = 1
                FFS = Val(Command.Substring(4, Len(Command) - 4))
                SyncTable(8) = True

            Case "Gasf"
                DeviceFamily = 2
                FFS = Val(Command.Substring(4, Len(Command) - 4))
                SyncTable(9) = True

            Case "Gasi"
                ' One-based gas number as the device sends it.
                selectedgasindex = Command.Substring(4, Len(Command) - 4)
                SyncTable(10) = True

            Case "Gasn"
                ' A digit then the gas name, e.g. "Gasn3Air" stores "Air" in slot 3 and sets flag
                ' 14.
                GasTabel(Val(Command.Substring(4, 1))) = Command.Substring(5, Len(Command) - 5)
                SyncTable(Val(Command.Substring(4, 1)) + 11) = True

            Case "Gass"
                GasSpan = Command.Substring(4, Len(Command) - 4)
                SyncTable(34) = True

            Case "Idsn"
                ' "Idsn" marks family 1 and flag 21, "Srnm" family 2 and flag 22; only flag 22 is
                ' required by the sync.
                Serial = Command.Substring(4, Len(Command) - 4)
                DeviceFamily = 1
                SerialTime = Date.Now
                SyncTable(21) = True

            Case "Srnm"
                Serial = Command.Substring(4, Len(Command) - 4)
                SerialTime = Date.Now
                DeviceFamily = 2
                SyncTable(22) = True

            Case "Outi"
                OutputIdx = Command.Substring(4, Len(Command) - 4)
                SyncTable(23) = True

            Case "Sini"
                SetpointSourceIDX = Command.Substring(4, Len(Command) - 4)
                SyncTable(24) = True

            Case "Strm"
                ' Only Off and Echo are read here; the on state comes from "Flsd" replies.
                If Command.Substring(4, Len(Command) - 4) = "Off" Then StrMode = StreamModes.Stream_OFF
                If Command.Substring(4, Len(Command) - 4) = "Echo" Then StrMode = StreamModes.Stream_Echo
                SyncTable(25) = True

            Case "Type"
                Dim TypeCode As String = Command.Substring(4, Len(Command) - 4)
                ' The codes "$30" and "$2D" mark family 1 devices named "Controller" and "Meter";
                ' any other code marks family 2 and is kept as the type.
                If TypeCode = "$30" Then
                    DeviceFamily = 1
                    DeviceType = "Controller"
                ElseIf TypeCode = "$2D" Then
                    DeviceFamily = 1
                    DeviceType = "Meter"
                Else
                    DeviceFamily = 2
                    DeviceType = TypeCode
                End If
                SyncTable(26) = True

            Case "Ttda"
                DeviceFamily = 2
                ' Four comma-separated fields in order: bridge total, differential, current and
                ' valve counts.
                Data2 = Command.Substring(4, Len(Command) - 4).Split(",")
                BridgeTot = Val(Data2(0))
                BridgeDiff = Val(Data2(1))
                BridgeCur = Val(Data2(2))
                ValveDAC = Val(Data2(3))
                SyncTable(27) = True

            Case "Vlvi"
                ' "Vlvi" and "Vlvf" fill the same field but set different flags.
                ValveModeIDX = Val(Command.Substring(4, Len(Command) - 4))
                SyncTable(28) = True

            Case "Vlvf"
                ValveModeIDX = Val(Command.Substring(4, Len(Command) - 4))
                SyncTable(29) = True

            Case "Xwrd"
                Pswrd = Val(Command.Substring(4, Len(Command) - 4))
                SyncTable(30) = True

            Case "Gasz"
                DeviceFamily = 2
                DeviceZero = Val(Command.Substring(4, Len(Command) - 4))
                SyncTable(31) = True

            Case "Unti"
                FlowUnitIDX = Val(Command.Substring(4, Len(Command) - 4))
                SyncTable(32) = True

            Case "Vers"
                ' "Vers" marks family 1 and "Vern" family 2; both set flag 33, which the sync
                ' requires.
                DeviceFirmWare = Command.Substring(4, Len(Command) - 4)
                DeviceFamily = 1
                SyncTable(33) = True

            Case "Vern"
                DeviceFirmWare = Command.Substring(4, Len(Command) - 4)
                DeviceFamily = 2
                SyncTable(33) = True

            Case "Mfgn"
                ManufacturerNum = Command.Substring(4, Len(Command) - 4)
                SyncTable(35) = True
                DeviceFamily = 2
        End Select
    End Sub

    'Clear all variables
    Private Sub ClearVariable()
        Dim I As Integer
        ' Resets every cached value to -1 or empty so Synced turns False and the next sync starts
        ' from nothing.
        ErrorCounter = 0
        DataReceived = False
        ' Nothing stores 0, which matches no StreamModes member.
        StrMode = Nothing
        Description = ""
        DeviceType = ""
        DeviceSerie = ""
        ' -1 makes the next sync tick take the branch that only sends "?Sync".
        DeviceFamily = -1
        DeviceIDNumber = -1
        Message = ""
        CalDate = ""
        ActualFlow = -1
        ActualSetPoint = -1
        UFS = -1
        FFS = -1
        selectedgasindex = -1
        ' ReDim gives a new array of eleven empty entries.
        ReDim GasTabel(10)
        Serial = ""
        OutputIdx = -1
        SetpointSourceIDX = -1
        BridgeTot = -1
        BridgeDiff = -1
        BridgeCur = -1
        ValveDAC = -1
        ValveModeIDX = -1
        Pswrd = -1
        DeviceZero = -1
        FlowUnitIDX = -1
        DeviceFirmWare = ""
        ' Dropping the partial input means a frame split across a clear is lost.
        ReceivedData = ""
        DataProcessorData = ""
        Teller = -1
        InBuffer = -1
        SyncProgress = 0
        SerialTime = Nothing
        SerialPrevious = ""
        For I = 1 To 40
            SyncTable(I) = False
        Next I
    End Sub

    'Private EventHandlers
    Private Event DataRead()
    ''' <summary>
    ''' Private events raised only inside this class; RaiseEvent runs their handlers synchronously,
    ''' routing timer ticks, reads, logging, resync and clearing.
    ''' </summary>
    Private Event TimerTick()
    Private Event SyncTimerTick()
    Private Event ReadData()
    Private Event WriteLogs()
    Private Event ResyncHandler()
    Private Event ClearVariables()

End Class

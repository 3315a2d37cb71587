' Drives a spectrum analyzer or oscilloscope through the inherited driver session, using command
' scripts from a ClassSaDefine model definition in which each entry is a three-letter opcode (WRI,
' QUE, QU2, WAI, TIM, CAL and others) followed by its argument. ExecCommand interprets those
' entries. SetParams writes the settings held in ClassSaParameter, and AskParams reads them back
' into that object and into the numeric properties. Sweep picks a sweep routine from the trace
' mode's TrcMode_Auto code. The methods share readString as the last instrument reply, nowSwtms as
' the expected sweep duration, and the abort flag that makes ExecCommand and every wait loop give
' up. A model must be chosen through SaName or SaDefFile before SetDefaultParam, Setup or Sweep
' run; when LiveMode is off, PeakSearch, ReadLevel and GetTrace return random synthetic values,
' and Sweep and the polling waits return at once.
Imports System.Linq.Enumerable
Imports System.Threading

Public Class ClassControlSA
    Inherits DriverBase

    ''' <summary>
    ''' Correction callback: PeakSearch and ReadLevel pass it the marker frequency in MHz and
    ''' subtract the value it returns from the measured level in dBm.
    ''' </summary>
    Public Delegate Function CorrFuncDele(ByRef FreqMHz As Double) As Double
    Public CorrFunc_ As CorrFuncDele = Nothing
    ''' <summary>
    ''' Open, GotoLOcal, Close and ExecCommand set this to the failing step's name plus the
    ''' exception message just before they rethrow.
    ''' </summary>
    Public LastErr As String
    Public ReadOnly DllVersion As Integer = SaContUtil.AssemblyVersion.Revision
    '
    Private Const DefaultTimeoutSec As Integer = 5

    Private saDefine As ClassSaDefine   'Command define (GPIB command) is defined by Xml file
    Private saParameter As ClassSaParameter 'Parameter of Conditions (SA,Sweep...)
    Private log As Logging
    '
    Private nowSwtms As Double 'Current Sweep Time(ms)
    ''' <summary>
    ''' Last reply from the instrument, shared by every query path. Callers such as PeakSearch and
    ''' Sweep_RTO read it right after ExecCommand returns, and the CAL handlers overwrite it with
    ''' the corrected, comma-joined trace or with "Error".
    ''' </summary>
    Private readString As String
    ''' <summary>
    ''' Corrected trace values produced by the CAL handlers and copied out by GetTrace; an empty
    ''' array marks a short or failed read.
    ''' </summary>
    Private traceData As Double()
    '
    Private Const AC = "AC"
    Private Const DC = "DC"
    ''' <summary>
    ''' isTrigMode is True when the definition lists trigger modes, and isTrigFree is True when the
    ''' selected mode is the list's first entry. Both are set in SetParams, and Setup adds the
    ''' trigger timeout to the sweep time budget only while isTrigFree holds.
    ''' </summary>
    Private isTrigMode As Boolean = False
    Private isTrigFree As Boolean = True   'It depends on Instrument & Command
    ''' <summary>
    ''' Sweep time in ms, measured by MeasSweepTms when the model has no sweep-time command;
    ''' AskParams reports it as SweepTms in that case.
    ''' </summary>
    Private SweepTms0 As Double = 0

    ''' <summary>
    ''' Abort flag: AbortSA sets it and only the start of Sweep clears it, so after an abort every
    ''' ExecCommand call is skipped until the next Sweep.
    ''' </summary>
    Private AbortSA_ As Boolean = False

#Region "Property"
    ''' <summary>
    ''' The abort command is sent first, since ExecCommand skips every command once the flag is
    ''' set; running waits and sweep loops then stop at their next check.
    ''' </summary>
    Public Sub AbortSA()
        ExecCommand(SaDef.TRIGABORT)
        AbortSA_ = True
    End Sub

    ''' <summary>
    ''' Per-point correction in dB, subtracted from each trace value by the CAL handlers and by the
    ''' synthetic GetTrace. The getter is private, so outside code can only supply it.
    ''' </summary>
    Private _correctData As Double() = Nothing
    Public Property CorrectData() As Double()
        Private Get
            Return _correctData
        End Get
        Set(value As Double())
            ' A value whose length differs from TPoints is ignored without error, which is why
            ' Setup resizes the array to TPoints before assigning it back. The values are copied,
            ' so the caller's array is not kept.
            If value.Length <> TPoints Then Exit Property
            Array.Resize(_correctData, value.Length)
            Array.Copy(value, _correctData, value.Length)
        End Set
    End Property
    Public WriteOnly Property CorrFunc() As CorrFuncDele
        Set(value As CorrFuncDele)
            CorrFunc_ = value
        End Set
    End Property

    Private _logLevel As Integer = 0
    Public Property LogLevel As Integer
        Get
            Return _logLevel
        End Get
        Set(value As Integer)
            _logLevel = value
            ' The Logging instance must exist before this setter runs; the constructor therefore
            ' creates log before it assigns LogLevel.
            log.LogLevel = value
        End Set
    End Property
    '
    Public Property SaName As String 'SA model name
        Get
            If IsNothing(saDefine) Then Return ""
            Return saDefine.Name
        End Get
        Set(value As String)
            ' An empty name clears the definition. A name equal to the current model's leaves
            ' everything, including SaCond, untouched.
            If value = "" Then
                saDefine = Nothing
            Else
                If Not IsNothing(saDefine) Then
                    If value = saDefine.Name Then Exit Property 'These are same model. No change
                    saDefine = Nothing
                End If
                ' Looks in SaDefineArray (only when SaNameArray is set) for an exact name match,
                ' works on a copy and resets SaCond to that model's defaults. With no match,
                ' saDefine remains Nothing.
                If SaContUtil.SaNameArray IsNot Nothing Then
                    For Each saXml As ClassSaDefine In SaContUtil.SaDefineArray
                        If saXml.Name = value Then
                            saDefine = saXml.CopyFrom(saXml)
                            SetDefaultParam()
                            Exit For
                        End If
                    Next
                End If
            End If
        End Set
    End Property
    '
    Public Property SaDefFile As String
        Get
            If IsNothing(saDefine) Then Return ""
            Return saDefine.DefFileName
        End Get
        Set(value As String)
            ' Loading a different definition file resets SaCond through SetDefaultParam. Any
            ' failure while reading or applying it leaves saDefine Nothing instead of raising.
            Try
                If value = "" Then
                    saDefine = Nothing
                    Exit Property
                End If
                If Not IsNothing(saDefine) Then
                    If value = saDefine.DefFileName Then Exit Property
                    saDefine = Nothing
                End If
                saDefine = New ClassSaDefine(value)
                '
                SetDefaultParam()
            Catch ex As Exception
                saDefine = Nothing
            End Try
        End Set
    End Property
    '
    Public ReadOnly Property SaDef As ClassSaDefine
        Get
            Return saDefine
        End Get
    End Property
    '
    Public Property SaCond As ClassSaParameter
        Get
            Return saParameter
        End Get
        Set(value As ClassSaParameter)
            saParameter = value
        End Set
    End Property

    Private _attDb As Double
    ''' <summary>
    ''' AttDb, RbwkHz, VbwkHz, SweepTms and TPoints are written only inside the class: by AskParams
    ''' from instrument replies, or from SaCond's strings when LiveMode is off.
    ''' </summary>
    Public Property AttDb() As Double
        Get
            Return _attDb
        End Get
        Private Set(ByVal Value As Double)
            _attDb = Value
        End Set
    End Property

    Private _rbwkHz As Double ' Rbw kHz
    Public Property RbwkHz() As Double
        Get
            Return _rbwkHz
        End Get
        Private Set(ByVal Value As Double)
            _rbwkHz = Value
        End Set
    End Property

    Private _vbwkHz As Double ' Vbw kHz
    Public Property VbwkHz() As Double
        Get
            Return _vbwkHz
        End Get
        Private Set(ByVal Value As Double)
            _vbwkHz = Value
        End Set
    End Property

    ''' <summary>
    ''' Sweep time in ms. Setup multiplies it by the sweep count to get nowSwtms, and the
    ''' model-specific sweep routines derive their timeouts from it.
    ''' </summary>
    Private _sweepTms As Double
    Public Property SweepTms() As Double
        Get
            Return _sweepTms
        End Get
        Private Set(ByVal Value As Double)
            _sweepTms = Value
        End Set
    End Property

    ''' <summary>
    ''' Number of trace points. The binary and per-read CAL handlers read exactly this many values,
    ''' and CorrectData must have this length.
    ''' </summary>
    Private _tPoints As Integer
    Public Property TPoints() As Integer
        Get
            Return _tPoints
        End Get
        Private Set(ByVal Value As Integer)
            _tPoints = Value
        End Set
    End Property

    ''' <summary>
    ''' Scale factors used by AskParams to turn Hz replies into the MHz and kHz strings kept in
    ''' SaCond, and by PeakSearch and ReadLevel to turn Hz into MHz.
    ''' </summary>
    Private Shared ReadOnly mega As Double = 10 ^ 6
    Private Shared ReadOnly kilo As Double = 10 ^ 3

    Private _localMode As Boolean = False
    ''' <summary>
    ''' When True, Initialize and Setup send no settings; Setup still reads the current state back
    ''' through AskParams.
    ''' </summary>
    Public Property LocalMode As Boolean      'If Realmode which needs to Command Initialize
        Get
            Return _localMode
        End Get
        Set(value As Boolean)
            _localMode = value
        End Set
    End Property

#End Region

    Public ReadOnly Property Detectors() As String()
        Get
            ' With no model loaded, the result is a one-element array holding an empty string
            ' rather than Nothing.
            Dim valRet() As String = {String.Empty}
            If Not saDefine Is Nothing Then
                valRet = saDefine.Det
            End If
            Return valRet
        End Get
    End Property

    Public ReadOnly Property TraceModes() As String()
        Get
            Dim valRet() As String = {String.Empty}
            If Not saDefine Is Nothing Then
                valRet = saDefine.TrcMode
            End If
            Return valRet
        End Get
    End Property
    '
    Public ReadOnly Property IsOscilloscope() As Boolean
        Get
            ' True only when the definition's first Yobi entry is exactly "Oscilloscope".
            Dim valRet As Boolean = False
            If Not saDefine Is Nothing Then
                If Not saDefine.Yobi Is Nothing Then
                    If 0 < saDefine.Yobi.Length Then
                        If saDefine.Yobi(0) = "Oscilloscope" Then valRet = True
                    End If
                End If
            End If
            Return valRet
        End Get
    End Property


    'コンストラクタ
    Public Sub New(Optional logLevel As Integer = 0)
        ' log is created first because the LogLevel setter writes to it. Setting SaName or
        ' SaDefFile replaces the definition created here.
        log = New Logging
        saDefine = New ClassSaDefine
        saParameter = New ClassSaParameter
        '
        Me.LogLevel = logLevel
        log.Write("ClassControlSA at NEW()!!", Logging.Level.WithAllMsg)
        '
        DbLog_ = log
    End Sub

    Public Function GetSaList(directoryPath As String) As String()
        Return SaContUtil.GetSaNames(directoryPath)
    End Function

    ''' <summary>
    ''' Resets SaCond to the loaded model's defaults and needs saDefine to be set. Frequencies
    ''' default to 100 through 1000, in the MHz units that AskParams stores. When the sweep-time
    ''' unit is "S" the default is divided by 1000, so a Def of 50 becomes 0.05.
    ''' </summary>
    Public Sub SetDefaultParam()
        saParameter.InterfaceType = "GPIB"
        saParameter.SaName = SaName
        saParameter.FreqStart = "100.0"
        saParameter.FreqStop = "1000.0"
        saParameter.ReferenceLevelDbm = saDefine.Ref.Def
        saParameter.AttDb = saDefine.Att.Def
        saParameter.AttAuto = True
        saParameter.Rbw = saDefine.Rbw.Def
        saParameter.RbwAuto = True
        saParameter.Vbw = saDefine.Vbw.Def
        saParameter.VbwAuto = True
        saParameter.SweepTimeS = saDefine.SwTim.Def
        If saDefine.SwTim.Unit?.ToUpper = "S" Then
            saParameter.SweepTimeS = CDec(saDefine.SwTim.Def) / 1000
        End If
        saParameter.SweepTimeAuto = True
        saParameter.Detector = 0
        saParameter.TraceMode = 0
        saParameter.SweepCount = saDefine.SwCnt.Def
        ' Models with a Points2 list use its first entry as TracePoint2 and leave TracePoint
        ' empty; the other models use the numeric default.
        If saDefine.Points2 Is Nothing OrElse saDefine.Points2.Length = 0 Then
            saParameter.TracePoint = saDefine.Points.Def
            saParameter.TracePoint2 = ""
        Else
            saParameter.TracePoint = ""
            saParameter.TracePoint2 = saDefine.Points2(0)   'Used same value as "saDefine.Points2()".
        End If
        saParameter.PreAmp = 0
        saParameter.MeasMode = 0
        ' FreqMeasPoint defaults to a tenth of the model's maximum frequency.
        saParameter.FreqMeasPoint = saDefine.Freq.Max / 10
        saParameter.AddCommand = saDefine.AddCmd
        ' Trigger defaults are filled only when the model lists trigger modes, each taken from the
        ' first entry or the definition's Def value.
        If saDefine.TrigMode IsNot Nothing AndAlso saDefine.TrigMode.Length > 0 Then
            saParameter.TrigMode = saDefine.TrigMode(0)
            saParameter.TrigSlope = saDefine.TrigSlope(0)
            saParameter.TrigLevel = saDefine.TrigLevel.Def
            saParameter.TrigRetryL = saDefine.TrigRetryL.Def
            saParameter.TrigDelay = saDefine.TrigDelay.Def
            saParameter.TrigTimout = saDefine.TrigTimout.Def
        End If
    End Sub

    ''' <summary>
    ''' Builds a resource string from InterfaceType and Addr. GPIB address 18 gives
    ''' "GPIB0::18::INSTR". LAN "host" gives "TCPIP0::host::INSTR", and "host,name" gives
    ''' "TCPIP0::host::name::INSTR". USB appends "::0::INSTR". Any other interface type leaves the
    ''' string empty.
    ''' </summary>
    Public Sub Open()
        Dim saAddr As String = ""

        If saParameter.InterfaceType = "GPIB" Then
            saAddr = "GPIB0::" & saParameter.Addr & "::INSTR"
        ElseIf saParameter.InterfaceType = "LAN" Then
            Dim tmp() As String = saParameter.Addr.Split(",")
            If tmp.Count = 1 Then
                saAddr = "TCPIP0::" & saParameter.Addr & "::INSTR"
            Else
                saAddr = "TCPIP0::" & tmp(0) & "::" & tmp(1) & "::INSTR"
            End If
        ElseIf saParameter.InterfaceType = "USB" Then
            saAddr = "USB0::" & saParameter.Addr & "::0::INSTR"
        End If
        log.Write("OPEN <" & saAddr & ">", Logging.Level.WithAllMsg)

        ' The session is opened only in LiveMode. A failed open turns LiveMode off, so later calls
        ' fall back to the synthetic paths, and the exception is still rethrown to the caller.
        If LiveMode Then
            Try
                log.Write("★　ClassControlSA.Open", Logging.Level.WithError)
                Open_(saAddr)

                ' The session timeout starts at 5000 ms.
                TimeOut = DefaultTimeoutSec * 1000
                Debug.Print(TimeOut.ToString)
            Catch ex As Exception
                log.Write("★★　ClassControlSA.Open - Error", Logging.Level.WithError)
                log.LogError("ClassControlSa.Open", ex)
                LiveMode = False
                LastErr = "Open." & ex.Message
                Throw
            End Try
        End If
    End Sub

    Public Sub GotoLOcal() 'Return to local mode
        Try
            ExecCommand(SaDef.GOTOLOCAL)
        Catch ex As Exception
            log.LogError("ClassControlSa.GotoLOcal", ex)
            LastErr = "GotoLOcal." & ex.Message
            Throw
        End Try
    End Sub

    Public Sub Close()   'Return to local mode
        log.Write("CLOSE", Logging.Level.WithAllMsg)
        Try
            ' Returns to continuous sweep and local control before the session closes. A failure
            ' is rethrown, and the session is closed all the same.
            ExecCommand(SaDef.SWPCONT)
            ExecCommand(SaDef.GOTOLOCAL)
        Catch ex As Exception
            log.LogError("ClassControlSa.Close", ex)
            LastErr = "Close." & ex.Message
            Throw
        Finally
            Close_()
        End Try
    End Sub

    ''' <summary>
    ''' Runs the entries in order, and the first failure stops the rest and propagates. A Nothing or
    ''' empty array does nothing.
    ''' </summary>
    Public Sub ExecCommand(ByVal CmdAry As String())
        If CmdAry Is Nothing Then Exit Sub
        If CmdAry.Length = 0 Then Exit Sub
        Try
            For Each cmd As String In CmdAry
                ExecCommand(cmd)
            Next
        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Interprets one script entry. The first three characters are the opcode, and everything from
    ''' the fifth character on, trimmed, is the argument. So "WRI :FREQ:STAR" writes ":FREQ:STAR",
    ''' and "QU2 *OPC?,1,NOW" hands "*OPC?,1,NOW" to WaitQu2. Nothing, empty or blank entries are
    ''' ignored.
    ''' </summary>
    Public Sub ExecCommand(ByVal Cmd As String, Optional ByVal Parm As String = "")
        If Cmd Is Nothing Then
            Exit Sub
        End If
        Cmd = Cmd.Trim()
        If Cmd.Trim() = "" Then
            Exit Sub
        End If
        '
        Dim opCode As String = Left(Cmd, 3)
        Dim argument As String = Mid(Cmd, 5).Trim
        log.Write("ExecCommand - " & Cmd, Logging.Level.WithAllMsg)
        '
        If AbortSA_ Then Exit Sub 'Abort by User Operation

        Try
            Select Case opCode
                Case "WRI"  'Write
                    Write(argument)
                ' Only WR2 uses Parm, appending it directly to the argument. SetParams passes the
                ' unit here, so "WR2 RL -10" with Parm "DB" writes "RL -10DB", while a WRI entry
                ' drops the unit.
                Case "WR2"  'Write(R3132 standard Mode)
                    Write(argument + Parm)
                    '
                Case "RED"  'Read 
                    ' RED only reads, so an earlier WRI entry must already have sent the query.
                    Read(readString)
                    log.Write("Read - " & readString, Logging.Level.WithAllMsg)
                    '
                Case "QUE"  'Query
                    Write(argument)
                    Read(readString)
                    log.Write("Read - " & readString, Logging.Level.WithAllMsg)
                Case "QU2"  'Query w/Cmd SyncTimeOut
                    WaitQu2(argument)
                    '
                Case "WAI"  'Wait
                    ' NOW waits 3000 ms less than nowSwtms, so nowSwtms 8000 gives a 5000 ms wait.
                    ' At 3000 or below the wait is zero or negative, and Wait returns after one
                    ' short pass. With nowSwtms at zero the wait is 4000 ms.
                    If argument = "NOW" Then
                        If nowSwtms > 0 Then
                            Debug.Print("Wait(Now)=" & nowSwtms.ToString & "ms")
                            Wait(nowSwtms - 3 * 1000) 'Wait(遅延時間)
                        Else
                            Debug.Print("Wait(def)=" & DefaultTimeoutSec.ToString & "s")
                            Wait(DefaultTimeoutSec * 1000 - 1000)
                        End If
                    Else
                        Debug.Print("Wait(val)=" & argument & "ms")
                        Wait(CInt(argument))
                    End If
                    '
                Case "OPC"  'OPC
                    ' OPC expands into the model's OPC definition, a comma-separated list of
                    ' further entries run in order.
                    ExecCommand(saDefine.OPC.Split(","))

                Case "TIM" ' Time
                    ' NOW sets the timeout to nowSwtms plus 1000 ms, or to 60000 ms when nowSwtms
                    ' is zero, as MeasSweepTms arranges. DEF restores 5000 ms. Any other argument
                    ' must be an integer in ms, or CInt throws.
                    If argument = "NOW" Then
                        If nowSwtms > 0 Then
                            TimeOut = nowSwtms + 1000
                        Else
                            TimeOut = 60 * 1000
                        End If
                    ElseIf argument = "DEF" Then
                        TimeOut = DefaultTimeoutSec * 1000
                    Else
                        TimeOut = CInt(argument)
                    End If
                    Debug.Print("TimeOut=" & TimeOut.ToString)
                Case "NOP" ' No operations
                Case "STB"
                    WaitStb()
                ' CAL converts the raw trace reply into corrected values in traceData and
                ' readString, using the parser the argument names; an unrecognised argument does
                ' nothing.
                Case "CAL"
                    Select Case argument
                        Case "NOR"
                            CalcTraceData()
                        Case "ADV"
                            CalcTraceDataADV()
                        Case "ADV-AT"
                            CalcTraceDataADV_AT()
                        Case "ADV-R3131"
                            CalcTraceDataADV_R3131()
                        Case "MS266x"
                            CalcTraceData_MS266x()
                        Case "MS2721"
                            CalcTraceData_MS2721()
                        Case "ADV-R3361"
                            CalcTraceDataADV_R3361()
                        Case "TK_RSA"
                            CalcTraceDataTK_RSA()
                        Case "ADV-R3132"
                            CalcTraceDataADV_R3132()
                        Case "RIGOL"
                            CalcTraceDataRIGOL()
                    End Select
                Case "DCL"  'Decive Clear
                    Clear()
                ' An unknown opcode is only logged, not raised.
                Case Else
                    log.Write(">>>>>Bat Command - " & Cmd, Logging.Level.WithError)
            End Select
        Catch ex As Exception
            log.LogError("ClassControlSa.Exec-" & Cmd, ex)
            LastErr = "Exec-" & Cmd & "." & ex.Message
            Throw
        End Try
    End Sub

    Public Function Initialize() As Integer 'SA Device Initialize
        If Not LocalMode Then
            ' Sends the model's initialization script unless LocalMode is on.
            ExecCommand(SaDef.CmdInit)
        End If
    End Function

    Public Sub Setup() 'SA Device Setup by paramters of Conditions
        Try
            ' Set Free-Run Mode until triggardned
            If Not LocalMode Then
                ' Outside LocalMode, when the model has a trigger-mode command, the session is
                ' cleared, any trigger is aborted and the first trigger mode is selected before
                ' SetParams writes all settings.
                If Not IsNOP(SaDef?.TRIGMODESET) Then
                    Clear()
                    ExecCommand(SaDef?.TRIGABORT)
                    Dim tmp = SaDef?.TRIGMODESET?.Split(","c)
                    If tmp IsNot Nothing AndAlso 0 < tmp.Length Then
                        ExecCommand(tmp(0))
                    End If
                End If
                SetParams()
            End If
            '
            AskParams()
            '
            nowSwtms = 3 * 1000
            If LiveMode Then
                nowSwtms = SweepTms * Math.Max(nVal(saParameter.SweepCount, 1), 1)
                '
                If isTrigFree Then
                    Dim tmp As Double = nVal(saParameter?.TrigTimout, 0)
                    If 0 < tmp Then
                        If saDefine.TrigTimout.Unit.ToUpper = "S" Then
                            tmp *= 1000
                        End If
                        nowSwtms += tmp * nVal(saParameter.SweepCount, 1)
                    End If
                End If
                Debug.Print("SweepTs=" & SweepTms.ToString)
                Debug.Print("nowSw t=" & nowSwtms.ToString)
            End If

            ' The session timeout goes back to 5000 ms after MeasSweepTms may have raised it to
            ' 60000 ms.
            ExecCommand("TIM " & (DefaultTimeoutSec * 1000).ToString)
            '
            Dim tmp2() As Double = CorrectData
            Array.Resize(tmp2, TPoints)
            CorrectData = tmp2
        Catch ex As Exception
            Throw
        End Try
    End Sub


    ''' <summary>
    ''' Runs only in LiveMode and clears the abort flag first. The TrcMode_Auto code of the selected
    ''' trace mode picks the routine: 1 sweeps once; 6, 7 and 9 hand over to the model-specific
    ''' routines; 8 selects the first and then the chosen trace mode and sweeps once.
    ''' </summary>
    Public Sub Sweep() 'SA Device Sweep by Nessary Sweep Count(by Parameter - sweepCount)
        If Not LiveMode Then Exit Sub
        AbortSA_ = False
        '
        If saDefine.TrcMode_Auto(saParameter.TraceMode).Equals(1) Then
            Sweep_() ' Average SweepCount=1
        ElseIf saDefine.TrcMode_Auto(saParameter.TraceMode).Equals(6) Then
            Sweep_R3361()
        ElseIf saDefine.TrcMode_Auto(saParameter.TraceMode).Equals(7) Then
            Sweep_RTO()
        ElseIf saDefine.TrcMode_Auto(saParameter.TraceMode).Equals(8) Then
            ExecCommand(saDefine.TRMODE(0))
            ExecCommand(saDefine.TRMODE(saParameter.TraceMode))
            Sweep_()
        ElseIf saDefine.TrcMode_Auto(saParameter.TraceMode).Equals(9) Then
            Sweep_R3132()
        Else
            Select Case saDefine.TrcMode_Auto(saParameter.TraceMode)
                ' For the other codes a prelude runs first. Code 2 writes the average display
                ' state off and then on. Codes 3 and 4 send the first and then the chosen trace
                ' mode. Code 5 sweeps once in the first trace mode before switching.
                Case 2 'Yobi like StKikase(AVEDEF)
                    Write(":DISP:WIND:TRACE:VAVG:STAT OFF")
                    Write(":DISP:WIND:TRACE:VAVG:STAT ON")
                Case 3 'Yobi like StKikase(AVEONLY)
                    ExecCommand(saDefine.TRMODE(0))
                    ExecCommand(saDefine.TRMODE(saParameter.TraceMode))
                Case 4
                    ExecCommand(saDefine.TRMODE(0))
                    ExecCommand(saDefine.TRMODE(saParameter.TraceMode))
                Case 5
                    ExecCommand(saDefine.TRMODE(0))
                    Sweep_()
                    ExecCommand(saDefine.TRMODE(saParameter.TraceMode))
            End Select
            '
            Dim i As Integer
            ' Every other code then sweeps SweepCount times, checking the abort flag before each
            ' sweep; a count of 0 runs no sweep after the prelude.
            For i = 0 To CInt(saParameter.SweepCount) - 1
                If (AbortSA_) Then Exit Sub 'Abort by User Operation
                Sweep_()
            Next i
        End If
    End Sub
    ''' <summary>
    ''' Polls *STB? about every 100 ms until bit &amp;H80 is set, the abort flag is raised or
    ''' nowSwtms ms have passed. A reply that fails to read or convert counts as 0, and running out
    ''' of time returns quietly without an error.
    ''' </summary>
    Public Sub WaitStb()
        If Not LiveMode Then Exit Sub

        Dim dateTs As DateTime = Now
        Dim swtms As TimeSpan
        Dim stbtms As Double = nowSwtms
        Dim stb As Integer = 0
        readString = "0"
        Do
            Try
                Write("*STB?")
                Read(readString)
                stb = CInt(readString)
            Catch ex As Exception
                stb = 0
            End Try
            If 0 < (stb And &H80) Then Exit Sub
            ' DoEvents keeps UI events running, which is how an AbortSA call from the UI can take
            ' effect while this loop waits.
            System.Windows.Forms.Application.DoEvents()
            swtms = Now.Subtract(dateTs)
            Thread.Sleep(100)
            If (AbortSA_) Then Exit Sub 'Abort by User Operation
        Loop While swtms.TotalMilliseconds < stbtms
    End Sub

    ''' <summary>
    ''' The argument format is "query,expected,timeout". The query is sent about every 100 ms until
    ''' the reply equals the expected text. The timeout is NOW (nowSwtms, at least 5000 ms), DEF
    ''' (5000 ms) or a number of ms; fewer than three fields make aryCmd(2) throw.
    ''' </summary>
    Public Sub WaitQu2(ByVal Command As String)
        If Not LiveMode Then Exit Sub
        Dim aryCmd() As String = Command.Split(",")
        Dim timeOutMs As Double
        Select Case aryCmd(2).Trim().ToUpper()
            Case "NOW" 'Now and more Sweeptms 
                timeOutMs = Math.Max(nowSwtms, DefaultTimeoutSec * 1000)
            Case "DEF" 'Discard now sweeptms(Fast one) and it takes much time command
                timeOutMs = DefaultTimeoutSec * 1000
            Case Else
                timeOutMs = CInt(aryCmd(2))
        End Select
        Debug.Print("TimeOutms=" & timeOutMs.ToString)
        '
        Dim dateTs As DateTime = Now
        Dim swtms As TimeSpan
        readString = ""
        Do
            System.Windows.Forms.Application.DoEvents()
            swtms = Now.Subtract(dateTs)
            Thread.Sleep(100)
            ' Read errors are ignored and polling continues. An abort returns quietly, while
            ' running out of time raises error &H80040101 below.
            Try
                Write(aryCmd(0).Trim)
                Read(readString)
            Catch
            End Try
            If readString = aryCmd(1).Trim Then Exit Sub
            If (AbortSA_) Then Exit Sub 'Abort by User Operation
        Loop While swtms.TotalMilliseconds < timeOutMs
        '
        Err.Raise(&H80040101, "ClassControlSA", "Query TimeOut")
    End Sub

    'SA Device Sweep by Necessary Sweep Count(by Parameter - sweepCount)
    Private Sub Sweep_()
        If Not LiveMode Then Exit Sub
        Try
            If saDefine.OPC.IndexOf("STB") >= 0 Then
                Write("OPR 8")
                Write("*CLS")
            End If
            '
            ExecCommand(saDefine.EXESWEP)
            ExecCommand(saDefine.OPC.Split(","))
        Catch ex As Exception
            Clear()
            If isTrigMode AndAlso Err.Number = &H80040115 Then 'If Trig wait mode and timeout Err
                Sweep_Trig()
            Else
                Throw
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Forces one sweep. The timeout becomes 1.5 × SweepTms (600 ms for a 400 ms sweep), an
    ''' immediate trigger is sent, the code waits that long and then aborts the trigger. Any failure
    ''' only clears the session and is not reported.
    ''' </summary>
    Private Sub Sweep_Trig()
        Try
            ExecCommand("TIM " & (SweepTms * 1.5).ToString)
            ExecCommand(saDefine.TRIGIMM) 'Force Trigger
            Wait(SweepTms * 1.5) 'Wait to end of Sweep
            ExecCommand(saDefine.TRIGABORT) 'Disable Forced Trigger
        Catch ex As Exception
            Clear()
        End Try
    End Sub

    ''' <summary>
    ''' Sweep routine for TrcMode_Auto code 6, polled by serial poll. TraceMode 0 sweeps once; mode
    ''' 1 sets the average count and sweeps SweepCount + 1 times; other modes sweep SweepCount
    ''' times. For example, SweepTms 500 averaging 4 gives 5 sweeps, each allowed 3500 ms, and 5500
    ''' ms in all.
    ''' </summary>
    Private Sub Sweep_R3361()
        If Not LiveMode Then Exit Sub
        Try
            Dim swpCnt As Integer = saParameter.SweepCount
            Write("AW")  'Sweep Stop
            Write("SR")  'Sweep Repeat
            '
            Select Case saParameter.TraceMode
                Case 0 'LIVE(Average SweepCount=1)
                    swpCnt = 1
                Case 1 'AVERAGE
                    Write("AG " & saParameter.SweepCount & "MZ")
                    swpCnt += 1
                Case 2 'MAX HOLD
                    Write("AM")
            End Select
            '
            Dim tmSweep As Integer = SweepTms
            Dim tmSwAll As Integer = tmSweep * swpCnt
            '
            tmSweep += 3 * 1000 'Plus Margin
            tmSwAll += 3 * 1000 'Plus Margin
            '
            Dim statusReg As Integer = 0
            Dim statusComp As Integer = &H4
            Dim dateTs_all As DateTime = Now
            Dim dateTs As DateTime = Now

            For i As Integer = 1 To swpCnt
                Write("S2") 'End Stop Sweep
                Write("SR") 'Sweep Repeat(Start)
                '
                dateTs = Now
                ' A sweep ends when status bit &H4 is set (Exit Do) or bit &H1 is set (the loop
                ' condition). Exceeding either time limit raises error &H80040101, and the abort
                ' flag is checked before each poll.
                Do
                    If (AbortSA_) Then Exit Sub 'Abort by User Operation
                    Thread.Sleep(100)
                    Spoll(statusReg)
                    '
                    If (statusReg And statusComp) = statusComp Then Exit Do '4(S2(End Stop Sweep))
                    If Now.Subtract(dateTs_all).TotalMilliseconds > tmSwAll Then
                        Err.Raise(&H80040101, "ClassControlSA.Sweep_R3361", "Sweep TimeOut(" & i.ToString & ")")
                    End If
                    If Now.Subtract(dateTs).TotalMilliseconds > tmSweep Then
                        Err.Raise(&H80040101, "ClassControlSA.Sweep_R3361", "Sweep TimeOut(1)")
                    End If
                Loop While (statusReg And &H1) <> &H1
            Next
        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Sweep routine for TrcMode_Auto code 9. SetModeR3132(20) first re-selects the trace mode with
    ''' a 20 ms pause. Each sweep may take SweepTms + 3000 ms and all of them SweepTms × SweepCount
    ''' + 5000 ms, both doubled when TraceMode is 3. So SweepTms 1000 with 3 sweeps allows 4000 and
    ''' 8000 ms, or 8000 and 16000 in mode 3.
    ''' </summary>
    Private Sub Sweep_R3132()
        If Not LiveMode Then Exit Sub
        Try
            Dim swpCnt As Integer = saParameter.SweepCount
            SetModeR3132(20)
            '
            Dim tmSweep As Integer = SweepTms
            Dim tmSwAll As Integer = tmSweep * swpCnt
            '
            tmSweep += 3 * 1000 'Plus Margin
            tmSwAll += 5 * 1000 'Plus Margin
            If saParameter.TraceMode = 3 Then 'Fast Average
                tmSweep *= 2
                tmSwAll *= 2
            End If
            Dim statusReg As Integer = 0
            Dim statusComp As Integer = &H80
            Dim dateTs_all As DateTime = Now
            Dim dateTs As DateTime = Now

            For i As Integer = 1 To swpCnt
                Write("S2") 'End Stop Sweep
                Write("OPR 8") 'SweepStopStatusWatch_Enalbe
                Write("TS")  'Start Sweep
                '
                dateTs = Now
                ' Each sweep ends when status bit &H80 or bit &H1 is set; exceeding either limit
                ' raises error &H80040101.
                Do
                    If (AbortSA_) Then Exit Sub 'Abort by User Operation
                    Thread.Sleep(100)
                    Spoll(statusReg)
                    '
                    If (statusReg And statusComp) = statusComp Then Exit Do '128(Sweep BUSY ENDED)
                    If Now.Subtract(dateTs_all).TotalMilliseconds > tmSwAll Then
                        Err.Raise(&H80040101, "ClassControlSA.Sweep_R3132", "Sweep TimeOut(" & i.ToString & ")")
                    End If
                    If Now.Subtract(dateTs).TotalMilliseconds > tmSweep Then
                        Err.Raise(&H80040101, "ClassControlSA.Sweep_R3132", "Sweep TimeOut(1)")
                    End If
                Loop While (statusReg And &H1) <> &H1 '1:Data Receipt
            Next
        Catch ex As Exception
            Throw
        End Try
    End Sub

    Private Sub SetModeR3132(Optional Waitms As Integer = 0)
        'Next Step Average
        ExecCommand(saDefine.AVEOFF)
        ExecCommand("WRI SR") 'All Trce Off
        Wait(Waitms)
        Select Case saParameter.TraceMode
            Case 0, 1 'Live, Average
                ExecCommand(saDefine.TRMODE(saParameter.TraceMode))
            ' For modes 2 and 3, SweepCount is written where "@@" stands in the command, so a
            ' count of 16 puts 16 in its place.
            Case 2, 3 'Fast Average, Max Hold
                Dim trModeCmd As String = saDefine.TRMODE(saParameter.TraceMode)
                trModeCmd = trModeCmd.Replace("@@", saParameter.SweepCount)
                ExecCommand(trModeCmd)
        End Select
        ExecCommand(saDefine.DETSET(saParameter.Detector))
        ' A TracePoint of exactly "501" selects TPS; any other value selects TPL.
        If saParameter.TracePoint = "501" Then
            ExecCommand("WRI TPS")
        Else
            ExecCommand("WRI TPL")
        End If
    End Sub

    ''' <summary>
    ''' Sweep routine for TrcMode_Auto code 7. It starts the acquisition, then reruns the OPC script
    ''' and parses readString as an integer until bit &amp;H10 is clear, pausing about 1 ms between
    ''' polls. A non-numeric reply throws from Integer.Parse and is rethrown.
    ''' </summary>
    Private Sub Sweep_RTO() 'For RTO(Oscilloscope)
        If Not LiveMode Then Exit Sub
        Try
            ExecCommand(saDefine.EXESWEP)
            Dim done As Boolean = False
            '
            While Not done
                If (AbortSA_) Then Exit Sub 'Abort by User Operation
                ExecCommand(saDefine.OPC.Split(","))
                done = (Integer.Parse(readString) And (&H10)) = 0
                If Not done Then Wait(1)
            End While
            '
        Catch ex As Exception
            Throw
        End Try
    End Sub
    '
    Public Sub PeakSearch(ByRef FreqHz As Double, ByRef LevelDbm As Double, Optional NextPeak As Boolean = False)
        Try
            If LiveMode Then
                'Set Live Mode  【内部でレベルを読んでいるらしく、PeakSearchに時間が掛かる事がある】
                If Not NextPeak Then
                    ExecCommand(saDefine.MKRPEAK)
                Else
                    ExecCommand(saDefine.MKRNEXT)
                End If
                ExecCommand(saDefine.MKRFREQ)
                FreqHz = readString
                ExecCommand(saDefine.MKRLEVEL)
                LevelDbm = readString
            Else
                FreqHz = (CDbl(saParameter.FreqStart) + (CDbl(saParameter.FreqStop) - CDbl(saParameter.FreqStart)) * Rnd()) * mega   'Temp
                LevelDbm = CDbl(saParameter.ReferenceLevelDbm) - 20 - Rnd() * 30   'Temp
            End If
            '
            'Correct Marker Point level
            If Not IsNothing(CorrFunc_) Then
                LevelDbm -= CorrFunc_(FreqHz / (mega))
            End If
        Catch ex As Exception
            Throw
        End Try
    End Sub

    ' Marker At The Freqency(Ano Mem point)-A
    Public Sub ReadLevel(ByVal FreqHz As Double, ByRef LevelDbm As Double)
        Try
            If LiveMode Then
                ExecCommand(saDefine.MKRFREQSET & " " & FreqHz & "HZ")
                ExecCommand(saDefine.MKRLEVEL)
                LevelDbm = readString
            Else
                LevelDbm = CDbl(saParameter.ReferenceLevelDbm) - 20 - Rnd() * 30   'Temp
            End If
            '
            'Correct Marker Point level
            If Not IsNothing(CorrFunc_) Then
                LevelDbm -= CorrFunc_(FreqHz / (mega))
            End If
        Catch ex As Exception
            Throw
        End Try
    End Sub
    '
    Public Sub GetTrace(ByRef Trace As Double())
        Try
            Dim trlen As Integer
            Dim tri As Integer
            If LiveMode Then
                ' In LiveMode, runs the GETTRACE script and copies traceData as the CAL handlers
                ' left it; a failed or short read yields an empty array.
                ExecCommand(saDefine.GETTRACE)
                trlen = traceData.Length
                tri = trlen - 1
                ReDim Trace(tri)
                Array.Copy(traceData, Trace, traceData.Length)
            Else
                ' Offline, builds TracePoint synthetic values. The floor lies 80 to 90 dB below
                ' the rounded reference. One peak, 20 to 50 dB below the reference, has neighbours
                ' halfway between peak and floor. The peak starts at the middle index and moves
                ' right by up to 10 % at index 2, so with 501 points it lands between 250 and 300.
                trlen = CInt(saParameter.TracePoint)
                tri = trlen - 1
                '
                Dim peakPos As Integer = tri \ 2 'Pic Pos
                Dim levelVal As Double
                '
                ReDim Trace(tri)
                Dim RefLvl As Double = Math.Round(CDbl(saParameter.ReferenceLevelDbm))
                Dim LogLvl As Double = RefLvl - 80
                Dim rgen As New Random
                For i As Integer = 0 To tri
                    If i = 2 Then peakPos += CInt(tri * 0.1 * rgen.NextDouble)
                    If i = peakPos Then
                        Trace(i) = Math.Round(levelVal, 2)
                    ElseIf i = peakPos - 1 Then
                        levelVal = RefLvl - 20 - (rgen.NextDouble * 50)
                        Trace(i) = Math.Round((levelVal + LogLvl) / 2, 2)
                    ElseIf i = peakPos + 1 Then
                        Trace(i) = Math.Round((levelVal + LogLvl) / 2, 2)
                    Else
                        Trace(i) = Math.Round(LogLvl - rgen.NextDouble * 10, 2)
                    End If
                    ' CorrectData is subtracted only where it has an entry for the index.
                    If Not CorrectData Is Nothing AndAlso i < CorrectData.Length Then
                        Trace(i) -= CorrectData(i)
                    End If
                Next
            End If
        Catch ex As Exception
            Throw
        End Try
    End Sub
    '
    Public Sub GetTrace(ByRef Trace As String)
        Try
            ' In LiveMode, returns readString after the GETTRACE script, which holds the
            ' comma-joined corrected values or "Error". Offline, it formats the synthetic numeric
            ' trace with two decimals, joined by commas.
            If LiveMode Then
                ExecCommand(saDefine.GETTRACE)
                Trace = readString
                Debug.WriteLine("Trace Length = " & Trace.Split(",").Length.ToString)
            Else
                Dim str As String = String.Empty
                Dim trace_() As Double = {}
                GetTrace(trace_)
                For i As Integer = 0 To trace_.Length - 1
                    str &= trace_(i).ToString("0.00")
                    If i < trace_.Length - 1 Then str &= ","
                Next
                Trace = str
            End If
        Catch ex As Exception
            Throw
        End Try
    End Sub


    Private Sub CalcTraceData()
        'readString
        Dim lst As New List(Of String)
        ' Fewer than TracePoint − 1 values (under 500 for "501") are taken as a sweep timeout:
        ' readString becomes "Error" and traceData empty.
        Dim StrAry() As String = readString.Split(",")
        If StrAry.Length < (CInt(saParameter.TracePoint) - 1) Then 'Sweep TimeOut
            readString = "Error"
            ReDim traceData(-1)
            Exit Sub
        End If
        Dim rLen As Integer = StrAry.Length - 1
        Dim outV As Double = -100
        ReDim traceData(rLen)
        ' Each value minus its CorrectData entry is stored. A value that fails to convert, or a
        ' missing correction entry, is logged, and the previous point's result is reused (-100 for
        ' the first). The format "###0.0##" turns -45.12345 into "-45.123".
        For idx As Integer = 0 To rLen
            Try
                outV = CDbl(StrAry(idx)) - CorrectData(idx) 'Correct dbm
            Catch ex As Exception
                log.LogError("ClassControlSA.CalcTraceData - StrAry(" & idx.ToString() & ")=" & StrAry(idx), ex)
            End Try
            traceData(idx) = outV
            lst.Add(traceData(idx).ToString("###0.0##"))
        Next
        readString = String.Join(",", lst.ToArray)
    End Sub

    Private Sub CalcTraceDataRIGOL()
        ' Drops as many leading characters as "TRACE_POINT," has, without checking that they
        ' match, then parses as CalcTraceData does.
        readString = readString.Remove(0, "TRACE_POINT,".Length)
        CalcTraceData()
    End Sub

    ''' <summary>
    ''' Same length check and failure handling as CalcTraceData, but each ASCII value is an integer
    ''' code. It is scaled as reference + (code − 14592) / 128 − correction, so with a reference of
    ''' -10 dBm, code 14720 gives -9 dBm and 14592 gives exactly -10 dBm before correction.
    ''' </summary>
    Private Sub CalcTraceDataADV()
        Dim lst As New List(Of String)
        Dim StrAry() As String = readString.Split(",")
        If StrAry.Length < (CInt(saParameter.TracePoint) - 1) Then 'Sweep TimeOut
            readString = "Error"
            ReDim traceData(-1)
            Exit Sub
        End If
        Dim rLen As Integer = StrAry.Length - 1
        Dim outV As Double = -100
        ReDim traceData(rLen)
        For idx As Integer = 0 To rLen
            Try
                outV = CDbl(saParameter.ReferenceLevelDbm) + ((CInt(StrAry(idx)) - 14592) / (2 ^ 7)) - CorrectData(idx)
            Catch ex As Exception
                log.LogError("ClassControlSA.CalcTraceDataADV - StrAry(" & idx.ToString() & ")=" & StrAry(idx), ex)
            End Try
            traceData(idx) = outV
            lst.Add(traceData(idx).ToString("###0.0##"))
        Next
        readString = String.Join(",", lst.ToArray)
    End Sub

    ''' <summary>
    ''' Reads 2 × TPoints bytes in one binary read and joins each pair high byte first (first × 256
    ''' + second), then applies the CalcTraceDataADV formula. Bytes 57 and 128 give 14720, one dB
    ''' above the reference. A read failure sets readString to "Error" and empties traceData.
    ''' </summary>
    Private Sub CalcTraceDataADV_AT()
        Dim rLen As Integer = TPoints - 1
        Dim rdAry(TPoints * 2 - 1) As Byte
        Try
            Read(rdAry)
        Catch ex As Exception
            readString = "Error"
            ReDim traceData(-1)
            log.LogError("ClassControlSA.CalcTraceDataADV_AT binary read error", ex)
            Exit Sub
        End Try
        '
        Dim lst As New List(Of String)
        Dim outV As Double = -100
        ReDim traceData(rLen)
        For idx As Integer = 0 To rLen
            Try
                Dim dB As Integer = rdAry((idx * 2) + 0) * 256 + rdAry((idx * 2) + 1)
                outV = CDbl(saParameter.ReferenceLevelDbm) + ((dB - 14592) / (2 ^ 7)) - CorrectData(idx)
            Catch ex As Exception
                log.LogError("ClassControlSA.CalcTraceDataADV_AT - StrAry(" & idx.ToString() & ")=" & readString, ex)
            End Try
            traceData(idx) = outV
            lst.Add(traceData(idx).ToString("###0.0##"))
        Next
        readString = String.Join(",", lst.ToArray)
    End Sub


    ''' <summary>
    ''' Same two-byte layout as CalcTraceDataADV_AT, scaled as reference + (code − 3392) / 36. Code
    ''' 3428 lands one dB above the reference, and 3392 exactly on it.
    ''' </summary>
    Private Sub CalcTraceDataADV_R3131()
        Dim rLen As Integer = TPoints - 1
        Dim rdAry(TPoints * 2 - 1) As Byte
        Try
            Read(rdAry)
        Catch ex As Exception
            readString = "Error"
            ReDim traceData(-1)
            log.LogError("ClassControlSA.CalcTraceDataADV_R3131 binary read error", ex)
            Exit Sub
        End Try
        '
        Dim lst As New List(Of String)
        Dim outV As Double = -100
        ReDim traceData(rLen)
        For idx As Integer = 0 To rLen
            Try
                Dim dB As Integer = rdAry((idx * 2) + 0) * 256 + rdAry((idx * 2) + 1)
                outV = CDbl(saParameter.ReferenceLevelDbm) + ((dB - 3392) / 36) - CorrectData(idx)
            Catch ex As Exception
                log.LogError("ClassControlSA.CalcTraceDataADV_R3131 - StrAry(" & idx.ToString() & ")=" & readString, ex)
            End Try
            traceData(idx) = outV
            lst.Add(traceData(idx).ToString("###0.0##"))
        Next
        readString = String.Join(",", lst.ToArray)
    End Sub

    ''' <summary>
    ''' Issues TPoints separate reads, one integer code per read, scaled as reference + (code − 400)
    ''' / 5, so code 405 is one dB above the reference. Any read failure abandons the whole trace
    ''' with "Error".
    ''' </summary>
    Private Sub CalcTraceDataADV_R3361()
        Dim rLen As Integer = TPoints - 1
        Dim rdAry(rLen) As String
        Try
            For rdi As Integer = 0 To rLen
                Read(rdAry(rdi))
            Next
        Catch ex As Exception
            readString = "Error"
            ReDim traceData(-1)
            log.LogError("ClassControlSA.CalcTraceDataADV_R3361 read error", ex)
            Exit Sub
        End Try
        '
        Dim lst As New List(Of String)
        Dim outV As Double = -100
        ReDim traceData(rLen)
        For idx As Integer = 0 To rLen
            Try
                Dim dB As Integer = rdAry(idx)
                outV = CDbl(saParameter.ReferenceLevelDbm) + ((dB - 400) / 5) - CorrectData(idx)
            Catch ex As Exception
                log.LogError("ClassControlSA.CalcTraceDataADV_R3361 - Rd(" & idx.ToString() & ")=" & rdAry(idx), ex)
            End Try
            traceData(idx) = outV
            lst.Add(traceData(idx).ToString("###0.0##"))
        Next
        readString = String.Join(",", lst.ToArray)
    End Sub
    ''' <summary>
    ''' Reads TracePoint values one per read, rather than TPoints, and scales them with the same
    ''' formula as CalcTraceDataADV.
    ''' </summary>
    Private Sub CalcTraceDataADV_R3132() 'Unsinge Byte
        Dim rLen As Integer = CInt(saParameter.TracePoint) - 1
        Dim rdAry(rLen) As String
        Try
            For rdi As Integer = 0 To rLen
                Read(rdAry(rdi))
            Next
        Catch ex As Exception
            readString = "Error"
            ReDim traceData(-1)
            log.LogError("ClassControlSA.CalcTraceDataADV_R3132 read error", ex)
            Exit Sub
        End Try
        '
        Dim lst As New List(Of String)
        Dim outV As Double = -100
        ReDim traceData(rLen)
        For idx As Integer = 0 To rLen
            Try
                Dim dB As Integer = rdAry(idx)
                outV = CDbl(saParameter.ReferenceLevelDbm) + ((dB - 14592) / (2 ^ 7)) - CorrectData(idx)
            Catch ex As Exception
                log.LogError("ClassControlSA.CalcTraceDataADV_R3132 - Rd(" & idx.ToString() & ")=" & rdAry(idx), ex)
            End Try
            traceData(idx) = outV
            lst.Add(traceData(idx).ToString("###0.0##"))
        Next
        readString = String.Join(",", lst.ToArray)
    End Sub
    '
    Private Sub CalcTraceData_MS266x()
        'readString
        Dim lst As New List(Of String)
        ' Same as CalcTraceData except that each value is divided by 100 before correction, so
        ' "-4512" becomes -45.12. Conversion errors are logged under the CalcTraceData name.
        Dim StrAry() As String = readString.Split(",")
        If StrAry.Length < (CInt(saParameter.TracePoint) - 1) Then 'Sweep TimeOut
            readString = "Error"
            ReDim traceData(-1)
            Debug.Print("Error-0")
            Exit Sub
        End If
        Dim rLen As Integer = StrAry.Length - 1
        Dim outV As Double = -100
        ReDim traceData(rLen)
        For idx As Integer = 0 To rLen
            Try
                outV = CDbl(StrAry(idx)) / 100 - CorrectData(idx) 'Correct dbm
            Catch ex As Exception
                log.LogError("ClassControlSA.CalcTraceData - StrAry(" & idx.ToString() & ")=" & StrAry(idx), ex)
                Debug.Print("Error-1")
            End Try
            traceData(idx) = outV
            lst.Add(traceData(idx).ToString("###0.0##"))
        Next
        readString = String.Join(",", lst.ToArray)
        Debug.Print(readString)
    End Sub

    Private Sub CalcTraceData_MS2721()
        ' Skips as many leading characters as the echoed query "MKA?0," has, then parses as
        ' CalcTraceData does.
        readString = readString.Substring("MKA?0,".Length)
        CalcTraceData()
    End Sub

    Private Sub CalcTraceDataTK_RSA()
        ' Switches the session to little-endian and reads the trace as binary doubles, subtracting
        ' the correction point by point and formatting three decimals. Only the read is guarded,
        ' so a reply with fewer than TPoints values throws from the loop and reaches ExecCommand,
        ' which logs and rethrows it.
        Dim rLen As Integer = TPoints - 1
        Dim rdAry() As Double   '.5.2.3(double, floatとも)では、どうもリトルエンディアンみたい。但し、TekRSA_XRで。
        Try
            SetEndian("LITTLE")
            rdAry = ReadBinary()   ' SA Software help
        Catch ex As Exception
            readString = "Error"
            ReDim traceData(-1)
            log.LogError("ClassControlSA.CalcTraceDataTK_RSA binary read error", ex)
            Exit Sub
        End Try
        '
        Dim lst As New List(Of String)
        ReDim traceData(rLen)
        For idx As Integer = 0 To rLen
            traceData(idx) = rdAry(idx) - CorrectData(idx)
            lst.Add(traceData(idx).ToString("F3"))
        Next
        readString = String.Join(",", lst.ToArray)
    End Sub

    ''' <summary>
    ''' Waits at least ms milliseconds in 5 ms steps while pumping UI events, and returns early once
    ''' the abort flag is set. The body runs once even for zero or negative ms.
    ''' </summary>
    Public Sub Wait(ByVal ms As Integer) 'Wait function
        Dim dateTs As DateTime = DateTime.Now
        Dim swtms As TimeSpan
        Do
            System.Windows.Forms.Application.DoEvents()
            swtms = Now.Subtract(dateTs)
            Thread.Sleep(5)
            If (AbortSA_) Then Exit Sub 'Abort by User Operation
        Loop While swtms.TotalMilliseconds < ms
    End Sub


    'set Parameters to SA
    Private Sub SetParams()
        'ac dc coupling
        If saParameter.FreqDCcoupl Then
            ' Settings go out in a fixed order: coupling, frequency, attenuation and reference,
            ' bandwidths, sweep time, then detector, trace mode, count, points, preamp, single
            ' sweep, the extra command and trigger. Failures setting attenuation, RBW, VBW or
            ' sweep time are only logged; all others propagate.
            ExecCommand(saDefine.DCCOUPLE)
        Else
            ExecCommand(saDefine.ACCOUPLE)
        End If
        '
        Dim FreqSpan As Boolean = True
        ' Equal start and stop frequencies select zero span when the model has center and span
        ' commands: span 0 Hz, then center at that frequency. FreqSpan then stays False, which
        ' suppresses the RBW-auto and sweep-time-auto commands below.
        If Not IsNOP(saDefine.FreqC) AndAlso Not IsNOP(saDefine.FreqSPAN) AndAlso saParameter.FreqStart = saParameter.FreqStop Then
            ExecCommand(saDefine.FreqSPAN & " 0Hz")
            ExecCommand(saDefine.FreqC & " " & saParameter.FreqStart & saDefine.Freq.Unit)
            FreqSpan = False
        Else
            'freq
            ExecCommand(saDefine.FreqA & " " & saParameter.FreqStart & saDefine.Freq.Unit)
            ExecCommand(saDefine.FreqB & " " & saParameter.FreqStop & saDefine.Freq.Unit)
        End If

        'ref
        ExecCommand(saDefine.ATTAUTO)

        ' Attenuation auto is always sent before the reference level, and the manual value follows
        ' only when requested. The reference unit goes through Parm, so only a WR2 command gets it
        ' appended.
        ExecCommand(saDefine.REFSET & " " & saParameter.ReferenceLevelDbm, saDefine.Ref.Unit)

        ' Att
        If Not saParameter.AttAuto Then
            Try
                ExecCommand(saDefine.ATTSET & " " & saParameter.AttDb, saDefine.Att.Unit)
            Catch ex As Exception
                log.LogError("ControlSA.Setup:AttSet", ex)
            End Try
        End If
        ' Rbw
        If saParameter.RbwAuto Then
            If FreqSpan Then ExecCommand(saDefine.RBWAUTO)
        Else
            Try
                ' CmdNot flips the trailing ON/OFF of the auto command, so the manual value is set
                ' with auto switched off; in zero span the auto switch is left alone.
                If FreqSpan Then ExecCommand(CmdNot(saDefine.RBWAUTO))
                ExecCommand(saDefine.RBWSET & " " & saParameter.Rbw & saDefine.Rbw.Unit)
            Catch ex As Exception
                log.LogError("ControlSA.Setup:RbwSet", ex)
            End Try
        End If
        ' Vbw
        If saParameter.VbwAuto Then
            ExecCommand(saDefine.VBWAUTO)
        Else
            Try
                ExecCommand(CmdNot(saDefine.VBWAUTO))
                ExecCommand(saDefine.VBWSET & " " & saParameter.Vbw & saDefine.Vbw.Unit)
            Catch ex As Exception
                log.LogError("ControlSA.Setup:VbwSet", ex)
            End Try
        End If

        ' SWT
        If saParameter.SweepTimeAuto Then
            If FreqSpan Then ExecCommand(saDefine.SWTAUTO)
        Else
            Try
                ' The manual sweep time is sent with an MS suffix.
                ExecCommand(saDefine.SWTSET & " " & saParameter.SweepTimeS & "MS")
            Catch ex As Exception
                log.LogError("ControlSA.Setup:SwtSet", ex)
            End Try
        End If

        ' The model named here uses SetModeR3132 instead of the generic detector, trace mode,
        ' count and points commands.
        If SaName <> "R3132" Then
            ' Det
            ExecCommand(saDefine.DETSET(saParameter.Detector))

            'save Sweep time
            If IsNOP(saDefine.SWTSET) Then SweepTms0 = MeasSweepTms()

            'Average Mode
            ExecCommand(saDefine.AVEOFF)
            ' AVEOFF goes out just before the chosen trace mode. When the model lacks a sweep-time
            ' command, a sweep has already been timed by MeasSweepTms, which selects the first
            ' trace mode.
            ExecCommand(saDefine.TRMODE(saParameter.TraceMode))

            ' SweepCount
            If SaDef.Name <> "MS2721A" OrElse saParameter.TraceMode = 2 Then
                ' For the model named here the count is sent only in trace mode 2; every other
                ' model always gets it.
                ExecCommand(saDefine.SWCNTSET & " " & saParameter.SweepCount)
            End If

            'Points 
            If saDefine.Points2 Is Nothing OrElse saDefine.Points2.Length = 0 Then
                ' Models with a Points2 list receive TracePoint2 prefixed with "P"; the others
                ' receive TracePoint as is.
                ExecCommand(saDefine.POINTSET & " " & saParameter.TracePoint)
            Else
                ExecCommand(saDefine.POINTSET & " P" & saParameter.TracePoint2)
            End If
        Else
            'R3132
            SetModeR3132()
        End If

        'Preamp Y901 Mode
        If saDefine.PrAmp > 0 Then
            ' PreAmp 0, 1 and 2 select the off, first and second preamp commands; other values
            ' send nothing.
            Select Case saParameter.PreAmp
                Case 0
                    ExecCommand(saDefine.PREAMPOFF)
                Case 1
                    ExecCommand(saDefine.PREAMPON1)
                Case 2
                    ExecCommand(saDefine.PREAMPON2)
            End Select
        End If

        'Sweep Mode
        ExecCommand(saDefine.SWPSNG)
        '
        If (saParameter.AddCommand) <> String.Empty AndAlso (saParameter.AddCommand) <> "NOP" Then
            ' AddCommand is sent raw as a WRI entry unless it is empty or exactly "NOP".
            ExecCommand("WRI " & saParameter.AddCommand)
        End If

        'Trig Mode Get In Xml
        isTrigMode = Not saDefine.TrigMode Is Nothing AndAlso 0 <> saDefine.TrigMode.Length
        ' isTrigFree is reset on every call. GetIndex matches SaCond's TrigMode by substring in
        ' the model's list and falls back to entry 0, which counts as free. The mode command at
        ' that index is always sent; slope and delay are sent only for the other modes, and the
        ' level only for VIDEO, IFPOW and INP.
        isTrigFree = True
        ' Trigger Mode
        If isTrigMode Then
            If Not IsNOP(saDefine.TRIGMODESET) Then
                Dim idx As Integer = GetIndex(saDefine.TrigMode, saParameter.TrigMode)
                isTrigFree = (idx = 0)
                Dim cmdTrg() As String = saDefine.TRIGMODESET.Split(",")
                Dim cmdTrgS() As String = saDefine.TRIGSLOPESET.Split(",")
                ExecCommand(cmdTrg(idx))
                '
                'For Trigger Set 
                If Not isTrigFree Then
                    ExecCommand(cmdTrgS(idx) & " " & saParameter.TrigSlope)
                    If saParameter.TrigMode = "VIDEO" OrElse saParameter.TrigMode = "IFPOW" OrElse saParameter.TrigMode = "INP" Then  'IFPow?
                        ExecCommand(saDefine.TRIGLEVELSET & " " & saParameter.TrigLevel)
                    End If
                    If saDefine.TRIGDELAYSET <> "" AndAlso saDefine.TRIGDELAYSET <> "NOP" Then
                        ExecCommand(saDefine.TRIGDELAYSET & " " & saParameter.TrigDelay & saDefine.TrigDelay.Unit)
                    End If
                End If
            End If
        End If
    End Sub

    'Ask some Parmeters from SA -------
    Public Sub AskParams()
        ' Refreshes SaCond and the numeric properties, from the instrument in LiveMode or from
        ' SaCond alone offline. Each query is the matching set command turned into a query by
        ' AskParam. Frequencies are read in Hz and stored in MHz ("1.5E+08" becomes "150"), and
        ' RBW and VBW in kHz.
        Try
            'Live Mode
            If LiveMode Then   'N9020Aなどは、プロパティで取得している。そうでない機種は、レスポンス取得で、NOP設定できなければいけない。 【プロパティの有無 & レスポンス情報】
                saParameter.FreqStart = AskParam(saDefine.FreqA, Function(i) Double.Parse(i) / mega).ToString
                saParameter.FreqStop = AskParam(saDefine.FreqB, Function(i) Double.Parse(i) / mega).ToString

                If saDefine.DCCOUPLE <> "" AndAlso saDefine.DCCOUPLE <> "NOP" Then
                    ' The coupling query is the DC command with its last word dropped; the flag is
                    ' True only for the exact reply "DC".
                    saParameter.FreqDCcoupl = AskParam(RemoveParam(saDefine.DCCOUPLE), Function(i) i = DC)  'Ask 1:DC  0:AC
                End If

                saParameter.ReferenceLevelDbm = AskParam(saDefine.REFSET, Function(i) Double.Parse(i)).ToString
                AttDb = AskParam(saDefine.ATTSET, Function(i) Double.Parse(i))
                saParameter.AttDb = AttDb.ToString
                saParameter.AttAuto = AskParam(RemoveParam(saDefine.ATTAUTO), Function(i) IsON(i))
                RbwkHz = AskParam(saDefine.RBWSET, Function(i) Double.Parse(i) / kilo)
                saParameter.Rbw = RbwkHz.ToString
                saParameter.RbwAuto = AskParam(RemoveParam(saDefine.RBWAUTO), Function(i) IsON(i))
                VbwkHz = AskParam(saDefine.VBWSET, Function(i) Double.Parse(i) / kilo)
                saParameter.Vbw = VbwkHz.ToString
                ' The polarity follows how the VBW auto command is stored. When it ends in OFF, a
                ' reply of 0 or OFF means auto; otherwise 1 or ON does.
                If Right(saDefine.VBWAUTO, 3) = "OFF" Then
                    saParameter.VbwAuto = AskParam(RemoveParam(saDefine.VBWAUTO), Function(i) IsOFF(i))
                Else
                    saParameter.VbwAuto = AskParam(RemoveParam(saDefine.VBWAUTO), Function(i) IsON(i))
                End If

                If saDefine.SWTSET <> "" AndAlso saDefine.SWTSET <> "NOP" Then
                    ' The reply is in seconds, so "0.02" gives SweepTms 20. Models without a
                    ' sweep-time command report the time measured by MeasSweepTms and count as
                    ' auto.
                    SweepTms = AskParam(saDefine.SWTSET, Function(i) Double.Parse(i))
                    SweepTms *= 1000
                    saParameter.SweepTimeAuto = AskParam(RemoveParam(saDefine.SWTAUTO), Function(i) IsON(i))
                Else
                    SweepTms = SweepTms0
                    saParameter.SweepTimeAuto = True
                End If
                saParameter.SweepTimeS = SweepTms.ToString("F0")

                If SaName <> "R3132" Then
                    If Not saDefine.DETSET Is Nothing AndAlso 0 < saDefine.DETSET.Length AndAlso saDefine.DETSET(0) <> "NOP" Then
                        ' The reply is matched back to a list index by substring through GetIndex,
                        ' so an unmatched reply selects entry 0.
                        saParameter.Detector = GetIndex(saDefine.DETSET, AskParam(RemoveParam(saDefine.DETSET(saParameter.Detector)), Function(i) i))
                    End If
                    'Trace mode
                    If Not saDefine.TRMODE Is Nothing AndAlso 0 < saDefine.TRMODE.Length AndAlso saDefine.TRMODE(0) <> "NOP" Then
                        saParameter.TraceMode = GetIndex(saDefine.TRMODE, AskParam(RemoveParam(saDefine.TRMODE(saParameter.TraceMode)), Function(i) i))
                    End If

                    'SweepCount
                    saParameter.SweepCount = AskParam(saDefine.SWCNTSET, Function(i) Double.Parse(i)).ToString

                    'Preamp Y901
                    If saDefine.PREAMPOFF <> "NOP" Then
                        ' PreAmp ends as 0 when the preamp query reports off and 1 when on. It
                        ' becomes 2 only when the model supports two levels and the gain query
                        ' confirms the second.
                        Dim cnt As Integer = 0       ' Count of Preamp Y901 command
                        If AskParam(RemoveParam(saDefine.PREAMPOFF), Function(i) IsON(i)) Then cnt += 1 'Query Y901 Status on SA.
                        If cnt = 1 AndAlso saDefine.PrAmp = 2 Then
                            'Y901 accessory is used.
                            If saDefine.PREAMPON2.Contains(":INP:GAIN 30") Then
                                If AskParam("WRI :INP:GAIN", Function(i) i = "30") Then cnt += 1 'Query prenamp gain correction constant (Y901:30dB)
                            Else
                                If AskParam("WRI :SENS:POW:GAIN:BAND", Function(i) i = "FULL") Then cnt += 1 'Query prenamp gain correction constant (Y901:30dB)
                            End If
                        End If
                        saParameter.PreAmp = cnt
                    End If


                    'Sweep Points
                    If saDefine.POINTSET <> "NOP" Then
                        If saDefine.Points2 Is Nothing OrElse saDefine.Points2.Length = 0 Then
                            TPoints = AskParam(saDefine.POINTSET, Function(i) Integer.Parse(i))
                            ' A count under 10 is treated as no usable answer, and the existing
                            ' TracePoint is kept.
                            If TPoints < 10 Then 'No Response then endable when reading. Not changed.
                                TPoints = CInt(saParameter.TracePoint)
                            Else
                                saParameter.TracePoint = TPoints.ToString
                            End If
                        Else
                            Dim tmp As String = AskParam(saDefine.POINTSET, Function(i) AsIs(i))
                            ' The first character of the points reply is dropped before it is
                            ' stored in TracePoint2.
                            saParameter.TracePoint2 = tmp.Substring(1)
                            TPoints = CInt(saParameter.TracePoint2)
                        End If
                    ElseIf saDefine.TrcMode_Auto(saParameter.TraceMode) = 7 Then
                        'Get trace length
                        Dim trc_ As String = String.Empty
                        ' Without a points command, trace mode code 7 learns the length by
                        ' sweeping and counting the returned values, which sends commands and
                        ' takes a full sweep.
                        Sweep()
                        GetTrace(trc_)
                        Dim trcV() As Double = Array.ConvertAll(trc_.Split(","c), Function(s) Double.Parse(s))
                        TPoints = trcV.Length
                        saParameter.TracePoint = TPoints.ToString
                    Else
                        TPoints = CInt(saParameter.TracePoint)
                    End If
                Else
                    ' For the model named above, DET gives the detector index, and the last digit
                    ' of the TA reply selects the trace mode (3→1, 5→2, 6→3, else 0), so 23 gives
                    ' mode 1. HS gives the preamp value, and TP 0 means 501 points, anything else
                    ' 1001.
                    saParameter.Detector = AskParam("WRI DET", Function(i) Integer.Parse(i))
                    Dim cnt As Integer = AskParam("WRI TA", Function(i) Integer.Parse(i))
                    Select Case cnt Mod 10
                        Case 3 : saParameter.TraceMode = 1
                        Case 5 : saParameter.TraceMode = 2
                        Case 6 : saParameter.TraceMode = 3
                        Case Else : saParameter.TraceMode = 0
                    End Select
                    'Query PreAMP
                    cnt = AskParam("WRI HS", Function(i) Integer.Parse(i))
                    saParameter.PreAmp = cnt

                    cnt = AskParam("WRI TP", Function(i) Integer.Parse(i))
                    If cnt = 0 Then
                        saParameter.TracePoint = "501"
                        TPoints = 501
                    Else
                        saParameter.TracePoint = "1001"
                        TPoints = 1001
                    End If
                End If

                ' Trigger Mode
                If Not saDefine.TrigMode Is Nothing AndAlso saDefine.TrigMode.Length > 0 Then
                    If Not IsNOP(saDefine.TRIGMODESET) Then
                        ' For model names containing the text checked here, trigger details are
                        ' read only when SweepTimeAuto equals the ON state of the first trigger
                        ' command; otherwise TrigMode falls back to the first entry. The source
                        ' query comes from the part after ";" in the third trigger command entry.
                        If saDefine.Name.Contains("RSA60") Then 'TektronixRSA的な機種[FREE&EXT&IMM&VID&IFP(代表KindsOne)]
                            If saParameter.SweepTimeAuto <> AskParam(RemoveParam((saDefine.TRIGMODESET.Split(",")(0))), Function(i) IsON(i)) Then
                                saParameter.TrigMode = saDefine.TrigMode(0)
                            Else  '退避時点で個別Trigger設定中であれば、以降工程
                                Dim tempTrigMode As String = AskParam("WRI " & RemoveParam(saDefine.TRIGMODESET.Split(",")(2).Split(";")(1)), Function(i) i)
                                saParameter.TrigMode = tempTrigMode
                                Dim trigIdx As Integer = Array.FindIndex(saDefine.TrigMode, Function(j) j.Contains(saParameter.TrigMode))
                                saParameter.TrigSlope = AskParam(saDefine.TRIGSLOPESET.Split(",")(trigIdx), Function(i) i)
                                If saParameter.TrigMode <> "EXT" Then  'If Not Ext trigger msg
                                    saParameter.TrigLevel = AskParam(saDefine.TRIGLEVELSET, Function(i) Double.Parse(i)).ToString
                                End If
                                If Not IsNOP(saDefine.TRIGDELAYSET) Then
                                    'TRIG:DEL[<time>]|OFF|ON       '<time> 0 s to 167 s (default unit is s)
                                    saParameter.TrigDelay = AskParam(saDefine.TRIGDELAYSET, Function(i) Double.Parse(i)).ToString
                                    If saDefine.TrigDelay.Unit = "ms" Then
                                        ' A delay read in seconds is stored in ms when the model's
                                        ' unit is "ms", so 0.002 becomes 2.
                                        saParameter.TrigDelay = (CDbl(saParameter.TrigDelay) * 1000).ToString
                                    End If
                                End If
                            End If
                        Else
                            ' For the other models, the source reply is mapped to the TrigMode
                            ' names: IMM→FREE, VID→VIDEO, IFP→IFPOW, EXT unchanged, anything else
                            ' FREE. Slope, then level for VIDEO and IFPOW, then delay are read
                            ' with the index found by substring match.
                            Dim tempTrigMode As String = AskParam(RemoveParam(saDefine.TRIGMODESET.Split(",")(0)), Function(i) i)
                            Select Case tempTrigMode
                                Case "IMM" : tempTrigMode = "FREE"
                                Case "EXT" : tempTrigMode = "EXT"
                                Case "VID" : tempTrigMode = "VIDEO"
                                Case "IFP" : tempTrigMode = "IFPOW"
                                Case Else : tempTrigMode = "FREE"
                            End Select
                            saParameter.TrigMode = tempTrigMode
                            Dim trigIdx As Integer = Array.FindIndex(saDefine.TrigMode, Function(j) j.Contains(saParameter.TrigMode))
                            tempTrigMode = AskParam(saDefine.TRIGSLOPESET.Split(",")(trigIdx), Function(i) i)
                            If Not IsNOP(tempTrigMode) Then
                                saParameter.TrigSlope = tempTrigMode
                            End If
                            If saParameter.TrigMode = "VIDEO" Or saParameter.TrigMode = "IFPOW" Then
                                saParameter.TrigLevel = AskParam(saDefine.TRIGLEVELSET, Function(i) Double.Parse(i)).ToString
                            End If

                            If Not IsNOP(saDefine.TRIGDELAYSET) Then
                                saParameter.TrigDelay = AskParam(saDefine.TRIGDELAYSET, Function(i) Double.Parse(i)).ToString
                                If saDefine.TrigDelay.Unit = "ms" Then
                                    saParameter.TrigDelay = (CDbl(saParameter.TrigDelay) * 1000).ToString
                                End If
                            End If
                        End If
                    End If
                End If

            Else 'NOT LiveMode
                ' Offline, the numeric properties are taken from SaCond's strings; for Points2
                ' models, TracePoint2 is also copied into TracePoint.
                AttDb = CDbl(saParameter.AttDb)
                RbwkHz = CDbl(saParameter.Rbw)
                VbwkHz = CDbl(saParameter.Vbw)
                SweepTms = CDbl(saParameter.SweepTimeS)
                '
                If saDefine.Points2 Is Nothing OrElse saDefine.Points2.Length = 0 Then
                    TPoints = CInt(saParameter.TracePoint)
                Else
                    TPoints = CInt(saParameter.TracePoint2)
                    saParameter.TracePoint = saParameter.TracePoint2
                End If
            End If
        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Drops the last space-separated word, turning a set command into its query stem, so "WRI
    ''' :BAND:AUTO ON" becomes "WRI :BAND:AUTO". A one-word command becomes empty, which AskParam
    ''' treats as NOP.
    ''' </summary>
    Private Function RemoveParam(command As String) As String
        Dim spc As Char = " "
        Dim tmpList As New List(Of String)(command.Split(spc))
        tmpList.RemoveAt(tmpList.Count - 1)
        Return String.Join(spc, tmpList.ToArray)
    End Function

    ''' <summary>
    ''' A NOP or empty command returns the default of T (0, False or Nothing) without contacting the
    ''' instrument. Otherwise the text after the first ";" replaces the command, so "WRI :A;:B" asks
    ''' ":B?". A missing WRI prefix is added and "?" appended. The reply is read here, so the
    ''' command itself must only write.
    ''' </summary>
    Private Function AskParam(Of T)(command As String, converter As Func(Of String, T)) As T
        If IsNOP(command) Then
            Return Nothing
        End If
        Dim idx As Integer = command.IndexOf(";")
        If idx > 0 Then command = "WRI " & command.Substring(idx + 1)
        If Not command.Contains("WRI") Then command = "WRI " & command
        ExecCommand(command & "?")
        Read(readString)
        Console.WriteLine(readString)
        Return converter(readString)
    End Function

    ''' <summary>
    ''' Accepts only "1" or "ON", compared exactly and case-sensitively; IsOFF below does the same
    ''' with "0" or "OFF".
    ''' </summary>
    Private Shared Function IsON(response As String) As Boolean
        Return response = "1" OrElse response = "ON"
    End Function

    Private Shared Function IsOFF(response As String) As Boolean
        Return response = "0" OrElse response = "OFF"
    End Function

    ''' <summary>
    ''' Identity converter for AskParam when the raw reply is wanted.
    ''' </summary>
    Private Shared Function AsIs(response As String) As String
        Return response
    End Function

    ''' <summary>
    ''' Flips the last space-separated word: ON becomes OFF, and anything else, including OFF,
    ''' becomes ON.
    ''' </summary>
    Private Function CmdNot(Cmd As String) As String
        Dim tmp() As String = Cmd.Split(" ")
        If tmp(tmp.Length - 1) = "ON" Then
            tmp(tmp.Length - 1) = "OFF"
        Else
            tmp(tmp.Length - 1) = "ON"
        End If
        Return String.Join(" ", tmp)
    End Function

    'Set Free-Run Mode   (until TriggeInitial Pulse)
    '**************************************************************************************************
    '*                                    【     方法】    Public返し時点で、Wait(T[ms])を確実にシテクダサイ 　　                                        *
    '**************************************************************************************************
    Public Sub TrigFree()
        Try
            ' Sends the first trigger mode entry; any error, including a missing trigger
            ' definition, is swallowed.
            ExecCommand(saDefine.TRIGMODESET.Split(",")(0)) '"TRIG:SOUR IMM"
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Times one sweep in ms. It selects the first trace mode and sets nowSwtms to 0 so that TIM
    ''' NOW allows 60000 ms. It then measures from EXESWEP until the completion command returns,
    ''' using only the last entry when the OPC script has several. Setup later restores the 5000 ms
    ''' timeout and recomputes nowSwtms.
    ''' </summary>
    Private Function MeasSweepTms() As Double
        Dim opcDef() As String = saDefine.OPC.Split(",")
        Dim opc As String = opcDef(0).Trim
        If opcDef.Length > 1 Then opc = opcDef(opcDef.Length - 1).Trim
        '
        ExecCommand(saDefine.TRMODE(0))
        nowSwtms = 0
        ExecCommand("TIM NOW")
        Dim dateTs As DateTime = Now
        ExecCommand(saDefine.EXESWEP)
        ExecCommand(opc)
        Dim msec As Double = Now.Subtract(dateTs).TotalMilliseconds
        Debug.Print("MeasSweepTs=" & msec.ToString)
        Return msec
    End Function


    'Common Method --------
    Public Function IsNOP(ByVal Str As String) As Boolean
        ' Nothing, an empty string and "NOP" in any letter case all count as no command.
        If (Str Is Nothing) OrElse Str = "" OrElse Str.ToUpper = "NOP" Then Return True
        Return False
    End Function

    Public Function nVal(ByVal Str As String, Optional ByVal nDef As Double = 0) As Double
        ' Returns nDef for Nothing, empty or non-numeric text, so nVal("abc", 1) is 1.
        If Str Is Nothing OrElse Str = "" OrElse Not IsNumeric(Str) Then Return nDef
        Return CDbl(Str)
    End Function

    ''' <summary>
    ''' Returns the first index whose entry contains SelStr as a substring, so list order decides
    ''' between entries that both match. For a non-empty list, no match or an empty SelStr gives 0,
    ''' and the result never exceeds the last index.
    ''' </summary>
    Public Function GetIndex(ByVal SelList As String(), ByVal SelStr As String) As Integer
        Dim retIdx As Integer = -1
        If (Not SelList Is Nothing) AndAlso (Not SelStr Is Nothing) AndAlso 0 < SelList.Length AndAlso 0 < SelStr.Length Then
            retIdx = Array.FindIndex(SelList, Function(j As String) j.Contains(SelStr))
        End If
        If retIdx < 0 Then retIdx = 0
        If retIdx >= SelList.Length Then retIdx = SelList.Length - 1
        Return retIdx
    End Function

End Class

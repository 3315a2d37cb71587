Imports System.Runtime.Serialization.Formatters.Binary
Imports EmcScan

''' <summary>
''' ClassControlSA against the simulated analyser of the VISA stand-in, and in simulation.
''' </summary>
Public Class ControlSaTests

    ''' <summary>
    ''' Every definition these tests load comes from this folder beside the test assembly, so
    ''' SimSA.sad has to be there at run time.
    ''' </summary>
    Private Shared ReadOnly DefDir As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Definition")

    ''' <summary>An analyser of the shipped definition, opened on GPIB address 5.</summary>
    Private Shared Function OpenSa(Optional live As Boolean = True) As ClassControlSA
        Dim sa As New ClassControlSA()
        ' GetSaList has to run first, so that SimSA is among the loaded names when SaName selects
        ' it; the address goes in before Open, and Initialize follows Open.
        sa.GetSaList(DefDir)
        sa.SaName = "SimSA"
        ' With False the simulation test expects no session to be open, even after Open and Setup.
        sa.LiveMode = live
        sa.SaCond.Addr = "5"
        sa.Open()
        sa.Initialize()
        Return sa
    End Function

    <Fact>
    Public Sub SaListNameAndDefaults()
        Dim sa As New ClassControlSA()
        Assert.Contains("SimSA", sa.GetSaList(DefDir))
        sa.SaName = "SimSA"
        ' Selecting a name fills SaDef and gives SaCond the defaults asserted below, all taken
        ' from SimSA.sad.
        Assert.Equal("SimSA", sa.SaDef.Name)
        Assert.Equal(New String() {"Positive", "Negative", "Sample"}, sa.Detectors)
        Assert.Equal("GPIB", sa.SaCond.InterfaceType)
        Assert.Equal("1001", sa.SaCond.TracePoint)
        Assert.Equal("FREE", sa.SaCond.TrigMode)
        Assert.Equal("300", sa.SaCond.FreqMeasPoint)
        ' The copy is the array's own: changing it leaves the loaded definition as it was.
        sa.SaDef.Det(0) = "x"
        ' SaNameArray and SaDefineArray are index-parallel, so the name's index picks the loaded
        ' definition to compare with the edited copy.
        Assert.Equal("Positive", SaContUtil.SaDefineArray(Array.IndexOf(SaContUtil.SaNameArray, "SimSA")).Det(0))

        Dim byFile As New ClassControlSA()
        byFile.SaDefFile = Path.Combine(DefDir, "SimSA.sad")
        Assert.Equal("SimSA", byFile.SaName)
        ' A missing file leaves SaName empty rather than throwing.
        byFile.SaDefFile = Path.Combine(DefDir, "missing.sad")
        Assert.Equal("", byFile.SaName)
    End Sub

    <Fact>
    Public Sub VersionFilterDropsNewerDefinitions()
        ' A fresh folder per run keeps other .sad files out of the list.
        Dim dir As String = Path.Combine(Path.GetTempPath(), "sad" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Dim text As String = File.ReadAllText(Path.Combine(DefDir, "SimSA.sad"))
        File.WriteAllText(Path.Combine(dir, "a.sad"), text)
        ' b.sad is SimSA.sad renamed to Newer with a Version one above the assembly's build number
        ' (build 12 gives Version 13); this needs the exact text <Version>0</Version> in
        ' SimSA.sad.
        File.WriteAllText(Path.Combine(dir, "b.sad"), text.Replace("<Name>SimSA</Name>", "<Name>Newer</Name>").Replace("<Version>0</Version>", "<Version>" & (SaContUtil.AssemblyVersion.Build + 1) & "</Version>"))
        ' Newer is left out because its Version is above the build number, so only a.sad's SimSA
        ' is listed.
        Assert.Equal(New String() {"SimSA"}, SaContUtil.GetSaNames(dir))
        SaContUtil.CurrentSaName = "SimSA"
        Assert.Equal(3, SaContUtil.CurrentSaDetectors.Length)
        SaContUtil.CurrentSaName = "Newer"
        ' A name that is not in the list is not taken: the current name stays SimSA.
        Assert.Equal("SimSA", SaContUtil.CurrentSaName)
    End Sub

    <Fact>
    Public Sub SetupSweepTraceAndMarkers()
        Dim sa As ClassControlSA = OpenSa()
        With sa.SaCond
            ' Frequencies are MHz strings; 501 points over 200 to 300 MHz give 0.2 MHz steps, so
            ' trace index 250 is 200 + 250 × 0.2 = 250 MHz.
            .FreqStart = "200" : .FreqStop = "300"
            .AttAuto = False : .AttDb = "20"
            .RbwAuto = False : .Rbw = "300"
            .VbwAuto = False : .Vbw = "30"
            .SweepTimeAuto = False : .SweepTimeS = "25"
            .Detector = 2 : .TraceMode = 1 : .SweepCount = "3"
            .TracePoint = "501" : .PreAmp = 1 : .FreqDCcoupl = True
            .ReferenceLevelDbm = "-10"
        End With
        ' Setup sends SaCond to the analyser and reads the settings back, both into the properties
        ' checked next and into SaCond itself.
        sa.Setup()
        Assert.Equal(20, sa.AttDb)
        Assert.Equal(300, sa.RbwkHz)
        Assert.Equal(30, sa.VbwkHz)
        Assert.Equal(25, sa.SweepTms, 6)
        Assert.Equal(501, sa.TPoints)
        With sa.SaCond
            Assert.Equal("200", .FreqStart)
            Assert.Equal("300", .FreqStop)
            Assert.False(.AttAuto Or .RbwAuto Or .VbwAuto Or .SweepTimeAuto)
            Assert.Equal(2, .Detector)
            Assert.Equal(1, .TraceMode)
            Assert.Equal("3", .SweepCount)
            Assert.Equal(1, .PreAmp)
            Assert.True(.FreqDCcoupl)
            Assert.Equal("-10", .ReferenceLevelDbm)
        End With

        sa.Sweep()
        ' Upper bound 500 gives 501 elements, one correction per trace point.
        Dim correction(500) As Double
        correction(250) = 5
        sa.CorrectData = correction
        Dim trace() As Double = Nothing
        sa.GetTrace(trace)
        Assert.Equal(501, trace.Length)
        ' The signal at 250 MHz, less the correction there.
        Assert.Equal(-35.0, trace(250), 1)
        Assert.True(trace.Max() < -30)
        Dim text As String = Nothing
        ' The String overload gives the same trace as comma-separated values.
        sa.GetTrace(text)
        Assert.Equal(501, text.Split(","c).Length)

        Dim hz, dbm As Double
        ' CorrFunc takes MHz; at 250 MHz it gives 1, so the peak expected as -30 is reported as
        ' -31, while the trace above used CorrectData by index instead.
        sa.CorrFunc = Function(ByRef mhz As Double) mhz / 250
        sa.PeakSearch(hz, dbm)
        Assert.Equal(250000000.0, hz)
        Assert.Equal(-31.0, dbm, 1)
        Dim nextHz, nextDbm As Double
        ' True asks for the next peak, which has to be lower than the first.
        sa.PeakSearch(nextHz, nextDbm, True)
        Assert.True(nextDbm < dbm)
        sa.ReadLevel(200000000.0, dbm)
        ' The bounds are shifted by 0.8, the CorrFunc value at 200 MHz (200 / 250), as it is still
        ' set.
        Assert.True(dbm < -60 - 0.8 AndAlso dbm > -80 - 0.8)
        ' A reply shorter than the trace points, as after a sweep timeout, gives "Error" and no trace.
        sa.ExecCommand("WRI :SWE:POIN 101")
        sa.Sweep()
        sa.GetTrace(text)
        Assert.Equal("Error", text)
        sa.GetTrace(trace)
        Assert.Empty(trace)

        ' TrigFree and GotoLOcal run before Close; afterwards IsOpen is False.
        sa.TrigFree()
        sa.GotoLOcal()
        sa.Close()
        Assert.False(sa.IsOpen)
    End Sub

    <Fact>
    Public Sub ZeroSpanAndTrigger()
        Dim sa As ClassControlSA = OpenSa()
        With sa.SaCond
            ' Equal start and stop make a zero span, and both values have to survive the
            ' read-back.
            .FreqStart = "250" : .FreqStop = "250"
            .TrigMode = "VIDEO" : .TrigSlope = "NEG" : .TrigLevel = "-35" : .TrigDelay = "2"
        End With
        sa.Setup()
        With sa.SaCond
            Assert.Equal("250", .FreqStart)
            Assert.Equal("250", .FreqStop)
            Assert.Equal("VIDEO", .TrigMode)
            Assert.Equal("NEG", .TrigSlope)
            Assert.Equal("-35", .TrigLevel)
            Assert.Equal("2", .TrigDelay)
        End With
        sa.SaCond.TrigMode = "EXT"
        sa.Setup()
        Assert.Equal("EXT", sa.SaCond.TrigMode)
        ' Back to free run: the slope of the last mode stays.
        sa.SaCond.TrigMode = "FREE"
        sa.Setup()
        Assert.Equal("FREE", sa.SaCond.TrigMode)
        Assert.Equal("NEG", sa.SaCond.TrigSlope)
        ' A command that fails on the way out still closes the session.
        sa.SaDef.SWPCONT = "RED"
        Assert.ThrowsAny(Of Exception)(Sub() sa.Close())
        Assert.False(sa.IsOpen)
    End Sub

    <Fact>
    Public Sub OpenBuildsResourceOfEachInterfaceAndLogs()
        ' The log goes into a Log folder under the current directory, one file named by the day in
        ' yyyyMMdd form.
        Dim logDir As String = Path.Combine(Environment.CurrentDirectory, "Log")
        Directory.CreateDirectory(logDir)
        Dim sa As New ClassControlSA(3)
        sa.GetSaList(DefDir)
        sa.SaName = "SimSA"
        ' Each row holds an interface, an address and the VISA resource string expected in the
        ' log; a LAN address with ",port" gets the port as its own field.
        For Each c In {({"GPIB", "7", "GPIB0::7::INSTR"}), ({"LAN", "127.0.0.1", "TCPIP0::127.0.0.1::INSTR"}),
                       ({"LAN", "127.0.0.1,5025", "TCPIP0::127.0.0.1::5025::INSTR"}), ({"USB", "0x0957::0x0B0B::MY1", "USB0::0x0957::0x0B0B::MY1::0::INSTR"})}
            sa.SaCond.InterfaceType = c(0)
            sa.SaCond.Addr = c(1)
            sa.Open()
            Assert.True(sa.IsOpen)
            sa.Close()
            Assert.Contains("OPEN <" & c(2) & ">", File.ReadAllText(Path.Combine(logDir, Format(Now, "yyyyMMdd") & ".log")))
        Next
        ' At level 1 only errors are written.
        sa.Open()
        sa.LogLevel = 1
        Dim before As Long = New FileInfo(Path.Combine(logDir, Format(Now, "yyyyMMdd") & ".log")).Length
        ' At level 1 a good write adds nothing to the log, while the unknown XYZ opcode makes it
        ' grow.
        sa.ExecCommand("WRI :FREQ:STAR 1MHZ")
        Assert.Equal(before, New FileInfo(Path.Combine(logDir, Format(Now, "yyyyMMdd") & ".log")).Length)
        sa.ExecCommand("XYZ nothing")
        Assert.True(before < New FileInfo(Path.Combine(logDir, Format(Now, "yyyyMMdd") & ".log")).Length)
        sa.LogLevel = 0
        sa.Close()
    End Sub

    <Fact>
    Public Sub ExecCommandOpcodes()
        Dim sa As ClassControlSA = OpenSa()
        sa.ExecCommand("WRI :FREQ:CENT 1GHZ")
        ' WR2 appends its second argument, so the span is 2 MHZ; with 1 GHz centre the stop is
        ' 1000 + 1 = 1001 MHz, the 1001000000 read below.
        sa.ExecCommand("WR2 :FREQ:SPAN 2", "MHZ")
        ' QUE sends and reads its own reply, so the reply left for Read is the one to the WRI
        ' :FREQ:STOP? query.
        sa.ExecCommand("QUE :FREQ:STAR?")
        sa.ExecCommand("WRI :FREQ:STOP?")
        Dim s As String = Nothing
        sa.Read(s)
        Assert.Equal("1001000000", s)
        sa.ExecCommand("WRI *OPC?")
        ' RED reads the reply the WRI *OPC? left.
        sa.ExecCommand("RED")
        ' QU2 takes a query, an expected reply and a third field; *OPC? answers 1 and passes,
        ' while *IDN? can never answer "never", so that call throws.
        sa.ExecCommand("QU2 *OPC?,1,DEF")
        Assert.Throws(Of Exception)(Sub() sa.ExecCommand("QU2 *IDN?,never,300"))
        ' The array overload runs each entry in turn; NOP, blanks and the unknown CAL do not
        ' throw, and TIM sets TimeOut.
        sa.ExecCommand({"NOP", "WAI 1", "OPC", "DCL", "CAL unknown", "   ", "TIM 4000"})
        Assert.Equal(4000, sa.TimeOut)
        ' A TIM of 100 is not taken: TimeOut becomes 3000.
        sa.ExecCommand("TIM 100")
        Assert.Equal(3000, sa.TimeOut)
        ' The abort command itself reaches the instrument (here one that leaves a reply); after it
        ' every command is skipped until the next sweep.
        sa.SaDef.TRIGABORT = "WRI *IDN?"
        sa.AbortSA()
        sa.Read(s)
        Assert.Equal("SIM,SIMSA,0,1.0", s)
        sa.ExecCommand("WRI *OPC?")
        ' The WRI after the abort is skipped, so no reply is pending and Read throws.
        Assert.ThrowsAny(Of Exception)(Sub() sa.Read(s))
    End Sub

    <Fact>
    Public Sub SimulationNeedsNoInstrument()
        Dim sa As ClassControlSA = OpenSa(False)
        sa.SaCond.TracePoint = "101"
        sa.SaCond.Rbw = "100"
        sa.SaCond.Vbw = "30"
        sa.Setup()
        Assert.False(sa.IsOpen)
        Assert.Equal(101, sa.TPoints)
        Assert.Equal(100, sa.RbwkHz)
        Assert.Equal(30, sa.VbwkHz)
        sa.Sweep()
        Dim trace() As Double = Nothing
        sa.GetTrace(trace)
        Assert.Equal(101, trace.Length)
        Assert.True(trace.Max() < 0)
        Dim hz, dbm As Double
        sa.PeakSearch(hz, dbm)
        ' PeakSearch gives Hz, while FreqStart and FreqStop are MHz strings, hence the factor
        ' 1000000.
        Assert.InRange(hz, CDbl(sa.SaCond.FreqStart) * 1000000.0, CDbl(sa.SaCond.FreqStop) * 1000000.0)
        sa.ReadLevel(500, dbm)
        Assert.InRange(dbm, -50.0, -20.0)
        sa.Close()
    End Sub

    <Fact>
    Public Sub FrequencyParameterAndTextBox()
        Assert.Equal(1500000D, Frequency.Parse("1.5MHz").Hz)
        Assert.Equal("1.5MHz", New Frequency(1500000D).ToString)
        ' A time unit is accepted too; a bare number, as in "3", is MHz.
        Assert.Equal(2000D, Frequency.Parse("2s").Hz)
        Assert.Equal("2.50S", New Frequency(2500D, Frequency.UnitType.Time).ToString)
        Assert.Equal(3000000D, Frequency.Parse("3").Hz)
        ' A malformed number gives ArgumentException, the type FormFreq catches.
        Assert.Throws(Of ArgumentException)(Function() Frequency.Parse("1.2.3MHz"))
        ' Assert.Same needs one shared kHz instance, not an equal copy.
        Assert.Same(FrequencyUnit.kHz, FrequencyUnit.Parse("K"))

        Dim p As New ClassSaParameter With {.SaName = "SimSA", .Detector = 2, .AttAuto = True, .FreqStart = "30"}
        Dim stream As New MemoryStream()
        Dim formatter As New BinaryFormatter()
        ' The binary round trip needs ClassSaParameter to be serializable; CopyTo and the copy
        ' constructor must then keep its fields.
        formatter.Serialize(stream, p)
        stream.Position = 0
        Dim back As ClassSaParameter = CType(formatter.Deserialize(stream), ClassSaParameter)
        Dim copy As New ClassSaParameter()
        back.CopyTo(copy)
        Assert.Equal("30", copy.FreqStart)
        Assert.Equal(2, New ClassSaParameter(copy).Detector)

        Dim box As New TestBox()
        Dim entered As Integer = 0
        AddHandler box.DownEnterKey, Sub() entered += 1
        ' Characters the box marks handled are dropped, and the others are appended by hand, since
        ' OnKeyPress itself does not edit the text; the letter, the second minus and the second
        ' dot are refused, and Enter raises DownEnterKey once.
        For Each c As Char In "-1a-2.3." & ChrW(Keys.Enter)
            If Not box.Press(c) Then box.AppendText(c)
        Next
        Assert.Equal("-12.3", box.Text)
        Assert.Equal(1, entered)
    End Sub

    Private Class TestBox
        Inherits EmcScan.NumericTextBox
        ''' <summary>
        ''' OnKeyPress is protected, so this subclass calls it and reports whether the key was
        ''' handled.
        ''' </summary>
        Public Function Press(c As Char) As Boolean
            Dim e As New KeyPressEventArgs(c)
            OnKeyPress(e)
            Return e.Handled
        End Function
    End Class

End Class

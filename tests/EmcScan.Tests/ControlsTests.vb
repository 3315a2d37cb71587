Imports EmcScan

''' <summary>
''' The settings controls. Their message paths end in a message box and are not reached here.
''' </summary>
Public Class ControlsTests

    Private Shared Function Definition() As ClassSaDefine
        ' Each call reads the file again, so a test's changes to the definition reach no other
        ' test.
        Return New ClassSaDefine(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Definition", "SimSA.sad"))
    End Function

    <Fact>
    Public Sub AddressControlShowsAndReadsEachInterface()
        Dim ctl As New ControlSaAddress()
        Dim def As ClassSaDefine = Definition()
        ' 5 is GPIB (1) plus USB (4), with LAN (2) off, so only the LAN button is disabled.
        def.Inteface = 5
        ctl.SaDef = def
        Assert.True(ctl.rbGpib.Enabled)
        Assert.False(ctl.rbLan.Enabled)
        Assert.True(ctl.rbUSB.Enabled)

        ' Each row is written through SaCond and read back unchanged; the USB group shows only for
        ' USB.
        For Each c In {({"GPIB", "12"}), ({"LAN", "127.0.0.1"}), ({"LAN", "127.0.0.1,5025"}), ({"USB", "0x0957::0x1234::SN1"})}
            ctl.SaCond = New ClassSaParameter With {.InterfaceType = c(0), .Addr = c(1)}
            Assert.Equal(c(0) = "USB", ctl.gpboxUSB.Visible)
            Dim cond As ClassSaParameter = ctl.SaCond
            Assert.Equal(c(0), cond.InterfaceType)
            Assert.Equal(c(1), cond.Addr)
        Next
        Assert.True(ctl.cbSocket.Checked)
        Assert.True(ctl.tbSocketPort.Enabled)
    End Sub

    <Fact>
    Public Sub FrequencyControlLimitsDefaultsAndDialog()
        Dim ctl As New ControlSaCondFreq()
        ctl.SaDef = Definition()
        Assert.Equal("100MHz", ctl.numericStart.Text)
        ' CheckInput returns an empty string for a valid value and a message starting with the
        ' given label otherwise; 3.5GHz is above the definition's range and 1kHz below it.
        Assert.Equal(String.Empty, ctl.CheckInput(ctl.numericStart, "Start"))
        ctl.numericStop.Text = "3.5GHz"
        Assert.StartsWith("Stop ", ctl.CheckInput(ctl.numericStop, "Stop"))
        ctl.numericStop.Text = "1kHz"
        Assert.StartsWith("Stop ", ctl.CheckInput(ctl.numericStop, "Stop"))

        ' MeasMode 2 enables the measuring-point box.
        ctl.SaCond = New ClassSaParameter With {.FreqStart = "200", .FreqStop = "300", .MeasMode = 2, .FreqMeasPoint = "250"}
        Assert.Equal("200MHz", ctl.numericStart.Text)
        Assert.True(ctl.numericFreqPoint.Enabled)

        ' A click on a frequency box opens FormFreq; the value entered there, clamped to the
        ' definition's maximum, comes back into the box.
        Dim timer As New Timer() With {.Interval = 200}
        ' A WinForms timer ticks on the UI thread while ShowDialog's modal loop runs, so it can
        ' fill in the dialog and press OK; it stops once the dialog is found.
        AddHandler timer.Tick,
            Sub()
                Dim dialog As FormFreq = Application.OpenForms.OfType(Of FormFreq)().FirstOrDefault()
                If dialog Is Nothing Then Return
                timer.Stop()
                dialog.Controls.OfType(Of TextBox)().First().Text = "5GHz"
                CType(dialog.AcceptButton, Button).PerformClick()
            End Sub
        timer.Start()
        ctl.TextBox_Click(ctl.numericStop, EventArgs.Empty)
        Assert.Equal("3GHz", ctl.numericStop.Text)

        Dim cond As ClassSaParameter = ctl.SaCond
        Assert.Equal("200", cond.FreqStart)
        ' The 3 GHz in the box comes back as the MHz string "3000".
        Assert.Equal("3000", cond.FreqStop)
        Assert.Equal("250", cond.FreqMeasPoint)
        Assert.Equal(2, cond.MeasMode)
    End Sub

End Class

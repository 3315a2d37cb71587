' Binds a spectrum analyser frequency condition (start, stop, measurement mode and a single
' measurement point) to this user control's input fields. Assigning SaDef reads the unit, default,
' minimum and maximum from the definition and resets all three fields to the default. Assigning
' SaCond then fills the fields from the parameter strings, scaled by that unit into hertz. Reading
' SaCond validates the fields and writes them back into the same parameter object in the
' definition's unit. Clicking a field opens a FormFreq dialog limited to the defined range.
Option Strict On
Public Class ControlSaCondFreq
    Private SaDefine As ClassSaDefine
    Private SaParameter As ClassSaParameter
    ''' <summary>
    ''' Stays Hz until SaDef is assigned, so SaDef should be set before SaCond for the scaling to
    ''' match the definition's unit.
    ''' </summary>
    Private freqUnit As FrequencyUnit = FrequencyUnit.Hz

    ''' <summary>
    ''' Hertz values filled by SetDefine; freqMin and freqMax bound both the TextBox check and the
    ''' click dialog.
    ''' </summary>
    Private freqDef As Frequency
    Private freqMin As Frequency
    Private freqMax As Frequency
    Public Sub New()

        ' この呼び出しはデザイナーで必要です。
        InitializeComponent()

        ' InitializeComponent() 呼び出しの後で初期化を追加します。
        AddHandler numericStart.Click, AddressOf TextBox_Click
        ' All three fields share one click handler, which tells them apart by comparing the
        ' sender.
        AddHandler numericStop.Click, AddressOf TextBox_Click
        AddHandler numericFreqPoint.Click, AddressOf TextBox_Click
    End Sub

    ''' <summary>
    ''' The getter runs GetCond first, so each read validates the current entries and overwrites the
    ''' stored strings. The setter loads the fields only for a non-null value.
    ''' </summary>
    Public Property SaCond As ClassSaParameter
        Get
            If (Not IsNothing(SaParameter)) Then
                GetCond()
                Return SaParameter
            Else
                Return Nothing
            End If
        End Get
        Set(value As ClassSaParameter)
            SaParameter = value
            If (Not IsNothing(value)) Then
                SetCond()
            End If
        End Set
    End Property

    Public Property SaDef As ClassSaDefine
        Get
            Return SaDefine
        End Get
        Set(value As ClassSaDefine)
            SaDefine = value
            If (Not IsNothing(value)) Then
                SetDefine()
            End If
        End Set
    End Property
    Private Sub SetCond()
        ' A value that fails to parse leaves that field unchanged, and the remaining lines still
        ' run.
        On Error Resume Next
        Dim unit As Decimal
        unit = freqUnit.Value
        numericStart.Text = New Frequency(Decimal.Parse(SaParameter.FreqStart) * unit).ToString
        numericStop.Text = New Frequency(Decimal.Parse(SaParameter.FreqStop) * unit).ToString
        ComboMeasMode.SelectedIndex = SaParameter.MeasMode
        numericFreqPoint.Text = New Frequency(Decimal.Parse(SaParameter.FreqMeasPoint) * unit).ToString
        ' Called directly because SelectionChangeCommitted is raised only by a user's selection,
        ' not by setting SelectedIndex in code.
        ComboMeasMode_SelectedIndexChanged(ComboMeasMode, New System.EventArgs())
    End Sub
    '========================================================================================
    ' 入力チェック
    Private Function CheckInput(ByVal InCtrl As NumericUpDown, ByVal Name As String) As String
        ' Checks run in order (empty, non-numeric, below minimum, above maximum), and the first
        ' failure returns the name plus a message. An empty string means the value passed.
        If (InCtrl.Text = "") Then
            Return Name & My.Resources.Message.IsEmpty
        End If
        If (Not IsNumeric(InCtrl.Text)) Then
            Return Name & My.Resources.Message.IsNotNumeric
        End If
        If (InCtrl.Value < InCtrl.Minimum) Then            '左辺(InCtrl.Value)が右辺(InCtrl.Min)より小さい場合
            Return Name & My.Resources.Message.IsLessMinVal
        End If
        If (InCtrl.Value > InCtrl.Maximum) Then
            Return Name & My.Resources.Message.ExcessMaxVal
        End If
        Return ""
    End Function
    '========================================================================================
    ' 入力チェック
    Public Function CheckInput(ByVal inCtrl As TextBox, ByVal name As String) As String
        ' Both bounds are inclusive, so a value equal to freqMin or freqMax passes.
        Dim setFreq As Frequency = Frequency.Parse(inCtrl.Text)

        If (setFreq.Hz < freqMin.Hz) Then
            Return name & My.Resources.Message.IsLessMinVal
        End If

        If (freqMax.Hz < setFreq.Hz) Then
            Return name & My.Resources.Message.ExcessMaxVal
        End If
        Return String.Empty
    End Function

    Private Sub GetCond()

        ' Without a definition there are no limits, so the stored parameter is returned untouched.
        If SaDefine Is Nothing OrElse SaParameter Is Nothing Then
            Return
        End If


        ' Each check runs only while Msg is still empty, so just the first problem is reported.
        Dim Msg As String
        Msg = CheckInput(numericStart, "Start")
        If (Msg = "") Then
            Msg = CheckInput(numericStop, "Stop")
        End If

        Dim setStartFreq As Frequency = Frequency.Parse(numericStart.Text)
        Dim setStopFreq As Frequency = Frequency.Parse(numericStop.Text)

        If (Msg = "") Then
            If setStopFreq.Hz < setStartFreq.Hz Then
                Msg = My.Resources.Message.CheckVal1
            End If
        End If

        Dim setPointFreq As Frequency = Frequency.Parse(numericFreqPoint.Text)

        If (Msg = "") Then
            ' Index 2 is the only mode that uses the point, which must lie within start to stop
            ' inclusive.
            If (ComboMeasMode.SelectedIndex = 2) Then
                Msg = CheckInput(numericFreqPoint, "Freq Point")
                If (Msg = "") Then
                    If (setPointFreq.Hz < setStartFreq.Hz OrElse setStopFreq.Hz < setPointFreq.Hz) Then
                        Msg = My.Resources.Message.CheckVal2
                    End If
                End If
            End If
        End If

        If (Msg = "") Then
            Dim unit As Decimal
            unit = freqUnit.Value
            ' If the unit's Value were 1000, a 2500 Hz start would be stored as "2.5". The point
            ' is stored whatever the mode is.
            SaParameter.FreqStart = (setStartFreq.Hz / unit).ToString
            SaParameter.FreqStop = (setStopFreq.Hz / unit).ToString
            SaParameter.MeasMode = ComboMeasMode.SelectedIndex
            SaParameter.FreqMeasPoint = (setPointFreq.Hz / unit).ToString
        Else
            ' On failure, start and stop are blanked while mode and point keep their old values,
            ' and the getter still returns the object.
            MsgBox(Msg, MsgBoxStyle.OkOnly, "SA Condition")
            SaParameter.FreqStart = ""
            SaParameter.FreqStop = ""
        End If


    End Sub
    Private Sub SetDefine()
        If (IsNothing(SaDefine)) Then
            Return
        End If
        On Error Resume Next
        Dim temp As ClassSaDefine.saData
        temp = SaDefine.Freq
        ' Every stored parameter string is read and written in this unit.
        freqUnit = FrequencyUnit.FreqUnit(temp.Unit)
        Dim unit As Decimal
        unit = freqUnit.Value

        freqDef = New Frequency(Decimal.Parse(temp.Def) * unit)
        freqMin = New Frequency(Decimal.Parse(temp.Min) * unit)
        freqMax = New Frequency(Decimal.Parse(temp.Max) * unit)

        ' All three fields are reset to the default, so assigning SaDef after SaCond discards the
        ' loaded condition.
        numericStart.Text = freqDef.ToString
        numericStop.Text = freqDef.ToString
        numericFreqPoint.Text = freqDef.ToString
    End Sub
    Private Sub ComboMeasMode_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComboMeasMode.SelectionChangeCommitted
        If (ComboMeasMode.SelectedIndex = 2) Then
            LabelTitleFreqPoint.Enabled = True
            numericFreqPoint.Enabled = True
        Else
            LabelTitleFreqPoint.Enabled = False
            numericFreqPoint.Enabled = False
        End If
    End Sub
    Public Sub TextBox_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try
            Dim inCtrl As TextBox = CType(sender, TextBox)

            ' The dialog works in whole hertz, so fractional hertz are rounded when converted to
            ' Long.
            Dim initial As Long = Convert.ToInt64(Frequency.Parse(inCtrl.Text).Hz)
            Dim minimum As Long = Convert.ToInt64(freqMin.Hz)
            Dim maximum As Long = Convert.ToInt64(freqMax.Hz)
            '呼び出し名を決定

            Dim title As String = "Freq Point"
            If (sender Is numericStart) Then
                title = "Start"
            ElseIf (sender Is numericStop) Then
                title = "Stop"
            End If

            ' Builds a caption such as "Start : min - max" that shows the allowed range.
            Dim name As String = String.Format("{0} : {1} - {2}", title, New Frequency(New Decimal(minimum)).ToString, New Frequency(New Decimal(maximum)).ToString)


            Using dialog As New FormFreq(initial, minimum, maximum, name)
                '表示
                If (dialog.ShowDialog(Me)) Then
                    '取得した値を格納
                    inCtrl.Text = New Frequency(New Decimal(dialog.Hz)).ToString
                End If
            End Using
        Catch ex As Exception

        End Try


    End Sub


End Class

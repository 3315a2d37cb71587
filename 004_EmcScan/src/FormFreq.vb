Option Strict On
''' <summary>
''' Dialog that asks for one frequency between a minimum and a maximum. The text takes a unit
''' ("150MHz"); a bare number is read as MHz, as Frequency.Parse does.
''' </summary>
Public Class FormFreq
    Inherits Form

    Private ReadOnly minimum As Long
    Private ReadOnly maximum As Long
    Private WithEvents textFreq As New TextBox()
    Private WithEvents buttonOK As New Button()
    Private ReadOnly buttonCancel As New Button()

    ''' <summary>The entered frequency in Hz, within minimum..maximum.</summary>
    Public Property Hz As Long

    Public Sub New(initial As Long, minimum As Long, maximum As Long, caption As String)
        Me.minimum = minimum
        Me.maximum = maximum
        Me.Hz = Math.Min(Math.Max(initial, minimum), maximum)

        Text = caption
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(260, 70)
        textFreq.SetBounds(10, 10, 240, 20)
        textFreq.TextAlign = HorizontalAlignment.Right
        textFreq.Text = New Frequency(New Decimal(Hz)).ToString
        buttonOK.SetBounds(94, 38, 75, 23)
        buttonOK.Text = "OK"
        buttonCancel.SetBounds(175, 38, 75, 23)
        buttonCancel.Text = "Cancel"
        buttonCancel.DialogResult = DialogResult.Cancel
        Controls.AddRange(New Control() {textFreq, buttonOK, buttonCancel})
        AcceptButton = buttonOK
        CancelButton = buttonCancel
    End Sub

    ''' <summary>
    ''' Shows the dialog; True when it was closed with OK.
    ''' </summary>
    Public Shadows Function ShowDialog(owner As IWin32Window) As Boolean
        Return MyBase.ShowDialog(owner) = DialogResult.OK
    End Function

    ' 入力値を確定する。範囲外は範囲内に収め、書式エラーは閉じない。
    Private Sub buttonOK_Click(sender As Object, e As EventArgs) Handles buttonOK.Click
        Dim freq As Frequency
        Try
            freq = Frequency.Parse(textFreq.Text)
        Catch ex As ArgumentException
            textFreq.Text = New Frequency(New Decimal(Hz)).ToString
            textFreq.Focus()
            Return
        End Try
        Hz = Math.Min(Math.Max(Convert.ToInt64(freq.Hz), minimum), maximum)
        DialogResult = DialogResult.OK
    End Sub

End Class

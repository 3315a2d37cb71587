''' <summary>
''' Fixed table of frequency units, each pairing a suffix with its multiplier in hertz; FreqUnit
''' resolves a suffix to one of the four shared instances and Parse wraps that lookup.
''' </summary>
Public Class FrequencyUnit
  Public Shared ReadOnly GHz As FrequencyUnit = New FrequencyUnit("GHz", 1000000000D)
  Public Shared ReadOnly MHz As FrequencyUnit = New FrequencyUnit("MHz", 1000000D)
  Public Shared ReadOnly kHz As FrequencyUnit = New FrequencyUnit("kHz", 1000D)
  Public Shared ReadOnly Hz As FrequencyUnit = New FrequencyUnit("Hz", 1D)

  ''' <summary>
  ''' Order matters: Frequency.ToString scans this array expecting the largest unit first.
  ''' </summary>
  Public Shared ReadOnly Items() As FrequencyUnit = New FrequencyUnit() {GHz, MHz, kHz, Hz}

  Public ReadOnly Text As String
  Public ReadOnly Value As Decimal
  Public Sub New(t As String, v As Decimal)
    Me.Text = t
    Me.Value = v
  End Sub

  Public Shared Function Parse(s As String) As FrequencyUnit
    Dim unit As FrequencyUnit = FreqUnit(s)
    If unit Is Nothing Then
      Throw New ArgumentException()
    End If
    Return unit
  End Function

  Public Shared Function FreqUnit(strUnit As String) As FrequencyUnit
    ' An exact, case-sensitive match on Text comes first; the Select Case then accepts short forms
    ' like "M" or "KZ".
    Dim funit As FrequencyUnit = Array.Find(FrequencyUnit.Items, Function(item As FrequencyUnit) item.Text = strUnit)
    If funit Is Nothing Then
      Select Case strUnit
        Case "GZ", "G"
          funit = FrequencyUnit.GHz
        Case "MZ", "M"
          funit = FrequencyUnit.MHz
        Case "KZ", "K"
          funit = FrequencyUnit.kHz
        Case "Z"
          funit = FrequencyUnit.Hz
        Case Else
          ' Anything else, including an empty suffix, falls back to MHz, so every path assigns a
          ' unit.
          funit = FrequencyUnit.MHz
      End Select
    End If
    Return funit
  End Function
End Class

' Holds a frequency in hertz, or a duration in milliseconds when Utype is Time, and converts it to
' and from text with a unit suffix. Parse splits the string with SeparateUnit, treats "s" and "ms"
' as time and looks every other suffix up through FrequencyUnit.FreqUnit. ToString picks the
' largest unit from FrequencyUnit.Items that fits the value.
Option Explicit On
#Disable Warning BC42105 ' 関数がすべてのコード パスで値を返していません。
Public Class Frequency
  Const ErrorMessage As String = "引数の書式が有効ではありません"
  Public Enum UnitType
    Freq
    Time
  End Enum

  Public Property Hz() As Decimal
  Public Property Utype() As UnitType

  Public Sub New(herz As Decimal)
    Hz = herz
    Utype = UnitType.Freq
  End Sub
  Public Sub New(herz As Decimal, typ As UnitType)
    Hz = herz
    Utype = typ
  End Sub
  Public Overrides Function ToString() As String
    If Utype = UnitType.Freq Then
      ' Items runs from GHz down to Hz, so the first unit not above Hz wins: 2500000 skips GHz and
      ' prints "2.5MHz". Values below 1, including negatives, fall through to the plain hertz
      ' form.
      For Each u As FrequencyUnit In FrequencyUnit.Items
        If Math.Abs(u.Value) <= Hz Then
          Return (Me.Hz / u.Value).ToString("0.#########") + u.Text
        End If
      Next
      Return Me.Hz.ToString() + FrequencyUnit.Hz.Text
    Else    ' Time
      ' Time values are milliseconds: 1500 prints "1.50S", while exactly 1000 prints "1000.00ms".
      If Hz > 1000D Then
        Return (Me.Hz / 1000D).ToString("F2") + "S"
      Else
        Return (Me.Hz).ToString("F2") + "ms"
      End If
    End If
  End Function

  Public Shared Function Parse(s As String) As Frequency
    Try
      Dim strVal As String = "0"
      Dim strUnit As String = ""
      SeparateUnit(s, strVal, strUnit)
      If strUnit.ToLower() = "s" Then
        ' Seconds are stored as milliseconds, so "2s" gives 2000 with Time.
        Return New Frequency(CDec(strVal) * 1000D, Frequency.UnitType.Time)
      ElseIf strUnit.ToLower() = "ms" Then
        Return New Frequency(CDec(strVal), Frequency.UnitType.Time)
      Else
        ' An empty or unrecognised suffix resolves to MHz, so "100" parses as 100 MHz.
        Return New Frequency(CDec(strVal) * FrequencyUnit.FreqUnit(strUnit).Value)
      End If
    Catch ex As Exception
      Throw New ArgumentException(ErrorMessage)
    End Try
  End Function
  Public Shared Sub SeparateUnit(S As String, ByRef Val As String, ByRef Unit As String)
    If S Is Nothing Then S = "0"
    If S = "" Then S = "0"
    Dim chrArray() As Char = S.ToCharArray()
    ' The split is at the first character whose code is above '9', so '.' and '-' stay in the
    ' value: "2.5M" gives "2.5" and "M".
    Dim intIndex = Array.FindIndex(chrArray, Function(chr As Char) chr > "9"c)
    If intIndex = -1 Then
      Val = S
      Unit = ""
    ElseIf intIndex = 0 Then
      Val = "0"
      Unit = S
    ElseIf intIndex < S.Length Then
      Val = S.Substring(0, intIndex)
      Unit = S.Substring(intIndex)
    End If
  End Sub

End Class

' Appends timestamped messages to a per-day log file and to the trace output, filtered by a shared
' log level that starts at Silent. Write is the single output path; the method-entry overload and
' LogError format their text and pass it on with a level. Because the level and file name are
' shared, every instance writes under the same settings.
Imports System.IO
Public Class Logging
	Public Enum InOut
		[In]        ' メソッド入口
		[Out]       ' メソッド出口
	End Enum
	Public Enum Level
		Silent = 0              ' 全く出さない。
		WithError = 1         ' エラー情報のみ
		WithWarning = 2      ' 警告を含むエラー情報
		WithAllMsg = 3        ' すべてのメッセージ
	End Enum

  ''' <summary>ログレベル</summary>
  Private Shared LogLevelValue As Level = Level.Silent
  ''' <summary>
  ''' An instance property over a shared field; values outside 0 to 3 are ignored and the level
  ''' stays unchanged.
  ''' </summary>
  Public Property LogLevel As Integer
    Get
      Return CType(LogLevelValue, Integer)
    End Get
    Set(value As Integer)
      If 0 <= value And value <= 3 Then
        LogLevelValue = CType(value, Logging.Level)
      End If
    End Set
  End Property

  ''' <summary>ログ出力ファイル名</summary>
  Shared LogFileName As String
  ''' <summary>メソッド出力時のメッセージフォーマット</summary>
  Private Const METHOD_FORMAT As String = "{0}.{1}:{2}"
  ''' <summary>
  ''' コンストラクタ
  ''' </summary>
  Public Sub New()
    ' Each construction resets the shared path to the current date's file under a relative Log
    ' folder.
    LogFileName = ".\Log\" + Format(Now, "yyyyMMdd") + ".log"
  End Sub
  ''' <summary>
  ''' ログメッセージ出力処理
  ''' </summary>
  ''' <param name="MsgStr">メッセージ文字列</param>
  ''' <param name="State">メッセージレベル</param>
  Public Sub Write(MsgStr As String, Optional State As Level = Level.WithAllMsg)
    Try
      ' A message is written only when logging is on and its State is at or below the level: the
      ' default WithAllMsg needs level 3, while WithError shows at any level above Silent.
      If 0 < LogLevelValue And 0 < State And State <= LogLevelValue Then
        Dim DateLogStr As String = Format(Now, "yyyy/MM/dd HH:mm:ss.fff") + " " + MsgStr
        ' If appending fails, for example because the Log folder does not exist, the exception is
        ' swallowed and the Trace line is skipped too.
        File.AppendAllText(LogFileName, DateLogStr + vbCrLf, System.Text.Encoding.Default)
				System.Diagnostics.Trace.WriteLine(DateLogStr)
			End If
    Catch ex As Exception
      ' 何もしない
    End Try
  End Sub

  Public Sub Write(methodBase As System.Reflection.MethodBase, inOut As Logging.InOut)
    ' Produces text such as "Logging.Write:In", logged at WithAllMsg.
    Dim str As String = String.Format(METHOD_FORMAT, methodBase.DeclaringType.Name, methodBase.Name, inOut.ToString())
    Write(str)
  End Sub
	''' <summary>エラーメッセージ出力処理</summary>
	''' <param name="SubName">エラー発生サブルーチン名</param>
	''' <param name="ex">エラー時例外データ</param>
	Public Sub LogError(SubName As String, ex As Exception)
		Write("Error Msg : " + ex.Message, Level.WithError)
		Write("      Sub : " + SubName, Level.WithError)
		Write("      Src : " + ex.Source, Level.WithError)
		Write("      Stk : " + ex.StackTrace, Level.WithError)
	End Sub
End Class

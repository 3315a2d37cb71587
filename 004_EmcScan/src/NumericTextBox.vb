' A text box that lets through only keystrokes forming a signed decimal number and raises
' DownEnterKey when Enter is pressed. Paste is blocked both at the window-message level and by
' replacing the context menu, and the IME is disabled in the constructor.
Imports System.Windows.Forms
Imports System.ComponentModel
Imports System.Security.Permissions
Public Class NumericTextBox
  Inherits TextBox
  Const WM_PASTE As Integer = &H302
  <SecurityPermission(SecurityAction.Demand, Flags:=SecurityPermissionFlag.UnmanagedCode)>
  Protected Overrides Sub WndProc(ByRef m As Message)
    If m.Msg = WM_PASTE Then
      ' Dropping WM_PASTE stops Ctrl+V and any other paste route from getting past the key filter.
      Return
    End If
    MyBase.WndProc(m)
  End Sub

  Public Event DownEnterKey As EventHandler
  <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)>
  Public Overloads Property ImeMode() As Windows.Forms.ImeMode
    Get
      Return MyBase.ImeMode
    End Get
    Set
    End Set
  End Property

  Public Sub New()
    MyBase.new()
    MyBase.ImeMode = Windows.Forms.ImeMode.Disable
    Me.ContextMenu = New ContextMenu()
  End Sub

  Protected Overrides Sub OnKeyPress(ByVal e As KeyPressEventArgs)
    MyBase.OnKeyPress(e)

    Dim chr As Char = e.KeyChar
    If "0"c <= chr AndAlso chr <= "9"c Then

    ElseIf chr = vbBack Then
      Exit Sub
    ElseIf chr = "-" AndAlso (Me.Text Is Nothing OrElse Me.Text.Length = 0 OrElse (Me.TextLength - Me.SelectionLength) = 0) Then
      Exit Sub
    ElseIf chr = "."c AndAlso Me.Text.IndexOf("."c) < 0 Then
      Exit Sub
    Else
      If e.KeyChar = ChrW(Keys.Enter) Then
        OnDownEnterKey(EventArgs.Empty)
      End If
      ' Every other key, Enter included, is suppressed after any event has fired.
      e.Handled = True
    End If

  End Sub

  Protected Overridable Sub OnDownEnterKey(ByVal e As EventArgs)
    RaiseEvent DownEnterKey(Me, e)
  End Sub

End Class

''' <summary>
''' A user control for choosing and editing how an instrument is addressed: over GPIB, LAN or USB.
''' Assigning SaDef enables only the interface buttons whose bits are set. Assigning SaCond loads
''' that parameter's interface and address into the matching inputs. Reading SaCond runs GetCond to
''' write the inputs back into the held parameter object and returns it. The shared CheckedChanged
''' handler keeps only the selected interface's group box visible.
''' </summary>
Public Class ControlSaAddress
    Private SaDefine As ClassSaDefine
    Private SaParameter As ClassSaParameter

    Private Sub ControlSaAddress_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        rbGpib.Checked = True
    End Sub

    Public Property SaCond() As ClassSaParameter
        Get
            If Not IsNothing(SaParameter) Then
                ' GetCond's Boolean is discarded, so invalid input still returns the object, with
                ' InterfaceType set to the selected kind and Addr left empty.
                GetCond()
                Return SaParameter
            Else
                Return Nothing
            End If
        End Get
        Set(ByVal value As ClassSaParameter)
            ' GetCond later writes into whatever object is held here, so reads of SaCond update
            ' this same value.
            SaParameter = value
            If Not IsNothing(value) Then
                SaParameter.SaName = value.SaName
                SaParameter.InterfaceType = value.InterfaceType
                SaParameter.Addr = value.Addr
                SetCond()
            End If
        End Set
    End Property

    Public Property SaDef() As ClassSaDefine
        Get
            Return SaDefine
        End Get
        Set(ByVal value As ClassSaDefine)
            SaDefine = value
            If Not IsNothing(value) Then
                SetDefine()
            End If
        End Set
    End Property

    Private Sub SetCond()
        ' Any failing step is skipped and the next line runs, so fields may be left only partly
        ' filled. This covers a GPIB value outside the numeric box's range and a USB address with
        ' fewer than five colon-separated parts.
        On Error Resume Next 'SaParameter.InterfaceType が nothing の時は例外発生

        If SaParameter.InterfaceType = "GPIB" Then
            rbGpib.Checked = True
            numGpibAddr.Value = SaParameter.Addr
        ElseIf SaParameter.InterfaceType = "LAN" Then
            rbLan.Checked = True
            ' LAN addresses are stored as the host alone or as host and port joined by a comma; no
            ' comma means the socket port stays disabled.
            Dim str() As String = SaParameter.Addr.Split(",")
            tbLanAddr.Text = str(0)
            If str.Count = 1 Then
                cbSocket.Checked = False
                lblSocketPort.Enabled = False
                tbSocketPort.Enabled = False
            Else
                cbSocket.Checked = True
                lblSocketPort.Enabled = True
                tbSocketPort.Enabled = True
                tbSocketPort.Text = str(1)
            End If
        ElseIf SaParameter.InterfaceType = "USB" Then
            rbUSB.Checked = True
            ' Splitting "V::P::S" on a single colon yields V, "", P, "", S, hence indexes 0, 2 and
            ' 4, matching the format GetCond builds.
            Dim str() As String = SaParameter.Addr.Split(":")
            tbVenderID.Text = str(0)
            tbProductID.Text = str(2)
            tbSerialNo.Text = str(4)
        End If
        ' Called directly because setting Checked on a radio button that is already checked raises
        ' no CheckedChanged, so visibility would not refresh.
        rbLan_CheckedChanged(New Object, New EventArgs)
    End Sub

    Private Function GetCond() As Boolean
        Dim str As String = ""
        ' Cleared first so every failed validation leaves Addr empty rather than holding the
        ' previous address.
        SaParameter.Addr = ""
        If rbGpib.Checked Then
            SaParameter.InterfaceType = "GPIB"
            SaParameter.Addr = numGpibAddr.Value.ToString
        ElseIf rbLan.Checked Then
            SaParameter.InterfaceType = "LAN"
            If tbLanAddr.Text.Trim = "" Then
                str = My.Resources.Message.AddressEmpty
            Else
                Dim ParseString As String = tbLanAddr.Text.Trim
                Dim ParseObject As System.Net.IPAddress = Nothing
                ' TryParse accepts IPv4 or IPv6 text only; host names are rejected as invalid.
                If Not System.Net.IPAddress.TryParse(ParseString, ParseObject) Then
                    str = My.Resources.Message.AddressInvalid
                Else
                    If Not cbSocket.Checked Then
                        SaParameter.Addr = tbLanAddr.Text.Trim
                    Else
                        If tbSocketPort.Text.Trim = "" Then
                            str = My.Resources.Message.PortNoEmpty
                        Else
                            SaParameter.Addr = tbLanAddr.Text.Trim & "," & tbSocketPort.Text.Trim
                        End If
                    End If
                End If
            End If
        ElseIf rbUSB.Checked Then
            SaParameter.InterfaceType = "USB"
            If tbVenderID.Text.Trim = "" Then
                str = My.Resources.Message.VendorEmpty
            ElseIf Not HexStrToIntTryParse(tbVenderID.Text.Trim) Then
                str = My.Resources.Message.VendorInvalid
            ElseIf tbProductID.Text.Trim = "" Then
                str = My.Resources.Message.ProductEmpty
            ElseIf Not HexStrToIntTryParse(tbProductID.Text.Trim) Then
                str = My.Resources.Message.ProductInvalid
            ElseIf tbSerialNo.Text.Trim = "" Then
                str = My.Resources.Message.SerialEmpty
            Else
                SaParameter.Addr = tbVenderID.Text.Trim & "::" & tbProductID.Text.Trim & "::" & tbSerialNo.Text.Trim
            End If
        Else
            str = My.Resources.Message.InterfaceUnselected
        End If

        ' Each branch stops at its first problem, so only one message is shown per call.
        If str <> "" Then
            MsgBox(str, MsgBoxStyle.OkOnly, "SA Condition")
            Return False
        Else
            Return True
        End If
    End Function

    Private Sub SetDefine()
        If IsNothing(SaDefine) Then
            Exit Sub
        End If

        ' Inteface is a bit mask: 1 is GPIB, 2 is LAN and 4 is USB. For example, 5 enables GPIB
        ' and USB and disables LAN; disabling does not uncheck a button that is already selected.
        If (SaDefine.Inteface And 1) > 0 Then
            rbGpib.Enabled = True
        Else
            rbGpib.Enabled = False
        End If
        If (SaDefine.Inteface And 2) > 0 Then
            rbLan.Enabled = True
        Else
            rbLan.Enabled = False
        End If
        If (SaDefine.Inteface And 4) > 0 Then
            rbUSB.Enabled = True
        Else
            rbUSB.Enabled = False
        End If

    End Sub

    Private Sub rbLan_CheckedChanged(sender As Object, e As EventArgs) Handles rbLan.CheckedChanged, rbGpib.CheckedChanged, rbUSB.CheckedChanged
        ' The first checked button wins; if none is checked, visibility is left as it was.
        Select Case True
            Case rbGpib.Checked
                gpboxGPIB.Visible = True
                gpboxLan.Visible = False
                gpboxUSB.Visible = False
            Case rbLan.Checked
                gpboxGPIB.Visible = False
                gpboxLan.Visible = True
                gpboxUSB.Visible = False
            Case rbUSB.Checked
                gpboxGPIB.Visible = False
                gpboxLan.Visible = False
                gpboxUSB.Visible = True
        End Select
    End Sub

    Private Sub cbSocket_CheckedChanged(sender As Object, e As EventArgs) Handles cbSocket.CheckedChanged
        lblSocketPort.Enabled = cbSocket.Checked
        tbSocketPort.Enabled = cbSocket.Checked
    End Sub

    ''' <summary>
    ''' "0x0957" parses as hex and "957" as decimal; "FF" lacks the prefix and fails. "70000"
    ''' overflows UInt16 and "1.5" fails decimal conversion, so both are caught and return False.
    ''' </summary>
    Private Function HexStrToIntTryParse(ByVal parameter As String) As Boolean
        Try
            If Not IsNumeric(parameter) Then
                ' 0xで始まっていなかったらFALSE
                If Not (Microsoft.VisualBasic.Left(parameter, 2).ToUpper = "0X") Then Return False
                Dim a As UInt16 = Convert.ToUInt16(parameter, 16)
            Else
                Dim a As UInt16 = Convert.ToUInt16(parameter, 10)
            End If
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

End Class

Option Strict On
Option Explicit On

Namespace My.Resources

    ''' <summary>
    ''' The messages of the settings controls, from Message.resx.
    ''' </summary>
    Friend Module Message

        Private resourceMan As Global.System.Resources.ResourceManager
        Private resourceCulture As Global.System.Globalization.CultureInfo

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("EmcScan.Message", GetType(Message).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        ''' <summary>The IP address is empty.</summary>
        Friend ReadOnly Property AddressEmpty() As String
            Get
                Return ResourceManager.GetString("AddressEmpty", resourceCulture)
            End Get
        End Property

        ''' <summary>The IP address is invalid.</summary>
        Friend ReadOnly Property AddressInvalid() As String
            Get
                Return ResourceManager.GetString("AddressInvalid", resourceCulture)
            End Get
        End Property

        ''' <summary>The socket port number is empty.</summary>
        Friend ReadOnly Property PortNoEmpty() As String
            Get
                Return ResourceManager.GetString("PortNoEmpty", resourceCulture)
            End Get
        End Property

        ''' <summary>The vendor ID is empty.</summary>
        Friend ReadOnly Property VendorEmpty() As String
            Get
                Return ResourceManager.GetString("VendorEmpty", resourceCulture)
            End Get
        End Property

        ''' <summary>The vendor ID is not a number from 0 to 65535 (decimal, or hexadecimal with 0x).</summary>
        Friend ReadOnly Property VendorInvalid() As String
            Get
                Return ResourceManager.GetString("VendorInvalid", resourceCulture)
            End Get
        End Property

        ''' <summary>The product ID is empty.</summary>
        Friend ReadOnly Property ProductEmpty() As String
            Get
                Return ResourceManager.GetString("ProductEmpty", resourceCulture)
            End Get
        End Property

        ''' <summary>The product ID is not a number from 0 to 65535 (decimal, or hexadecimal with 0x).</summary>
        Friend ReadOnly Property ProductInvalid() As String
            Get
                Return ResourceManager.GetString("ProductInvalid", resourceCulture)
            End Get
        End Property

        ''' <summary>The serial number is empty.</summary>
        Friend ReadOnly Property SerialEmpty() As String
            Get
                Return ResourceManager.GetString("SerialEmpty", resourceCulture)
            End Get
        End Property

        ''' <summary>No interface is selected.</summary>
        Friend ReadOnly Property InterfaceUnselected() As String
            Get
                Return ResourceManager.GetString("InterfaceUnselected", resourceCulture)
            End Get
        End Property

        ''' <summary>is empty.</summary>
        Friend ReadOnly Property IsEmpty() As String
            Get
                Return ResourceManager.GetString("IsEmpty", resourceCulture)
            End Get
        End Property

        ''' <summary>is not a number.</summary>
        Friend ReadOnly Property IsNotNumeric() As String
            Get
                Return ResourceManager.GetString("IsNotNumeric", resourceCulture)
            End Get
        End Property

        ''' <summary>is below the minimum.</summary>
        Friend ReadOnly Property IsLessMinVal() As String
            Get
                Return ResourceManager.GetString("IsLessMinVal", resourceCulture)
            End Get
        End Property

        ''' <summary>is above the maximum.</summary>
        Friend ReadOnly Property ExcessMaxVal() As String
            Get
                Return ResourceManager.GetString("ExcessMaxVal", resourceCulture)
            End Get
        End Property

        ''' <summary>Stop is below Start.</summary>
        Friend ReadOnly Property CheckVal1() As String
            Get
                Return ResourceManager.GetString("CheckVal1", resourceCulture)
            End Get
        End Property

        ''' <summary>Freq Point is outside Start to Stop.</summary>
        Friend ReadOnly Property CheckVal2() As String
            Get
                Return ResourceManager.GetString("CheckVal2", resourceCulture)
            End Get
        End Property

    End Module
End Namespace

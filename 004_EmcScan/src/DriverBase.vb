' Provides a base driver for a VISA instrument: Open_ opens a session through one ResourceManager
' shared by all instances and wraps it in a FormattedIO488 used by every later call. Write sends
' commands with the terminator appended, and the Read overloads, QueryStr and ReadBinary parse
' what comes back. When LiveMode is False, I/O is skipped and reads return empty or zero values.
' DbLog_ must be assigned before Open_, Write, Read with a string or the thread exception handler
' runs, because those call it without a null check.
Imports System.Threading
Imports Ivi.Visa.Interop
Imports System.Windows.Forms

Public Class DriverBase

    Private _visaSession As IVisaSession = Nothing
    Private _instObj As FormattedIO488 = Nothing
    Private _liveMode As Boolean = True
    Private _terminateStr As String = vbLf
    Public DbLog_ As logging

    Public Sub New()
        ' Each instance adds its own handler to the Windows Forms UI thread exception event and
        ' never removes it, so every live driver logs each unhandled UI exception.
        AddHandler Application.ThreadException, AddressOf Application_ThreadException
    End Sub

    Public Sub Application_ThreadException(ByVal sender As Object, ByVal e As ThreadExceptionEventArgs)

        DbLog_.Write("★　DriverBase_ThreadException", logging.Level.WithError)

    End Sub

    'for all instances
    Private Shared _visaDefaultRm As ResourceManager = Nothing

    ''' <summary>
    ''' Open_ creates this lazily on first use, and it is then reused by every instance's Open_.
    ''' </summary>
    Public Shared Property VisaDefaultRm() As ResourceManager
        Get
            Return _visaDefaultRm
        End Get
        Set(ByVal value As ResourceManager)
            _visaDefaultRm = value
        End Set
    End Property


    'for individual instances
    Public Property VisaSession() As IVisaSession
        Get
            Return _visaSession
        End Get
        Set(ByVal value As IVisaSession)
            _visaSession = value
        End Set
    End Property

    Public Property InstObj() As FormattedIO488
        Get
            Return _instObj
        End Get
        Private Set(ByVal value As FormattedIO488)
            _instObj = value
        End Set
    End Property

    ReadOnly Property IsOpen() As Boolean
        Get
            ' This checks only the session, so in simulated mode it stays False because Open_
            ' opens nothing.
            Return VisaSession IsNot Nothing
        End Get
    End Property

    Public Property LiveMode() As Boolean
        Get
            Return _liveMode
        End Get
        Set(ByVal value As Boolean)
            _liveMode = value
        End Set
    End Property

    Public Property TimeOut() As Integer
        Get
            ' When not live this returns 0 without touching InstObj; when live, Open_ must have
            ' run first or InstObj is Nothing.
            If LiveMode Then
                Return InstObj.IO.Timeout
            Else
                Return 0
            End If
        End Get
        Set(ByVal value As Integer)
            If LiveMode Then
                ' Live values below 3000 ms are raised, so setting 1000 stores 3000 while 5000 is
                ' kept; in simulated mode the value is discarded.
                If value < 3000 Then
                    value = 3000
                End If
                InstObj.IO.Timeout = value
            End If

        End Set
    End Property

    Public Property TerminateStr() As String
        Get
            Return _terminateStr
        End Get
        Set(ByVal value As String)
            _terminateStr = value
        End Set
    End Property

    Public Sub SetOutBufferSize(ByVal size As Integer)
        ' The null-conditional call makes this a no-op before Open_ has created the wrapper.
        _instObj?.SetBufferSize(BufferMask.IO_OUT_BUF, size)
    End Sub


    Public Sub SetInBufferSize(ByVal size As Integer)
        _instObj?.SetBufferSize(BufferMask.IO_IN_BUF, size)
    End Sub


    Public Overridable Sub Open_(ByVal visaResource As String)
        If LiveMode Then
            Try
                ' Reopening an open driver closes the old session first so it is not left
                ' orphaned.
                If VisaSession IsNot Nothing Then
                    Me.Close_()
                End If

                If VisaDefaultRm Is Nothing Then
                    VisaDefaultRm = New ResourceManager
                End If
                DbLog_.Write("★　ClassDriverBase.Open_", logging.Level.WithError)

                ' The session opens with no lock and a 5000 ms open timeout, then is wrapped so
                ' the formatted read and write calls can use it.
                VisaSession = VisaDefaultRm.Open(visaResource, AccessMode.NO_LOCK, 5000, "")

                InstObj = New FormattedIO488
                InstObj.IO = VisaSession

            Catch ex As Exception
                Dim errNum As Integer = Err.Number
                DbLog_.Write("★★　ClassDriverBase.Open_ - Error " + CStr(errNum), logging.Level.WithError)
                ' The session is cleared so IsOpen reports False before the exception is rethrown
                ' to the caller.
                VisaSession = Nothing
                Throw
            End Try
        End If
    End Sub

    Public Sub Close_()

        If LiveMode Then
            If VisaSession IsNot Nothing Then
                Try
                    VisaSession.Close()
                    ' Both references are cleared only after Close succeeds; if Close throws, they
                    ' stay set.
                    VisaSession = Nothing
                    InstObj = Nothing
                Catch ex As Exception
                    Throw
                End Try
            End If
        End If
    End Sub


    Public Overridable Sub Write(ByVal writeString As String)
        ' Logging happens before the live check, so simulated runs still record every command
        ' sent.
        DbLog_.Write("--->" + writeString, logging.Level.WithAllMsg)
        If LiveMode Then
            Try
                'every write command line ended this.TerminateStr 2015/12/11 update
                CType(InstObj, IFormattedIO488).WriteString(writeString + TerminateStr, True)
            Catch ex As Exception
                Throw
            End Try
        End If
    End Sub

    Public Sub Read(ByRef readString As String)
        If LiveMode Then
            Try
                readString = InstObj.ReadString()
                ' Line feeds and carriage returns become spaces and trailing spaces are trimmed,
                ' so "1.23" plus CR LF ends up as "1.23". Only a leading double quote is then
                ' dropped.
                readString = readString.Replace(vbLf, " ")
                readString = readString.Replace(vbCr, " ")
                readString = readString.TrimEnd

                'string is ""  remove top 1 lettter
                If readString.Length > 0 AndAlso readString.First() = """"c Then
                    readString = Mid(readString, 2)
                End If
            Catch ex As Exception
                Throw
            End Try
        Else
            readString = String.Empty
        End If
        ' Only the first 30 characters are logged; the full string is still returned.
        If readString.Length > 30 Then

            DbLog_.Write("<---" + Left(readString, 30), logging.Level.WithAllMsg)

        Else
            DbLog_.Write("<---" + readString, logging.Level.WithAllMsg)
        End If

    End Sub

    Public Sub Read(ByRef readData As Double)
        If LiveMode Then
            Try
                ' Flushing after the number discards the rest of the response; in simulated mode
                ' the result is 0.
                readData = CType(InstObj, IFormattedIO488).ReadNumber(IEEEASCIIType.ASCIIType_Any, True)
            Catch ex As Exception
                Throw
            End Try
        Else
            readData = 0
        End If
    End Sub

    Public Sub Read(ByRef readData As Integer)
        If LiveMode Then
            Try
                readData = CType(InstObj, IFormattedIO488).ReadNumber(IEEEASCIIType.ASCIIType_Any, True)
            Catch ex As Exception
                Throw
            End Try
        Else
            readData = 0
        End If
    End Sub


    Public Overridable Sub Spoll(ByRef statusByte As Integer)
        If LiveMode Then
            Try
                ' In simulated mode statusByte is left as the caller passed it.
                statusByte = InstObj.IO.ReadSTB
            Catch ex As Exception
                Throw
            End Try
        End If
    End Sub

    Public Sub Read(ByRef ByteD() As Byte)
        If LiveMode Then
            Try
                ' The length of the caller's array sets how many bytes are requested, and the
                ' array is replaced by the returned data.
                ByteD = InstObj.IO.Read(ByteD.Length)
            Catch ex As Exception
                Throw
            End Try
        End If
    End Sub

    Public Sub Clear()
        If LiveMode Then
            Try
                InstObj.IO.Clear()
            Catch ex As Exception
                Throw
            End Try
        End If
    End Sub

    Public Function QueryStr(ByVal queryCmd As String) As String
        Dim stg As String = String.Empty
        Try
            Me.Write(queryCmd)
            Me.Read(stg)
            ' Read has already trimmed whitespace; a final character with a code below &H10 is
            ' also removed, and simulated mode returns "".
            If Len(stg) > 0 AndAlso Asc(Right(stg, 1)) < &H10 Then
                stg = Left(stg, Len(stg) - 1)
            End If

        Catch ex As Exception
            Throw
        End Try

        Return stg
    End Function

    Public Function ReadBinary() As Double()
        Dim rDataF() As Single = {}
        Dim rDataD() As Double = {}
        If LiveMode Then
            Try
                ' This reads an IEEE 488.2 block of 4-byte floats in the byte order set by
                ' SetEndian, then widens each value to Double; when not live an empty array is
                ' returned.
                rDataF = CType(InstObj, IFormattedIO488).ReadIEEEBlock(IEEEBinaryType.BinaryType_R4, True, True)
                rDataD = Array.ConvertAll(rDataF, Function(s) CDbl(s))
            Catch ex As Exception
                Debug.Print(ex.Message)
                Throw
            End Try
        End If
        Return rDataD
    End Function

    Public Sub SetEndian(ByVal Endian As String)
        If LiveMode Then
            Try
                ' Only the exact, case-sensitive "BIG" selects big-endian; "big" or any other
                ' string selects little-endian.
                InstObj.InstrumentBigEndian = Endian = "BIG"

            Catch ex As Exception
                Throw
            End Try
        End If
    End Sub


End Class

' Holds one set of spectrum analyzer settings, with each property passing straight through to a
' private backing field and doing no checks. Numeric values such as frequencies, levels and times
' are kept as strings, auto switches as Booleans, and a few selections (detector, trace mode,
' preamp, measurement mode) as integers. The copy constructor, CopyFrom and CopyTo use reflection
' to transfer every public property, so a new property is copied without further code as long as
' it has both a getter and a setter.
Option Strict On
Imports System.Reflection

''' <summary>
''' If instances are stored with a formatter that honours this attribute, the private field names
''' (including hidden backing fields of auto-properties) form the stored layout, so renaming a field
''' can stop older data from loading.
''' </summary>
<Serializable()>
Public Class ClassSaParameter
    ' Parameter des Spektrumanalysers für EMV-Messungen '
    Private SaNameValue As String
    Private InterfaceTypeValue As String
    Private AddrValue As String
    Private FreqStartValue As String
    Private FreqStopValue As String
    Private FreqDCcouplValue As Boolean
    Private ReferenceLevelDbmValue As String
    Private AttDbValue As String
    Private AttAutoValue As Boolean
    Private RbwValue As String
    Private RbwAutoValue As Boolean
    Private VbwValue As String
    Private VbwAutoValue As Boolean
    Private SweepTimeSValue As String
    Private SweepTimeAutoValue As Boolean
    Private DetectorValue As Integer
    ''' <summary>
    ''' Stored as a plain integer code; nothing here ties it to DetectorName, so a caller must
    ''' update both together.
    ''' </summary>
    Property Detector As Integer
        Get
            Return DetectorValue
        End Get
        Set(value As Integer)
            DetectorValue = value
        End Set
    End Property
    ''' <summary>
    ''' Auto-implemented and set independently of Detector, so the two can disagree; being public,
    ''' it is still copied by CopyFrom and CopyTo.
    ''' </summary>
    Property DetectorName As String

    Private TraceModeValue As Integer
    Property TraceMode As Integer
        Get
            Return TraceModeValue
        End Get
        Set(value As Integer)
            TraceModeValue = value
        End Set
    End Property
    ''' <summary>
    ''' Like DetectorName, this text is not derived from TraceMode and must be kept in step by the
    ''' caller.
    ''' </summary>
    Property TraceModeName As String

    Private SweepCountValue As String
    Private PreAmpValue As Integer
    Private TracePointsValue As String
    Private MeasModeValue As Integer
    Private FreqMeasPointValue As String
    Private AddCommandValue As String
    Private TracePoints2Value As String
    Private TrigModeValue As String
    Private TrigSlopeValue As String
    Private TrigLevelValue As String
    Private TrigRetryLValue As String
    Private TrigDelayValue As String
    Private TrigTimoutValue As String

    Public Property SaName As String
        Get
            Return SaNameValue
        End Get
        Set(value As String)
            SaNameValue = value
        End Set
    End Property

    Property InterfaceType As String
        Get
            Return InterfaceTypeValue
        End Get
        Set(value As String)
            InterfaceTypeValue = value
        End Set
    End Property

    Public Property Addr As String
        Get
            Return AddrValue
        End Get
        Set(value As String)
            AddrValue = value
        End Set
    End Property

    Public Property FreqStart As String
        Get
            Return FreqStartValue
        End Get
        Set(value As String)
            FreqStartValue = value
        End Set
    End Property

    Property FreqStop As String
        Get
            Return FreqStopValue
        End Get
        Set(value As String)
            FreqStopValue = value
        End Set
    End Property

    Public Property FreqDCcoupl As Boolean
        Get
            Return FreqDCcouplValue
        End Get
        Set(value As Boolean)
            FreqDCcouplValue = value
        End Set
    End Property

    Public Property ReferenceLevelDbm As String
        Get
            Return ReferenceLevelDbmValue
        End Get
        Set(value As String)
            ReferenceLevelDbmValue = value
        End Set
    End Property

    Public Property AttDb As String
        Get
            Return AttDbValue
        End Get
        Set(value As String)
            AttDbValue = value
        End Set
    End Property

    Public Property AttAuto As Boolean
        Get
            Return AttAutoValue
        End Get
        Set(value As Boolean)
            AttAutoValue = value
        End Set
    End Property

    Public Property Rbw As String
        Get
            Return RbwValue
        End Get
        Set(value As String)
            RbwValue = value
        End Set
    End Property

    Public Property RbwAuto As Boolean
        Get
            Return RbwAutoValue
        End Get
        Set(value As Boolean)
            RbwAutoValue = value
        End Set
    End Property

    Public Property Vbw As String
        Get
            Return VbwValue
        End Get
        Set(value As String)
            VbwValue = value
        End Set
    End Property

    Public Property VbwAuto As Boolean
        Get
            Return VbwAutoValue
        End Get
        Set(value As Boolean)
            VbwAutoValue = value
        End Set
    End Property

    Public Property SweepTimeS As String
        Get
            Return SweepTimeSValue
        End Get
        Set(value As String)
            SweepTimeSValue = value
        End Set
    End Property

    Public Property SweepTimeAuto As Boolean
        Get
            Return SweepTimeAutoValue
        End Get
        Set(value As Boolean)
            SweepTimeAutoValue = value
        End Set
    End Property

    Public Property SweepCount As String
        Get
            Return SweepCountValue
        End Get
        Set(value As String)
            SweepCountValue = value
        End Set
    End Property

    Public Property PreAmp As Integer
        Get
            Return PreAmpValue
        End Get
        Set(value As Integer)
            PreAmpValue = value
        End Set
    End Property

    ''' <summary>
    ''' The property name is singular while its field is TracePointsValue; the reflection copy goes
    ''' by property, so the mismatch does not matter there.
    ''' </summary>
    Property TracePoint As String
        Get
            Return TracePointsValue
        End Get
        Set(value As String)
            TracePointsValue = value
        End Set
    End Property

    Property MeasMode As Integer
        Get
            Return MeasModeValue
        End Get
        Set(value As Integer)
            MeasModeValue = value
        End Set
    End Property

    Property FreqMeasPoint As String
        Get
            Return FreqMeasPointValue
        End Get
        Set(value As String)
            FreqMeasPointValue = value
        End Set
    End Property

    Property AddCommand As String
        Get
            Return AddCommandValue
        End Get
        Set(value As String)
            AddCommandValue = value
        End Set
    End Property

    Property TracePoint2 As String
        Get
            Return TracePoints2Value
        End Get
        Set(value As String)
            TracePoints2Value = value
        End Set
    End Property

    Property TrigMode As String
        Get
            Return TrigModeValue
        End Get
        Set(value As String)
            TrigModeValue = value
        End Set
    End Property

    Property TrigSlope As String
        Get
            Return TrigSlopeValue
        End Get
        Set(value As String)
            TrigSlopeValue = value
        End Set
    End Property

    Property TrigLevel As String
        Get
            Return TrigLevelValue
        End Get
        Set(value As String)
            TrigLevelValue = value
        End Set
    End Property

    Property TrigRetryL As String
        Get
            Return TrigRetryLValue
        End Get
        Set(value As String)
            TrigRetryLValue = value
        End Set
    End Property

    Property TrigDelay As String
        Get
            Return TrigDelayValue
        End Get
        Set(value As String)
            TrigDelayValue = value
        End Set
    End Property

    Property TrigTimout As String
        Get
            Return TrigTimoutValue
        End Get
        Set(value As String)
            TrigTimoutValue = value
        End Set
    End Property

    ''' <summary>
    ''' Leaves every string as Nothing, every Boolean False and every Integer 0 until the caller
    ''' assigns values.
    ''' </summary>
    Sub New()
    End Sub
    ''' <summary>
    ''' Builds an independent instance with the same settings; Param must not be Nothing, because
    ''' reading an instance property through reflection with no target throws TargetException.
    ''' </summary>
    Sub New(Param As ClassSaParameter)
        CopyFrom(Param)
    End Sub

    ''' <summary>
    ''' Overwrites every public property of this instance with the value from param. String values
    ''' are shared, not cloned, which is harmless because strings are immutable. The order of
    ''' properties from GetProperties is not fixed, but no setter depends on another, so the order
    ''' does not change the result.
    ''' </summary>
    Sub CopyFrom(param As ClassSaParameter)
        Dim info() As System.Reflection.PropertyInfo
        ' Uses the declared class rather than Me.GetType(), so a derived class's extra properties
        ' are not copied. A read-only property added here would make SetValue throw.
        info = (GetType(ClassSaParameter)).GetProperties()
        For Each prop As System.Reflection.PropertyInfo In info
            ' Booleans and Integers are boxed by GetValue and unboxed by SetValue. For example, if
            ' param has AttAuto True and AttDb "10", this instance ends with AttAuto True and
            ' AttDb "10", whatever it held before.
            prop.SetValue(Me, prop.GetValue(param, Nothing), Nothing)
        Next
    End Sub
    ''' <summary>
    ''' Does the reverse of CopyFrom, pushing this instance's values into param; param must not be
    ''' Nothing, and its earlier values are replaced.
    ''' </summary>
    Sub CopyTo(param As ClassSaParameter)
        Dim info() As System.Reflection.PropertyInfo
        info = (GetType(ClassSaParameter)).GetProperties()
        For Each prop As System.Reflection.PropertyInfo In info
            ' Reading from Me and writing to param means the source stays unchanged, the same rule
            ' that CopyFrom follows in the other direction.
            prop.SetValue(param, prop.GetValue(Me, Nothing), Nothing)
        Next
    End Sub


End Class

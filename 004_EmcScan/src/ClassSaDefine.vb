Imports System.Reflection
Imports System.Xml.Linq

''' <summary>
''' Definition of one spectrum-analyser model, read from an XML file with the extension .sad.
''' Each public field is read from the element of the same name: a String or Integer from its text,
''' a saData from its Def, Min, Max and Unit attributes, an array from its child elements in order.
''' Commands are in the language of ClassControlSA.ExecCommand; NOP stands for none.
''' </summary>
Public Class ClassSaDefine

    Public Structure saData
        Public Def As String
        Public Min As String
        Public Max As String
        Public Unit As String
    End Structure

    Public Name As String
    Public DefFileName As String
    Public AddCmd As String
    Public Version As Integer
    Public PrAmp As Integer
    ''' <summary>Bit mask of the interfaces: 1 GPIB, 2 LAN, 4 USB.</summary>
    Public Inteface As Integer

    Public Ref, Att, Rbw, Vbw, SwTim, SwCnt, Points, Freq As saData
    Public TrigLevel, TrigRetryL, TrigDelay, TrigTimout As saData

    Public CmdInit(), GETTRACE() As String
    ' Names and their commands, index-parallel.
    Public Det(), DETSET() As String
    Public TrcMode(), TRMODE() As String
    ''' <summary>How ClassControlSA.Sweep runs each trace mode.</summary>
    Public TrcMode_Auto() As Integer
    Public Points2(), Yobi(), TrigMode(), TrigSlope() As String

    ''' <summary>Comma-separated list of commands run to wait for the end of a sweep.</summary>
    Public OPC As String
    ''' <summary>Comma-separated, one command per trigger mode.</summary>
    Public TRIGMODESET, TRIGSLOPESET As String
    Public EXESWEP, TRIGABORT, TRIGIMM, GOTOLOCAL, SWPCONT, SWPSNG, AVEOFF, ACCOUPLE, DCCOUPLE As String
    Public FreqA, FreqB, FreqC, FreqSPAN, REFSET, ATTSET, ATTAUTO, RBWSET, RBWAUTO, VBWSET, VBWAUTO As String
    Public SWTSET, SWTAUTO, SWCNTSET, POINTSET, PREAMPOFF, PREAMPON1, PREAMPON2 As String
    Public MKRPEAK, MKRNEXT, MKRFREQ, MKRFREQSET, MKRLEVEL, TRIGLEVELSET, TRIGDELAYSET As String

    ''' <summary>
    ''' An empty definition.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Reads the definition file. A field whose element is missing keeps its default.
    ''' </summary>
    Public Sub New(filePath As String)
        Dim root As XElement = XDocument.Load(filePath).Root
        For Each field As FieldInfo In GetType(ClassSaDefine).GetFields()
            Dim elem As XElement = root.Element(field.Name)
            If elem Is Nothing Then Continue For
            If field.FieldType Is GetType(saData) Then
                Dim data As New saData With {.Def = CStr(elem.Attribute("Def")), .Min = CStr(elem.Attribute("Min")),
                                             .Max = CStr(elem.Attribute("Max")), .Unit = CStr(elem.Attribute("Unit"))}
                field.SetValue(Me, data)
            ElseIf field.FieldType Is GetType(String()) Then
                field.SetValue(Me, elem.Elements().Select(Function(e) e.Value).ToArray())
            ElseIf field.FieldType Is GetType(Integer()) Then
                field.SetValue(Me, elem.Elements().Select(Function(e) CInt(e.Value)).ToArray())
            Else
                field.SetValue(Me, Convert.ChangeType(elem.Value, field.FieldType))
            End If
        Next
        DefFileName = filePath
    End Sub

    ''' <summary>
    ''' Returns a copy of src, with arrays of its own.
    ''' </summary>
    Public Function CopyFrom(src As ClassSaDefine) As ClassSaDefine
        Dim copy As ClassSaDefine = CType(src.MemberwiseClone(), ClassSaDefine)
        For Each field As FieldInfo In GetType(ClassSaDefine).GetFields()
            Dim arr As Array = TryCast(field.GetValue(copy), Array)
            If arr IsNot Nothing Then field.SetValue(copy, arr.Clone())
        Next
        Return copy
    End Function

End Class

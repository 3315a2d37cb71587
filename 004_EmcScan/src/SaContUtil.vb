' A shared registry of "*.sad" definitions found in a chosen directory, plus the currently
' selected one. Setting SystemFileDirectory rescans the folder and rebuilds two parallel arrays,
' definitions and their names, where index i in one matches index i in the other. The current-name
' and current-definition setters use that shared index to keep both in step. GetSaNames and
' GetSaDefines set the directory and return one of the arrays.
Imports System.IO
Public Class SaContUtil
  Private Shared _systemFileDirectory As String
  Private Shared _saDefineArray() As ClassSaDefine
  Private Shared _saNameArray() As String
  Private Shared _currentSaName As String
  Private Shared _currentSaDefine As ClassSaDefine

	Public Shared ReadOnly Property AssemblyVersion() As System.Version
    Get
      Return System.Reflection.Assembly.GetExecutingAssembly.GetName.Version
    End Get
  End Property

  Public Shared Property SystemFileDirectory As String
    Get 
      Return _systemFileDirectory
    End Get
    Set(path As String)
      _systemFileDirectory = path
      Try
        ' If listing the folder or building any definition throws, the catch keeps the previous
        ' arrays, although the directory has already changed.
        Dim filePathArray() As String = Directory.GetFiles(path, "*.sad")
        Dim saDefines() As ClassSaDefine = Array.ConvertAll(filePathArray, Function(filePath As String) New ClassSaDefine(filePath))
        ' Keeps only definitions whose Version does not exceed the build number of this assembly.
        SaDefineArray = Array.FindAll(saDefines, Function(saDef As ClassSaDefine) saDef.Version <= AssemblyVersion.Build)
        SaNameArray = Array.ConvertAll(SaDefineArray, Function(saDef As ClassSaDefine) saDef.Name)
      Catch ex As Exception
      End Try
    End Set
  End Property

	Public Shared Property SaDefineArray() As ClassSaDefine()
	  Get
      ' Lazily returns an empty array, so callers never receive Nothing.
      If _saDefineArray Is Nothing Then
        _saDefineArray = New ClassSaDefine() {}
      End If
      Return _saDefineArray
		End Get
    Private Set(saDefArray As ClassSaDefine())
      _saDefineArray = saDefArray
    End Set
	End Property

  Public Shared Property SaNameArray() As String()
    Get
      If _saNameArray Is Nothing Then
        _saNameArray = New String() {}
      End If
      Return _saNameArray
    End Get
    Private Set(saNameArray As String())
      _saNameArray = saNameArray
    End Set
  End Property

  Public Shared Property CurrentSaName As String
    Get
      Return _currentSaName
    End Get
    Set(SaName As String)
      Dim idx As Integer = Array.IndexOf(SaNameArray, SaName)
      ' An unknown name is ignored and the selection stays as it was; a rescan does not clear it
      ' either.
      If 0 <= idx Then
        _currentSaName = SaNameArray(idx)
        _currentSaDefine = SaDefineArray(idx)
      End If
    End Set
  End Property
	
  Public Shared Property CurrentSaDefine As ClassSaDefine
    Get
      Return _currentSaDefine
    End Get
    Set(saDef As ClassSaDefine)
      ' Lookup uses Array.IndexOf, so the argument must match an element of SaDefineArray by
      ' Equals.
      Dim idx As Integer = Array.IndexOf(SaDefineArray, saDef)
      If 0 <= idx Then
        _currentSaDefine = SaDefineArray(idx)
        _currentSaName = SaNameArray(idx)
      End If
    End Set
  End Property

  Public Shared ReadOnly Property CurrentSaDetectors() As String()
    Get
      If CurrentSaDefine IsNot Nothing Then
        Return CurrentSaDefine.Det
      Else
        ' Returns an empty array when nothing is selected.
        Return New String(-1) {}
      End If
    End Get
  End Property

  Public Shared ReadOnly Property CurrentSaTraceModes() As String()
    Get
      If CurrentSaDefine IsNot Nothing Then
        Return CurrentSaDefine.TrcMode
      Else
        Return New String(-1) {}
      End If
    End Get
  End Property

  ''' <summary>
  ''' The constructor is private, so the class is used only through its shared members.
  ''' </summary>
  Private Sub New()
  End Sub
  Public Shared Function GetSaNames(directoryPath As String) As String()
    SystemFileDirectory = directoryPath
    Return SaNameArray
  End Function
  Public Shared Function GetSaDefines(directoryPath As String) As ClassSaDefine()
    SystemFileDirectory = directoryPath
    Return SaDefineArray
  End Function
End Class

Imports System.Reflection
Imports System.Runtime.InteropServices

''' <summary>
''' Base of the registrars: the extender groups, the registry key paths each extender uses, and
''' the string and assembly overloads that hand every registrable type to Register(Type).
''' </summary>
<ComVisible(False)> _
Public MustInherit Class RegHelper

  ''' <summary>
  ''' OfficeRegPath tests membership in this array, so an extender left out of it gets "" as its
  ''' Office settings key.
  ''' </summary>
  Public Shared ReadOnly OfficeAddins As Extender() = {Extender.VisioAddin, Extender.ExcelAddin, Extender.WordAddin, _
    Extender.AccessAddin, Extender.FrontPageAddin, Extender.InfoPathAddin, Extender.MS_ProjectAddin, _
    Extender.OutlookAddin, Extender.PowerPointAddin, Extender.PublisherAddin, Extender.OneNoteAddin}
  ''' <summary>
  ''' Shared fields initialise in textual order, so OfficeAddins must be declared above this line;
  ''' otherwise Concat would run on Nothing during type initialisation.
  ''' </summary>
  Public Shared ReadOnly OfficeAndVB6Addins As Extender() = OfficeAddins.Concat({Extender.VBAAddin, Extender.VB6Addin}).ToArray
  Public Shared ReadOnly CustomTools As Extender() = {Extender.VisualBasicCustomTool, Extender.CSharpCustomTool}
  ''' <summary>
  ''' The Visual Studio project-language GUID under which each custom tool is registered.
  ''' </summary>
  Public Shared ReadOnly CustomToolsGuids As New Dictionary(Of Extender, String) From { _
    {Extender.VisualBasicCustomTool, "{164B10B9-B200-11D0-8C61-00A0C91E29D5}"}, _
    {Extender.CSharpCustomTool, "{FAE04EC1-301F-11D3-BF4B-00C04F79EFBC}"}}
  Public Const VisualStudioVersion As String = "10.0"
  ''' <summary>
  ''' Only OfficeRegPath uses this version; AddinsKey builds Office add-in keys without it, e.g.
  ''' "Software\Microsoft\Office\Excel\Addins" against "Software\Microsoft\Office\14.0\Excel".
  ''' </summary>
  Private Const OfficeVersion As String = "14.0"

  Protected _RegistrationServices As New RegistrationServices

  Public MustOverride Function Register(ByVal vType As System.Type, Optional ByVal Extenders As Extender() = Nothing, _
                                        Optional ByVal ExtendersOnly As Boolean = False) As Cer
  Public MustOverride Function UnRegister(ByVal vType As System.Type) As Cer

  ''' <summary>
  ''' Registers the named type of the assembly file, or all its registrable types when no name is
  ''' given. ExtenderText holds extender names separated by commas, with an optional leading "+".
  ''' </summary>
  Public Overridable Function Register(ByVal AssemblyFullFileName As String, Optional ByVal TypeName As String = "", _
                                       Optional ByVal ExtenderText As String = "", Optional ByVal ExtendersOnly As Boolean = False) As Cer
    ' A bad extender name, a missing file and an unknown type name all end in the Catch, and the
    ' call returns MayFail instead of throwing.
    Try
      Dim Extenders As New List(Of Extender)
      ' TrimStart removes every leading "+". "+WordAddin, excelAddin" becomes two names, parsed
      ' ignoring case. Empty pieces are skipped, so "" yields an empty array, not Nothing.
      For Each sName As String In ExtenderText.TrimStart("+"c).Split(","c)
        If sName.Trim <> "" Then Extenders.Add(CType([Enum].Parse(GetType(Extender), sName.Trim, True), Extender))
      Next
      ' StoredValue starts at Success, and TestSuccess keeps the first failure it is given, so one
      ' failing type makes the whole call report failure.
      Dim StoredValue As Cer = Cer.Success
      For Each vType As Type In RegistrableTypes(Assembly.LoadFrom(AssemblyFullFileName), TypeName)
        TestSuccess(StoredValue, Register(vType, Extenders.ToArray, ExtendersOnly))
      Next
      Return StoredValue
    Catch ex As Exception
      ' Stop breaks into the debugger only when ErrMsg returns True.
      If ErrMsg(ex) Then Stop
      Return Cer.MayFail
    End Try
  End Function

  ''' <summary>
  ''' Unlike the string overload, this one passes Extenders as given, possibly Nothing. It has no
  ''' Try, so exceptions from Register(Type) reach the caller.
  ''' </summary>
  Public Overridable Function Register(ByVal vAssembly As Assembly, Optional ByVal Extenders As Extender() = Nothing, _
                                       Optional ByVal ExtendersOnly As Boolean = False) As Cer
    Dim StoredValue As Cer = Cer.Success
    For Each vType As Type In RegistrableTypes(vAssembly, "")
      TestSuccess(StoredValue, Register(vType, Extenders, ExtendersOnly))
    Next
    Return StoredValue
  End Function

  ''' <summary>
  ''' The Cer result of each UnRegister(Type) is dropped. Load failures are reported only through
  ''' ErrMsg.
  ''' </summary>
  Public Overridable Sub UnRegister(ByVal AssemblyFullFileName As String)
    Try
      For Each vType As Type In RegistrableTypes(Assembly.LoadFrom(AssemblyFullFileName), "")
        UnRegister(vType)
      Next
    Catch ex As Exception
      If ErrMsg(ex) Then Stop
    End Try
  End Sub

  Private Function RegistrableTypes(ByVal vAssembly As Assembly, ByVal TypeName As String) As IEnumerable(Of Type)
    ' A named type is looked up ignoring case and throws when absent. It is returned even if it is
    ' abstract or not COM-visible.
    If Not String.IsNullOrEmpty(TypeName) Then Return {vAssembly.GetType(TypeName, True, True)}
    ' Without a name, only public, non-abstract classes that TypeProperties.ComVisible accepts are
    ' registered.
    Return vAssembly.GetExportedTypes.Where(Function(t) t.IsClass AndAlso Not t.IsAbstract AndAlso TypeProperties.ComVisible(t))
  End Function

  ''' <summary>
  ''' Each path function returns the key path and sets the hive through eHKEY, so callers must use
  ''' both together.
  ''' </summary>
  Public Function ActiveXControlPath(ByVal vType As System.Type, ByRef eHKEY As HKEY) As String
    eHKEY = HKEY.HKEY_CLASSES_ROOT
    Return "CLSID\" & TypeProperties.ClassGuid(vType) & "\Control"
  End Function

  Public Function CustomToolPath(ByVal LanguageGuid As String, ByVal toolName As String, ByRef eHKEY As HKEY) As String
    eHKEY = HKEY.HKEY_LOCAL_MACHINE
    Return "Software\Microsoft\VisualStudio\" & VisualStudioVersion & "\Generators\" & LanguageGuid & "\" & toolName
  End Function

  Public Function AddinPath(ByVal vType As System.Type, ByVal vExtender As Extender, ByRef eHKEY As HKEY) As String
    eHKEY = HKEY.HKEY_CURRENT_USER
    ' The ProgId for SampleAddin is "RegTests.SampleAddin", which gives
    ' "Software\Microsoft\Office\Excel\Addins\RegTests.SampleAddin" for ExcelAddin.
    Return AddinsKey(vExtender) & "\" & _RegistrationServices.GetProgIdForType(vType)
  End Function

  ''' <summary>
  ''' The full name of the key that holds the extender's add-ins, hive included.
  ''' </summary>
  Public Function ExtenderRegPath(ByVal vExtender As Extender) As String
    Return HKEY.HKEY_CURRENT_USER.ToString & "\" & AddinsKey(vExtender)
  End Function

  Private Function AddinsKey(ByVal vExtender As Extender) As String
    ' VBA, VB6 and VS add-ins have fixed keys. Every other extender is treated as an Office
    ' application name.
    Select Case vExtender
      Case Extender.VBAAddin
        Return "Software\Microsoft\VBA\VBE\6.0\Addins"
      Case Extender.VB6Addin
        Return "Software\Microsoft\Visual Basic\6.0\Addins"
      Case Extender.VSAddin
        Return "Software\Microsoft\VisualStudio\" & VisualStudioVersion & "\AddIns"
      Case Else
        Return "Software\Microsoft\Office\" & OfficeApplication(vExtender) & "\Addins"
    End Select
  End Function

  ''' <summary>
  ''' The Office application's settings key, "" for an extender that is no Office add-in.
  ''' </summary>
  Public Function OfficeRegPath(ByVal vExtender As Extender) As String
    If Array.IndexOf(OfficeAddins, vExtender) < 0 Then Return ""
    Return "Software\Microsoft\Office\" & OfficeVersion & "\" & OfficeApplication(vExtender)
  End Function

  Private Function OfficeApplication(ByVal vExtender As Extender) As String
    Select Case vExtender
      Case Extender.MS_ProjectAddin
        Return "MS Project"
      Case Else
        ' The enum name loses "Addin": ExcelAddin gives "Excel" and OneNoteAddin gives "OneNote".
        ' MS_ProjectAddin is handled above because its key uses "MS Project" with a space.
        Return [Enum].GetName(GetType(Extender), vExtender).Replace("Addin", "")
    End Select
  End Function

  Public Function WinDir() As String
    Return Environment.GetEnvironmentVariable("windir")
  End Function

  ''' <summary>
  ''' Removes every cached copy of the named assembly from the global assembly cache folder.
  ''' </summary>
  Public Sub ClearGAC(ByVal AssemblyName As String)
    Try
      ' Deleting recursively removes every version folder under the assembly name. A missing
      ' folder is a no-op.
      Dim sPath As String = WinDir() & "\Microsoft.NET\assembly\GAC_MSIL\" & AssemblyName
      If IO.Directory.Exists(sPath) Then IO.Directory.Delete(sPath, True)
    Catch ex As Exception
      If ErrMsg(ex) Then Stop
    End Try
  End Sub

End Class

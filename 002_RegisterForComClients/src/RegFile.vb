' Builds Windows Registry Editor scripts (.reg files) to register or unregister a COM-visible
' type, rather than writing to the registry directly. Register fills resource templates with
' values taken from the type and its assembly, then appends the result to a registration script.
' UnRegister writes a separate script whose entries delete the same keys. Both scripts sit in the
' project directory and are deleted when an instance is created. The registration script grows
' with each Register call until it is cleared.
Imports System.Runtime.InteropServices
Imports System.Runtime.ConstrainedExecution
Imports Omega.Alpha.Common

<ComVisible(False)> _
Public Class RegFile
 Inherits RegHelper

 Private Const TowLine As String = vbCrLf & vbCrLf

 Public ReadOnly RegistryEditorFile As String = TypeProperties.ProjectDirectory & "RegisterIntoRegistryEditor.reg"
 ''' <summary>
 ''' The unregistration script sits beside the registration one, with "Un" prefixed to its file
 ''' name: RegisterIntoRegistryEditor.reg becomes UnRegisterIntoRegistryEditor.reg.
 ''' </summary>
 Public ReadOnly UnRegistryEditorFile As String = IO.Path.Combine(IO.Path.GetDirectoryName(RegistryEditorFile), "Un" & IO.Path.GetFileName(RegistryEditorFile))
 ''' <summary>
 ''' Every .reg script must begin with this line; AppendWindowsRegistryData checks for it before it
 ''' appends.
 ''' </summary>
 Public Const RegistryEditorFileHeader As String = "Windows Registry Editor Version 5.00" & vbCrLf

 Public Sub New()
  ' Each instance starts with no scripts, so entries appended in earlier runs are not carried
  ' over.
  ClearWindowsRegistryData()
 End Sub

 Public Sub ClearWindowsRegistryData()
  Try
   If IO.File.Exists(RegistryEditorFile) Then
    IO.File.Delete(RegistryEditorFile)
   End If
   If IO.File.Exists(UnRegistryEditorFile) Then
    IO.File.Delete(UnRegistryEditorFile)
   End If
  Catch ex As Exception
   If ErrMsg(ex) Then Stop
  End Try
 End Sub

 Public Function GetWindowsRegistryData() As String

  Try
   ' A missing file gives an empty string, which Register and AppendWindowsRegistryData treat as a
   ' script that still needs its header.
   If IO.File.Exists(RegistryEditorFile) Then
    Return IO.File.ReadAllText(RegistryEditorFile)
   Else
    Return ""
   End If
  Catch ex As Exception
   If ErrMsg(ex) Then Stop
   Return ""
  End Try

 End Function

 Public Function GetUnRegistryData(ByVal vType As Type) As String
  Try
   Dim Data As String = RegistryEditorFileHeader
   Dim Key As String
   Dim RootKey As HKEY = HKEY.HKEY_CLASSES_ROOT
   Dim ClassName As String = _RegistrationServices.GetProgIdForType(vType)
   Key = GetKey(RootKey, ClassName)
   ' In .reg syntax a key written as [-ROOT\Path] deletes that key, so inserting "-" after the
   ' opening bracket turns each GetKey result into a deletion: "[HKEY_CLASSES_ROOT\My.Prog]"
   ' becomes "[-HKEY_CLASSES_ROOT\My.Prog]".
   Data &= Key.Insert(1, "-") & TowLine

   Key = ActiveXControlKey(vType)
   Data &= Key.Insert(1, "-") & TowLine

   ' One deletion is written for every language GUID, whether or not the type was registered for
   ' that language.
   For Each LanguageGuid As String In CustomToolsGuids.Values
    Key = CustomToolKey(LanguageGuid, vType.FullName)
    Data &= Key.Insert(1, "-") & TowLine
   Next

   Dim Enums = [System].Enum.GetValues(GetType(Extender))
   For Each Extender As Extender In Enums
    ' Add-in keys are removed only for extender members whose names contain "Addin".
    If [System].Enum.GetName(GetType(Extender), Extender).Contains("Addin") Then
     Key = AddinKey(vType, Extender)
     Data &= Key.Insert(1, "-") & TowLine
    End If
   Next

   Return Data

  Catch ex As Exception
   If ErrMsg(ex) Then Stop
   Return ""
  End Try
 End Function


 Public Overrides Function Register(ByVal vType As Type, Optional ByVal Extenders() As Extender = Nothing, Optional ByVal ExtendersOnly As Boolean = False) As Cer

  Try
   ' The braces mark placeholders such as {ProgId} in the resource templates.
   Dim Replacer As New FastReplacer("{", "}")
   Dim CustomToolsData, Registry As String
   ' With ExtendersOnly, the class entries are left out and only extender entries are written.
   CustomToolsData = If(ExtendersOnly, "", My.Resources.RegType & TowLine)
   ' A null extender list counts as empty, so only the class template is written, or nothing at
   ' all when ExtendersOnly is set.
   For Each Extender As Extender In If(Extenders, New Extender() {})
    ' The CustomTools template is filled with the language GUID that CustomToolsGuids maps to this
    ' extender.
    If Array.IndexOf(Of Extender)(CustomTools, Extender) >= 0 Then
     CustomToolsData &= My.Resources.CustomTool.Replace("{LanguageGuid}", CustomToolsGuids(Extender)) & TowLine
    ElseIf Array.IndexOf(Of Extender)(OfficeAndVB6Addins, Extender) >= 0 Then
     Dim s As String = My.Resources.Addin.Replace("{ExtenderRegPath}", ExtenderRegPath(Extender))
     s = s.Replace("{OfficeRegPath}", OfficeRegPath(Extender))
     CustomToolsData &= s & TowLine
    ElseIf Extender = Extender.ActiveXControl Then
     CustomToolsData &= My.Resources.ActiveXControl & TowLine
    ElseIf DebugInVisualStudio() Then
     Stop
    End If
   Next
   ' Read before appending; AppendWindowsRegistryData puts the header into an empty script.
   Registry = GetWindowsRegistryData()

   With Replacer
    .Append(CustomToolsData)
    .Replace("{ProgId}", _RegistrationServices.GetProgIdForType(vType))
    .Replace("{FullClassName}", vType.FullName)
    .Replace("{Guid}", TypeProperties.ClassGuid(vType))
    .Replace("{AssemblyFullName}", TypeProperties.AssemblyFileName(vType))
    .Replace("{Version}", vType.Assembly.GetName.Version.ToString)
    .Replace("{RuntimeVersion}", vType.Assembly.ImageRuntimeVersion)
    .Replace("{CodeBase}", vType.Assembly.CodeBase)
    .Replace("{DisplayName}", TypeProperties.DisplayName(vType))
    .Replace("{Description}", TypeProperties.Description(vType))
    ' Both branches append the filled templates followed by a blank line.
    ' AppendWindowsRegistryData writes the header first when the file lacks it.
    If String.IsNullOrEmpty(Registry) Then
     Registry = ""
     Registry &= .ToString & vbCrLf & vbCrLf
     AppendWindowsRegistryData(Registry)
    Else
     AppendWindowsRegistryData(.ToString & vbCrLf & vbCrLf)
    End If
   End With
   ' With ExtendersOnly the method returns here, after the extender entries have been appended.
   If ExtendersOnly Then Return Cer.Success
   Registry = ""
   Replacer = New FastReplacer("{", "}")
   With Replacer
    .Append(My.Resources.RegType)
    .Replace("{ProgId}", _RegistrationServices.GetProgIdForType(vType))
    .Replace("{Guid}", TypeProperties.ClassGuid(vType))
    .Replace("{AssemblyFullName}", TypeProperties.AssemblyFileName(vType))
    .Replace("{Version}", vType.Assembly.GetName.Version.ToString)
    .Replace("{RuntimeVersion}", vType.Assembly.ImageRuntimeVersion)
    .Replace("{CodeBase}", vType.Assembly.CodeBase)
    .Replace("{DisplayName}", TypeProperties.DisplayName(vType))
    .Replace("{Description}", TypeProperties.Description(vType))
    Registry = .ToString & vbCrLf & vbCrLf
   End With
   Return Cer.Success

  Catch ex As Exception
   If ErrMsg(ex) Then Stop
   ' ErrMsg reports the failure, and the method returns Cer.MayFail instead of throwing.
   Return Cer.MayFail
  End Try

 End Function

 Public Sub AppendWindowsRegistryData(ByVal Value As String)
  Try
   Dim RegistryData As String = GetWindowsRegistryData()
   ' If the file is missing or has no header, it is overwritten with just the header, and any
   ' content it held without one is lost.
   If Not RegistryData.Contains(RegistryEditorFileHeader) Then
    IO.File.WriteAllText(RegistryEditorFile, RegistryEditorFileHeader)
   End If
   IO.File.AppendAllText(RegistryEditorFile, vbCrLf & vbCrLf & Value)
  Catch ex As Exception
   If ErrMsg(ex) Then Stop
   ' Unlike the other members, this one rethrows after reporting, so Register's catch turns the
   ' failure into Cer.MayFail.
   Throw
  End Try
 End Sub

 Public Overrides Function UnRegister(ByVal vType As Type) As Cer

  Try
   ' Any previous unregistration script is overwritten, so it holds entries for the last type
   ' passed in only.
   IO.File.WriteAllText(UnRegistryEditorFile, GetUnRegistryData(vType))
   Return Cer.Success
  Catch ex As Exception
   If ErrMsg(ex) Then Stop
   Return Cer.MayFail
  End Try
 End Function

 Public Function GetKey(ByVal eHKEY As HKEY, ByVal Path As String) As String
  Try
   If DebugInVisualStudio() Then Stop
   ' The enum member's name serves as the root key text. For example, HKEY_CLASSES_ROOT with path
   ' My.Prog gives "[HKEY_CLASSES_ROOT\My.Prog]".
   Return "[" & eHKEY.ToString & "\" & Path & "]"
  Catch ex As Exception
   If ErrMsg(ex) Then Stop
   Return ""
  End Try
 End Function

 ''' <summary>
 ''' Returns the registry key of the ActiveXControl
 ''' </summary>
 Public Function ActiveXControlKey(ByVal vType As Type) As String
  Try
   Dim HKEY As HKEY
   Dim Path As String = ActiveXControlPath(vType, HKEY)
   Return GetKey(HKEY, Path)
  Catch ex As Exception
   If ErrMsg(ex) Then Stop
   Return ""
  End Try
 End Function


 Public Function CustomToolKey(ByVal LanguageGuid As String, ByVal toolName As String) As String
  Try
   Dim HKEY As HKEY
   Dim Path As String = CustomToolPath(LanguageGuid, toolName, HKEY)
   Return GetKey(HKEY, Path)
  Catch ex As Exception
   If ErrMsg(ex) Then Stop
   Return ""
  End Try
 End Function

 Public Function AddinKey(ByVal vType As Type, ByVal vExtender As Extender) As String
  Try
   Dim HKEY As HKEY
   Dim Path As String = AddinPath(vType, vExtender, HKEY)
   Return GetKey(HKEY, Path)
  Catch ex As Exception
   If ErrMsg(ex) Then Stop
   Return ""
  End Try
 End Function

 Public Sub Shell()
  Try
   ' The .reg path is passed to url.dll's FileProtocolHandler, which opens the file with whatever
   ' program is associated with the .reg extension.
   Interaction.Shell("rundll32.exe url.dll,FileProtocolHandler " & RegistryEditorFile, AppWinStyle.NormalFocus)
  Catch ex As Exception
   If ErrMsg(ex) Then Stop
  End Try
 End Sub

End Class

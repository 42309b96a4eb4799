' Writes COM and host registration for a .NET type straight into the registry, without Regasm.
' Register first handles each requested extender: custom tool keys, Office and VB6 add-in keys,
' ActiveX control keys and a Visual Studio .Addin file. Unless ExtendersOnly is set, it then
' writes the ProgID and CLSID keys under HKEY_CLASSES_ROOT, with an InprocServer32 entry pointing
' at mscoree.dll. Keys are opened through GetMainKey and GetSubKey, which call TestAdmin for every
' hive except HKEY_CURRENT_USER; GetSubKey also retries creation with an access rule for RegUser.
' Failures are caught and reported through Cer and TestSuccess as MayFail, and UnRegister deletes
' the per-type keys located by the path helpers.
Imports System.Security.AccessControl
Imports System.Runtime.CompilerServices
Imports Welnoza.WinAPI
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Runtime.ConstrainedExecution

Public Class RegEntery
  Inherits RegHelper

    Public Enum eRegUser
        everyone
        administrator
        administrators
    End Enum
    ''' <summary>
    ''' GetSubKey's fallback access rule names the account by this enum value's name, e.g. everyone
    ''' becomes the string "everyone".
    ''' </summary>
    Public Property RegUser As eRegUser = eRegUser.everyone

    ' Schlüssel eintragen
  Public Overrides Function Register(ByVal vType As System.Type, Optional ByVal Extenders As Extender() = Nothing, _
                                     Optional ByVal ExtendersOnly As Boolean = False) As Cer

    Try
      Dim strPath As String = Nothing
      Dim regSuccess As Cer = Cer.Success

      ' Any Windows Forms control gets its ActiveX key even when ActiveXControl is not among the
      ' extenders; listing it as well just opens the same key again.
      If GetType(System.Windows.Forms.Control).IsAssignableFrom(vType) Then
        regSuccess = Me.RegisterActiveXControl(vType)
      End If

      ' If() turns a Nothing array into an empty one, so a call without extenders goes straight to
      ' the class keys. Checks run in this order and the first match wins: custom tools, Office
      ' and VB6 add-ins, ActiveXControl, VSAddin; any other value only halts under the debugger.
      For Each extText As Extender In If(Extenders, New Extender() {})
        '
        ' may be we can handle any of them
        '
        If Array.IndexOf(CustomTools, extText) >= 0 Then
          ' To handle the CustomTool function of Visual Studio
          Dim regKey As Microsoft.Win32.RegistryKey = CustomToolKey(CustomToolsGuids(extText), vType.FullName)
          If regKey IsNot Nothing Then
            regKey.SetValue("", vType.FullName)
            ' ToString("B") gives the GUID enclosed in braces, the form COM keys use.
            regKey.SetValue("CLSID", vType.GUID().ToString("B"))
            regKey.SetValue("GeneratesDesignTimeSource", 1)
            regKey.Close()
          Else
            TestSuccess(regSuccess, Cer.MayFail)
          End If
        ElseIf Array.IndexOf(RegHelper.OfficeAndVB6Addins, extText) >= 0 Then
          TestSuccess(regSuccess, RegisterAddin(vType, extText))
        ElseIf extText = Extender.ActiveXControl Then
          TestSuccess(regSuccess, RegisterActiveXControl(vType))
        ElseIf extText = Extender.VSAddin Then
          ' A VSAddin request for a type that does not implement IDTExtensibility2 is skipped and
          ' leaves the status unchanged.
          If GetType(Extensibility.IDTExtensibility2).IsAssignableFrom(vType) Then
            TestSuccess(regSuccess, RegisterVSAddin(vType))
          End If
        Else
          If DebugInVisualStudio() Then Stop
        End If
      Next
      If ExtendersOnly Then
        '
        '  No !comclass handling, because it is provided by other registrars
        '
        Return regSuccess
      End If

      '
      '  HKEY_CLASSES_ROOT
      '
      strPath = _RegistrationServices.GetProgIdForType(vType)
      ' GetSubKey returns Nothing when a key cannot be created even with an access rule. Each step
      ' below is then skipped on its own and the returned status becomes MayFail.
      Dim rKey As Microsoft.Win32.RegistryKey = GetSubKey(HKEY.HKEY_CLASSES_ROOT, strPath)
      ' For a ProgID such as Lib.Foo, the keys written in order are Lib.Foo, Lib.Foo\CLSID,
      ' CLSID\<class guid>, its InprocServer32 key, a version subkey under that, and CLSID\<class
      ' guid>\ProgId.
      If rKey IsNot Nothing Then
        rKey.SetValue("", _RegistrationServices.GetProgIdForType(vType))
        rKey.Close()
      Else
        TestSuccess(regSuccess, Cer.MayFail)
      End If
      ' strPath is built up step by step: appending here gives Lib.Foo\CLSID, while the
      ' assignments that start with "CLSID\" reset it.
      strPath &= "\CLSID"
      rKey = GetSubKey(HKEY.HKEY_CLASSES_ROOT, strPath)
      If rKey IsNot Nothing Then
        rKey.SetValue("", TypeProperties.ClassGuid(vType))
        rKey.Close()
      Else
        TestSuccess(regSuccess, Cer.MayFail)
      End If
      strPath = "CLSID\" & TypeProperties.ClassGuid(vType)
      rKey = GetSubKey(HKEY.HKEY_CLASSES_ROOT, strPath)
      If rKey IsNot Nothing Then
        rKey.SetValue("", _RegistrationServices.GetProgIdForType(vType))
        rKey.Close()
      Else
        TestSuccess(regSuccess, Cer.MayFail)
      End If
      strPath &= "\InprocServer32"
      rKey = GetSubKey(HKEY.HKEY_CLASSES_ROOT, strPath)
      If rKey IsNot Nothing Then
        ' COM loads mscoree.dll, which reads Class, Assembly, RuntimeVersion and CodeBase to find
        ' and create the managed type; ThreadingModel Both lets it be created in any apartment.
        rKey.SetValue("", "mscoree.dll")
        rKey.SetValue("ThreadingModel", "Both")
        rKey.SetValue("Class", vType.FullName)
        rKey.SetValue("Assembly", vType.Assembly.FullName)
        rKey.SetValue("RuntimeVersion", vType.Assembly.ImageRuntimeVersion)
        rKey.SetValue("CodeBase", vType.Assembly.CodeBase)
        rKey.Close()
      Else
        TestSuccess(regSuccess, Cer.MayFail)
      End If
      strPath &= "\" & vType.Assembly.GetName.Version.ToString
      rKey = GetSubKey(HKEY.HKEY_CLASSES_ROOT, strPath)
      If rKey IsNot Nothing Then
        rKey.SetValue("Class", vType.FullName)
        rKey.SetValue("Assembly", vType.Assembly.FullName)
        rKey.SetValue("RuntimeVersion", vType.Assembly.ImageRuntimeVersion)
        rKey.SetValue("CodeBase", vType.Assembly.CodeBase)
        rKey.Close()
      Else
        TestSuccess(regSuccess, Cer.MayFail)
      End If
      strPath = "CLSID\" & TypeProperties.ClassGuid(vType) & "\ProgId"
      rKey = GetSubKey(HKEY.HKEY_CLASSES_ROOT, strPath)
      If rKey IsNot Nothing Then
        rKey.SetValue("", _RegistrationServices.GetProgIdForType(vType))
        rKey.Close()
      Else
        TestSuccess(regSuccess, Cer.MayFail)
      End If
      Return regSuccess
    Catch ex As Exception
      If ErrMsg(ex) Then
        Stop
      End If
      Return Cer.MayFail
    End Try
  End Function

    ''' <summary>
    ''' Deletes the ProgID key, the ActiveX key, one custom tool key per language GUID, and the key
    ''' of every Extender whose name contains "Addin"; each path helper is handed target to choose
    ''' the hive. DeleteKey swallows its own errors, so this returns Success unless a path helper or
    ''' the enum walk throws.
    ''' </summary>
    Public Overrides Function UnRegister(ByVal vType As System.Type) As Cer
        Try
            DeleteKey(HKEY.HKEY_CLASSES_ROOT, _RegistrationServices.GetProgIdForType(vType))
            Dim KeyPath As String
            Dim target As HKEY
            KeyPath = ActiveXControlPath(vType, target)
            DeleteKey(target, KeyPath)
            For Each Guid As String In CustomToolsGuids.Values
                KeyPath = CustomToolPath(Guid, vType.FullName, target)
                DeleteKey(target, KeyPath)
            Next
            Dim ValuesAsVariant As Array = [Enum].GetValues(GetType(Extender))
            For Each value As Extender In ValuesAsVariant
                Dim strName As String = [Enum].GetName(GetType(Extender), value)
                ' String.Contains compares ordinally, so only names with exactly "Addin" in that
                ' case count.
                If strName.Contains("Addin") Then
                    KeyPath = AddinPath(vType, value, target)
                    DeleteKey(target, KeyPath)
                End If
            Next
            Return Cer.Success
        Catch ex As Exception
            If ErrMsg(ex) Then Stop
            Return Cer.MayFail
        End Try
    End Function

    Private Function GetMainKey(ByVal eHKEY As HKEY) As Microsoft.Win32.RegistryKey
        Try
            ' TestAdmin runs for every hive but HKEY_CURRENT_USER; its result is not used here and
            ' the mapping follows regardless.
            Select Case eHKEY
                Case HKEY.HKEY_CURRENT_USER
                    ' nothing todo
                Case Else
                    TestAdmin()
            End Select
            Select Case eHKEY
                Case HKEY.HKEY_CLASSES_ROOT
                    Return Microsoft.Win32.Registry.ClassesRoot
                Case HKEY.HKEY_CURRENT_USER
                    Return Microsoft.Win32.Registry.CurrentUser
                Case HKEY.HKEY_LOCAL_MACHINE
                    Return Microsoft.Win32.Registry.LocalMachine
                Case HKEY.HKEY_CURRENT_CONFIG
                    Return Microsoft.Win32.Registry.CurrentConfig
                Case HKEY.HKEY_USERS
                    Return Microsoft.Win32.Registry.Users
                ' An unknown hive gives Nothing; callers that use the key at once then fail inside
                ' their own Try and return Nothing or MayFail.
                Case Else
                    If DebugInVisualStudio() Then Stop
                    Return Nothing
            End Select
        Catch ex As Exception
            If ErrMsg(ex) Then Stop
            Return Nothing
        End Try

    End Function
    ' try to delete the specified key without throwing an exception
    Private Sub DeleteKey(ByVal eHKEY As HKEY, ByVal Path As String)
        Try
            Dim mainKey As Microsoft.Win32.RegistryKey = GetMainKey(eHKEY)
            ' Opening first lets a missing key return quietly; DeleteSubKeyTree then removes the
            ' key together with all its subkeys.
            Dim rKey As Microsoft.Win32.RegistryKey = mainKey.OpenSubKey(Path)
            If rKey Is Nothing Then Return
            rKey.Close()
            mainKey.DeleteSubKeyTree(Path)
        Catch ex As Exception
            If ErrMsg(ex) Then Stop
        End Try

    End Sub
    ' finds and creates the ActiveX control key
    Private Function ActiveXControlKey(ByVal vType As System.Type) As Microsoft.Win32.RegistryKey
        Try
            Dim target As HKEY
            Dim KeyPath As String = ActiveXControlPath(vType, target)
            ' CreateSubKey opens the key if it already exists, so repeated registration is
            ' harmless; any error, including a Nothing main key, yields Nothing.
            Return GetMainKey(target).CreateSubKey(KeyPath)
        Catch ex As Exception
            If ErrMsg(ex) Then Stop
            Return Nothing
        End Try

    End Function

    Private Function CustomToolKey(ByVal LanguageGuid As String, ByVal toolName As String) As Microsoft.Win32.RegistryKey
        Try
            Dim target As HKEY
            Dim KeyPath As String = CustomToolPath(LanguageGuid, toolName, target)
            Return GetMainKey(target).CreateSubKey(KeyPath)
        Catch ex As Exception
            If ErrMsg(ex) Then Stop
            Return Nothing
        End Try
    End Function

    ' finds and creates the Addin key
    Private Function AddinKey(ByVal vType As System.Type, ByVal vExtender As Extender) As Microsoft.Win32.RegistryKey
        Try
            Dim target As HKEY
            Dim KeyPath As String = AddinPath(vType, vExtender, target)
            Return GetMainKey(target).CreateSubKey(KeyPath)
        Catch ex As Exception
            If ErrMsg(ex) Then Stop
            Return Nothing
        End Try
    End Function


  ' return a key specified by HKEY & Path
  ' we assume that we need to be admin for HKEY_LOCAL_MACHINE
  ' for HKEY_CURRENT_USER not
  Private Function GetSubKey(ByVal eHKEY As HKEY, ByVal Path As String) As Microsoft.Win32.RegistryKey
    Try
      If eHKEY <> HKEY.HKEY_CURRENT_USER Then
        TestAdmin()
      End If
      Dim mainKey As Microsoft.Win32.RegistryKey = GetMainKey(eHKEY)

      Dim rKey As Microsoft.Win32.RegistryKey = Nothing

      Try
        ' The first attempt asks for read-write access on the whole subtree; an exception or a
        ' Nothing result falls through to the second attempt.
        rKey = mainKey.CreateSubKey(Path, Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
        If rKey IsNot Nothing Then
          Return rKey
        End If
      Catch
        ' try again with AccessControl
      End Try
      ' security stuff
      Dim securityGroup As New RegistryAccessRule(RegUser.ToString, RegistryRights.FullControl, AccessControlType.Allow)
      Dim RegSecure As New Security.AccessControl.RegistrySecurity
      RegSecure.AddAccessRule(securityGroup)
      Try
        ' The fallback creates the key with a FullControl allow rule for the RegUser account and
        ' default permission checks; if that throws too, rKey stays Nothing.
        rKey = mainKey.CreateSubKey(Path, Microsoft.Win32.RegistryKeyPermissionCheck.Default, RegSecure)
      Catch
      End Try

      ' Reached only after the first attempt failed, so this breaks into the debugger whenever
      ' plain creation did not work.
      If DebugInVisualStudio() Then Stop
      Return rKey
    Catch ex As Exception
      If ErrMsg(ex) Then Stop
      Return Nothing
    End Try
  End Function

  ' register an Office or VB6 Addin
  Private Function RegisterAddin(ByVal vType As System.Type, ByVal vExtender As Extender) As Cer
    Try
      ' Results of AddinKey, GetSubKey and OfficeRegPath are used here without a Nothing check, so
      ' a missing key raises an exception that the outer Catch turns into MayFail.
      Dim rKey As Microsoft.Win32.RegistryKey = AddinKey(vType, vExtender)
      rKey.SetValue("CommandLineSafe", 0, Microsoft.Win32.RegistryValueKind.DWord)
      rKey.SetValue("LoadBehavior", 3, Microsoft.Win32.RegistryValueKind.DWord)
      rKey.SetValue("FriendlyName", TypeProperties.DisplayName(vType))
      rKey.SetValue("Description", TypeProperties.Description(vType))
      rKey.Close()
      Dim strPath As String = ""
      ' VBAAddin only sets the editor font under HKEY_CURRENT_USER; every other add-in kind gets
      ' the Office security and resiliency steps instead.
      If vExtender = Extender.VBAAddin Then
        rKey = GetSubKey(HKEY.HKEY_CURRENT_USER, "Software\Microsoft\VBA\6.0\Common")
        rKey.SetValue("FontFace", "Courier New")
        rKey.SetValue("FontHeight", "10")
        rKey.Close()
      Else
        If True Then
          strPath = OfficeRegPath(vExtender)
          ' Without an Office path the add-in cannot be finished; the exception ends in the outer
          ' Catch as MayFail, after the add-in key itself has already been written.
          If String.IsNullOrEmpty(strPath) Then
            Throw New KeyNotFoundException("2")
          End If
          strPath &= "\Security"
          rKey = GetSubKey(HKEY.HKEY_CURRENT_USER, strPath)
          rKey.SetValue("AccessVBOM", 1, Microsoft.Win32.RegistryValueKind.DWord)
          rKey.Close()
          Try
            ' The HKEY_LOCAL_MACHINE copy is best effort: a failure is only reported through
            ' ErrMsg and does not change the result.
            rKey = GetSubKey(HKEY.HKEY_LOCAL_MACHINE, strPath)
            rKey.SetValue("AccessVBOM", 1, Microsoft.Win32.RegistryValueKind.DWord)
            rKey.Close()
          Catch ex As Exception
            ErrMsg(ex)
          End Try
        End If
        '
        '  Disable VISO crash with 
        '  HKEY_CURRENT_USER\Software\Microsoft\Office\14.0\Common\Resiliency
        '
        strPath = OfficeRegPath(vExtender)
        strPath &= "\Resiliency"
        rKey = GetSubKey(HKEY.HKEY_CURRENT_USER, strPath)
        If rKey IsNot Nothing Then
          Try
            ' Both deletions are tried and each error is ignored, so a missing DisabledItems key
            ' changes nothing.
            rKey.DeleteSubKeyTree("DisabledItems")
          Catch
          End Try
          Try
            rKey.DeleteSubKey("DisabledItems")
          Catch
          End Try
          rKey.Close()
        End If

      End If
      Return Cer.Success
    Catch ex As Exception
      If ErrMsg(ex) Then Stop
      Return Cer.MayFail
    End Try


  End Function

  Private Function RegisterVSAddin(ByVal vType As System.Type) As Cer
    Try
      If Not GetType(Extensibility.IDTExtensibility2).IsAssignableFrom(vType) Then
        Return Cer.MayFail
      End If
      ' The resource template holds {Name} placeholders, each replaced with the type's data; e.g.
      ' type Lib.Foo ends up as <VisualStudioLocation>\Addins\Lib.Foo.Addin, written in UTF-8.
      Dim replacer As New Omega.Alpha.Common.FastReplacer("{", "}", False)
      With replacer
        .Append(My.Resources.VSAddIn)
        .Replace("{VisualStudioVersion}", VisualStudioVersion)
        .Replace("{FriendlyName}", TypeProperties.DisplayName(vType))
        .Replace("{Description}", TypeProperties.Description(vType))
        .Replace("{Location}", vType.Assembly.Location)
        .Replace("{FullClassName}", vType.FullName)
        ' The install folder is read from the VisualStudioLocation value under HKEY_CURRENT_USER
        ' for the configured VisualStudioVersion.
        Dim rKey As Microsoft.Win32.RegistryKey = GetSubKey(HKEY.HKEY_CURRENT_USER, "Software\Microsoft\VisualStudio\" & VisualStudioVersion)
        Dim VSPath As String = CStr(rKey.GetValue("VisualStudioLocation"))
        rKey.Close()
        System.IO.File.WriteAllText(VSPath & "\Addins\" & vType.FullName & ".Addin", .ToString, Text.Encoding.UTF8)
      End With
      Return Cer.Success
    Catch ex As Exception

      If ErrMsg(ex) Then Stop
      Return Cer.MayFail
    End Try

  End Function
  ' install the ActiveX control
  Public Function RegisterActiveXControl(ByVal vType As System.Type) As Cer
    Try
      ' Only creates the key under the path ActiveXControlPath picks and closes it; no values are
      ' written, so Success means just that the key exists.
      Dim rKey As Microsoft.Win32.RegistryKey = ActiveXControlKey(vType)
      If rKey IsNot Nothing Then
        rKey.Close()
        Return Cer.Success
      End If
      Return Cer.MayFail
    Catch ex As Exception
      If ErrMsg(ex) Then Stop
      Return Cer.MayFail
    End Try
  End Function

End Class

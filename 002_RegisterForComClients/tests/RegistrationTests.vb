Imports System.ComponentModel
Imports System.Runtime.InteropServices

''' <summary>
''' The Guid, ProgId, DisplayName and Description attributes supply the CLSID, the ProgId key name,
''' and the FriendlyName and Description values checked below.
''' </summary>
<ComVisible(True), Guid("5A3C0A11-0000-4000-8000-0000000000A1"), ProgId("RegTests.SampleAddin"), _
 DisplayName("Sample add-in"), Description("Registered by the tests")> _
Public Class SampleAddin
  Implements Extensibility.IDTExtensibility2
  Public Sub OnConnection(Application As Object, ConnectMode As Extensibility.ext_ConnectMode, AddInInst As Object, ByRef custom As Array) Implements Extensibility.IDTExtensibility2.OnConnection
  End Sub
  Public Sub OnDisconnection(RemoveMode As Extensibility.ext_DisconnectMode, ByRef custom As Array) Implements Extensibility.IDTExtensibility2.OnDisconnection
  End Sub
  Public Sub OnAddInsUpdate(ByRef custom As Array) Implements Extensibility.IDTExtensibility2.OnAddInsUpdate
  End Sub
  Public Sub OnStartupComplete(ByRef custom As Array) Implements Extensibility.IDTExtensibility2.OnStartupComplete
  End Sub
  Public Sub OnBeginShutdown(ByRef custom As Array) Implements Extensibility.IDTExtensibility2.OnBeginShutdown
  End Sub
End Class

''' <summary>
''' HiddenClass is public and concrete but not COM-visible, so RegistrableTypes leaves it out.
''' </summary>
<ComVisible(False)> Public Class HiddenClass
End Class

<Collection("Registry")>
Public Class RegistrationTests
  Const Guid As String = "{5A3C0A11-0000-4000-8000-0000000000A1}"
  Const ExcelKey As String = "Software\Microsoft\Office\Excel\Addins\RegTests.SampleAddin"

  <Fact>
  Public Sub RegEnteryWritesComAndExtenderKeysAndUnRegisterRemovesThem()
    Dim r As New RegEntery
    ' One call covers an Office add-in, a VB custom tool and an ActiveX control, so all three key
    ' kinds are checked together.
    Assert.Equal(Cer.Success, r.Register(GetType(SampleAddin), {Extender.ExcelAddin, Extender.VisualBasicCustomTool, Extender.ActiveXControl}))

    Using k = Registry.ClassesRoot.OpenSubKey("RegTests.SampleAddin\CLSID")
      Assert.Equal(Guid, k.GetValue(""))
    End Using
    Using k = Registry.ClassesRoot.OpenSubKey("CLSID\" & Guid & "\InprocServer32")
      Assert.Equal("mscoree.dll", k.GetValue(""))
      Assert.Equal(GetType(SampleAddin).FullName, k.GetValue("Class"))
      Assert.Equal(GetType(SampleAddin).Assembly.FullName, k.GetValue("Assembly"))
    End Using
    Assert.NotNull(Registry.ClassesRoot.OpenSubKey("CLSID\" & Guid & "\InprocServer32\" & GetType(SampleAddin).Assembly.GetName.Version.ToString))
    Assert.NotNull(Registry.ClassesRoot.OpenSubKey("CLSID\" & Guid & "\Control"))
    Using k = Registry.CurrentUser.OpenSubKey(ExcelKey)
      Assert.Equal(3, k.GetValue("LoadBehavior"))
      Assert.Equal("Sample add-in", k.GetValue("FriendlyName"))
      Assert.Equal("Registered by the tests", k.GetValue("Description"))
    End Using
    ' The Excel extender also writes the versioned Office settings key from OfficeRegPath, with
    ' AccessVBOM set to 1.
    Using k = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\14.0\Excel\Security")
      Assert.Equal(1, k.GetValue("AccessVBOM"))
    End Using
    ' Custom tools go under HKLM for Visual Studio 10.0 and the VB language GUID, with the type's
    ' full name as the tool name.
    Using k = Registry.LocalMachine.OpenSubKey("Software\Microsoft\VisualStudio\10.0\Generators\{164B10B9-B200-11D0-8C61-00A0C91E29D5}\" & GetType(SampleAddin).FullName)
      Assert.Equal(Guid.ToLower, k.GetValue("CLSID"))
    End Using

    Assert.Equal(Cer.Success, r.UnRegister(GetType(SampleAddin)))
    ' UnRegister removes the whole ProgId key, not only its CLSID subkey.
    Assert.Null(Registry.ClassesRoot.OpenSubKey("RegTests.SampleAddin"))
    Assert.Null(Registry.ClassesRoot.OpenSubKey("CLSID\" & Guid & "\Control"))
    Assert.Null(Registry.CurrentUser.OpenSubKey(ExcelKey))

    ' With no extenders, only the COM keys are written. The UnRegister that follows leaves the
    ' registry clean for the other tests.
    Assert.Equal(Cer.Success, r.Register(GetType(SampleAddin)))
    Assert.NotNull(Registry.ClassesRoot.OpenSubKey("RegTests.SampleAddin\CLSID"))
    r.UnRegister(GetType(SampleAddin))
  End Sub

  <Fact>
  Public Sub ExtendersOnlyLeavesTheComKeysAlone()
    ' Passing False makes the delete a no-op when the key is absent. Clearing leftovers means the
    ' Null check at 474 really shows that ExtendersOnly wrote no COM key.
    Registry.ClassesRoot.DeleteSubKeyTree("RegTests.SampleAddin", False)
    Assert.Equal(Cer.Success, RegCommndLine._Register(GetType(SampleAddin), Extender.VBAAddin))
    Assert.NotNull(Registry.CurrentUser.OpenSubKey("Software\Microsoft\VBA\VBE\6.0\Addins\RegTests.SampleAddin"))
    Assert.Null(Registry.ClassesRoot.OpenSubKey("RegTests.SampleAddin"))
    ' Registering a VBA add-in also sets the VBA editor's font face.
    Using k = Registry.CurrentUser.OpenSubKey("Software\Microsoft\VBA\6.0\Common")
      Assert.Equal("Courier New", k.GetValue("FontFace"))
    End Using
    Dim r As New RegEntery
    ' A RegEntery instance removes the add-in key written through RegCommndLine.
    r.UnRegister(GetType(SampleAddin))
    Assert.Null(Registry.CurrentUser.OpenSubKey("Software\Microsoft\VBA\VBE\6.0\Addins\RegTests.SampleAddin"))
  End Sub

  <Fact>
  Public Sub VSAddinWritesTheAddinFileIntoVisualStudioLocation()
    Dim VSPath As String = IO.Path.Combine(IO.Path.GetTempPath, "VSLocation")
    ' The Addins subfolder is created beforehand, and VisualStudioLocation is pointed at it, so
    ' the .Addin file lands in the temp folder.
    IO.Directory.CreateDirectory(IO.Path.Combine(VSPath, "Addins"))
    Using k = Registry.CurrentUser.CreateSubKey("Software\Microsoft\VisualStudio\10.0")
      k.SetValue("VisualStudioLocation", VSPath)
    End Using
    Assert.Equal(Cer.Success, RegCommndLine._Register(GetType(SampleAddin), Extender.VSAddin))
    Dim AddinFile As String = IO.File.ReadAllText(IO.Path.Combine(VSPath, "Addins", GetType(SampleAddin).FullName & ".Addin"))
    Assert.Contains("<FullClassName>" & GetType(SampleAddin).FullName & "</FullClassName>", AddinFile)
    Assert.Contains("<Assembly>" & GetType(SampleAddin).Assembly.Location & "</Assembly>", AddinFile)
    Assert.Contains("<Version>10.0</Version>", AddinFile)
    ' Any brace fails the test, so the file may hold neither a GUID nor an unfilled brace token.
    Assert.DoesNotContain("{", AddinFile)
  End Sub

  <Fact>
  Public Sub AssemblyPathRegistersOnlyTheNamedOrComVisibleTypes()
    Dim r As New RegEntery
    Dim Location As String = GetType(SampleAddin).Assembly.Location
    ' The leading "+" is trimmed before parsing. With ExtendersOnly True, only the Word add-in
    ' keys are written, for each COM-visible type.
    Assert.Equal(Cer.Success, r.Register(Location, "", "+WordAddin", True))
    Assert.NotNull(Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\Word\Addins\RegTests.SampleAddin"))
    Assert.Null(Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\Word\Addins\" & GetType(HiddenClass).FullName))
    r.UnRegister(Location)
    Assert.Null(Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\Word\Addins\RegTests.SampleAddin"))
    ' GetType throws for the unknown name, and the string overload returns MayFail.
    Assert.Equal(Cer.MayFail, r.Register(Location, "NoSuchType", "WordAddin"))
  End Sub

  <Fact>
  Public Sub RegFileWritesBothScriptsFromTheTemplates()
    Dim r As New RegFile
    Assert.Equal(Cer.Success, r.Register(GetType(SampleAddin), {Extender.ExcelAddin, Extender.CSharpCustomTool, Extender.ActiveXControl}))
    Dim Script As String = r.GetWindowsRegistryData
    Assert.StartsWith(RegFile.RegistryEditorFileHeader, Script)
    Assert.Contains("[HKEY_CLASSES_ROOT\CLSID\" & Guid & "\InprocServer32]", Script)
    Assert.Contains("[HKEY_CURRENT_USER\" & ExcelKey & "]", Script)
    Assert.Contains("[HKEY_CURRENT_USER\Software\Microsoft\Office\14.0\Excel\Security]", Script)
    Assert.Contains("Generators\{FAE04EC1-301F-11D3-BF4B-00C04F79EFBC}\RegTests.SampleAddin]", Script)
    Assert.Contains("[HKEY_CLASSES_ROOT\CLSID\" & Guid & "\Control]", Script)
    Assert.Contains("""FriendlyName""=""Sample add-in""", Script)
    Assert.Contains("""Class""=""" & GetType(SampleAddin).FullName & """", Script)
    ' The pattern matches only letters between braces, so GUIDs such as {5A3C0A11-...} pass and
    ' only an unfilled word token like {Guid} fails.
    Assert.DoesNotMatch("\{[A-Za-z]+\}", Script)

    Assert.Equal(Cer.Success, r.UnRegister(GetType(SampleAddin)))
    Dim UnScript As String = IO.File.ReadAllText(r.UnRegistryEditorFile)
    ' A minus sign inside the brackets is the registry-file form that deletes the key when the
    ' file is imported.
    Assert.Contains("[-HKEY_CLASSES_ROOT\RegTests.SampleAddin]", UnScript)
    Assert.Contains("[-HKEY_CURRENT_USER\" & ExcelKey & "]", UnScript)
    Assert.Contains("[-HKEY_CLASSES_ROOT\CLSID\" & Guid & "\Control]", UnScript)
  End Sub
End Class

''' <summary>
''' Runs the command-line registrar and the program's Main against the test assembly, then checks
''' registry keys, the assembly-cache copy and the console output. The shared constructor points
''' windir and ProgramFiles at a folder tree above the build output before any test runs, and the
''' child processes started later inherit both. Each registry check runs in a fresh application
''' domain. The Registry collection keeps these tests from running in parallel with
''' RegistrationTests, which use the same keys.
''' </summary>
<Collection("Registry")>
Public Class CommandLineTests
  Private Shared ReadOnly Windows As String = IO.Path.GetFullPath(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "..", "stubs", "Windows", "bin"))
  Private Shared ReadOnly TestDll As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "RegisterForComClients.Tests.dll")
  Private Shared ReadOnly Cached As String = IO.Path.Combine(Windows, "windir", "Microsoft.NET", "assembly", "GAC_MSIL", "RegisterForComClients.Tests")

  Shared Sub New()
    Environment.SetEnvironmentVariable("windir", IO.Path.Combine(Windows, "windir"))
    Environment.SetEnvironmentVariable("ProgramFiles", IO.Path.Combine(Windows, "ProgramFiles"))
  End Sub

  ''' <summary>
  ''' Reads the keys in a new application domain: Mono keeps the registry keys it has read for the
  ''' domain's life, and the stand-ins write them from other processes.
  ''' </summary>
  Private Shared Sub AssertRegistered(ByVal Registered As Boolean)
    ' ApplicationBase is the current base directory, so the new domain can load this test assembly
    ' to run ReadKeys.
    Dim Fresh As AppDomain = AppDomain.CreateDomain("Registry", Nothing, New AppDomainSetup With {.ApplicationBase = AppDomain.CurrentDomain.BaseDirectory})
    Try
      ' ReadKeys cannot return values across domains, so it stores one Boolean per key in the
      ' domain data and GetData reads them back.
      Fresh.DoCallBack(AddressOf ReadKeys)
      Assert.Equal(Registered, CBool(Fresh.GetData("RegTests.SampleAddin\CLSID")))
      Assert.Equal(Registered, CBool(Fresh.GetData("CLSID\{5A3C0A11-0000-4000-8000-0000000000A1}\InprocServer32")))
    Finally
      ' Unloading in Finally discards the domain even when an assert fails.
      AppDomain.Unload(Fresh)
    End Try
  End Sub

  Private Shared Sub ReadKeys()
    For Each Key As String In {"RegTests.SampleAddin\CLSID", "CLSID\{5A3C0A11-0000-4000-8000-0000000000A1}\InprocServer32"}
      AppDomain.CurrentDomain.SetData(Key, Registry.ClassesRoot.OpenSubKey(Key) IsNot Nothing)
    Next
  End Sub

  <Fact>
  Public Sub RegisterRunsRegasmAndGacutilAndUnRegisterRunsRegasm()
    Dim r As New RegCommndLine
    ' With no type name and no extenders, every COM-visible concrete class in the test DLL is
    ' registered.
    Assert.Equal(Cer.Success, r.Register(TestDll))
    AssertRegistered(True)
    Assert.True(IO.File.Exists(IO.Path.Combine(Cached, "v4.0_1.0.0.0__", "RegisterForComClients.Tests.dll")))
    r.UnRegister(TestDll)
    AssertRegistered(False)
    ' LoadFrom fails on the missing file, and the string overload turns that into MayFail.
    Assert.Equal(Cer.MayFail, r.Register(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Missing.dll")))
  End Sub

  <Runtime.InteropServices.DllImport("user32.dll")>
  Private Shared Function FindWindow(ByVal ClassName As String, ByVal Title As IntPtr) As IntPtr
  End Function

  ''' <summary>
  ''' Main with an installer's or an uninstaller's window open, a window of that class made by xmessage.
  ''' </summary>
  Private Shared Function RunMain(ByVal WindowClass As String) As String
    Using Window As Process = Process.Start("xmessage", "-name " & WindowClass & " Setup")
      ' Polls up to 100 times, 100 ms apart (about 10 seconds). If the window never appears, Main
      ' still runs.
      For Wait As Integer = 1 To 100
        If FindWindow(WindowClass, IntPtr.Zero) <> IntPtr.Zero Then Exit For
        Threading.Thread.Sleep(100)
      Next
      Dim Start As New ProcessStartInfo("mono", """" & IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "RegisterForComClients.exe") & """") With {
        .UseShellExecute = False, .RedirectStandardOutput = True}
      ' MONO_IOMAP=all lets Mono resolve the Windows-style paths and letter case that the program
      ' uses.
      Start.EnvironmentVariables("MONO_IOMAP") = "all"
      Using Main As Process = Process.Start(Start)
        ' Were the window missed, Main would wait in its file dialog.
        If Not Main.WaitForExit(60000) Then Main.Kill()
        ' The output is read after the exit or kill, and assigning it to RunMain sets the return
        ' value.
        RunMain = Main.StandardOutput.ReadToEnd
      End Using
      ' The window is killed, so the next RunMain does not find a leftover installer or
      ' uninstaller window.
      Window.Kill()
    End Using
  End Function

  <Fact>
  Public Sub MainRegistersTheListedDllsWhileAnInstallerRunsAndUnregistersThemWhileAnUninstallerRuns()
    IO.File.WriteAllLines(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DLLs.txt"),
                          {"; comment", "# comment", "' comment", "RegisterForComClients.Tests.dll", "Interop.Missing.dll"})
    Dim Output As String = RunMain("TWizardForm")
    Assert.Contains("Registering: " & AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c) & "\RegisterForComClients.Tests.dll", Output)
    Assert.DoesNotContain("Interop", Output)
    Assert.Contains("Done", Output)
    AssertRegistered(True)
    ' The uninstaller's window class makes Main unregister the same listed DLLs.
    RunMain("TUninstallProgressForm")
    AssertRegistered(False)
  End Sub
End Class

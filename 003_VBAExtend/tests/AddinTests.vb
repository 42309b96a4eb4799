Imports System.Runtime.InteropServices
Imports Microsoft.Win32

''' <summary>
''' The Id is the only member the interface asks for; the ribbon test passes this control to the
''' add-in's ribbon handler.
''' </summary>
Public Class AddinTests
  Private Class RibbonButton
    Implements IRibbonControl
    Public ReadOnly Property Id As String = "VBAEH" Implements IRibbonControl.Id
  End Class

  ''' <summary>
  ''' Creates the add-in through its COM ProgID instead of New, then calls OnConnection in startup
  ''' mode with the host as the application object before handing back the typed object.
  ''' </summary>
  Private Shared Function Connect(ByVal Host As OfficeApplication) As Addin.OfficeSharedAddin
    Dim Addin As Object = CreateObject("VBAExtend.Addin.OfficeSharedAddin")
    CType(Addin, Extensibility.IDTExtensibility2).OnConnection(Host, Extensibility.ext_ConnectMode.ext_cm_Startup, Nothing, Nothing)
    Return CType(Addin, Addin.OfficeSharedAddin)
  End Function

  <Fact>
  Public Sub TheAddErrorHandlerButtonFormatsTheActiveModuleUntilDisconnection()
    MessageBoxes.AnswerAll()
    Dim Host As New OfficeApplication("Microsoft Excel")
    Host.VBE.ActiveVBProject = New VBProject
    Dim Code As CodeModule = Host.VBE.ActiveVBProject.VBComponents.Add("Sheet1").CodeModule
    Code.InsertLines(1, "Sub Go()" & vbCrLf & "x = 1" & vbCrLf & "End Sub")
    ' The active code pane is set before connecting, since the button formats the module behind
    ' that pane.
    Host.VBE.ActiveCodePane = Code.CodePane
    Dim Addin As Addin.OfficeSharedAddin = Connect(Host)
    ' Connecting sets the shared Instance to this same object.
    Assert.Same(Addin, VBAExtend.Addin.OfficeSharedAddin.Instance)

    Dim Bar As CommandBar = Host.VBE.CommandBars("Add-Ins")
    Dim Button As CommandBarButton = Bar.Controls.OfType(Of CommandBarButton).Single(Function(c) c.Caption = "Add error handler")
    Button.Execute()
    ' The handler is inserted as On Error GoTo EH, the body line gains the number 11 ahead of its
    ' indent, and Exit Sub then EH: close the body.
    Assert.Contains("On Error GoTo EH" & vbCrLf & "11      x = 1" & vbCrLf & "        Exit Sub" & vbCrLf & "EH:", Code.Lines(1, Code.CountOfLines))

    ' Disconnecting at host shutdown must take the button off the Add-Ins bar again, leaving it
    ' empty.
    CType(Addin, Extensibility.IDTExtensibility2).OnDisconnection(Extensibility.ext_DisconnectMode.ext_dm_HostShutdown, Nothing)
    Assert.Equal(0, Bar.Controls.Count)
  End Sub

  <Fact>
  Public Sub TheRibbonTabDependsOnTheHost()
    ' Each host gets its own ribbon tab, and an add-in that was never connected returns empty XML.
    Assert.Contains("<tab idMso=""TabHomeAccess"">", Connect(New OfficeApplication("Microsoft Access")).GetCustomUI("R"))
    Assert.Contains("<tab idMso=""TabAddIns"">", Connect(New OfficeApplication("Outlook")).GetCustomUI("R"))
    Assert.Contains("<tab idMso=""TabHome"">", Connect(New OfficeApplication("Microsoft Word")).GetCustomUI("R"))
    Assert.Equal("", New Addin.OfficeSharedAddin().GetCustomUI("R"))
  End Sub

  <Fact>
  Public Sub TheRibbonButtonOpensTheEditorInAccess()
    Dim Addin As Addin.OfficeSharedAddin = Connect(New OfficeApplication("Microsoft Access"))
    Dim Output As New IO.StringWriter
    Dim Before As IO.TextWriter = Console.Out
    ' Console.Out is swapped for a StringWriter and restored in Finally, so a throwing call can't
    ' leave later tests writing into this buffer.
    Console.SetOut(Output)
    Try
      Addin.InitializeVBAErrorHandler(New RibbonButton)
    Finally
      Console.SetOut(Before)
    End Try
    ' In Access, the ribbon button's action shows up as this console line.
    Assert.Contains("Microsoft Access: RunCommand 525", Output.ToString)
  End Sub

  <Fact>
  Public Sub TheHostProgramFormatsTheModuleAndImportsTheHelperModulesOnce()
    IO.Directory.CreateDirectory("C:/Temp")
    Dim ModuleFile As String = IO.Path.GetTempFileName
    IO.File.WriteAllText(ModuleFile, "Sub Go()" & vbCrLf & "x = 1" & vbCrLf & "End Sub" & vbCrLf)
    ' The host program runs under mono with the host name and module file as arguments; stdout is
    ' read to the end before WaitForExit, so a full pipe can't stall the child.
    Dim Start As New ProcessStartInfo("mono", """" & IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "OfficeHost.exe") & """ ""Microsoft Excel"" " & ModuleFile) With {
      .UseShellExecute = False, .RedirectStandardOutput = True}
    Dim Output As String
    Using p As Process = Process.Start(Start)
      Output = p.StandardOutput.ReadToEnd
      p.WaitForExit()
    End Using
    Assert.Contains("Click: Add error handler", Output)
    Assert.Contains("Message box: Done", Output)
    ' The components line must end right after NPModule, so each helper module appears once,
    ' following the module named after the temp file.
    Assert.Contains("Components: " & IO.Path.GetFileNameWithoutExtension(ModuleFile) & ", MMW, NPModule" & vbLf, Output)
    Assert.Contains("Add-Ins bar after disconnecting: 0 controls", Output)
    ' The module file on disk is rewritten with the numbered line.
    Assert.Contains("11      x = 1", IO.File.ReadAllText(ModuleFile))
  End Sub

  <Fact>
  Public Sub RegistrationFunctionsWriteAndRemoveTheAddinKeys()
    Dim OfficeType As Type = GetType(Addin.OfficeSharedAddin)
    Dim VBEType As Type = GetType(Addin.VBAAddin)
    Addin.OfficeSharedAddin.Register(OfficeType)
    ' VBAAddinBase.Register is not public, so it is reached by reflection as a static non-public
    ' method.
    GetType(VBAAddinBase).GetMethod("Register", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).Invoke(Nothing, {VBEType})
    Dim ExcelKey As String = "Software\Microsoft\Office\Excel\Addins\" & OfficeType.FullName
    Dim VBEKey As String = "Software\Microsoft\VBA\VBE\6.0\Addins\" & VBEType.FullName
    Using k = Registry.CurrentUser.OpenSubKey(ExcelKey)
      Assert.Equal("VBA Extend..", k.GetValue("FriendlyName"))
    End Using
    ' One Register call writes keys for Access as well as Excel.
    Assert.NotNull(Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\Access\Addins\" & OfficeType.FullName))
    Assert.NotNull(Registry.CurrentUser.OpenSubKey(VBEKey))

    ' The one UnRegister on CommonAddin serves both add-in types; removal is checked for the Excel
    ' and VBE keys.
    Dim UnRegister As Reflection.MethodInfo = GetType(CommonAddin).GetMethod("UnRegister", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)
    UnRegister.Invoke(Nothing, {OfficeType})
    UnRegister.Invoke(Nothing, {VBEType})
    Assert.Null(Registry.CurrentUser.OpenSubKey(ExcelKey))
    Assert.Null(Registry.CurrentUser.OpenSubKey(VBEKey))
  End Sub
End Class

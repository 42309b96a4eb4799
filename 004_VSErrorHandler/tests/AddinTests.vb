Imports Microsoft.Win32

Public Class AddinTests
  ''' <summary>
  ''' The full name is namespace, class and method; Exec also accepts the short name AddTryCatch.
  ''' </summary>
  Private Const CommandName As String = "VSErrorHandler.VSAddin.AddTryCatch"
  ''' <summary>
  ''' Each test instance works in its own temp folder.
  ''' </summary>
  Private ReadOnly Folder As String = IO.Path.Combine(IO.Path.GetTempPath, "VSProject" & Guid.NewGuid.ToString("N"))

  ''' <summary>
  ''' The Ide is kept so tests can reach the active document after connecting.
  ''' </summary>
  Private Ide As VisualStudio.Ide

  ''' <summary>
  ''' Writes the file, opens an Ide on the folder with that file as its document, and connects a new
  ''' VSAddin in startup mode with the Ide wrapped as a DTE2.
  ''' </summary>
  Private Function Connect(ByVal File As String, ByVal Text As String) As VSAddin
    IO.Directory.CreateDirectory(Folder)
    IO.File.WriteAllText(IO.Path.Combine(Folder, File), Text)
    Ide = New VisualStudio.Ide(Folder, File)
    Dim Addin As New VSAddin
    CType(Addin, Extensibility.IDTExtensibility2).OnConnection(VisualStudio.StandIn.Wrap(Of EnvDTE80.DTE2)(Ide), Extensibility.ext_ConnectMode.ext_cm_Startup, Nothing, Nothing)
    Return Addin
  End Function

  Private Function Exec(ByVal Addin As VSAddin, ByVal Name As String, Optional ByVal ExecOption As vsCommandExecOption = vsCommandExecOption.vsCommandExecOptionDoDefault) As Boolean
    ' Handled starts True, so a False result shows that Exec itself cleared it.
    Dim Handled As Boolean = True
    CType(Addin, IDTCommandTarget).Exec(Name, ExecOption, Nothing, Nothing, Handled)
    Return Handled
  End Function

  Private Function Status(ByVal Addin As VSAddin, ByVal Name As String) As vsCommandStatus
    ' QueryStatus writes the status through its ByRef argument straight into the function's
    ' implicit return variable Status.
    CType(Addin, IDTCommandTarget).QueryStatus(Name, vsCommandStatusTextWanted.vsCommandStatusTextWantedNone, Status, Nothing)
  End Function

  <Fact>
  Public Sub TheHostProgramWrapsTheProceduresAndAddsErrMsgOnce()
    IO.Directory.CreateDirectory(Folder)
    IO.File.WriteAllText(IO.Path.Combine(Folder, "Sample.vb"), String.Join(vbLf, {"Module Sample", "    Sub Go()", "        Run()", "    End Sub", "End Module"}))
    Dim Output As String = ""
    ' The host program runs twice on the same file and only the second run's output is kept, so
    ' the checks below show a repeated run adds no second wrap or _ErrMsg.vb.
    For Each Run As Integer In {1, 2}
      Dim Start As New ProcessStartInfo("mono", """" & IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "VSHost.exe") & """ " & Folder & " Sample.vb") With {
        .UseShellExecute = False, .RedirectStandardOutput = True}
      Using p As Diagnostics.Process = Diagnostics.Process.Start(Start)
        Output = p.StandardOutput.ReadToEnd
        ' Stdout is read to the end before waiting, so the child can't block on a full pipe.
        p.WaitForExit()
      End Using
    Next
    Assert.Contains("Tools menu: Add Try Catch" & vbLf, Output)
    Assert.Contains("QueryStatus " & CommandName & ": 3", Output)
    Assert.Contains("Exec handled: True", Output)
    Assert.Contains("Tools menu after disconnecting: 0 controls", Output)
    ' Try goes in at eight spaces with the body untouched, the Catch breaks into the debugger when
    ' ErrMsg returns True, and the file keeps its LF endings.
    Assert.Equal(String.Join(vbLf, {"Module Sample", "    Sub Go()", "        Try", "        Run()", "        Catch ex As Exception",
      "            If ErrMsg(ex) Then Diagnostics.Debugger.Break()", "        End Try", "    End Sub", "End Module"}), IO.File.ReadAllText(IO.Path.Combine(Folder, "Sample.vb")))
    ' Ordering by name length puts Sample.vb before _ErrMsg.vb, so the folder holds exactly these
    ' two files.
    Assert.Equal({"Sample.vb", "_ErrMsg.vb"}, IO.Directory.GetFiles(Folder).Select(Function(f) IO.Path.GetFileName(f)).OrderBy(Function(f) f.Length))
  End Sub

  <Fact>
  Public Sub OnlySubsAndFunctionsWithoutTryAreWrappedAndFunctionsReturnByType()
    Dim Addin As VSAddin = Connect("Code.vb", String.Join(vbCrLf, {"Namespace N", "Class C", "Sub New()", "x = 1", "End Sub",
      "Function S() As String", "Return ""s""", "End Function", "Function I() As Integer", "Return 1", "End Function",
      "ReadOnly Property P As Integer", "Get", "Return 1", "End Get", "End Property", "Sub T()", "Try", "x = 1", "Catch", "End Try", "End Sub",
      "Sub Empty()", "' nothing", "End Sub", "End Class", "End Namespace"}))
    Assert.True(Exec(Addin, CommandName))
    ' The edit lives in the open document until Save writes it to disk.
    Ide.ActiveDocument.Save()
    Dim Text As String = IO.File.ReadAllText(IO.Path.Combine(Folder, "Code.vb"))
    ' Constructors, property accessors, subs that already hold a Try and comment-only subs stay
    ' unwrapped.
    Assert.Contains("Sub New()" & vbCrLf & "x = 1", Text)
    Assert.Contains("Function S() As String" & vbCrLf & "        Try" & vbCrLf & "Return ""s""", Text)
    Assert.Contains("            Return """"" & vbCrLf & "        End Try" & vbCrLf & "End Function" & vbCrLf & "Function I()", Text)
    Assert.Contains("            Return Nothing" & vbCrLf & "        End Try", Text)
    Assert.Contains("Get" & vbCrLf & "Return 1" & vbCrLf & "End Get", Text)
    Assert.Contains("Sub T()" & vbCrLf & "Try", Text)
    Assert.Contains("Sub Empty()" & vbCrLf & "' nothing", Text)
    Assert.Equal(3, Text.Split({"End Try"}, StringSplitOptions.None).Length - 1)
  End Sub

  <Fact>
  Public Sub ExecTakesBothNameFormsAndQueryStatusNeedsAVBDocument()
    Dim Addin As VSAddin = Connect("A.vb", "Module A" & vbCrLf & "End Module")
    ' The short name is enabled in a .vb document, while other names are only supported.
    Assert.Equal(vsCommandStatus.vsCommandStatusSupported Or vsCommandStatus.vsCommandStatusEnabled, Status(Addin, "AddTryCatch"))
    Assert.Equal(vsCommandStatus.vsCommandStatusSupported, Status(Addin, "Other"))
    Assert.True(Exec(Addin, "AddTryCatch"))
    Assert.True(Exec(Addin, CommandName))
    ' A full name under another class prefix is not handled, and neither is a prompt-user
    ' execution.
    Assert.False(Exec(Addin, "VSErrorHandler.Other.AddTryCatch"))
    Assert.False(Exec(Addin, "AddTryCatch", vsCommandExecOption.vsCommandExecOptionPromptUser))
    ' With a non-VB active document the command is supported but not enabled.
    Assert.Equal(vsCommandStatus.vsCommandStatusSupported, Status(Connect("Notes.txt", "text"), "AddTryCatch"))
  End Sub

  <Fact>
  Public Sub TheWholeProjectIsWrappedOnlyAfterOk()
    MessageBoxes.AnswerAll()
    Dim Addin As VSAddin = Connect("A.vb", "Module A" & vbCrLf & "Sub Go()" & vbCrLf & "x = 1" & vbCrLf & "End Sub" & vbCrLf & "End Module")
    ' B.vb exists only on disk, not as the active document, so the project-wide run must reach it
    ' through the project.
    IO.File.WriteAllText(IO.Path.Combine(Folder, "B.vb"), "Module B" & vbCrLf & "Sub Run()" & vbCrLf & "y = 1" & vbCrLf & "End Sub" & vbCrLf & "End Module")
    ' With Cancel the project run changes nothing, not even by adding _ErrMsg.vb.
    MessageBoxes.Answer = System.Windows.Forms.DialogResult.Cancel
    Addin.AddTryCatchToActiveProject()
    MessageBoxes.Answer = System.Windows.Forms.DialogResult.OK
    Assert.False(IO.File.Exists(IO.Path.Combine(Folder, "_ErrMsg.vb")))
    Addin.AddTryCatchToActiveProject()
    ' Every project item is saved so its file can be read back.
    For Each Item As ProjectItem In VisualStudio.StandIn.Wrap(Of EnvDTE80.DTE2)(Ide).ActiveWindow.Project.ProjectItems
      Item.Save("")
    Next
    Assert.Contains("Sub Run()" & vbCrLf & "        Try", IO.File.ReadAllText(IO.Path.Combine(Folder, "B.vb")))
    Assert.Contains("Sub Go()" & vbCrLf & "        Try", IO.File.ReadAllText(IO.Path.Combine(Folder, "A.vb")))
    Assert.True(IO.File.Exists(IO.Path.Combine(Folder, "_ErrMsg.vb")))
  End Sub

  <Fact>
  Public Sub RegistrationWritesTheAddinFileAndUnregistrationRuns()
    Dim VSPath As String = IO.Path.Combine(Folder, "VS")
    IO.Directory.CreateDirectory(IO.Path.Combine(VSPath, "Addins"))
    ' Register looks up the Visual Studio folder from this HKCU value; its Addins subfolder is
    ' created beforehand.
    Using k = Registry.CurrentUser.CreateSubKey("Software\Microsoft\VisualStudio\10.0")
      k.SetValue("VisualStudioLocation", VSPath)
    End Using
    GetType(VSAddinBase).GetMethod("Register", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).Invoke(Nothing, {GetType(VSAddin)})
    Assert.Contains("<FullClassName>VSErrorHandler.VSAddin</FullClassName>", IO.File.ReadAllText(IO.Path.Combine(VSPath, "Addins", "VSErrorHandler.VSAddin.Addin")))
    GetType(CommonAddin).GetMethod("UnRegister", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).Invoke(Nothing, {GetType(VSAddin)})
    ' UnRegister removes the class's ProgID key under HKCR.
    Assert.Null(Registry.ClassesRoot.OpenSubKey("VSErrorHandler.VSAddin"))
  End Sub
End Class

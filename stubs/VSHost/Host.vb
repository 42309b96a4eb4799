' Stand-in for Visual Studio loading the VSErrorHandler add-in:
'   VSHost.exe ProjectFolder File.vb
' It opens the file of the project folder as the active document, creates the add-in by its
' ProgId, connects it, asks QueryStatus for its command, Execs it, saves the document and
' disconnects.
Imports EnvDTE
Imports Microsoft.VisualStudio.CommandBars

Module Host
    Sub Main(ByVal Args As String())
        Dim Ide As New VisualStudio.Ide(Args(0), Args(1))
        Dim Addin As Object = CreateObject("VSErrorHandler.VSAddin")
        CType(Addin, Extensibility.IDTExtensibility2).OnConnection(VisualStudio.StandIn.Wrap(Of EnvDTE80.DTE2)(Ide), Extensibility.ext_ConnectMode.ext_cm_Startup, Nothing, Nothing)
        Dim Tools As CommandBar = CType(CType(Ide.CommandBars, CommandBars)("MenuBar").Controls("Tools"), CommandBarPopup).CommandBar
        Console.WriteLine("Tools menu: " & String.Join(", ", Enumerable.Range(1, Tools.Controls.Count).Select(Function(i) Tools.Controls(i).Caption)))

        Dim Target As IDTCommandTarget = CType(Addin, IDTCommandTarget)
        Dim CommandName As String = "VSErrorHandler.VSAddin.AddTryCatch"
        Dim Status As vsCommandStatus
        Target.QueryStatus(CommandName, vsCommandStatusTextWanted.vsCommandStatusTextWantedNone, Status, Nothing)
        Console.WriteLine("QueryStatus " & CommandName & ": " & Status.ToString)
        Dim Handled As Boolean
        Target.Exec(CommandName, vsCommandExecOption.vsCommandExecOptionDoDefault, Nothing, Nothing, Handled)
        Console.WriteLine("Exec handled: " & Handled)
        Ide.ActiveDocument.Save()

        CType(Addin, Extensibility.IDTExtensibility2).OnDisconnection(Extensibility.ext_DisconnectMode.ext_dm_HostShutdown, Nothing)
        Console.WriteLine("Tools menu after disconnecting: " & Tools.Controls.Count & " controls")
    End Sub
End Module

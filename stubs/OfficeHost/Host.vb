' Stand-in for an Office host (Excel, Access, Outlook…) loading the VBA Extend add-in:
'   OfficeHost.exe "Microsoft Access" Module1.bas
' It opens the module file as the VBA project's active module, creates the add-in by its ProgId,
' connects it, prints its ribbon XML, clicks "Add error handler" in the VBA editor's Add-Ins bar,
' writes the module back to its file, runs the add-in's module imports as a macro would and
' disconnects.
Imports Microsoft.Office.Core

Module Host
    Sub Main(ByVal Args As String())
        Dim Host As New OfficeApplication(Args(0))
        Dim Project As New Microsoft.Vbe.Interop.VBProject
        Host.VBE.ActiveVBProject = Project
        Dim Code As Microsoft.Vbe.Interop.CodeModule = Project.VBComponents.Add(IO.Path.GetFileNameWithoutExtension(Args(1))).CodeModule
        Code.InsertLines(1, IO.File.ReadAllText(Args(1)))
        Host.VBE.ActiveCodePane = Code.CodePane
        MessageBoxes.AnswerAll()

        Dim Addin As Object = CreateObject("VBAExtend.Addin.OfficeSharedAddin")
        CType(Addin, Extensibility.IDTExtensibility2).OnConnection(Host, Extensibility.ext_ConnectMode.ext_cm_Startup, Nothing, Nothing)
        Console.WriteLine(CType(Addin, IRibbonExtensibility).GetCustomUI("Ribbon"))

        Dim Bar As CommandBar = Host.VBE.CommandBars("Add-Ins")
        For Each Button As CommandBarButton In Bar.Controls.Where(Function(c) c.Caption = "Add error handler").ToList
            Console.WriteLine("Click: " & Button.Caption)
            Button.Execute()
        Next
        IO.File.WriteAllText(Args(1), Code.Lines(1, Code.CountOfLines))
        ' A macro asks the add-in for its helper modules twice; each is imported once.
        For Each Run As Integer In {1, 2}
            Addin.VBAAddin.InsertMWC()
            Addin.VBAAddin.InsertDBFunctions()
        Next
        Console.WriteLine("Components: " & String.Join(", ", Project.VBComponents.Select(Function(c) c.Name)))

        CType(Addin, Extensibility.IDTExtensibility2).OnDisconnection(Extensibility.ext_DisconnectMode.ext_dm_HostShutdown, Nothing)
        Console.WriteLine("Add-Ins bar after disconnecting: " & Bar.Controls.Count & " controls")
    End Sub
End Module

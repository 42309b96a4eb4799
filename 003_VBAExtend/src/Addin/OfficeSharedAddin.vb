' Hosts an Office COM add-in that adds a ribbon button and attaches a VBA add-in to the host's VBA
' editor. Registration goes through Register. On load, OnConnection stores the host and calls
' InitializeVBAErrorHandler, which creates the VBAAddin once and starts it only when the editor
' has no add-ins loaded. The ribbon XML built by GetCustomUI sends the button back to
' InitializeVBAErrorHandler, this time with a control, so the editor window is also opened.
' OnDisconnection ends the VBAAddin under the same zero-add-ins condition. Option Compare Text
' makes the host-name matches case-insensitive.
Option Compare Text
Imports Microsoft.Office.Core
Namespace Addin
    <System.Runtime.InteropServices.Guid("AAA00961-7605-8392-AAAA-000000000032"), _
    System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual), _
    System.ComponentModel.DisplayName("VBA Extend.."), _
    System.ComponentModel.Description("VBA code formater and error handler and help library")> _
    Partial Public Class OfficeSharedAddin
        Inherits CommonAddin
        Implements Microsoft.Office.Core.IRibbonExtensibility
        ''' <summary>
        ''' .NET calls this during COM registration of the assembly, and it hands the type to the
        ''' registration helper with the Office add-in setting.
        ''' </summary>
        <System.Runtime.InteropServices.ComRegisterFunction()> _
        Public Shared Sub Register(ByVal t As Type)
            RegisterForComClients.RegCommndLine._Register(t, RegisterForComClients.RegHelper.OfficeAddins)
        End Sub
        Private Sub BootAddin()
        End Sub
        ''' <summary>
        ''' Runs only if the host was stored and the VBAAddin was created. Reading VBE can throw
        ''' when the host blocks access to the editor, so that read is guarded and a failure ends
        ''' the method quietly.
        ''' </summary>
        Protected Overrides Sub OnDisconnection(ByVal RemoveMode As Extensibility.ext_DisconnectMode, ByRef custom As System.Array)
            Try
                If Application Is Nothing OrElse _VBAAddin Is Nothing Then Exit Sub
                Dim vbe As Microsoft.Vbe.Interop.VBE
                Dim temp As Object = Nothing
                Try
                    temp = Application.VBE
                Catch
                End Try
                If temp Is Nothing Then Exit Sub
                vbe = CType(temp, Microsoft.Vbe.Interop.VBE)
                ' This mirrors the start condition in InitializeVBAErrorHandler, so the VBAAddin
                ' is ended only when the editor shows no loaded add-ins.
                If Application.VBE.Addins.Count = 0 Then _VBAAddin.OnEnd()

            Catch ex As Exception
                _ErrMsg.ErrMsg(ex)
            End Try
        End Sub
        ''' <summary>
        ''' Replaces the base connection logic, so the base command loop is not run here. The
        ''' Connected flag turns any repeated call into a no-op, even one whose first attempt
        ''' failed.
        ''' </summary>
        Protected Overrides Sub OnConnection(ByVal vApplication As Object, ByVal ConnectMode As Extensibility.ext_ConnectMode, ByVal addInInst As Object, ByRef custom As System.Array)
            If Connected Then Exit Sub
            Connected = True
            Try
                Instance = Me
                Application = vApplication
                AddIn = addInInst
                If vApplication Is Nothing Then Exit Sub
                ' No ribbon control is passed here, so the editor window stays closed while the
                ' error handler is attached.
                InitializeVBAErrorHandler()
            Catch ex As Exception
                _ErrMsg.ErrMsg(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Returns an empty string instead of throwing when the host is missing or its name can't
        ''' be read, so the Select Case in GetCustomUI falls through to the default tab.
        ''' </summary>
        Public Function ApplicationName() As String
            Try
                Return Application.Name
            Catch ex As Exception
                Return ""
            End Try
        End Function
        ''' <summary>
        ''' Picks the built-in tab that gets the VBA group from the host name. For example,
        ''' "Microsoft Access" gives TabHomeAccess, "Outlook" gives TabAddIns, and any other host
        ''' keeps TabHome.
        ''' </summary>
        Public Function GetCustomUI(ByVal RibbonID As String) As String Implements Microsoft.Office.Core.IRibbonExtensibility.GetCustomUI
            If Application Is Nothing Then Return ""
            Dim Tab As String = "TabHome"
            Dim xml As String
            Select Case ApplicationName
                Case "Microsoft Access"
                    Tab = "TabHomeAccess"
                Case "Outlook"
                    Tab = "TabAddIns"
            End Select
            xml = "<customUI xmlns=""http://schemas.microsoft.com/office/2006/01/customui"">" & vbCrLf
            xml &= "<ribbon>" & vbCrLf
            xml &= "<tabs>" & vbCrLf
            xml &= "<tab idMso=""" & Tab & """>" & vbCrLf
            xml &= "<group id=""CustomGroup"" label=""VBA"">" & vbCrLf
            xml &= "<button id=""VBAEH"" label=""Open VBE Window"" size=""large"" screentip=""Initialize VBA Error Handler and Open VBE Window"" " + vbCrLf
            ' The onAction name must match the public InitializeVBAErrorHandler method, because
            ' the ribbon finds its callback by that name.
            xml &= "onAction=""InitializeVBAErrorHandler"" imageMso=""ModuleInsert""/>" & vbCrLf
            xml &= "</group>" & vbCrLf
            xml &= "</tab>" & vbCrLf
            xml &= "</tabs>" & vbCrLf
            xml &= "</ribbon>" & vbCrLf
            xml &= "</customUI>"
            Return xml
        End Function
        Public ReadOnly Property VBAAddin() As VBAAddin
            Get
                Return _VBAAddin
            End Get
        End Property
        ''' <summary>
        ''' Called both from code, with no control, and from the ribbon button, with its control.
        ''' Only a button click opens the editor window. The VBAAddin is built lazily, reused on
        ''' later calls, and started only when the editor reports zero loaded add-ins.
        ''' </summary>
        Public Sub InitializeVBAErrorHandler(Optional ByVal control As Microsoft.Office.Core.IRibbonControl = Nothing)
            Try
                If Application Is Nothing Then Exit Sub
                Dim vbe As Microsoft.Vbe.Interop.VBE = Nothing
                Try
                    vbe = CType(Application.VBE, Microsoft.Vbe.Interop.VBE)
                Catch
                End Try
                Try
                    If Not control Is Nothing Then
                        Select Case ApplicationName()
                            Case "Microsoft Access"
                                Application.RunCommand(525)
                            Case Else
                                ' In SendKeys syntax, "%{F11}" is Alt+F11.
                                My.Computer.Keyboard.SendKeys("%{F11}")
                        End Select
                    End If
                Catch ex As Exception
                    ' A failure to open the window is reported but does not stop the add-in from
                    ' being attached below.
                    _ErrMsg.ErrMsg(ex)
                End Try
                If vbe Is Nothing Then Exit Sub
                If vbe.Addins.Count = 0 Then
                    If _VBAAddin Is Nothing Then
                        _VBAAddin = New VBAAddin
                    End If
                    _VBAAddin.OnStrat(vbe)

                End If
            Catch ex As Exception
                _ErrMsg.ErrMsg(ex)
            End Try
        End Sub
        Public Function GetImage(ByVal control As Microsoft.Office.Core.IRibbonControl) As stdole.IPictureDisp
            Return Nothing
        End Function


        ''' <summary>
        ''' Routes the base class's initialization hook to the same attach routine.
        ''' </summary>
        Protected Overrides Sub InitializeAddin()
            InitializeVBAErrorHandler()
        End Sub
    End Class

End Namespace

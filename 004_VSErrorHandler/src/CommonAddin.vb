Option Compare Text
Imports EP = Extensibility.ext_ConnectMode
Imports DP = Extensibility.ext_DisconnectMode
Imports EP80 = EnvDTE80

Public MustInherit Class CommonAddin
  Implements Extensibility.IDTExtensibility2

  ''' <summary>
  ''' Set by the first OnConnection and never cleared here, so any later OnConnection on the same
  ''' instance returns at once without adding commands again.
  ''' </summary>
  Private AlreadyConnected As Boolean

  ''' <summary>
  ''' The base yields nothing; derived classes override it, and the constructor copies whatever it
  ''' yields into AddinCommands once.
  ''' </summary>
  Protected Overridable Iterator Function Commands() As IEnumerable(Of CommandInfo)
  End Function

  ''' <summary>
  ''' Does nothing in the base; OnConnection calls it once for each entry in AddinCommands.
  ''' </summary>
  Protected Overridable Sub AddCommand(ByVal AddinCommand As CommandInfo)
  End Sub

  ''' <summary>
  ''' Does nothing in the base; OnDisconnection calls it once for each entry in AddinCommands.
  ''' </summary>
  Protected Overridable Sub Delete(ByVal AddinCommand As CommandInfo)
  End Sub

  Protected Overridable Property AddinCommands() As New Generic.List(Of CommandInfo)

  ''' <summary>
  ''' Lets a caller start the add-in itself: it passes the host object to OnConnection in external
  ''' mode with no add-in instance, so AddIn stays Nothing.
  ''' </summary>
  Public Overridable Sub OnStrat(ByVal Application As Object)
    Try
      OnConnection(Application, EP.ext_cm_External, Nothing, Nothing)
    Catch ex As Exception
      If _ErrMsg.ErrMsg(ex) Then Diagnostics.Debugger.Break()
    End Try
  End Sub

  ''' <summary>
  ''' Counterpart of OnStrat, reporting the disconnection as closed by the user.
  ''' </summary>
  Public Overridable Sub OnEnd()
    Try
      OnDisconnection(DP.ext_dm_UserClosed, Nothing)
    Catch ex As Exception
      If _ErrMsg.ErrMsg(ex) Then Diagnostics.Debugger.Break()
    End Try
  End Sub

  Public Sub New()
    Try
      ' Any exception while enumerating Commands is swallowed, so construction still succeeds,
      ' with only the commands gathered before the failure.
      If AddinCommands IsNot Nothing Then
        AddinCommands.AddRange(Commands())
      End If
    Catch ex As Exception
      'DO NOTHING.
    End Try
  End Sub

  ''' <summary>
  ''' COM interop calls this with the registered type when the assembly is unregistered; the
  ''' registry cleanup is left to RegEntery.
  ''' </summary>
  <Runtime.InteropServices.ComUnregisterFunctionAttribute()> _
  Private Shared Sub UnRegister(ByVal t As Type)
    Try
      Dim r As New RegisterForComClients.RegEntery
      r.UnRegister(t)
    Catch ex As Exception
      If _ErrMsg.ErrMsg(ex) Then Diagnostics.Debugger.Break()
    End Try
  End Sub

  Protected Overridable Property AddinMenuName As String = "Tools"

  Protected Overridable Property Application As Object

  Protected Overridable Property AddIn As Object

  Protected Overridable Property CommandsContainer As Object

  ' Runs on connection before the commands are added; derived classes find the host's menu here.
  Protected Overridable Sub InitializeAddin()
  End Sub

  Protected Overridable Sub OnConnection(ByVal vApplication As Object, ByVal ConnectMode As EP, _
                                         ByVal addInInst As Object, ByRef custom As System.Array) _
                        Implements Extensibility.IDTExtensibility2.OnConnection
    If AlreadyConnected Then Exit Sub
    AlreadyConnected = True
    Try
      Application = vApplication
      AddIn = addInInst

      InitializeAddin()
      If AddinCommands Is Nothing Then Exit Sub
      For Each AddinCommand As CommandInfo In AddinCommands 'call AddCommand fro each command defined in Commands function
        Try
          ' Only an ArgumentException is handled per command, so the loop moves on to the next
          ' command; any other exception ends the loop in the outer handler.
          AddCommand(AddinCommand)
        Catch ex As ArgumentException
          ' not thread safe so when the solution is re-opened there is a scenario where the commandAdd could be executed twice
          ' This is very likely the case when a group of commands is commented out in the IDE editor.
          If _ErrMsg.ErrMsg(ex) Then Debugger.Break()
        End Try
      Next
    Catch ex As Exception
      If _ErrMsg.ErrMsg(ex) Then Diagnostics.Debugger.Break()
    End Try
  End Sub

  ''' <summary>
  ''' Each Delete failure is ignored so the remaining commands are still removed; AlreadyConnected
  ''' stays True afterwards.
  ''' </summary>
  Protected Overridable Sub OnDisconnection(ByVal disconnectMode As DP, ByRef custom As System.Array) _
                      Implements Extensibility.IDTExtensibility2.OnDisconnection
    For Each c As CommandInfo In AddinCommands
      Try
        Delete(c)
      Catch
      End Try
    Next
  End Sub

  Protected Overridable Sub OnAddInsUpdate(ByRef custom As System.Array) _
                        Implements Extensibility.IDTExtensibility2.OnAddInsUpdate
  End Sub

  Protected Overridable Sub OnStartupComplete(ByRef custom As System.Array) _
                        Implements Extensibility.IDTExtensibility2.OnStartupComplete
  End Sub

  Protected Overridable Sub OnBeginShutdown(ByRef custom As System.Array) _
                        Implements Extensibility.IDTExtensibility2.OnBeginShutdown
  End Sub

End Class

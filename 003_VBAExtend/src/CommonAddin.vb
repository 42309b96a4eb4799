' Provides the base IDTExtensibility2 add-in that subclasses extend. Subclasses supply a command
' list through Commands, and AddCommand and Delete are called for each entry on connect and
' disconnect. OnStrat and OnEnd let code drive the same connect and disconnect steps without a
' host call. The Connected flag lets the connect steps run only once.
Option Compare Text
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Core
Imports Microsoft.Vbe.Interop
Imports System.Runtime.InteropServices

Partial Public MustInherit Class CommonAddin
    Implements Extensibility.IDTExtensibility2
    Public Property UseMenuTextAsID() As Boolean = True
    ''' <summary>
    ''' Yields nothing in the base, so AddinCommands stays empty unless a subclass overrides this
    ''' iterator.
    ''' </summary>
    Protected Overridable Iterator Function Commands() As IEnumerable(Of CommandInfo)

    End Function
    Protected Overridable Sub AddCommand(ByVal AddinCommand As CommandInfo)

    End Sub
    Protected Overridable Sub Delete(ByVal AddinCommand As CommandInfo)

    End Sub
    Protected Overridable Property AddinCommands As List(Of CommandInfo) = New List(Of CommandInfo)

    ''' <summary>
    ''' Connects in external mode with no add-in instance. If ErrMsg returns True, Stop breaks into
    ''' an attached debugger.
    ''' </summary>
    Public Overridable Sub OnStrat(ByVal Application As Object)
        Try
            OnConnection(Application, Extensibility.ext_ConnectMode.ext_cm_External, Nothing, Nothing)
        Catch ex As Exception
            If ErrMsg(ex) Then Stop
        End Try
    End Sub
    Public Overridable Sub OnEnd()
        Try
            OnDisconnection(Extensibility.ext_DisconnectMode.ext_dm_UserClosed, Nothing)
        Catch ex As Exception
            If ErrMsg(ex) Then Stop
        End Try
    End Sub

    ''' <summary>
    ''' The overridable Commands runs from the base constructor, before any derived field
    ''' initializers, so overrides must not depend on derived instance fields. Any exception is
    ''' swallowed so that construction still succeeds.
    ''' </summary>
    Public Sub New()
        Try
            If AddinCommands IsNot Nothing Then _
            AddinCommands.AddRange(Commands)
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' .NET calls this during COM unregistration. It removes the type's registration entries
    ''' through the helper.
    ''' </summary>
    <ComUnregisterFunction()> Private Shared Sub UnRegister(ByVal t As System.Type)
        Try
            Dim r As New RegisterForComClients.RegEntery
            r.UnRegister(t)
        Catch ex As Exception
            If ErrMsg(ex) Then Stop
        End Try
    End Sub

    Protected Overridable Property AddinMenuName() As String = "Tools"

    Protected Overridable Property Application As Object
    Protected Overridable Property AddIn As Object
    Protected Overridable Property CommandsContainer As Object

    ''' <summary>
    ''' InitializeAddin runs before the commands are added. A Connected value that is already True
    ''' skips everything.
    ''' </summary>
    Protected Overridable Sub OnConnection(ByVal vApplication As Object, ByVal ConnectMode As Extensibility.ext_ConnectMode, ByVal addInInst As Object, ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnConnection
        If Connected Then Exit Sub
        Connected = True
        Try
            Application = vApplication
            AddIn = addInInst
            InitializeAddin()

            If AddinCommands Is Nothing Then Exit Sub
            For Each item As CommandInfo In AddinCommands
                Try
                    AddCommand(item)
                Catch ex As ArgumentException
                    If ErrMsg(ex) Then
                        Stop
                    End If
                End Try
            Next
        Catch ex As Exception
            If ErrMsg(ex) Then
                Stop
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Deletes every command in list order and ignores each failure, so one bad command does not
    ''' stop the others from being removed.
    ''' </summary>
    Protected Overridable Sub OnDisconnection(ByVal disconnectMode As Extensibility.ext_DisconnectMode, ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnDisconnection
        For Each item As CommandInfo In AddinCommands
            Try
                Delete(item)
            Catch

            End Try
        Next
    End Sub
    ''' <summary>
    ''' implement Extensibility.IDTExtensibility2.OnAddInsUpdate
    ''' </summary>
    Protected Overridable Sub OnAddInsUpdate(ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnAddInsUpdate
    End Sub
    ''' <summary>
    ''' implement Extensibility.IDTExtensibility2.OnStartupComplete
    ''' </summary>
    Protected Overridable Sub OnStartupComplete(ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnStartupComplete
    End Sub
    ''' <summary>
    ''' implement Extensibility.IDTExtensibility2.OnBeginShutdown
    ''' </summary>
    Protected Overridable Sub OnBeginShutdown(ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnBeginShutdown
    End Sub
End Class

' Forms the Visual Studio add-in layer on top of CommonAddin: it retypes the base's stored host,
' add-in and menu objects as DTE2, AddIn and CommandBarPopup, and creates and removes named
' commands. It also answers the IDE's status and execute calls for those commands. InitializeAddin
' must set CommandsContainer before AddCommand places controls. IsSuported and Exec match a
' command by its bare name or by the class's full type name plus "." plus that name. Option
' Compare Text makes those matches ignore case. Every member catches its own exceptions, hands
' them to _ErrMsg.ErrMsg, and executes Stop when that call returns True.
Option Compare Text

Imports Microsoft.VisualStudio.CommandBars
Imports EnvDTE80
Imports EnvDTE
Imports System.Runtime.InteropServices
Imports RegisterForComClients

Public MustInherit Class VSAddinBase
    Inherits CommonAddin
    Implements IDTCommandTarget


    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Runs during COM registration of a derived type, passing that type to RegCommndLine._Register
    ''' with Extender.VSAddin.
    ''' </summary>
    <ComRegisterFunction()> _
    Private Shared Sub Register(ByVal t As Type)
        Try
            RegCommndLine._Register(t, Extender.VSAddin)
        Catch ex As Exception
            If _ErrMsg.ErrMsg(ex) Then Stop
        End Try
    End Sub

#Region "Addin Properties"

    ''' <summary>
    ''' Set the Host Application Object
    ''' </summary>
    Protected Shadows Property Application() As DTE2
        Get
            Try
                ' The value lives in the base property, so this getter only casts it; a failed
                ' cast is reported and yields Nothing.
                Return CType(MyBase.Application, DTE2)
            Catch ex As Exception
                If _ErrMsg.ErrMsg(ex) Then Stop
                Return Nothing
            End Try
        End Get
        Set(ByVal Value As DTE2)
            Try
                MyBase.Application = Value
            Catch ex As Exception
                If _ErrMsg.ErrMsg(ex) Then Stop
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Set the Addin Object
    ''' </summary>
    Protected Shadows Property AddIn() As AddIn
        Get
            Try
                Return CType(MyBase.AddIn, AddIn)
            Catch ex As Exception
                If _ErrMsg.ErrMsg(ex) Then Stop
                Return Nothing
            End Try
        End Get
        Set(ByVal Value As AddIn)
            Try
                MyBase.AddIn = Value
            Catch ex As Exception
                If _ErrMsg.ErrMsg(ex) Then Stop
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Set the Addin commands container
    ''' </summary>
    Protected Shadows Property CommandsContainer() As CommandBarPopup
        Get
            Try
                ' Stays Nothing until InitializeAddin finds the add-in's pop-up, and AddCommand
                ' depends on it being set.
                Return CType(MyBase.CommandsContainer, CommandBarPopup)
            Catch ex As Exception
                If _ErrMsg.ErrMsg(ex) Then Stop
                Return Nothing
            End Try
        End Get
        Set(ByVal Value As CommandBarPopup)
            Try
                MyBase.CommandsContainer = Value
            Catch ex As Exception
                If _ErrMsg.ErrMsg(ex) Then Stop
            End Try
        End Set
    End Property

#End Region

#Region "Addin Initialization"
    ''' <summary>
    ''' Initialize the Addin. Obtain the Addin's CommandBarPopup
    ''' </summary>
    Protected Overrides Sub InitializeAddin()
        Try
            ' Looks up an existing pop-up named AddinMenuName on the "MenuBar" bar and does not
            ' create one; if the lookup fails, the error is reported and CommandsContainer stays
            ' unset.
            Dim bars As CommandBars = CType(Me.Application.CommandBars, CommandBars)
            ' Get the main Menu Bar
            Dim menuBar As CommandBar = bars("MenuBar")
            ' Find our Addin pop-up
            Me.CommandsContainer = CType(menuBar.Controls(Me.AddinMenuName), CommandBarPopup)
        Catch ex As Exception
            If _ErrMsg.ErrMsg(ex) Then Stop
        End Try
    End Sub
#End Region

#Region "Command Management"
    ''' <summary>
    ''' Adds a command to the commands container
    ''' </summary>
    Protected Overrides Sub AddCommand(ByVal AddinCommand As CommandInfo)
        Try
            ' DirectCast throws for any CommandInfo that is not a VSCommandInfo, and the Catch
            ' turns that into a reported error.
            With DirectCast(AddinCommand, VSCommandInfo)
                .Command = CType(Me.Application.Commands, Commands2).AddNamedCommand2(Me.AddIn, .Name, _
                                AddinCommand.ButtonText, AddinCommand.ToolTip, _
                                AddinCommand.MSOButton, AddinCommand.Bitmap, _
                                Nothing, .Status, .Style, .ControlType)
                ' The named command must exist before its control can be placed, so this step
                ' follows AddNamedCommand2 and uses the container's CommandBar at .Position.
                .Control = .Command.AddControl(Me.CommandsContainer.CommandBar, .Position)
            End With
        Catch ex As Exception
            If _ErrMsg.ErrMsg(ex) Then Stop
        End Try
    End Sub

    ''' <summary>
    ''' Deletes a command from the commands container
    ''' </summary>
    Protected Overrides Sub Delete(ByVal AddinCommand As CommandInfo)
        Try
            With DirectCast(AddinCommand, VSCommandInfo)
                ' Removes the named command created in AddCommand; a command whose Command was
                ' never set fails here and is reported.
                .Command.Delete()
            End With
        Catch ex As Exception
            If _ErrMsg.ErrMsg(ex) Then Stop
        End Try
    End Sub

    ''' <summary>
    ''' Returns true if the received Command Name is handled by the Addin. 
    ''' </summary>
    Public Overridable Function IsSuported(ByVal commandName As String) As Boolean
        Try
            For Each AddinCommand As VSCommandInfo In Me.AddinCommands
                ' With a full type name of "A.B" and a command "Run", both "Run" and "a.b.run"
                ' match, because comparison ignores case.
                If commandName = AddinCommand.Name OrElse commandName = Me.GetType().FullName + "." + AddinCommand.Name Then
                    Return True
                End If
            Next
            ' Also reached when AddinCommands is empty; an item that is not a VSCommandInfo makes
            ' the loop throw, and the method returns False.
            Return False
        Catch ex As Exception
            If _ErrMsg.ErrMsg(ex) Then Stop
            Return False
        End Try
    End Function
#End Region

#Region "IDTCommandTarget"
    Public Overridable Sub QueryStatus(ByVal commandName As String, ByVal neededText As vsCommandStatusTextWanted, _
                ByRef status As vsCommandStatus, ByRef commandText As Object) _
                Implements IDTCommandTarget.QueryStatus
        Try
            ' Requests for name or status text leave status unchanged.
            If neededText = vsCommandStatusTextWanted.vsCommandStatusTextWantedNone Then
                If Me.IsSuported(commandName) Then
                    ' The two flags are separate bits, so adding them combines them, just as Or
                    ' would.
                    status = CType(vsCommandStatus.vsCommandStatusEnabled + _
                                                vsCommandStatus.vsCommandStatusSupported, vsCommandStatus)
                Else
                    ' Unmatched names are still reported as supported, but not enabled.
                    status = vsCommandStatus.vsCommandStatusSupported
                End If
            End If
        Catch ex As Exception
            If _ErrMsg.ErrMsg(ex) Then Stop
        End Try
    End Sub

    Public Overridable Sub Exec(ByVal commandName As String, ByVal executeOption As vsCommandExecOption, _
            ByRef varIn As Object, ByRef varOut As Object, ByRef handled As Boolean) _
            Implements IDTCommandTarget.Exec
        Try
            ' Cleared first, so it stays False for other execute options, when no name matches, or
            ' when Action throws.
            handled = False
            If executeOption = vsCommandExecOption.vsCommandExecOptionDoDefault Then
                For Each AddinCommand As VSCommandInfo In Me.AddinCommands
                    If commandName = AddinCommand.Name OrElse commandName = Me.GetType().FullName + "." + AddinCommand.Name Then
                        If AddinCommand.Action IsNot Nothing Then
                            AddinCommand.Action.Invoke()
                        End If
                        ' A matched command counts as handled even without an Action, and Return
                        ' stops at the first match.
                        handled = True
                        Return
                    End If
                Next
            End If
        Catch ex As Exception
            If _ErrMsg.ErrMsg(ex) Then Stop
        End Try
    End Sub
#End Region

End Class

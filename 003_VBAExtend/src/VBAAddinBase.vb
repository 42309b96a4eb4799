Option Compare Text

Imports Microsoft.Vbe.Interop
Imports RegisterForComClients
Imports System.Runtime.InteropServices

''' <summary>
''' Base class for in-process Vba COM Add-ins.
''' </summary>
Public MustInherit Class VBAAddinBase
    Inherits CommonAddin

    Public Sub New()
        ' Default menu name that InitializeAddin looks up among the host's command bars.
        AddinMenuName = "Add-Ins"
    End Sub

    Protected Overridable Sub onReferenceItemRemoved(ByVal reference As Reference)

    End Sub

    Protected Overridable Sub BootAddin()

    End Sub


    ''' <summary>
    ''' COM registration method. It is called by the addin hooks system directly.
    ''' </summary>
    ''' <param name="t">Type to register, provided by the Addin Hooks</param>
    ''' <remarks>Do not remove this function or addin will not get registered</remarks>
    <System.Runtime.InteropServices.ComRegisterFunction()> _
        Private Shared Sub Register(ByVal t As Type)
        ' Registers this type for the VBA editor host rather than other Office hosts.
        Call RegCommndLine._Register(t, RegisterForComClients.Extender.VBAAddin)
    End Sub

    ''' <summary>
    ''' Returns the name of the Add-Ins menu in the InitializeAddin function
    ''' </summary>
    Protected Overrides Property AddinMenuName() As String

    Protected WithEvents AddinMenu As CommandBarEvents

    ''' <summary>
    ''' Hosting VB instance COM interface
    ''' </summary>
    Protected Shadows Property Application() As VBE
        Get
            Return MyBase.Application
        End Get
        Set(ByVal value As VBE)
            MyBase.Application = value
        End Set
    End Property

    ''' <summary>
    ''' Initializes the VBA component and the Add-Ins menu
    ''' </summary>
    Protected Overrides Sub InitializeAddin()
        ' Without a host instance there is nothing to look up, so the menu stays unset.
        If Application Is Nothing Then Exit Sub
        Try
            ' Item throws when no command bar has this name. The error is reported and
            ' CommandsContainer keeps its previous value.
            CommandsContainer = (Application.CommandBars.Item(AddinMenuName)).Controls
        Catch ex As Exception
            ErrMsg("VBInstance.CommandBars Is Not Accessed", False, "", False)
            ErrMsg(ex)
        End Try
    End Sub

    Dim WithEvents vv As CommandBarEvents
    ''' <summary>
    ''' Exposes the <em>Add-Ins</em> menu of the VBA instance
    ''' </summary>
    Protected Shadows ReadOnly Property CommandsCollection() As Microsoft.Office.Core.CommandBarControls
        Get
            Return MyBase.CommandsContainer
        End Get
    End Property

    ''' <summary>
    ''' Gives the command its button in the Add-Ins bar, or under its parent popup, wired to OnClick.
    ''' </summary>
    Protected Overrides Sub AddCommand(ByVal AddinCommand As CommandInfo)
        With DirectCast(AddinCommand, VBACommandInfo)
            If .Perrent Is Nothing Then .CommandsCollection = CommandsCollection
            .Control = .CommandsCollection.Add(.ControlType)
            .Control.Caption = .ButtonText
            If TypeOf .Control Is Microsoft.Office.Core.CommandBarButton Then
                AddHandler DirectCast(.Control, Microsoft.Office.Core.CommandBarButton).Click, AddressOf OnClick
            End If
        End With
    End Sub

    Protected Overrides Sub Delete(ByVal AddinCommand As CommandInfo)
        DirectCast(AddinCommand, VBACommandInfo).Control.Delete()
    End Sub

    ''' <summary>
    ''' Operates the click event of Vba. Do not remove this event even if it is empty
    ''' </summary>
    Protected Overloads Sub OnClick( _
                               ByVal Ctrl As Microsoft.Office.Core.CommandBarButton, _
                               ByRef CancelDefault As Boolean)

        Dim CmdInfo As VBACommandInfo

        For Each CmdInfo In AddinCommands
            ' Option Compare Text makes this caption match case-insensitive. The loop does not
            ' stop at the first hit, so every command sharing a caption runs, in list order.
            If CmdInfo.ButtonText = Ctrl.Caption Then CmdInfo.Action.Invoke()
        Next CmdInfo

    End Sub

End Class

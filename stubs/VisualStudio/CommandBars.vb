' Stand-in for Visual Studio's commands and command bars: named commands whose controls sit in
' the menu bar's popups; the menu bar starts with a Tools popup.
Imports Microsoft.VisualStudio.CommandBars

Public Class CommandList
    Public ReadOnly Items As New List(Of Command)

    Public Function AddNamedCommand2(ByVal AddInInstance As Object, ByVal Name As String, ByVal ButtonText As String, ByVal Tooltip As String,
                                     ByVal MSOButton As Boolean, ByVal Bitmap As Object, ByRef ContextUIGUIDs As Object(),
                                     ByVal vsCommandStatusValue As Integer, ByVal CommandStyleFlags As Integer, ByVal ControlType As Object) As Command
        ' Only ButtonText is kept: name, tooltip, bitmap, context, status, style and control type
        ' are ignored, and a name already used adds a second command, where Visual Studio rejects
        ' it.
        Dim Added As New Command(Me, ButtonText)
        Items.Add(Added)
        Return Added
    End Function
End Class

Public Class Command
    Private ReadOnly m_List As CommandList
    Private ReadOnly m_Controls As New List(Of Tuple(Of Bar, Control))
    Private ReadOnly m_ButtonText As String

    Friend Sub New(ByVal List As CommandList, ByVal Text As String)
        m_List = List
        m_ButtonText = Text
    End Sub

    ''' <summary>
    ''' Puts a button for the command on the bar.
    ''' </summary>
    Public Function AddControl(ByVal Owner As Object, Optional ByVal Position As Integer = 1) As Object
        Dim OwnerBar As Bar = CType(StandIn.TargetOf(Owner), Bar)
        Dim Button As New Control(m_ButtonText)
        OwnerBar.Items.Insert(Math.Min(Position - 1, OwnerBar.Items.Count), Button)
        m_Controls.Add(Tuple.Create(OwnerBar, Button))
        Return StandIn.Wrap(Of CommandBarControl)(Button)
    End Function

    Public Sub Delete()
        For Each Placed In m_Controls
            Placed.Item1.Items.Remove(Placed.Item2)
        Next
        m_List.Items.Remove(Me)
    End Sub
End Class

Public Class Bars
    Private ReadOnly m_Bars As New Dictionary(Of String, Bar)(StringComparer.OrdinalIgnoreCase)

    Default Public ReadOnly Property Item(ByVal Index As Object) As CommandBar
        Get
            If Not m_Bars.ContainsKey(CStr(Index)) Then m_Bars(CStr(Index)) = New Bar(CStr(Index))
            Return StandIn.Wrap(Of CommandBar)(m_Bars(CStr(Index)))
        End Get
    End Property
End Class

Public Class Bar
    Public ReadOnly Items As New List(Of Control)

    Public Sub New(ByVal BarName As String)
        If BarName = "MenuBar" Then Items.Add(New Control("Tools", New Bar("Tools")))
    End Sub

    Public ReadOnly Property Controls As Bar
        Get
            Return Me
        End Get
    End Property

    Public ReadOnly Property Count As Integer
        Get
            Return Items.Count
        End Get
    End Property

    ''' <summary>
    ''' A control by its caption or its place from 1; a popup is also a CommandBarPopup.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal Index As Object) As CommandBarControl
        Get
            Dim Found As Control = If(TypeOf Index Is String, Items.First(Function(c) c.Caption = CStr(Index)), Items(CInt(Index) - 1))
            If Found.CommandBar Is Nothing Then Return StandIn.Wrap(Of CommandBarControl)(Found)
            Return StandIn.Wrap(Of CommandBarControl)(Found, GetType(CommandBarPopup))
        End Get
    End Property
End Class

Public Class Control
    Public ReadOnly Property Caption As String
    Public ReadOnly Property CommandBar As Bar

    Public Sub New(ByVal Text As String, Optional ByVal PopupBar As Bar = Nothing)
        Caption = Text
        CommandBar = PopupBar
    End Sub
End Class

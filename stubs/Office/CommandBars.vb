' Stand-in for Office's command bars (Microsoft.Office.Core): bars of controls whose buttons raise
' Click when they are executed, holding only the members that the add-ins call.
Namespace Microsoft.Office.Core

    Public Enum MsoControlType
        msoControlButton = 1
        msoControlPopup = 10
    End Enum

    Public Class CommandBars
        Private ReadOnly m_Bars As New Dictionary(Of String, CommandBar)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>
        ''' The bar of that name, made on first use.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal Index As String) As CommandBar
            Get
                ' A name with no bar makes a new, empty one here, where Office raises an error for
                ' a command bar that does not exist.
                If Not m_Bars.ContainsKey(Index) Then m_Bars(Index) = New CommandBar
                Return m_Bars(Index)
            End Get
        End Property
    End Class

    Public Class CommandBar
        Public ReadOnly Property Controls As New CommandBarControls
    End Class

    Public Class CommandBarControls
        Implements IEnumerable(Of CommandBarControl)
        Private ReadOnly m_Controls As New List(Of CommandBarControl)

        Public ReadOnly Property Count As Integer
            Get
                Return m_Controls.Count
            End Get
        End Property

        ''' <summary>
        ''' Only the control type is taken and the control always goes last; Office's Add also takes
        ''' optional Id, Parameter, Before and Temporary.
        ''' </summary>
        Public Function Add(ByVal Type As MsoControlType) As CommandBarControl
            Dim Control As CommandBarControl = If(Type = MsoControlType.msoControlPopup, New CommandBarPopup, New CommandBarButton)
            Control.Parent = Me
            m_Controls.Add(Control)
            Return Control
        End Function

        Friend Sub Remove(ByVal Control As CommandBarControl)
            m_Controls.Remove(Control)
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of CommandBarControl) Implements IEnumerable(Of CommandBarControl).GetEnumerator
            Return m_Controls.ToList.GetEnumerator
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public MustInherit Class CommandBarControl
        Friend Parent As CommandBarControls
        Public Property Caption As String
        Public Property Visible As Boolean
        Public Property Enabled As Boolean
        Public MustOverride ReadOnly Property Type As MsoControlType

        Public Sub Delete()
            Parent.Remove(Me)
        End Sub
    End Class

    Public Class CommandBarButton
        Inherits CommandBarControl
        Public Event Click(ByVal Ctrl As CommandBarButton, ByRef CancelDefault As Boolean)

        Public Overrides ReadOnly Property Type As MsoControlType
            Get
                Return MsoControlType.msoControlButton
            End Get
        End Property

        ''' <summary>
        ''' What a person's click does: raises Click.
        ''' </summary>
        Public Sub Execute()
            RaiseEvent Click(Me, False)
        End Sub
    End Class

    Public Class CommandBarPopup
        Inherits CommandBarControl
        Public ReadOnly Property Controls As New CommandBarControls

        Public Overrides ReadOnly Property Type As MsoControlType
            Get
                Return MsoControlType.msoControlPopup
            End Get
        End Property
    End Class

    Public Interface IRibbonExtensibility
        Function GetCustomUI(ByVal RibbonID As String) As String
    End Interface

    Public Interface IRibbonControl
        ReadOnly Property Id As String
    End Interface

End Namespace

' Adds Office command-bar typing to CommandInfo. ControlType and Control shadow the base members
' but still store through them, so the typed and untyped views stay in step. An entry can point to
' a parent entry, and CommandsCollection uses that link to decide where the entry's control
' belongs.
Imports Office = Microsoft.Office.Core

Public Class VBACommandInfo
    Inherits CommandInfo

    Public Property ID As Integer
    Public Property CommandsCollection As Office.CommandBarControls
        Get
            Try
                ' A popup parent wins over any container set directly. With a popup Perrent whose
                ' Control is set, that popup's Controls is returned and _Container is ignored;
                ' with a button parent or no parent, _Container is returned.
                If Perrent Is Nothing Then Return _Container
                If Perrent.ControlType = Office.MsoControlType.msoControlPopup Then Return CType(Perrent.Control, Office.CommandBarPopup).Controls
                Return _Container
            Catch ex As Exception
                If ErrMsg(ex) Then
                    Stop
                End If
                Return Nothing
            End Try
        End Get
        Set(value As Office.CommandBarControls)
            _Container = value
        End Set
    End Property
    Public Property Perrent As VBACommandInfo
    ''' <summary>
    ''' A caller holding the object as CommandInfo sees the raw integer stored here; a failed
    ''' conversion is logged and reads as 0.
    ''' </summary>
    Public Shadows Property ControlType As Office.MsoControlType
        Get
            Try
                Return CType(MyBase.ControlType, Office.MsoControlType)
            Catch ex As Exception
                If ErrMsg(ex) Then
                    Stop
                End If
                Return 0
            End Try
        End Get
        Set(value As Office.MsoControlType)
            Try
                MyBase.ControlType = value
            Catch ex As Exception
                If ErrMsg(ex) Then
                    Stop
                End If
            End Try
        End Set
    End Property
    Public Shadows Property Control As Office.CommandBarControl
        Get
            Try
                ' If the stored object is not a CommandBarControl, the cast fails, the error is
                ' logged and Nothing is returned.
                Return CType(MyBase.Control, Office.CommandBarControl)
            Catch ex As Exception
                If ErrMsg(ex) Then
                    Stop
                End If
                Return Nothing
            End Try
        End Get
        Set(value As Office.CommandBarControl)
            Try
                MyBase.Control = value
            Catch ex As Exception
                If ErrMsg(ex) Then
                    Stop
                End If
            End Try
        End Set
    End Property
    Private _Container As Office.CommandBarControls
    ''' <summary>
    ''' Every entry starts as a plain button, and the caption and tooltip default to empty strings.
    ''' </summary>
    Sub New(ByVal vAction As CommandAction, Optional ByVal sButtonText As String = "", Optional ByVal sToolTip As String = "")
        ControlType = Office.MsoControlType.msoControlButton
        Action = vAction
        ButtonText = sButtonText
        ToolTip = sToolTip
    End Sub
End Class

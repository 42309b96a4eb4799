''' <summary>
''' Holds everything needed to build and run one command-bar entry, including the delegate to call
''' and, once built, the control itself. The image comes from Bitmap, which falls back to
''' BitmapResourceId when no picture is set, and MSOButton tells the two kinds apart.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CommandInfo
    Public Delegate Sub CommandAction()
    Public Property BitmapResourceId As Integer = &H3B
    Public Property Position As Integer = 1
    Public Overridable Property ButtonText As String
    Public Overridable Property ToolTip As String
    Public Property HaveSeparator As Boolean
    Public Overridable Property Action As CommandAction
    Public Overridable Property ControlType As Integer
    Public Overridable Property Control As Object

    Public ReadOnly Property MSOButton As Boolean
        Get
            Try
                ' Bitmap is Nothing only if its getter fails, so this is True with no custom
                ' picture, or with a number such as 59 or the string "12", and False for an image
                ' object.
                Return (Bitmap Is Nothing OrElse IsNumeric(Bitmap))

            Catch ex As Exception
                If ErrMsg(ex) Then
                    Stop
                End If
                Return False
            End Try
        End Get
    End Property

    Public Property Bitmap As Object
        Get
            Try
                If _Bitmap Is Nothing Then Return BitmapResourceId
                Return _Bitmap
            Catch ex As Exception
                If ErrMsg(ex) Then
                    Stop
                End If
                Return Nothing
            End Try
        End Get
        Set(value As Object)
            Try
                _Bitmap = value
            Catch ex As Exception
                If ErrMsg(ex) Then
                    Stop
                End If
            End Try
        End Set
    End Property

    Private _Bitmap As Object

End Class

Option Compare Text
Option Explicit On
Option Infer On
Option Strict On
Imports System.Runtime.InteropServices

''' <summary>
''' Describes one add-in command. Not exposed to COM.
''' </summary>
<ComVisibleAttribute(False)> _
Public Class CommandInfo

    ''' <summary>
    ''' Used as the icon whenever Bitmap has not been set.
    ''' </summary>
    Public Property BitmapResourceId As Integer = 59 '保存于桌促ResourceInfo.res

    '------Position---
    '//  0x0001     1      置底 //Button
    '//  0x0001     1      Bottom  //Button
    '// 0x0002     2      //DropDownCombo Menu(MSO->VS)  //SubMenu
    '//0x0004     3       中置  //Button
    '//0x0004     3       Middle //Button
    '0x0005, 5,6,9带分隔符 
    '0x0081,129,137,病毒定义  //Button
    '0x0084,131, Menu(MSO->VS)
    '0x0090,145,Tool,Button + 菜单(MSO->VS)
    '0x0091,146;0x0992,2450 小分隔符 
    '0x0093,2452 F.
    '0x0100,256  Button
    '0x0101,257  Copywrite
    '0x0103,259  Button
    '0x0190,400  Button
    '0x0191,401  小分隔符 Button->(VS)Seprator
    '0x0193,403 Button
    '0x0194,404 Button
    '0x0E9A,3738 分隔符 
    '0x0E9C,3740 分隔符 
    Public Property Position As Integer = 1

    Public Overridable Property ButtonText As String

    Public Overridable Property ToolTip As String

    Public Property HaveSeparator As Boolean '加分割线 Start GroupING or Finish GroupING

    Public Overridable Property Action As CommandAction
    Public Delegate Sub CommandAction()

    ''' <summary>
    ''' Stored as Integer so that derived classes can expose it as their own enum type.
    ''' </summary>
    Public Overridable Property ControlType As Integer

    Public Overridable Property Control As Object


    ''' <summary>
    ''' True unless Bitmap holds a non-numeric object. Because Bitmap falls back to
    ''' BitmapResourceId, an unset bitmap counts as numeric, and so does a numeric string.
    ''' </summary>
    Public ReadOnly Property MSOButton As Boolean
        Get
            Try
                If Me.Bitmap IsNot Nothing AndAlso IsNumeric(Me.Bitmap) = False Then
                    Return False
                Else
                    Return True
                End If
            Catch ex As Exception
                If ErrMsg(ex) Then System.Diagnostics.Debugger.Break() '由于此语句必须执行，所以要判断对于当前对话框而不是Continue on err才执行。
                Return False
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Setting Nothing restores the BitmapResourceId fallback.
    ''' </summary>
    Public Property Bitmap() As Object
        Get
            Try
                If _Bitmap Is Nothing Then
                    Return BitmapResourceId
                Else
                    Return _Bitmap
                End If
            Catch ex As Exception

                If ErrMsg(ex) Then System.Diagnostics.Debugger.Break() '由于此语句必须执行，所以要判断对于当前对话框而不是Continue on err才执行。
                Return Nothing

            End Try
        End Get
        Set(ByVal value As Object)
            Try
                _Bitmap = value
            Catch ex As Exception

                If ErrMsg(ex) Then System.Diagnostics.Debugger.Break() '由于此语句必须执行，所以要判断对于当前对话框而不是Continue on err才执行。

            End Try
        End Set
    End Property
    Private _Bitmap As Object

   End Class

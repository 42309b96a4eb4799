' Gives COM callers fixed twip conversion factors and the size of the primary screen's working
' area. The factors are constants rather than measured values, and each method returns 0 if
' something fails.
Imports System
Imports System.Windows.Forms
Imports System.Runtime.InteropServices

<ClassInterface(ClassInterfaceType.AutoDual), ComVisible(True), Guid("AAA00961-7605-8392-AAAA-000000000027")> _
Public Class VBAScreen

    ''' <summary>
    ''' Twips per centimetre: 1440 twips per inch divided by 2.54, rounded.
    ''' </summary>
    Public Function CM() As Integer
        Try
            Return 567
        Catch ex As Exception
            If ErrMsg(ex) Then Stop
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' 1440 twips per inch divided by 96 dots per inch gives 15. The value stays 15 whatever the
    ''' real display scaling is.
    ''' </summary>
    Public Function TwipsPerPixelX() As Single
        Try
            Return 15
        Catch ex As Exception
            If ErrMsg(ex) Then Stop
            Return 0
        End Try
    End Function

    Public Function TwipsPerPixelY() As Single
        Try
            Return 15
        Catch ex As Exception
            If ErrMsg(ex) Then Stop
            Return 0
        End Try
    End Function

    Public Function Width() As Integer
        Try
            ' Pixels of the primary screen, excluding the taskbar and docked bars.
            Return My.Computer.Screen.WorkingArea.Width
        Catch ex As Exception
            If ErrMsg(ex) Then Stop
            Return 0
        End Try
    End Function

    Public Function Height() As Integer
        Try
            Return My.Computer.Screen.WorkingArea.Height
        Catch ex As Exception
            If ErrMsg(ex) Then Stop
            Return 0
        End Try
    End Function

End Class

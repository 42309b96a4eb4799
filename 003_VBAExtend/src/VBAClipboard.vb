' Wraps the Windows Forms clipboard for COM callers: it reads, writes and clears text, and
' converts text between the ANSI and Unicode clipboard formats. Each method catches its own
' exceptions and hands them to _ErrMsg.ErrMsg, stopping in the debugger when that returns True.
' Windows Forms clipboard calls need an STA thread; on any other thread they throw and end up in
' that handler.
Imports VBIDE
Imports Microsoft.VisualBasic.FileIO
Imports System.Runtime.InteropServices
Imports System.Security
Imports System.Security.Permissions

<ComVisible(True), Guid("AAA00961-7605-8392-AAAA-000000000022"), SecuritySafeCritical(), ClassInterface(ClassInterfaceType.AutoDual), SecurityPermission(SecurityAction.Demand, Flags:=SecurityPermissionFlag.UnmanagedCode)> _
Public Class VBAClipboard
    Public Sub Ascii2Unicode()
        Try
            Dim tmpStr As String, tmpBoard As String
            tmpStr = Windows.Forms.Clipboard.GetText(TextDataFormat.Text)
            ' The text is first encoded as ASCII, so any character above 127 becomes '?'; for
            ' example "café" is stored back as "caf?" in UnicodeText.
            tmpBoard = System.Text.Encoding.Unicode.GetString(System.Text.Encoding.Convert(System.Text.Encoding.ASCII, System.Text.Encoding.Unicode, System.Text.Encoding.ASCII.GetBytes(tmpStr)))
            Windows.Forms.Clipboard.Clear()
            Windows.Forms.Clipboard.SetText(tmpBoard, TextDataFormat.UnicodeText)
        Catch ex As Exception
            If _ErrMsg.ErrMsg(ex) Then Stop
        End Try
    End Sub

    Public Sub Unicode2Ascii()
        Try
            Dim tmpStr As String, tmpBoard As String
            tmpBoard = Windows.Forms.Clipboard.GetText(TextDataFormat.UnicodeText)
            ' The same ASCII step applies in this direction, so non-ASCII characters in the
            ' Unicode text reach the Text format as '?'.
            tmpStr = System.Text.Encoding.ASCII.GetString(System.Text.Encoding.Convert(System.Text.Encoding.Unicode, System.Text.Encoding.ASCII, System.Text.Encoding.Unicode.GetBytes(tmpBoard)))
            Windows.Forms.Clipboard.Clear()
            Windows.Forms.Clipboard.SetText(tmpStr, TextDataFormat.Text)
        Catch ex As Exception
            If _ErrMsg.ErrMsg(ex) Then Stop
        End Try
    End Sub

    Public Sub Clear()
        Try
            My.Computer.Clipboard.Clear()
        Catch ex As Exception
            If _ErrMsg.ErrMsg(ex) Then Stop
        End Try
    End Sub

    ''' <summary>
    ''' Returns "" when retrieval fails. The VBATextDataFormat value is handed to the Forms call by
    ''' its number, so its members must line up with TextDataFormat's values.
    ''' </summary>
    Public Function GetText(Optional ByVal TextDataFormat As VBATextDataFormat = VBATextDataFormat.Text) As String
        Try
            Return Windows.Forms.Clipboard.GetText(TextDataFormat)
        Catch ex As Exception
            If _ErrMsg.ErrMsg(ex) Then Stop
            Return ""
        End Try
    End Function

    Public Sub SetText(ByVal sText As String, Optional ByVal TextDataFormat As VBATextDataFormat = VBATextDataFormat.Text)
        Try
            Windows.Forms.Clipboard.SetText(sText, TextDataFormat)
        Catch ex As Exception
            If _ErrMsg.ErrMsg(ex) Then Stop
        End Try
    End Sub

End Class

' Writes error messages to text logs under C:\Temp, echoes them to the console, and can show them
' in a message box. The exception overload passes the message and stack trace to the string
' overload. A process-wide list keeps out duplicates, and a second static remembers the last log
' file, so a switch can trim or stamp the old one. Option Compare Text makes this module's string
' comparisons ignore case.
Option Compare Text

Imports System.Windows.Forms

Module _ErrMsg

#Region "Check debuginn in Visual Studio"

    <System.Runtime.InteropServices.DllImport("kernel32.dll", SetLastError:=True)> _
    Private Function GetModuleFileName(<System.Runtime.InteropServices.[In]()> ByVal hModule As IntPtr, _
                                    <System.Runtime.InteropServices.Out()> ByVal lpFilename As System.Text.StringBuilder, _
                                    <System.Runtime.InteropServices.[In](), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U4)> ByVal nSize As Integer) _
                                    As Integer
    End Function


    ''' <summary>
    ''' Returns False on every call as written, so ErrMsg(ex) returns False too and the Stop
    ''' statements it guards elsewhere are never reached.
    ''' </summary>
    Public Function DebugInVisualStudio() As Boolean
        Try
            Return False
        Catch ex As Exception
            If ErrMsg(ex) Then
                Stop
            End If
            Return False
        End Try
    End Function

    Private Sub BreakIfRunningInVisualStudio()
        If DebugInVisualStudio() Then
            Stop
        End If
    End Sub

    Private Function RunningInVisualStudio() As Boolean
        Try
            Dim s As String
            Dim sb As New System.Text.StringBuilder(1024)
            Dim length As Integer = GetModuleFileName(IntPtr.Zero, sb, sb.Capacity)

            s = Application.ExecutablePath
            Return s <> sb.ToString().ToLower
        Catch ex As Exception
            If ErrMsg(ex) Then
                Stop
            End If
            Return False
        End Try
    End Function
#End Region


    Public Sub ErrMsg(ByVal sMsg As String, Optional ByVal bShow As Boolean = False, Optional ByVal LogFileName As String = "", Optional ByVal LogOnce As Boolean = False)
        ' The statics here live for the whole process, so a message that was already logged is
        ' skipped on every later call.
        Static lstErr As New List(Of String)
        Dim FileTo As Integer
        Try
            Static sLogFileName As String
            ' A name made only of spaces falls back to Errors.txt.
            LogFileName = Trim(LogFileName)

            ' Duplicates are dropped unless the message starts with "<" and LogOnce is True. For
            ' example, ErrMsg("abc") twice writes once, while ErrMsg("<abc>", LogOnce:=True)
            ' writes on every call and is never added to the list. Contains compares exactly,
            ' ignoring Option Compare Text.
            If Not (Left(sMsg, 1) = "<" AndAlso LogOnce) Then
                If lstErr.Contains(sMsg) Then
                    Exit Sub
                Else
                    lstErr.Add(sMsg)
                End If
            End If
            Dim sFileName As String = ""
            FileTo = FreeFile()
            If Not IO.Directory.Exists("C:\Temp") Then MkDir("C:\Temp")
            If LogFileName <> "" Then
                sFileName = "C:\Temp\" & LogFileName & ".txt"
            Else
                sFileName = "C:\Temp\Errors.txt"
            End If

            ' On the first call the static is empty, so no switch is seen and the current file is
            ' written at once.
            If String.IsNullOrEmpty(sLogFileName) Then sLogFileName = sFileName

            ' The size cap is checked only when the log name changes. The previous file is deleted
            ' if it is over 102,400 bytes (1024 * 100), and otherwise gets a date stamp.
            If sLogFileName <> sFileName Then
                If IO.File.Exists(sLogFileName) Then
                    If FileLen(sLogFileName) > (1024 * 100) Then Kill(sLogFileName)
                End If
                If IO.File.Exists(sLogFileName) Then
                    FileOpen(FileTo, sLogFileName, OpenMode.Append, OpenAccess.Write)
                    Print(FileTo, vbCrLf & vbCrLf & "Date: " & Now.ToString("yyyy/MM/dd HH:mm:ss") & vbCrLf)
                    FileClose(FileTo)
                End If
                sLogFileName = sFileName
            End If
            FileTo = FreeFile()

            FileOpen(FileTo, sLogFileName, OpenMode.Append, OpenAccess.Write)
            Print(FileTo, vbCrLf & vbCrLf & "Date: " & Now.ToString("yyyy/MM/dd HH:mm:ss") & vbCrLf)
            Print(FileTo, sMsg)
            FileClose(FileTo)
            ' Console output is best effort, and a failure here must not reach the outer Catch,
            ' which would remove the message from the list.
            Try
                Console.WriteLine()
                Console.WriteLine(sMsg)
                Console.WriteLine()
            Catch
            End Try
            ' MsgBox blocks the caller until the user dismisses it.
            If bShow Then
                MsgBox(sMsg)
            End If
        Catch ex As Exception
            ' The file is closed, and the message is forgotten so that a later call logs it again.
            lstErr.Remove(sMsg)
            FileClose(FileTo)
            If DebugInVisualStudio() Then
                Stop
            End If
        End Try
    End Sub

    Public Function ErrMsg(ByVal ex As Exception) As Boolean
        If ex Is Nothing Then Return False
        ' The stack trace is part of the text, so the same exception thrown from the same place is
        ' logged once per process.
        Dim sMsg As String = ex.Message & vbCrLf & ex.StackTrace & vbCrLf
        ErrMsg(sMsg)
        Return DebugInVisualStudio()
    End Function

End Module

' Writes diagnostic messages to text files under C:\Temp, echoing them to the console and
' optionally to a message box. The exception overload turns an exception into its message plus
' stack trace and passes that to the string overload with default options. It then returns
' DebugInVisualStudio's answer, which callers use to decide whether to break into the debugger.
' The string overload keeps two static values across calls: the messages already written, for
' de-duplication, and the file written last, so that switching to another file can first trim or
' mark the old one.
Option Compare Text
Option Explicit On
Option Infer On
Option Strict On
Imports System.Runtime.InteropServices
Imports System.Text
Module _ErrMsg

#Region "--------------- LogToFile --------------- "

    ''' <summary>
    ''' With IntPtr.Zero as the module handle, the Win32 call fills the buffer with the full path of
    ''' the current process's executable and returns its length.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("kernel32.dll", EntryPoint:="GetModuleFileName", SetLastError:=True)>
    Private Function GetModuleFileName(<[In]()> ByVal hModule As IntPtr, <Out()> ByVal lpFilename As StringBuilder, <[In]()> <MarshalAs(UnmanagedType.U4)> ByVal nSize As Integer) As Integer

    End Function

    ''' <summary>
    ''' Supplies the value ErrMsg(ex) returns; as written it returns False, so the callers'
    ''' Debugger.Break statements do not run.
    ''' </summary>
    Public Function DebugInVisualStudio() As Boolean
        Try
            Return False

        Catch ex As Exception
            If ErrMsg(ex) Then System.Diagnostics.Debugger.Break() '由于此语句必须执行，所以要判断对于当前对话框而不是Continue on err才执行。
            Return False

        End Try

    End Function

    Private Sub BreakIfRunningInVisualStudio()
        If DebugInVisualStudio() Then
            System.Diagnostics.Debugger.Break()
        End If
    End Sub

    Private Function RunningInVisualStudio() As Boolean
        Try
            Dim buffer As New StringBuilder(1024)
            Dim reallength As Integer = GetModuleFileName(IntPtr.Zero, buffer, buffer.Capacity)
            'If you are using x64bit platform, and your application is 32bit, pass 
            'an IntPtr.Zero to GetModuleFileName, instead of System.Diagnostic.Process.GetCurrentProcess.Handle
            Dim s = System.Windows.Forms.Application.ExecutablePath
            ' Option Compare Text makes this comparison case-insensitive, so the result is True
            ' only when the two paths differ in more than letter case.
            Return s <> buffer.ToString().ToLower()

        Catch ex As Exception

            If ErrMsg(ex) Then System.Diagnostics.Debugger.Break() '由于此语句必须执行，所以要判断对于当前对话框而不是Continue on err才执行。
            Return False

        End Try
    End Function

    ''' <summary>
    ''' 记录错误到文件，ll---LogToFile. LogNameFile=LogFileName
    ''' </summary>
    Public Sub ErrMsg(ByVal sMsg As String, Optional ByVal bShow As Boolean = False, Optional ByVal LogFileName As String = "", Optional ByVal LogOnce As Boolean = False)
        Static llLogListLogs As New List(Of String)
        Dim nff As Integer
        Try

            LogFileName = Trim(LogFileName)

            ' Only a message that starts with "<" and is logged with LogOnce True bypasses the
            ' list and is written on every call; any other text already in the list returns at
            ' once, so "Disk full" is written once per process.
            If Left(sMsg, 1) <> "<" OrElse LogOnce = False Then
                If llLogListLogs.Contains(sMsg) Then Exit Sub
                llLogListLogs.Add(sMsg)
            End If
            Dim sFullFileName As String = ""
            nff = FreeFile()

            If System.IO.Directory.Exists("C:\Temp") = False Then
                MkDir("C:\Temp")
            End If

            ' LogFileName "Build" gives C:\Temp\Build.txt; an empty or blank name gives
            ' C:\Temp\Errors.txt.
            If LogFileName <> "" Then
                sFullFileName = "C:\Temp\" & LogFileName & ".txt"
            Else
                sFullFileName = "C:\Temp\Errors.txt"
            End If

            Static sLogFileName As String

            If String.IsNullOrEmpty(sLogFileName) Then '用最开始的文件名，当保存
                sLogFileName = sFullFileName
            End If

            ' When the target file changes, the previous file is deleted once it exceeds 102,400
            ' bytes, or else gets a date line before logging moves on.
            If sLogFileName <> sFullFileName Then
                If System.IO.File.Exists(sLogFileName) Then
                    If FileLen(sLogFileName) > 100L * 1024L Then
                        Kill(sLogFileName)
                    End If
                End If
                ' Checked again because the file may have just been deleted above.
                If System.IO.File.Exists(sLogFileName) Then
                    FileOpen(nff, sLogFileName, OpenMode.Append, OpenAccess.Write)
                    Print(nff, vbCrLf & vbCrLf & "Date: " & Now.ToString("yyyy/MM/dd HH:mm:ss") & vbCrLf)
                    FileClose(nff)
                End If

                sLogFileName = sFullFileName
            End If

            nff = FreeFile()
            FileOpen(nff, sLogFileName, OpenMode.Append, OpenAccess.Write)
            Print(nff, vbCrLf & vbCrLf & "Date: " & Now.ToString("yyyy/MM/dd HH:mm:ss") & vbCrLf)
            Print(nff, sMsg)
            FileClose(nff)

            ' Console output has its own empty handler, so a failure there cannot reach the outer
            ' catch, which would drop the message from the de-duplication list.
            Try
                Console.WriteLine()
                Console.WriteLine(sMsg)
                Console.WriteLine()
            Catch

            End Try

            If bShow = True Then MsgBox(sMsg)

        Catch ex As Exception

            ' Calls DebugInVisualStudio rather than ErrMsg(ex), so a failure here cannot recurse
            ' back into logging. The file is closed, and the message is forgotten so that a later
            ' call logs it again.
            llLogListLogs.Remove(sMsg)
            FileClose(nff)
            If DebugInVisualStudio() Then System.Diagnostics.Debugger.Break() '由于此语句必须执行，所以要判断对于当前对话框而不是Continue on err才执行.
        End Try


    End Sub

    Public Function ErrMsg(ByVal ex As Exception) As Boolean
        If ex Is Nothing = True Then Return False

        ' De-duplication compares this whole text, so the same message with the same stack trace
        ' is logged only once per process.
        Dim ErrText As String = ex.Message & vbCrLf & ex.StackTrace & vbCrLf

        ' Uses the default options: C:\Temp\Errors.txt and no message box.
        ErrMsg(ErrText)

        Return DebugInVisualStudio()

    End Function

#End Region

End Module

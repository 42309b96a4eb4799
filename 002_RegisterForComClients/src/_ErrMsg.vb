Option Compare Text
Imports System.Runtime.ConstrainedExecution
Imports System.IO
Imports System.Security.Principal
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Windows.Forms

Public Module _ErrMsg
    Private m_sLastFile As String
    <DllImport("kernel32.dll", EntryPoint:="GetModuleFileName", SetLastError:=True)> _
    Private Function GetModuleFileName _
        (<[In]()> ByVal hModule As IntPtr, <Out()> ByVal lpFilename As StringBuilder, <[In](), MarshalAs(UnmanagedType.U4)> ByVal nSize As Int32) As Int32
    End Function
    ''' <summary>
    ''' Is This Running In Visual Studio
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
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
    ''' <summary>
    ''' Break If Running In Visual Studio
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub BreakIfRunningInVisualStudio()
        If DebugInVisualStudio() Then
            Stop
        End If
    End Sub
    ''' <summary>
    ''' Is This Running In Visual Studio
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function RunningInVisualStudio() As Boolean
        Try
            Dim sb As New StringBuilder(1024)
            Dim nRet As Integer = GetModuleFileName(IntPtr.Zero, sb, sb.Capacity)
            Return Application.ExecutablePath <> sb.ToString.ToLower
        Catch ex As Exception
            If ErrMsg(ex) Then
                Stop
            End If
            Return False
        End Try
    End Function

    ''' <summary>
    '''  This writes to the Temp directory Errors File optionally showing in a Message Box
    ''' </summary>
    ''' <param name="sMsg">The Message To display</param>
    ''' <remarks></remarks>
    Public Sub ErrMsg(ByVal sMsg As String, Optional ByVal bShow As Boolean = False, Optional ByVal LogFileName As String = "", Optional ByVal LogOnce As Boolean = False)
        ' The static list lasts for the whole process, so each distinct message is logged once.
        ' With LogOnce True, a message starting with "<" skips this check and is logged every
        ' time. List.Contains stays case-sensitive even under Option Compare Text.
        Static LastErrors As New List(Of String)
        'we will log to the temp directory
        Dim nHandle As Integer
        Dim t As String = ""
        Try

            LogFileName = Trim(LogFileName)
            If Left(sMsg, 1) = "<" AndAlso LogOnce Then
            Else
                If LastErrors.Contains(sMsg) Then Return
                LastErrors.Add(sMsg)
            End If
            t = ""
            nHandle = FreeFile()
            If IO.Directory.Exists("C:\Temp") = False Then
                MkDir("C:\Temp")
            End If
            ' Example: LogFileName "Setup" writes to C:\Temp\Setup.txt, and an empty name writes
            ' to C:\Temp\Errors.txt.
            If LogFileName <> "" Then
                t = "C:\Temp\" & LogFileName & ".txt"
            Else
                t = "C:\Temp\Errors.txt"
            End If
            If String.IsNullOrEmpty(m_sLastFile) Then
                m_sLastFile = t
            End If
            ' Option Compare Text makes this comparison case-insensitive. The 102400-byte (100 KB)
            ' cap is checked only on the file being left when the target changes. The file still
            ' in use is never trimmed.
            If m_sLastFile <> t Then
                If IO.File.Exists(m_sLastFile) Then
                    If FileLen(m_sLastFile) > 102400 Then
                        Kill(m_sLastFile)
                    End If
                End If
                ' The previous file gets a date stamp unless it was just deleted.
                If IO.File.Exists(m_sLastFile) Then
                    FileOpen(nHandle, m_sLastFile, OpenMode.Append, OpenAccess.Write)
                    Print(nHandle, "" & vbNewLine & vbNewLine & "Date: " & Now.ToString("yyyy/MM/dd HH:mm:ss") & vbNewLine)

                    FileClose(nHandle)
                End If
                m_sLastFile = t
            End If

            ' A new handle is needed because the earlier one was closed. Each entry starts with
            ' two blank lines and a timestamp.
            nHandle = FreeFile()
            FileOpen(nHandle, m_sLastFile, OpenMode.Append, OpenAccess.Write)
            Print(nHandle, "" & vbNewLine & vbNewLine & "Date: " & Now.ToString("yyyy/MM/dd HH:mm:ss") & vbNewLine)
            Print(nHandle, sMsg)
            FileClose(nHandle)
            ' Console output is best-effort, so a process without a console still logs.
            Try
                System.Console.WriteLine()
                System.Console.WriteLine(sMsg)
                System.Console.WriteLine()
            Catch ex As Exception

            End Try
            If bShow Then
                MsgBox(sMsg)
            End If
        Catch ex As Exception
            ' Any failure while logging is swallowed, so ErrMsg never raises to its caller. The
            ' file is closed, and the message is forgotten so that a later call logs it again.
            LastErrors.Remove(sMsg)
            FileClose(nHandle)
            If DebugInVisualStudio() Then
                Stop
            End If
        End Try
    End Sub


    ''' <summary>
    '''  What To Do With Error Message
    ''' </summary>
    ''' <param name="ex"></param>
    ''' <remarks></remarks>
    Public Function ErrMsg(ByVal ex As Exception) As Boolean
        ' Message plus stack trace goes through the duplicate check, so the same exception at the
        ' same place is logged once. Nothing logs nothing and returns False. The result tells
        ' callers whether to Stop.
        If ex IsNot Nothing Then
            Dim sMsg As String = ex.Message & vbCrLf & ex.StackTrace & vbCrLf
            ErrMsg(sMsg)
            Return DebugInVisualStudio()
        End If
    End Function
End Module

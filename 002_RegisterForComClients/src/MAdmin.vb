' Checks whether the process has administrator rights and, when needed, relaunches the entry
' executable through the shell's runas verb. RunAsAdmin passes a marker argument that
' RunAsAdminRestart looks for, so the elevated copy does not relaunch itself again. TestAdmin
' reports its result as a Cer value, and TestSuccess folds step results together so that any
' failure downgrades a stored Success.
Imports Microsoft.Win32
Imports System.Runtime.ConstrainedExecution
Imports Omega.Alpha.Common.Diagnostics
Public Module MAdmin
    Public RegistrationMethod As eRegistrationMethod = eRegistrationMethod.CommandLine
    Public Enum eRegistrationMethod
        CommandLine
        RegistrationHelper
        RegistrationServices
    End Enum
    Public Function RunAsAdminRestart() As Boolean
        Try
            Dim args() As String
            args = Environment.GetCommandLineArgs()
            'Check to see if it is Admin restart

            For Each sArg As String In args
                ' Equals is case-sensitive, so only the exact marker counts; finding it means this
                ' process is already the elevated restart.
                If sArg.Equals("runas") = True Then
                    Return False
                End If
            Next

            Return RunAsAdmin(System.Reflection.Assembly.GetEntryAssembly.Location)
        Catch ex As Exception
            If ErrMsg(ex) Then
                Stop
            End If
        End Try
    End Function
    ''' <summary>
    ''' StoredValue drops from Success to MayFail on the first non-Success NewValue and never climbs
    ''' back; for example Success then None gives MayFail, while a stored None stays None.
    ''' </summary>
    Public Sub TestSuccess(ByRef StoredValue As Cer, ByVal NewValue As Cer)
        Try
            If NewValue <> Cer.Success Then
                If StoredValue = Cer.Success Then
                    StoredValue = Cer.MayFail
                End If
            End If
        Catch ex As Exception
            If ErrMsg(ex) Then
                Stop
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Test Access
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function TestAdmin() As Cer
        If IsAdmin() Then
            Return Cer.Success
        End If
        Try
            Console.WriteLine()
            Console.WriteLine("<<<<<<<<<<<Please run as administrator>>>>>>>>>>")
            Console.WriteLine()
        Catch ex As Exception
        End Try
        Return Cer.MayFail
    End Function

    ''' <summary>
    ''' Determine If It Is Admin
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function IsAdmin() As Boolean
        Try

            Dim os As OperatingSystem = Environment.OSVersion
            ' The Win32Windows platform family gets no role check, so such systems are treated as
            ' administrator.
            If os.Platform = PlatformID.Win32Windows Then
                'The Registry would just be Current user
                Return True
            End If
            Dim id As System.Security.Principal.WindowsIdentity = System.Security.Principal.WindowsIdentity.GetCurrent
            Dim p As System.Security.Principal.WindowsPrincipal = New System.Security.Principal.WindowsPrincipal(id)
            Return p.IsInRole(System.Security.Principal.WindowsBuiltInRole.Administrator)
        Catch ex As Exception
            If ErrMsg(ex) Then
                Stop
            End If
        End Try
    End Function
    ''' <summary>
    ''' Restarts the program with administrator rights
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>http://social.msdn.microsoft.com/forums/en-US/vblanguage/thread/c0c0f595-cf39-4342-b70c-b4eeb1fe47a0/</remarks>
    Public Function RunAsAdmin(ByVal sPath As String) As Boolean
        Try
            Dim info As System.Diagnostics.ProcessStartInfo = New System.Diagnostics.ProcessStartInfo()
            info.UseShellExecute = True
            info.WorkingDirectory = Environment.CurrentDirectory

            info.FileName = sPath
            ' UseShellExecute must be True for this verb to raise the elevation prompt; the same
            ' word passed as Arguments is the marker checked by RunAsAdminRestart.
            info.Verb = "runas"
            info.Arguments = "runas"
            Try
                System.Diagnostics.Process.Start(info)
            Catch ex As Exception
                ' A failed start, such as a declined prompt, gives False; True only means the
                ' process was launched.
                Return False
            End Try
            Return True
        Catch ex As Exception
            If ErrMsg(ex) Then
                Stop
            End If
        End Try
    End Function
End Module

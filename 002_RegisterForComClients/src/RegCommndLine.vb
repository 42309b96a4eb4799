' Registers a .NET type or assembly for COM clients by combining extender registration with the
' Regasm and gacutil command-line tools. The Type overload first lets the base class write
' extender keys only. It then hands the type's assembly to the Assembly overload, which passes the
' file path to the string overload. That overload deletes stale .tlb and .reg files, runs Regasm
' to export a type library with /codebase, then removes the assembly from the GAC and
' force-installs it again. Every tool run goes through ShellAsAdmin, which waits for the process
' and merges its outcome into one shared Cer status. Option Compare Text makes the string
' comparisons in this file case-insensitive.
Option Compare Text
Imports System
Imports System.IO
Imports Microsoft.Win32
Imports System.Runtime.ConstrainedExecution
Imports System.Runtime.InteropServices


<ComVisible(False)> _
Public Class RegCommndLine
  Inherits RegEntery

  ''' <summary>
  ''' Registers only the extender entries: passing True as ExtendersOnly makes the Type overload
  ''' return right after the base class has written them, so Regasm and gacutil are never run from
  ''' here.
  ''' </summary>
  Public Shared Function _Register(ByVal vType As System.Type, ByVal ParamArray Extenders As Extender()) As Cer
    Dim rComClient As New RegCommndLine
    Return rComClient.Register(vType, Extenders, True) ' True is important
  End Function

  Public Overrides Function Register(ByVal AssemblyFullFileName As String, Optional ByVal TypeName As String = "", _
                                     Optional ByVal ExtenderText As String = "", Optional ByVal ExtendersOnly As Boolean = False) As Cer
    Try
      Dim regSuccess As Cer = Cer.Success
      ' The base registration runs before any "+" prefix is stripped, so it sees the text exactly
      ' as given, e.g. "+VSAddin".
      If Not String.IsNullOrEmpty(ExtenderText) Then
        regSuccess = MyBase.Register(AssemblyFullFileName, TypeName, ExtenderText, True)
      End If
      If Not String.IsNullOrEmpty(ExtenderText) Then
        If ExtenderText.StartsWith("+") Then
          ExtenderText = ExtenderText.Substring(1)
          ExtendersOnly = True
        End If
        ' Under Option Compare Text this comparison ignores case, so "vsaddin" or "VSADDIN" also
        ' limits the work to extenders.
        If ExtenderText = [Enum].GetName(GetType(Extender), Extender.VSAddin) Then ExtendersOnly = True
        '
        '  ExtendersOnly = True prevents that this assembly is registered for comclient
        '
      End If
      If ExtendersOnly Then
        Return regSuccess
      End If
      Dim name As String = System.IO.Path.GetFileNameWithoutExtension(AssemblyFullFileName)
      Dim ext As String = System.IO.Path.GetExtension(AssemblyFullFileName)
      Dim path As String = System.IO.Path.GetDirectoryName(AssemblyFullFileName)
      ' Both side files sit next to the assembly, e.g. C:\Lib\Foo.dll gives C:\Lib\Foo.tlb and
      ' C:\Lib\Foo.reg.
      Dim tlbFile As String = path & "\" & name & ".tlb"
      Dim regFile As String = path & "\" & name & ".reg"

      System.Console.WriteLine("Registering: " & AssemblyFullFileName)

      ClearGAC(name)
      ' Stale files are removed first so Regasm writes a fresh type library; a failed delete only
      ' shows a message box and registration goes on.
      If System.IO.File.Exists(tlbFile) Then
        Try : System.IO.File.Delete(tlbFile) : Catch ex As Exception : MsgBox(ex.Message) : End Try
      End If
      If System.IO.File.Exists(regFile) Then
        Try : System.IO.File.Delete(regFile) : Catch ex As Exception : MsgBox(ex.Message) : End Try
      End If

      Dim tmp As String = ""
      ' The tool path comes back already wrapped in quotes, which ShellAsAdmin needs to split it
      ' from the arguments; /codebase records the file location so COM can load the assembly from
      ' its folder.
      tmp = RegasmFullPath() & " /nologo /silent """ & AssemblyFullFileName & """ /tlb:""" & tlbFile & """ /codebase"
      Dim ifSuccess As Cer = Cer.Success
      ' A tool that exits with an error code, or TestAdmin, turns the status into MayFail.
      ShellAsAdmin(ifSuccess, tmp)

      ' Uninstalling by simple name before the forced install replaces any cached copy. Each
      ' ShellAsAdmin call waits, so the steps run in order.
      tmp = GACUtilPath() & " /nologo /silent /u """ & name & """"
      ShellAsAdmin(ifSuccess, tmp)

      tmp = GACUtilPath() & " /nologo /silent /f /i """ & AssemblyFullFileName & """"
      ShellAsAdmin(ifSuccess, tmp)
      Return ifSuccess
    Catch ex As Exception
      ' Any exception ends registration with MayFail; when ErrMsg returns True, Stop breaks into
      ' the debugger first.
      If ErrMsg(ex) Then
        Stop
      End If
      Return Cer.MayFail
    End Try
  End Function

  ''' <summary>
  ''' Runs Regasm /unregister on the file only; the GAC entry and the .tlb file written by Register
  ''' are left as they are.
  ''' </summary>
  Public Overrides Sub UnRegister(ByVal AssemblyFullFileName As String)
    Try
      System.Console.WriteLine()
      System.Console.Write(AssemblyFullFileName)

      Dim tmp As String = RegasmFullPath() & " /nologo /unregister """ & AssemblyFullFileName & """"
      System.Console.WriteLine()
      Dim StoredValue As Cer = Cer.Success
      ShellAsAdmin(StoredValue, tmp)
    Catch ex As Exception
      If ErrMsg(ex) Then Stop
    End Try
  End Sub

  ' Schlüssel eintragen
  Public Overrides Function Register(ByVal vType As System.Type, Optional ByVal Extenders As Extender() = Nothing, _
                                                  Optional ByVal ExtendersOnly As Boolean = False) As Cer

    Try
      ' With True the base call writes only extender keys, plus the ActiveX key for controls; the
      ' class keys are then left to Regasm, reached through the Assembly overload.
      Dim StoredValue As Cer = MyBase.Register(vType, Extenders, True)
      If ExtendersOnly Then
        Return StoredValue
      End If

      '
      ' seems to be essential for Vista because we should alwayssave our registry entries under Admin - Access
      '
      MAdmin.TestSuccess(StoredValue, Register(vType.Assembly, , False))

      Return StoredValue
    Catch ex As Exception
      If ErrMsg(ex) Then Stop
      Return Cer.MayFail
    End Try

  End Function

  Public Overrides Function Register(ByVal vAssembly As System.Reflection.Assembly, Optional ByVal Extenders As Extender() = Nothing, _
                                                 Optional ByVal ExtendersOnly As Boolean = False) As Cer

    Try
      Dim StoredValue As Cer = Cer.Success
      ' Extenders passed here go to the base class first; the Type overload passes none, so from
      ' there only the assembly's file location is registered, through the string overload.
      If Extenders IsNot Nothing AndAlso Extenders.Length > 0 Then
        StoredValue = MyBase.Register(vAssembly, Extenders, True)
      End If
      If ExtendersOnly Then
        Return StoredValue
      End If
      MAdmin.TestSuccess(StoredValue, Register(vAssembly.Location))
      Return StoredValue
    Catch ex As Exception
      If ErrMsg(ex) Then Stop
      Return Cer.MayFail
    End Try
  End Function


  Private Function GACUtilPath() As String
    Try
      Dim path As String
      ' An existing "ProgramFiles (x86)" folder is taken as a 64-bit Windows; e.g. with C:\Program
      ' Files and both optional subfolders present, the result is C:\Program Files (x86)\Microsoft
      ' SDKs\Windows\v7.0A\bin\NETFX 4.0 Tools\x64\gacutil.exe in double quotes.
      If System.IO.Directory.Exists(ProgramFiles() & " (x86)") Then

        path = ProgramFiles() & " (x86)\Microsoft SDKs\Windows\v7.0A\bin"
      Else
        path = ProgramFiles() & "\Microsoft SDKs\Windows\v7.0A\bin"
      End If
      If System.IO.Directory.Exists(path & "\NETFX 4.0 Tools") Then
        path &= "\NETFX 4.0 Tools"
      End If

      If System.IO.Directory.Exists(path & "\x64") Then
        path &= "\x64"
      End If
      path &= "\gacutil.exe"
      path = Chr(34) & path & Chr(34)
      Return path
    Catch ex As Exception
      If ErrMsg(ex) Then Stop
      Return ""
    End Try

  End Function
  Private Function ProgramFiles() As String
    Try
      Return Environment.GetEnvironmentVariable("ProgramFiles")
    Catch ex As Exception
      If ErrMsg(ex) Then Stop
      Return ""
    End Try

  End Function

  Private Function RegasmFullPath() As String
    Try
      Dim path As String
      ' Same 64-bit test as GACUtilPath, here choosing Framework64; v2.0.50727 is used whenever
      ' the v4.0.30319 folder is absent, without checking that it exists.
      If System.IO.Directory.Exists(ProgramFiles() & " (x86)") Then

        path = WinDir() & "\Microsoft.NET\Framework64"
      Else
        path = WinDir() & "\Microsoft.NET\Framework"
      End If
      If System.IO.Directory.Exists(path & "\v4.0.30319") Then
        path &= "\v4.0.30319"
      Else
        path &= "\v2.0.50727"
      End If
      path &= "\Regasm.exe"
      path = Chr(34) & path & Chr(34)
      Return path
    Catch ex As Exception
      If ErrMsg(ex) Then Stop
      Return ""
    End Try
  End Function

  Private Sub ShellAsAdmin(ByRef StoredValue As Cer, ByVal cmd As String)
    Try
      ' The quoted tool path comes first and its arguments follow it.
      Dim PathEnd As Integer = cmd.IndexOf(Chr(34), 1)
      ' Example: for "C:\T\gacutil.exe" /u "Foo", PathEnd is the index of the second quote, so the
      ' file name is C:\T\gacutil.exe and the arguments are the rest, ' /u "Foo"'.
      Using Tool As Process = Process.Start(New ProcessStartInfo(cmd.Substring(1, PathEnd - 1), cmd.Substring(PathEnd + 1)) With {.UseShellExecute = False})
        Tool.WaitForExit()
        If Tool.ExitCode <> 0 Then MAdmin.TestSuccess(StoredValue, Cer.MayFail)
      End Using
      ' TestAdmin's result is merged after every run, whether or not the tool itself succeeded.
      MAdmin.TestSuccess(StoredValue, MAdmin.TestAdmin())
    Catch ex As Exception
      ' A tool that cannot be started lands here, and StoredValue keeps whatever status it already
      ' had.
      If ErrMsg(ex) Then Stop
    End Try
  End Sub

End Class

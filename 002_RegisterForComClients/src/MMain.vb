' Registers or unregisters a list of DLLs for COM clients, choosing the direction by which
' top-level window class exists. Only the uninstall window class switches to unregistering;
' otherwise every listed file is registered. When neither class is found a file dialog may supply
' the file, and an empty choice falls back to DLLs.txt in the startup folder before each line is
' filtered, resolved and passed to RegCommndLine.
Imports System.Runtime.InteropServices
Imports Omega.Alpha.Common.Diagnostics
Imports System.Xml.Serialization
Imports System.Security.Permissions
Imports Omega.Alpha.Common.Xml
Imports Omega.Alpha.Win32
Imports System.Windows.Forms

Module MMain
    ''' <summary>
    ''' The overloads let either argument be IntPtr.Zero, which the API treats as null so any class
    ''' or any title matches.
    ''' </summary>
    <DllImport("user32.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Private Function FindWindow( _
       ByVal lpClassName As String, _
       ByVal lpWindowTitle As String) As IntPtr
    End Function
    <DllImport("user32.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Private Function FindWindow( _
       ByVal lpClassName As String, _
       ByVal zero As IntPtr) As IntPtr
    End Function
    <DllImport("user32.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Private Function FindWindow( _
       ByVal zero As IntPtr, _
       ByVal lpWindowTitle As String) As IntPtr
    End Function

    ''' <summary>
    ''' The single empty string marks that no file was chosen and triggers the DLLs.txt fallback.
    ''' </summary>
    Public DLLs() As String = {""}
    ''' <summary>
    ''' The Main subroutine
    ''' </summary>
    <STAThread()> _
    Sub Main()
        Try
            Dim hWnd As IntPtr = FindWindow("TWizardForm", IntPtr.Zero) 'Installation Window
            Dim hWnd2 As IntPtr = IntPtr.Zero
            ' The dialog opens only when neither window class exists, so when either window is
            ' present no prompt appears.
            If hWnd = IntPtr.Zero Then
                hWnd2 = FindWindow("TUninstallProgressForm", IntPtr.Zero) 'UnInstall Window
                If hWnd2 = IntPtr.Zero Then
                    Dim DialogOpen As New OpenFileDialog
                    With DialogOpen
                        .Filter = "*.DLL|*.DLL"
                        Dim DlgResult As DialogResult = .ShowDialog
                        If DlgResult = Windows.Forms.DialogResult.OK Then
                            ' Multiselect keeps its default, so FileNames holds the one chosen
                            ' file; cancelling leaves the empty marker in place.
                            DLLs = .FileNames
                        End If
                    End With
                End If
            End If

            Dim bUnregister As Boolean = hWnd2 <> IntPtr.Zero
            Dim rgs As New RegCommndLine
            If DLLs Is Nothing OrElse DLLs.Length = 0 OrElse String.IsNullOrEmpty(DLLs(0)) Then
                ' ReadAllLines throws if DLLs.txt is missing, ending the run in the outer Catch.
                DLLs = IO.File.ReadAllLines(Application.StartupPath & "\DLLs.txt")
            End If
            For Each sPath As String In DLLs
                If Not String.IsNullOrEmpty(sPath) Then
                    'comment characters at line starts
                    If sPath.StartsWith(";") = False Then
                        If sPath.StartsWith("#") = False Then
                            If sPath.StartsWith("'") = False Then

                                Dim Pre As String = ""
                                ' Lines take the form file?typelib?codebase with trailing parts
                                ' optional; a.dll?a.tlb gives sfName a.dll, sTypeLibrary a.tlb and
                                ' an empty sCodeBase.
                                Dim Parts() As String = sPath.Split("?"c)
                                Dim sfName As String = Parts(0)
                                Dim sTypeLibrary As String = ""
                                Dim sCodeBase As String = ""
                                If UBound(Parts) >= 2 Then
                                    sCodeBase = Parts(2)
                                End If
                                If UBound(Parts) >= 1 Then
                                    sTypeLibrary = Parts(1)
                                End If
                                Dim dName As String = IO.Path.GetDirectoryName(sfName)
                                ' Only a bare file name is placed in the startup folder; any path
                                ' with a directory part, even a relative one, is used unchanged.
                                If String.IsNullOrEmpty(dName) = True Then
                                    Pre = Application.StartupPath & "\"
                                Else
                                    Pre = ""
                                End If
                                Dim sFullName As String = Pre & sfName

                                If Not String.IsNullOrEmpty(sFullName) Then
                                    'do not register interop 
                                    If sFullName.Contains("Interop") = False Then
                                        If bUnregister Then
                                            rgs.UnRegister(sFullName)
                                        Else
                                            rgs.Register(sFullName, sTypeLibrary, sCodeBase, False)
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            Next
            Console.WriteLine()
            Console.WriteLine("Thanks for using this free code." & vbNewLine & "free code from:" & vbNewLine & _
                              "http://www.codeproject.com/Articles/ComRegistration" & vbNewLine & _
                              "http://www.comtools.example" & vbNewLine & _
                              "email: author@comtools.example")
            If DebugInVisualStudio() Then
                Stop
            End If
            Console.WriteLine("Done")
            ' The seven-second pause keeps the console output readable before the process exits.
            Dim span As New TimeSpan(0, 0, 7)

            System.Threading.Thread.Sleep(span)
        Catch ex As Exception
            ' An exception reaching here ends the loop, so the remaining list entries are not
            ' processed.
            If ErrMsg(ex) Then
                Stop
            End If
        End Try
    End Sub

End Module

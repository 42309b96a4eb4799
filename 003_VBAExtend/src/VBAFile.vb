' Wraps System.IO.File operations for COM callers and adds helpers that turn file: URLs into local
' paths and open a path with its associated program. As in VBADirectory, each method catches every
' exception and reports it through ErrMsg. It then returns a fallback such as "" or False instead
' of failing. Copy relies on VBADirectory.CreateDirectory to build the destination folder first,
' and Move relies on Delete to clear the target.
Option Compare Text
Imports System
Imports System.ComponentModel
Imports System.Windows.Forms
Imports System.Runtime.InteropServices

<ClassInterface(ClassInterfaceType.AutoDual), ComVisible(True), Guid("AAA00961-7605-8392-AAAA-000000000026"), Description("System.IO.File for VBA")> _
Public Class VBAFile

    Friend Shared Function _GetLocalPathFromUrl( _
            ByVal Url As String _
        ) As String
        Try
            ' ファイルのパスを返します。
            If String.IsNullOrEmpty(Url) Then
                Return ""
            End If
            If Url.ToLower.StartsWith("file:/") = False Then
                Return Url
            End If
            If Url Like "file://localhost/*" Then
                Return Url. _
                    Substring("file://localhost/".Length). _
                    TrimStart("/"c). _
                    Replace("/", "\")
            End If
            Return Url. _
                Substring("file:".Length). _
                TrimStart("/"c). _
                Replace("/", "\")
        Catch ex As Exception
            If ErrMsg(ex) Then Stop
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Instance wrapper that gives COM callers, who cannot see a Friend Shared member, the same
    ''' conversion.
    ''' </summary>
    Public Function GetLocalPathFromUrl( _
            ByVal Url As String _
        ) As String
        Try
            Return _GetLocalPathFromUrl(Url)
        Catch ex As Exception
            If ErrMsg(ex) Then Stop
            Return ""
        End Try
    End Function

    Public Sub Copy( _
        ByVal OldFileFullName As String, _
        ByVal NewFileFullName As String _
    )
        Try
            ' A missing source is skipped silently. Otherwise the destination folder is created
            ' first, and the True argument overwrites an existing destination file.
            If IO.File.Exists(OldFileFullName) = False Then
                Exit Sub
            End If
            Dim o As VBADirectory = New VBADirectory
            o.CreateDirectory(IO.Path.GetDirectoryName(NewFileFullName))
            IO.File.Copy(OldFileFullName, NewFileFullName, True)
        Catch ex As Exception
            If ErrMsg(ex) Then Stop
        End Try
    End Sub

    Public Sub Delete( _
        ByVal sPath As String _
    )
        Try
            If IO.File.Exists(sPath) Then
                IO.File.Delete(sPath)
            End If
        Catch ex As Exception
            If ErrMsg(ex) Then Stop
        End Try
    End Sub

    Public Function Exists( _
        ByVal sPath As String _
    ) As Boolean
        Try
            ' Also True for a directory, so a folder path passes this check even though Delete and
            ' Move here act only on files.
            Exists = (IO.File.Exists(sPath) Or IO.Directory.Exists(sPath))
        Catch ex As Exception
            If ErrMsg(ex) Then Stop
            Exists = False
        End Try
    End Function

    Public Sub Create( _
             ByVal sNewPath As String _
         )
        Try
            ' File.Create returns an open FileStream. Closing it at once releases the handle, so
            ' the new empty file, or an existing one truncated to zero length, can be opened
            ' elsewhere.
            IO.File.Create(sNewPath).Close()
        Catch ex As Exception
            If ErrMsg(ex) Then Stop
        End Try
    End Sub

    Public Sub Move( _
            ByVal sPath As String, _
            ByVal sNewPath As String _
        )
        Try
            If IO.File.Exists(sPath) Then
                ' IO.File.Move fails when the target exists, so the target is removed first, unless
                ' it is the source itself, e.g. when only the letter case changes.
                If String.Compare(IO.Path.GetFullPath(sPath), IO.Path.GetFullPath(sNewPath), True) <> 0 Then Delete(sNewPath)
                IO.File.Move(sPath, sNewPath)
            End If
        Catch ex As Exception
            If ErrMsg(ex) Then Stop
        End Try
    End Sub

    Public Sub Shell( _
        ByVal PathName As String _
    )
        Try
            ' rundll32 with the FileProtocolHandler of url.dll opens PathName with the program
            ' registered for it, such as a browser for a URL. The call returns without waiting,
            ' and the window is asked to open maximized with focus.
            Interaction.Shell("rundll32.exe url.dll,FileProtocolHandler " & PathName, AppWinStyle.MaximizedFocus)
        Catch ex As Exception
            If ErrMsg(ex) Then Stop
        End Try
    End Sub

    ''' <summary>
    ''' Shared copy of Shell that needs no VBAFile instance.
    ''' </summary>
    Public Shared Sub _Shell( _
        ByVal PathName As String _
    )
        Try
            Interaction.Shell("rundll32.exe url.dll,FileProtocolHandler " & PathName, AppWinStyle.MaximizedFocus)
        Catch ex As Exception
            If ErrMsg(ex) Then Stop
        End Try
    End Sub

End Class

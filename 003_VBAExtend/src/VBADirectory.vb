' Wraps System.IO.Directory operations for COM callers such as VBA: deleting, testing, creating
' and moving folders. Each public method runs its IO call inside Try. Any exception goes to
' ErrMsg, and Stop breaks into the debugger when ErrMsg returns True, so failures are not raised
' back to the COM caller. VBAFile.Copy uses CreateDirectory to prepare a destination folder.
Option Compare Text
Imports System
Imports System.ComponentModel
Imports System.Windows.Forms
Imports System.Runtime.InteropServices

<ClassInterface(ClassInterfaceType.AutoDual), ComVisible(True), Guid("AAA00961-7605-8392-AAAA-000000000025"), Description("System.IO.Directory for VBA")> _
Public Class VBADirectory

    Public Sub Delete( _
            ByVal sPath As String _
        )
        Try
            If IO.Directory.Exists(sPath) Then
                ' The True argument deletes the folder together with all its files and subfolders,
                ' and a missing folder is a silent no-op.
                IO.Directory.Delete(sPath, True)
            End If
        Catch ex As Exception
            If ErrMsg(ex) Then Stop
        End Try
    End Sub

    Public Function Exists( _
            ByVal sPath As String _
        ) As Boolean
        Try
            Exists = IO.Directory.Exists(sPath)
        Catch ex As Exception
            If ErrMsg(ex) Then Stop
            ' On failure the caller gets False, the same as for an absent folder.
            Exists = False
        End Try
    End Function

    Public Sub CreateDirectory( _
            ByVal sNewPath As String _
        )
        Try
            If IO.Directory.Exists(sNewPath) Then
                Exit Sub
            End If
            ' Splits the path on backslashes and rebuilds each prefix in turn, e.g. C:\a\b gives
            ' C:, C:\a and C:\a\b. When a prefix is missing the full target path is created, and
            ' that creates all missing parents as well.
            Dim s() As String = Split(sNewPath, "\")
            Dim i As Integer
            Dim j As Integer
            Dim sPath As String
            For i = 0 To UBound(s)
                sPath = ""
                For j = 0 To i
                    If sPath <> "" Then
                        sPath = sPath & "\"
                    End If
                    sPath = sPath & s(j)
                Next
                If IO.Directory.Exists(sPath) = False Then
                    IO.Directory.CreateDirectory(sNewPath)
                End If
            Next
        Catch ex As Exception
            If ErrMsg(ex) Then Stop
        End Try
    End Sub

    Public Sub Move( _
            ByVal sPath As String, _
            ByVal sNewPath As String _
        )
        Try
            If IO.Directory.Exists(sPath) Then
                ' Nothing happens when the source folder is missing. Directory.Move itself fails
                ' if sNewPath already exists, and that failure goes to ErrMsg.
                IO.Directory.Move(sPath, sNewPath)
            End If
        Catch ex As Exception
            If ErrMsg(ex) Then Stop
        End Try
    End Sub

End Class

' Serves as a COM-creatable entry object that hands out helper objects for text, clipboard,
' screen, directory and file work, plus about, version and error-message calls. Each helper
' property builds its object on the first read and caches it in a private field, so later reads
' from the same NP return that same instance. Every member except RaiseDotNetError catches
' exceptions and passes them to _ErrMsg.ErrMsg. When that returns True, Stop breaks into an
' attached debugger, and the getters then return Nothing.
Imports VBIDE
Imports System.Runtime.InteropServices
''' <summary>
''' The fixed Guid keeps the class identity stable for registered COM clients, FCanCreate lets them
''' create it directly, and AutoDual exposes every public member through a dual interface for both
''' late and early binding.
''' </summary>
<ComVisible(True), Guid("AAA00961-7605-8392-AAAA-000000000021"), TypeLibType(TypeLibTypeFlags.FCanCreate Or TypeLibTypeFlags.FOleAutomation), ClassInterface(ClassInterfaceType.AutoDual)> _
Public Class NP
    Private m_VBAScreen As VBAExtend.VBAScreen
    Private m_VBADirectory As VBAExtend.VBADirectory
    Private m_VBAFile As VBAExtend.VBAFile
    Private m_VBAText As VBAExtend.VBAText
    Private m_VBAClipboard As VBAExtend.VBAClipboard

    ''' <summary>
    ''' Nothing is caught here, so the ApplicationException crosses the interop boundary and reaches
    ''' the COM caller as a failed call.
    ''' </summary>
    Public Sub RaiseDotNetError()
        Throw New ApplicationException
    End Sub


    Public ReadOnly Property Text As VBAText
        Get
            Try
                ' If the constructor throws, the field stays Nothing, so the next read tries to
                ' build the helper again.
                If m_VBAText Is Nothing Then m_VBAText = New VBAText
                Return m_VBAText
            Catch ex As Exception
                If _ErrMsg.ErrMsg(ex) Then Stop
                Return Nothing
            End Try
        End Get
    End Property

    Public ReadOnly Property Clipboard As VBAClipboard
        Get
            Try
                If m_VBAClipboard Is Nothing Then m_VBAClipboard = New VBAClipboard
                Return m_VBAClipboard
            Catch ex As Exception
                If _ErrMsg.ErrMsg(ex) Then Stop
                Return Nothing
            End Try
        End Get
    End Property

    Public ReadOnly Property Screen As VBAScreen
        Get
            Try
                If m_VBAScreen Is Nothing Then
                    m_VBAScreen = New VBAScreen()
                End If
                Return m_VBAScreen
            Catch ex As Exception
                If _ErrMsg.ErrMsg(ex) Then Stop
                Return Nothing
            End Try
        End Get
    End Property

    Public ReadOnly Property Directory As VBADirectory
        Get
            Try
                If m_VBADirectory Is Nothing Then
                    m_VBADirectory = New VBADirectory()
                End If
                Return m_VBADirectory
            Catch ex As Exception
                If _ErrMsg.ErrMsg(ex) Then Stop
                Return Nothing
            End Try
        End Get
    End Property

    Public ReadOnly Property File As VBAFile
        Get
            Try
                If m_VBAFile Is Nothing Then
                    m_VBAFile = New VBAFile
                End If
                Return m_VBAFile
            Catch ex As Exception
                If _ErrMsg.ErrMsg(ex) Then Stop
                Return Nothing
            End Try
        End Get
    End Property

    Public Sub About()
        Try
            MsgBox("This Application is by:" + vbCrLf + "Example Software Ltd")
        Catch ex As Exception
            If _ErrMsg.ErrMsg(ex) Then Stop

        End Try
    End Sub

    Public Function Version() As String
        Try
            Return My.Application.Info.Version.ToString
        Catch ex As Exception
            If _ErrMsg.ErrMsg(ex) Then Stop
            Return Nothing
        End Try
    End Function

    Public Sub ErrorMessage(ByVal sMsg As String)
        Try
            _ErrMsg.ErrMsg(sMsg, False, "", False)
        Catch ex As Exception
            If _ErrMsg.ErrMsg(ex) Then Stop
        End Try
    End Sub

End Class

' Exposes a Windows Forms panel as an ActiveX control that starts with a sunken 3D border and a
' light blue background.
Imports System.Runtime.InteropServices
Imports System.ComponentModel
Imports System.Drawing
Imports RegisterForComClients
<Global.System.Runtime.InteropServices.Guid("AAA00961-7605-8392-AAAA-000000000036")> _
<Global.System.Runtime.InteropServices.ComVisible(True)> _
<Global.System.ComponentModel.Category("ActiveXControl")> _
Public Class Panel
    Inherits System.Windows.Forms.Panel
    ''' <summary>
    ''' Called during COM registration, and it goes through an instance of RegCommndLine.
    ''' </summary>
    <System.Runtime.InteropServices.ComRegisterFunction()>
    Public Shared Sub Register(t As Type)
        Dim rInst As New RegisterForComClients.RegCommndLine
        rInst.RegisterActiveXControl(t)
    End Sub

    Sub New()
        ' If a setting fails it is only logged, and any style not yet set keeps its Windows Forms
        ' default.
        Try
            Me.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
            Me.BackColor = Color.LightBlue
        Catch ex As Exception
            If ErrMsg(ex) Then
                Stop
            End If
        End Try
    End Sub
End Class

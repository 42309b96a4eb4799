' Wraps the Windows Forms date picker as an ActiveX control for COM hosts and registers itself
' when the assembly is registered for COM. Value and text notifications both end in one
' parameterless Changed event. Any exception thrown by a handler is logged through ErrMsg instead
' of escaping into the control.
Imports System.Runtime.InteropServices
Imports System.ComponentModel
<Global.System.Runtime.InteropServices.Guid("AA009639-6956-8032-AAAA-000000000035")> _
<Global.System.Runtime.InteropServices.ComVisible(True)> _
<Global.System.ComponentModel.Category("ActiveXControl")> _
 Public Class DateTimePicker
    Inherits System.Windows.Forms.DateTimePicker
    <System.Runtime.InteropServices.ComRegisterFunction()> _
    Public Shared Sub Register(t As Type)
        Call RegisterForComClients.RegCommndLine._Register(t, RegisterForComClients.Extender.ActiveXControl)
    End Sub

    Public Event Changed()

    Public Shadows Property Value As Date
        Get
            Return MyBase.Value
        End Get
        Set(value As Date)
            MyBase.Value = value
        End Set
    End Property

    Protected Overrides Sub OnValueChanged(eventargs As System.EventArgs)
        Try
            MyBase.OnValueChanged(eventargs)
            RaiseEvent Changed()
        Catch ex As Exception
            If ErrMsg(ex) Then
                Stop
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Text changes raise Changed as well, so one edit may reach handlers more than once.
    ''' </summary>
    Protected Overrides Sub OnTextChanged(ByVal e As EventArgs)
        Try
            MyBase.OnTextChanged(e)
            RaiseEvent Changed()
        Catch ex As Exception
            If ErrMsg(ex) Then
                Stop
            End If
        End Try
    End Sub


End Class

' Exposes the Windows Forms month calendar unchanged as an ActiveX control, with a fixed GUID for
' COM hosts.
Imports System.Runtime.InteropServices
Imports System.ComponentModel
<Global.System.Runtime.InteropServices.Guid("AAA00961-7605-8392-AAAA-000000000034")> _
<Global.System.Runtime.InteropServices.ComVisible(True)> _
<Global.System.ComponentModel.Category("ActiveXControl")> _
Public Class MonthCalendar
    Inherits System.Windows.Forms.MonthCalendar

    ''' <summary>
    ''' Runs during COM registration and hands the type to a RegEntery instance.
    ''' </summary>
    <System.Runtime.InteropServices.ComRegisterFunction()> _
    Public Shared Sub Register(t As Type)
        Dim rInst As New RegisterForComClients.RegEntery
        rInst.RegisterActiveXControl(t)
    End Sub

End Class

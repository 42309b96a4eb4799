' Stands in for the person at the screen: answers each message box the program shows and prints
' its text, so that no modal box waits for a click under Xvfb.
Imports System.Reflection
Imports System.Windows.Forms

Public Class MessageBoxes
    Public Shared Property Answer As DialogResult = DialogResult.OK
    <ThreadStatic> Private Shared Clock As Timer

    ''' <summary>
    ''' Answers the boxes shown on the calling thread from now on.
    ''' </summary>
    Public Shared Sub AnswerAll()
        If Clock IsNot Nothing Then Return
        Clock = New Timer With {.Interval = 50}
        AddHandler Clock.Tick, AddressOf Tick
        Clock.Start()
    End Sub

    Private Shared Sub Tick(ByVal sender As Object, ByVal e As EventArgs)
        For Each Box As Form In Application.OpenForms.Cast(Of Form).Where(Function(f) f.GetType.Name = "MessageBoxForm").ToList
            Console.WriteLine("Message box: " & CStr(Box.GetType.GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Box)))
            Box.DialogResult = Answer
        Next
    End Sub
End Class

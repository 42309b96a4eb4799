' Stand-in for an Office application (Excel, Access, Outlook…): its name, its VBA editor and
' RunCommand, which only reports the command it was given.
Public Class OfficeApplication
    Public ReadOnly Property Name As String
    Public ReadOnly Property VBE As New Microsoft.Vbe.Interop.VBE

    Public Sub New(ByVal ApplicationName As String)
        Name = ApplicationName
    End Sub

    Public Sub RunCommand(ByVal Command As Integer)
        Console.WriteLine(Name & ": RunCommand " & Command)
    End Sub
End Class

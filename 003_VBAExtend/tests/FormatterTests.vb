Public Class FormatterTests
  Private Shared Function Format(ByVal Text As String) As String
    Dim Project As New VBProject
    Dim Code As CodeModule = Project.VBComponents.Add("Module1").CodeModule
    Code.InsertLines(1, Text)
    Dim Addin As New Addin.VBAAddin
    Addin.AddErrorHandler(Code, False)
    Return Code.Lines(1, Code.CountOfLines)
  End Function

  <Fact>
  Public Sub Debug1()
    Dim s = Format(String.Join(vbCrLf, {"Option Explicit", "", "Public Sub A()", "x = 1", "End Sub", "", "Public Sub B()", "y = 1", "End Sub"}))
    IO.File.WriteAllText("/tmp/fmt.txt", s)
    Dim a As New Addin.VBAAddin
    Dim t = String.Join(vbCrLf, {"Option Explicit", "", "Public Sub A()", "x = 1", "End Sub", "", "Public Sub B()", "y = 1", "End Sub"})
    Dim procs = CType(GetType(Addin.VBAAddin).GetMethod("GetProcedures", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(a, {t}), String())
    Dim m = GetType(Addin.VBAAddin).GetMethods(Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).First(Function(x) x.Name = "AddErrorHandlerToProcedure" AndAlso x.GetParameters()(1).ParameterType Is GetType(String))
    IO.File.WriteAllText("/tmp/procs.txt", String.Join("#####" & vbLf, procs.Select(Function(pp) pp & "=====>" & CStr(m.Invoke(a, {"M", pp})))))
  End Sub
End Class

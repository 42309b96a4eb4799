''' <summary>
''' Each test builds a module from lines joined with CrLf, runs VBAAddin.AddErrorHandler over it
''' with False as the second argument, and compares the module's full text afterwards. The expected
''' text shows body statements indented eight spaces plus four per nested block. Some lines get
''' numbers counting up from 11, written into the indent's leading columns. An EH: handler is
''' appended that prints and shows the module-and-procedure name with Erl and the error text. The
''' other tests fix what must be kept or left alone: existing handlers, empty procedures, numeric
''' jump targets, OpenRecordset calls that give an option, and a second run.
''' </summary>
Public Class FormatterTests
  Private Shared Function Format(ByVal Code As CodeModule) As String
    Dim Addin As New Addin.VBAAddin
    Addin.AddErrorHandler(Code, False)
    Return Code.Lines(1, Code.CountOfLines)
  End Function

  Private Shared Function NewModule(ByVal ParamArray Lines As String()) As CodeModule
    Dim Code As CodeModule = New VBProject().VBComponents.Add("Module1").CodeModule
    Code.InsertLines(1, String.Join(vbCrLf, Lines))
    Return Code
  End Function

  <Fact>
  Public Sub BlocksAreIndentedAndLinesNumbered()
    Dim Text As String = Format(NewModule("Sub Count()", "Dim i As Integer", "For i = 1 To 3", "If i = 2 Then", "Debug.Print i", "Else", "x = i", "End If", "Next", "Select Case x", "Case 1", "y = 1", "End Select", "End Sub"))
    ' "11" plus ten spaces fills the same twelve columns as the If's indent, so a number never
    ' shifts the code.
    Assert.Equal(String.Join(vbCrLf, {"Sub Count()", "        On Error GoTo EH", "        Dim i As Integer", "        For i = 1 To 3",
      "11          If i = 2 Then", "                Debug.Print i", "            Else", "12              x = i", "            End If", "        Next",
      "        Select Case x", "        Case 1", "13          y = 1", "        End Select", "        Exit Sub", "EH:",
      "        Debug.Print ""Error in: Module1.Count."" & Erl & vbNewLine & Err.Description", "        Debug.Assert False",
      "        MsgBox ""Error in: Module1.Count."" & Erl & vbNewLine & Err.Description", "End Sub", ""}), Text)
  End Sub

  <Fact>
  Public Sub AnExistingHandlerLabelIsKept()
    Dim Text As String = Format(NewModule("Sub Existing()", "On Error GoTo Fail", "x = 1", "Exit Sub", "Fail:", "y = 2", "End Sub"))
    Assert.DoesNotContain("EH:", Text)
    ' The existing Fail label keeps its name and gets the handler code after it, and only one On
    ' Error GoTo remains.
    Assert.Contains(vbCrLf & "Fail:" & vbCrLf & "        Debug.Print ""Error in: Module1.Existing.""", Text)
    Assert.Equal(1, Text.Split({"On Error GoTo"}, StringSplitOptions.None).Length - 1)
  End Sub

  <Fact>
  Public Sub ProceduresWithoutCodeOrWithLineNumberJumpsGetNoHandler()
    ' A procedure with no statements stays bare, and a numeric jump target is not turned into a
    ' label.
    Dim Text As String = Format(NewModule("Sub Empty()", "End Sub", "", "Sub Numbered()", "On Error GoTo 100", "x = 1", "Exit Sub", "100 MsgBox ""Failed""", "End Sub"))
    Assert.Contains("Sub Empty()" & vbCrLf & "End Sub", Text)
    Assert.DoesNotContain("100:", Text)
  End Sub

  <Fact>
  Public Sub OpenRecordsetCallsAreRewrittenUnlessTheyGiveAnOption()
    Dim Text As String = Format(NewModule("Sub Load(db As Object)", "Set rs = NP.OpenRecordset(db, ""SELECT 1"")", "Set rt = db.OpenRecordset(""T"", dbOpenSnapshot)", "End Sub"))
    ' The NP call form puts db in front and adds dbOpenDynaset, while a call that already gives an
    ' option only gains its line number.
    Assert.Contains("11      Set rs = db.OpenRecordset(""SELECT 1"", dbOpenDynaset)", Text)
    Assert.Contains("12      Set rt = db.OpenRecordset(""T"", dbOpenSnapshot)", Text)
  End Sub

  <Fact>
  Public Sub ASecondRunChangesNothing()
    Dim Code As CodeModule = NewModule("Option Explicit", "", "' Adds", "Public Function Add(a, b)", "Add = a + b", "End Function", "", "Private Sub Show()", "MsgBox Add(1, 2)", "End Sub")
    Dim First As String = Format(Code)
    Assert.Contains("Option Explicit" & vbCrLf & vbCrLf & "' Adds" & vbCrLf & "Public Function Add(a, b)", First)
    Assert.Contains("End Function" & vbCrLf & vbCrLf & "Private Sub Show()", First)
    ' Formatting already formatted code gives the same text, and blank lines and comments between
    ' procedures survive.
    Assert.Equal(First, Format(Code))
  End Sub
End Class

Option Compare Text
''' <summary>
''' Wraps VB procedure bodies in Try/Catch by walking project items, then file code models, then
''' code elements, down to single functions.
''' </summary>
Public Class VSAddin
  Inherits VSAddinBase
  ''' <summary>
  ''' Name under which Commands registers the active-document command.
  ''' </summary>
  Public Const AddTryCatchCommandName As String = "AddTryCatch"
  ''' <summary>
  ''' Typed view of the base Application; a value that cannot convert to DTE2 throws, is reported,
  ''' and the getter returns Nothing.
  ''' </summary>
  Protected Property _Application() As EnvDTE80.DTE2
    Get
      Try
        Return Me.Application
      Catch ex As Exception
        If _ErrMsg.ErrMsg(ex) Then Diagnostics.Debugger.Break()
        Return Nothing
      End Try
    End Get
    Set(ByVal value As EnvDTE80.DTE2)
      Try
        Application = value
      Catch ex As Exception
        If _ErrMsg.ErrMsg(ex) Then Diagnostics.Debugger.Break()
      End Try
    End Set
  End Property

  ''' <summary>
  ''' Typed view of the base AddIn, with the same reporting and Nothing result when the conversion
  ''' fails.
  ''' </summary>
  Protected Property _AddIn() As EnvDTE.AddIn
    Get
      Try
        Return AddIn
      Catch ex As Exception
        If _ErrMsg.ErrMsg(ex) Then Diagnostics.Debugger.Break()
        Return Nothing
      End Try
    End Get
    Set(ByVal value As EnvDTE.AddIn)
      Try
        AddIn = value
      Catch ex As Exception
        If _ErrMsg.ErrMsg(ex) Then Diagnostics.Debugger.Break()
      End Try
    End Set
  End Property

  ''' <summary>
  ''' The user must confirm first because the edits cannot be undone; the module is then added once
  ''' and every top-level item of the project is processed.
  ''' </summary>
  Public Sub AddTryCatchToActiveProject()
    Try
      If _Application Is Nothing Then Exit Sub
      If _Application.ActiveWindow Is Nothing Then Exit Sub
      If _Application.ActiveWindow.Project Is Nothing Then Exit Sub

      Dim Result As MsgBoxResult = MsgBox("Please backup your code 1st. Undo is NOT suported", MsgBoxStyle.OkCancel)
      If Result <> MsgBoxResult.Ok Then Exit Sub

      AddErrMsgModule(_Application.ActiveWindow.Project) 'Add _ErrMsg.vb to the active project, if it does not exist there.

      For Each pi As EnvDTE.ProjectItem In _Application.ActiveWindow.Project.ProjectItems
        AddTryCatch(pi)
      Next
    Catch ex As Exception
      If _ErrMsg.ErrMsg(ex) Then Diagnostics.Debugger.Break()
    End Try
  End Sub

  ''' <summary>
  ''' Without a project, the active document's project gets the module. A failed copy throws, so
  ''' that no code calling the missing ErrMsg is inserted.
  ''' </summary>
  Public Sub AddErrMsgModule(Optional ByVal Project As EnvDTE.Project = Nothing)
    If _Application Is Nothing Then Exit Sub
    If Project Is Nothing Then
      If _Application.ActiveDocument Is Nothing Then Exit Sub
      If _Application.ActiveDocument.ProjectItem Is Nothing Then Exit Sub
      Project = _Application.ActiveDocument.ProjectItem.ContainingProject
    End If

    ' Under Option Compare Text the name test ignores case, so an item named "_ERRMSG.VB" also
    ' counts as present.
    Dim HasErrMsgModule As Boolean
    For Each pi As EnvDTE.ProjectItem In Project.ProjectItems
      If pi.Name = "_ErrMsg.vb" Then
        HasErrMsgModule = True
        Exit For
      End If
    Next
    If Not HasErrMsgModule Then
      ' The module is copied from the folder that holds the add-in assembly.
      Project.ProjectItems.AddFromFileCopy(IO.Path.GetDirectoryName(Me.GetType().Assembly.Location) + "\_ErrMsg.vb")
    End If
    ' Project is passed ByVal, so this clears only the local copy.
    Project = Nothing
  End Sub

  Public Sub AddTryCatchToActiveDocument()
    Try
      If _Application Is Nothing Then Exit Sub
      If _Application.ActiveDocument Is Nothing Then Exit Sub
      If _Application.ActiveDocument.ProjectItem Is Nothing Then Exit Sub

      AddErrMsgModule() 'Add _ErrMsg.vb to the active project, if it does not exist there.

      ' Passing the ProjectItem, not its code model, also reaches any items nested under it.
      AddTryCatch(_Application.ActiveDocument.ProjectItem)
    Catch ex As Exception
      If _ErrMsg.ErrMsg(ex) Then Diagnostics.Debugger.Break()
    End Try
  End Sub

  Public Sub AddTryCatch(ByVal vProjectItem As EnvDTE.ProjectItem)
    Try
      If vProjectItem IsNot Nothing AndAlso vProjectItem.FileCodeModel IsNot Nothing Then
        AddTryCatch(vProjectItem.FileCodeModel)   'add try catch to functions without code in vProjectItem
      End If

      ' Nested items are handled by the same overload, so the walk covers every level below the
      ' item.
      If vProjectItem.ProjectItems IsNot Nothing AndAlso vProjectItem.ProjectItems.Count > 0 Then
        For Each pi As EnvDTE.ProjectItem In vProjectItem.ProjectItems
          AddTryCatch(pi)
        Next
      End If
    Catch ex As Exception
      If _ErrMsg.ErrMsg(ex) Then Diagnostics.Debugger.Break()
    End Try
  End Sub

  Public Sub AddTryCatch(ByVal vFileCodeModel As EnvDTE.FileCodeModel)
    Try
      If vFileCodeModel Is Nothing Then Exit Sub
      If vFileCodeModel.Language <> EnvDTE.CodeModelLanguageConstants.vsCMLanguageVB Then Exit Sub

      ' Elements are taken from last to first, so the lines inserted into a later element lie
      ' below the elements still waiting to be processed.
      For i As Integer = vFileCodeModel.CodeElements.Count To 1 Step -1
        AddTryCatch(vFileCodeModel.CodeElements.Item(i))
      Next
    Catch ex As Exception
      If _ErrMsg.ErrMsg(ex) Then Diagnostics.Debugger.Break()
    End Try
  End Sub

  'sReturn is the string returned in Catch.
  '  Sub procedure has sReturn = "" and a Function has sReturn = the return value of the function.
  Public Sub AddTryCatch(ByVal vCodeFunction As EnvDTE.CodeFunction, ByVal sReturn As String)
    Try
      Dim tpFStart As EnvDTE.TextPoint = vCodeFunction.StartPoint
      Dim tpFEnd As EnvDTE.TextPoint = vCodeFunction.EndPoint
      Dim epEdit As EnvDTE.EditPoint = tpFStart.CreateEditPoint()
      Dim sFunction As String = epEdit.GetLines(tpFStart.Line, tpFEnd.Line + 1)
      Dim sBody As String = ""

      ' The body part runs from the first line after the declaration to the closing End line.
      Dim tpBStart As EnvDTE.TextPoint = vCodeFunction.GetStartPoint(EnvDTE.vsCMPart.vsCMPartBody)
      Dim tpBEnd As EnvDTE.TextPoint = vCodeFunction.GetEndPoint(EnvDTE.vsCMPart.vsCMPartBody)

      epEdit = tpBStart.CreateEditPoint()

      ' A body that ends on or before its start line holds no full line of code to wrap.
      If tpBEnd.Line <= tpBStart.Line Then Exit Sub

      ' GetLines excludes its end line, so sBody holds the body without the End line. The checks
      ' below skip the procedure when any line starts with Try, On Error, 'NoTry or 'NEH followed
      ' by whitespace, or when every line is blank or a comment.
      sBody = epEdit.GetLines(tpBStart.Line, tpBEnd.Line)

      'If it has try catch or no code return
      If vCodeFunction.Name = "New" Then
        ' Constructors are never wrapped.
        Exit Sub
      ElseIf vCodeFunction.Name = "InitializeComponent" Then
        ' InitializeComponent is never wrapped.
        Exit Sub
      ElseIf System.Text.RegularExpressions.Regex.IsMatch(sBody, "(^\s*(Try|On Error|'NoTry|'NEH)\s|\A(^\s*('.*)?\x0d?\n?)*\z)", _
      System.Text.RegularExpressions.RegexOptions.Multiline) Then 'Updated to skip Get/Set Methods that only have comments or and empty line.
        'Try or Comment found. No Change Required
        Exit Sub
      End If

      ' The inserted lines always get eight spaces of indentation, however deeply the procedure is
      ' nested.
      Dim sSpaces = Space(8)
      Dim sTryInsert As String = sSpaces + "Try" + vbCrLf
      ' The Catch calls ErrMsg unqualified, which is why the module is added to the project before
      ' any insertion.
      Dim sCatchInsert As String = sSpaces + "Catch ex As Exception" + vbCrLf + sSpaces + Space(4) + _
          "If ErrMsg(ex) Then Diagnostics.Debugger.Break()" + vbCrLf

      ' Example: for a function returning String, sReturn is two quote characters, so the Catch
      ' gains a Return line with an empty string literal before End Try.
      If Not String.IsNullOrEmpty(sReturn) Then
        sCatchInsert += sSpaces + Space(4) + "Return " + sReturn + vbCrLf
      End If

      sCatchInsert += sSpaces + "End Try" + vbCrLf

      ' The Catch goes in before the body's end line first; inserting at the lower position first
      ' leaves the body's start line number unchanged for the Try insert.
      epEdit.MoveToLineAndOffset(tpBEnd.Line, 1)
      epEdit.Insert(sCatchInsert)
      epEdit.MoveToLineAndOffset(tpBStart.Line, 1)
      epEdit.Insert(sTryInsert)

    Catch ex As Exception
      If _ErrMsg.ErrMsg(ex) Then Diagnostics.Debugger.Break()
    End Try
  End Sub

  Public Sub AddTryCatch(ByVal vCodeElement As EnvDTE.CodeElement)
    Try
      'Recursive Function
      'This funtion calls itself to process functions located in other elements
      'So keep that in mind when editing

      Dim tpAStart As EnvDTE.TextPoint = vCodeElement.GetStartPoint(EnvDTE.vsCMPart.vsCMPartWhole)
      ' The text from the element's start to its body start is its header, which is then used to
      ' decide the return value.
      Dim tpBStart As EnvDTE.TextPoint = vCodeElement.GetStartPoint(EnvDTE.vsCMPart.vsCMPartBody)
      Dim sCode As String = ""

      If tpAStart.Line < tpBStart.Line Then
        sCode = tpAStart.CreateEditPoint.GetText(tpBStart)
      End If

      ' Example: "Public Function F() As String" matches with ReturnValue "Function" and finds ")
      ' As String", so sReturn is an empty string literal. "Private Sub S()" leaves ReturnValue
      ' empty, so sReturn stays empty and no Return line is added.
      If vCodeElement.Kind = EnvDTE.vsCMElement.vsCMElementFunction Then
        'Find the returntype for the Code Function. 
        Dim strPattern As String = "^\s*((Public|Private|Friend|Protected|Overridable|NotOverridable|Overrides|Overloads|Shadows|Shared)\s)*"
        strPattern += "(Sub|Set|(?'ReturnValue'Function|Get))\b"

        Dim sReturn As String = ""
        Dim ma As System.Text.RegularExpressions.Match = _
            System.Text.RegularExpressions.Regex.Match(sCode, strPattern, System.Text.RegularExpressions.RegexOptions.Multiline)

        ' When the header does not match the pattern, the function is not wrapped here and only
        ' its Children are walked.
        If ma IsNot Nothing AndAlso ma.Success Then
          Dim sFunctionType As String = ma.Groups("ReturnValue").Value
          If Not String.IsNullOrEmpty(sFunctionType) Then 'Is a function.
            strPattern = "\) As String\b" 'Find if function returns type string

            ma = System.Text.RegularExpressions.Regex.Match(sCode, strPattern, System.Text.RegularExpressions.RegexOptions.Multiline)
            If ma IsNot Nothing AndAlso ma.Success Then
              sReturn = StrDup(2, """"c) 'Return String 
            Else
              sReturn = "Nothing" 'Return Nothing
            End If
          End If
          AddTryCatch(CType(vCodeElement, EnvDTE.CodeFunction), sReturn)
          Exit Sub
        End If
      End If

      ' Classes, modules and namespaces reach their members through this recursion, again from
      ' last child to first.
      If vCodeElement.Children IsNot Nothing AndAlso vCodeElement.Children.Count > 0 Then
        For i As Integer = vCodeElement.Children.Count To 1 Step -1
          AddTryCatch(vCodeElement.Children.Item(i))
        Next
      End If
    Catch ex As Exception
      If _ErrMsg.ErrMsg(ex) Then Diagnostics.Debugger.Break()
    End Try
  End Sub

  ''' <summary>
  ''' Yields one command bound to AddTryCatchToActiveDocument; the base constructor collects it into
  ''' AddinCommands.
  ''' </summary>
  Protected Overrides Iterator Function Commands() As IEnumerable(Of CommandInfo)
    'Another option would have been to make an abstract function such as _CommandsInfo that would need to be overridden in the derived class
    Yield New VSCommandInfo(AddressOf AddTryCatchToActiveDocument, AddTryCatchCommandName, _
        "Add Try Catch", "Add Try Catch Blocks to code")
  End Function
  ''' <summary>
  ''' The command is supported only when the active window's item has a VB code model; otherwise
  ''' False is returned, and if it has one the base class decides.
  ''' </summary>
  Public Overrides Function IsSuported(ByVal commandName As String) As Boolean
    On Error Resume Next
    If _Application Is Nothing Then Return False
    If _Application.ActiveWindow Is Nothing Then Return False
    If _Application.ActiveWindow.ProjectItem Is Nothing Then Return False
    If _Application.ActiveWindow.ProjectItem.FileCodeModel Is Nothing Then Return False
    If _Application.ActiveWindow.ProjectItem.FileCodeModel.Language <> EnvDTE.CodeModelLanguageConstants.vsCMLanguageVB Then Return False

    Return MyBase.IsSuported(commandName)
  End Function

End Class

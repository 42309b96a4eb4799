' Reformats VBA code in the editor and adds a standard error handler to each procedure.
' AddErrorHandler, the command Commands yields, reads a module's text; GetProcedures splits it,
' the text overload of AddErrorHandlerToProcedure carves each piece with one large regex, and the
' Match overload re-indents, numbers lines and inserts the handler, after which the module is
' rewritten only if its text changed. ErrorHandlerLabel is shared state: a procedure's own On
' Error GoTo label replaces it, and the value carries into later procedures and modules. Static
' regexes are built on first use, and = and <> on strings ignore case under Option Compare Text.
Option Compare Text

Imports System.Text.RegularExpressions
Imports Microsoft.Office.Core
Imports Microsoft.Vbe.Interop
Imports VBAExtend.Tools
Imports System.ComponentModel

Namespace Addin

    <Category("VBAAddin"),
    DisplayName("VBA code formater & error handler"),
    Description("VBA code formater & error handler"),
    Global.System.Runtime.InteropServices.GuidAttribute("AAA00961-7605-8392-AAAA-000000000030"),
    Global.System.Runtime.InteropServices.ClassInterfaceAttribute(Global.System.Runtime.InteropServices.ClassInterfaceType.AutoDual)> _
    Partial Public Class VBAAddin
        Inherits Global.VBAExtend.VBAAddinBase

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Any exception from the base connection is reported here instead of reaching the host;
        ''' the debugger breaks only when the reporter returns True.
        ''' </summary>
        Protected Overrides Sub OnConnection(ByVal vApplication As Object, ByVal ConnectMode As Extensibility.ext_ConnectMode, ByVal addInInst As Object, ByRef custom As System.Array)
            Try
                ' The base guards against a second connection.
                MyBase.OnConnection(vApplication, ConnectMode, addInInst, custom)
            Catch ex As Exception
                If _ErrMsg.ErrMsg(ex) Then System.Diagnostics.Debugger.Break()
            End Try
        End Sub

        ''' <summary>
        ''' Yields a single command that binds AddErrorHandler to the caption "Add error handler".
        ''' </summary>
        Protected Overrides Iterator Function Commands() As System.Collections.Generic.IEnumerable(Of CommandInfo)
            Yield New VBACommandInfo(AddressOf AddErrorHandler, "Add error handler")
        End Function

        ''' <summary>
        ''' Returns "" both when no shared add-in instance exists and when reading its name throws,
        ''' so callers cannot tell the two cases apart.
        ''' </summary>
        Function ApplicationName() As String
            Try
                If OfficeSharedAddin.Instance Is Nothing Then Return ""
                Return OfficeSharedAddin.Instance.ApplicationName
            Catch ex As Exception
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' Label used in the generated On Error GoTo and handler lines. AddErrorHandlerToProcedure
        ''' overwrites it with the first On Error GoTo label it finds in a procedure and never
        ''' resets it, so a label such as Err_Handler, once seen, is used for every later procedure.
        ''' </summary>
        Private ErrorHandlerLabel As String = "EH"

        ''' <summary>
        ''' Builds the left margin of a code line at 4 spaces per tab. With a line number, the
        ''' number is written first and padded to the same width, so tabs 2 and number 11 give "11"
        ''' plus 6 spaces, 8 characters in all, matching an unnumbered line's 8 spaces. The number
        ''' must be no wider than the margin. Negative tab counts become 0.
        ''' </summary>
        Private Function PreSpaces(ByVal CurrentPreCodeTabs As Integer,
                                   Optional ByVal CurrentLineNumber As Integer = 0) As String
            If CurrentPreCodeTabs < 0 Then CurrentPreCodeTabs = 0
            If CurrentLineNumber > 0 Then
                Dim sLineNumber As String
                sLineNumber = Trim(CurrentLineNumber)
                Return sLineNumber & Space(4 * CurrentPreCodeTabs - Len(sLineNumber))
            Else
                Return Space(CurrentPreCodeTabs * 4)
            End If
        End Function


        ''' <summary>
        ''' These flags are read only when the Static regexes are first built. The first sets
        ''' Compiled on the procedure splitter and the second on the line splitter, so changing them
        ''' later does not affect regexes that already exist.
        ''' </summary>
        Private Property CompileManyMatchesRegex As Boolean = True
        Private Property CompileManyTimesCalledWithManyMatchesRegex As Boolean = False


        ''' <summary>
        ''' Splits module text so that each piece after the first starts at a procedure declaration,
        ''' together with the comment and blank lines directly above it. The first piece holds
        ''' whatever precedes the first procedure and is empty if the text starts with one. Returns
        ''' Nothing when splitting would lose text or when an exception is reported.
        ''' </summary>
        Private Function GetProcedures(ByVal ModuleOrClassText As String) As String()
            Try
                Dim SpliterOptions As RegexOptions = RegexOptions.Multiline Or RegexOptions.ExplicitCapture
                If Me.CompileManyMatchesRegex Then SpliterOptions = SpliterOptions Or RegexOptions.Compiled

                ' Matches a run of full-line comments followed by the start of a Sub, Function or
                ' Property declaration at a line start. The pattern has no IgnoreCase, so the
                ' keywords must match this capitalisation.
                Static Spliter As Regex = New Regex _
                    ("(?<Spliter>" _
                   & "(^\s*\'.*\r\n)*" _
                   & "^\s*((Public|Private|Friend)\s)?(Static\s)?(Sub|Function|Property)\s" _
                   & ")" _
                   , SpliterOptions)

                ' Each match is prefixed with CRLF plus "..." and the text is then split on that
                ' marker, which removes it again. Example: "Option Explicit\r\n' note\r\nSub
                ' A()..." becomes "Option Explicit\r\n" and "' note\r\nSub A()...".
                Dim Procedures As String() = Split(Spliter.Replace(ModuleOrClassText, vbCrLf & "..." & "${Spliter}"), vbCrLf & "...")
                ' Rejoining the pieces must rebuild the input exactly. If the module already
                ' contains CRLF followed by "...", Split removes that text too and the check
                ' fails.
                If Join(Procedures, "") <> ModuleOrClassText Then
                    _ErrMsg.ErrMsg("Error in spliting procedures", True, "", False)
                    Return Nothing
                End If

                Return Procedures

            Catch ex As Exception
                If _ErrMsg.ErrMsg(ex) Then System.Diagnostics.Debugger.Break()
                GetProcedures = Nothing
            End Try
        End Function

        ''' <summary>
        ''' Processes every piece from GetProcedures and concatenates the results. It is all or
        ''' nothing: if any procedure reports failure with "-", or if GetProcedures returned Nothing
        ''' (the loop then throws and the catch runs), the original text is returned.
        ''' </summary>
        Private Function AddErrorHandlerToModuleOrClass(ByVal ModuleOrClassName As String, ByVal ModuleOrClassText As String) As String
            Try
                Dim Procedures As String() = GetProcedures(ModuleOrClassText)
                Dim NewModuleOrClassText As String = ""
                Dim Procedure As String
                Dim NewProcedure As String
                For Each Procedure In Procedures
                    NewProcedure = AddErrorHandlerToProcedure(ModuleOrClassName, Procedure)
                    If NewProcedure = "-" Then Return ModuleOrClassText
                    NewModuleOrClassText &= NewProcedure
                    ' DoEvents between procedures lets the editor process its messages during long
                    ' modules.
                    System.Windows.Forms.Application.DoEvents()
                Next
                ' Trailing spaces, CRs and LFs are trimmed the same way AddErrorHandler trims the
                ' old text, so an unchanged module compares equal.
                Return NewModuleOrClassText.TrimEnd(" " & vbCrLf)
            Catch ex As Exception
                If _ErrMsg.ErrMsg(ex) Then System.Diagnostics.Debugger.Break()
                Return ModuleOrClassText
            End Try
        End Function

        ''' <summary>
        ''' Carves one piece from GetProcedures into named groups and passes the Match on. Pieces
        ''' with no procedure, such as the module header, fail to match and come back unchanged.
        ''' Returns "-" on an exception so that the whole module is left as it was.
        ''' </summary>
        Private Function AddErrorHandlerToProcedure(ByVal sCodeModuleName As String, ByVal ProcedureText As String) As String
            Try

                ' The match is anchored at a line start with an optional line number and colon. It
                ' is case-sensitive, unlike the procedure regex.
                Dim ErrorHandlerLabelMatch As Match = Regex.Match(ProcedureText, "^\d*:?\s*On\sError\sGoTo\s(?<EH>\w+)", RegexOptions.Multiline)

                If ErrorHandlerLabelMatch IsNot Nothing _
                   AndAlso ErrorHandlerLabelMatch.Success _
                   AndAlso ErrorHandlerLabelMatch.Groups("EH") IsNot Nothing _
                   AndAlso Not String.IsNullOrEmpty(ErrorHandlerLabelMatch.Groups("EH").Value) Then
                    ErrorHandlerLabel = ErrorHandlerLabelMatch.Groups("EH").Value
                End If

                ' This string is used with IgnorePatternWhitespace, so its CRLFs and spaces are
                ' layout only and real line breaks are written as \r\n. Pre is everything before
                ' the declaration. Declaration runs to the first CRLF not preceded by "_", so
                ' continued declarations stay whole. Code holds the leading Dim, comment, CLog,
                ' label, Exit, Debug and On Error lines, then ActiveCode, then an optional handler
                ' part that starts at an Exit line followed by the label or a name ending in _Err.
                ' End is the End line, and Footer is the rest.
                Dim ProcedureRegexString As String =
                    "\A(?<Pre>.*)" & vbCrLf _
                    & "^(?-s:\s*)?(?<Declaration>" _
                    & "((Public|Private|Friend)\s)?(Static\s)?" & vbCrLf _
                    & "(?<Type>Sub|Function|Property)(\s(?<SubType>Get|Let|Set))?" & vbCrLf _
                    & "\s(?<Name>\S+?)\(.*?(?<!_))\r\n" & vbCrLf _
                    & "((?<Code>" & vbCrLf _
                    & "   (^\d*:?(?-s:\s*)(On\sError\sGoTo\s|'|Dim|CLog|" & ErrorHandlerLabel & ":|Exit|Debug)\b.*?(?<!_)\r\n)*" _
                    & vbCrLf _
                    & "   (?<ActiveCode>.*?)" & vbCrLf _
                    & "   (?<EH>^\d*:?(?-s:\s*)?Exit\s\S+\s+(" & ErrorHandlerLabel & "|\S+_Err):(?-s:\s*)?\r\n" & vbCrLf _
                    & "       (?<EHCode>.*?)" & vbCrLf _
                    & "       ((?<ErrPrint>^\d*:?(?-s:\s*)?Debug.Print\s" & """Error\sin.*?)\r\n)?" & vbCrLf _
                    & "       ((?<ErrMsgBox>^\d*:?(?-s:\s*)?(Call\s)?MsgBox(\(|\s)?" & """Error\sin.*?)\r\n)?" & vbCrLf _
                    & "   )?" & vbCrLf _
                    & ")\r\n)?" & vbCrLf _
                    & "\s*(?<End>End\s(Sub|Property|Function)).*?((?<!_)\r\n|\z)" & vbCrLf _
                    & "(?<Footer>.*)\z"

                ' Static, so the pattern is built from ErrorHandlerLabel as it stood on the first
                ' call. Later label changes reach the lines the other overload generates and
                ' compares, but not this pattern.
                Static ProcedureRegex As Regex = New Regex(ProcedureRegexString, RegexOptions.IgnoreCase _
                                                           Or RegexOptions.Multiline _
                                                           Or RegexOptions.ExplicitCapture _
                                                           Or RegexOptions.Singleline _
                                                           Or RegexOptions.IgnorePatternWhitespace)

                Dim ProcedureMatch As Match
                ProcedureMatch = ProcedureRegex.Match(ProcedureText)

                If ProcedureMatch Is Nothing OrElse Not ProcedureMatch.Success Then Return ProcedureText

                ' A match that does not span the whole piece is reported, but processing goes on
                ' with it.
                If ProcedureText <> ProcedureMatch.Groups(0).Value Then _ErrMsg.ErrMsg("ProcedureText <> ProcedureMatch.Groups(0).Value", True, "", False)

                Return AddErrorHandlerToProcedure(sCodeModuleName, ProcedureMatch)

            Catch ex As Exception
                If _ErrMsg.ErrMsg(ex) Then System.Diagnostics.Debugger.Break()
                Return "-"
            End Try
        End Function


        ''' <summary>
        ''' Rebuilds a matched procedure. It splits the Code group into logical lines, strips old
        ''' numbers and indentation, and classifies each line by its first keyword to choose its
        ''' indent and whether it gets a line number. It then adds the standard handler and
        ''' reassembles Pre, Declaration, code, End and Footer. Returns the original text when the
        ''' rebuilt lines equal the old ones apart from trailing spaces and letter case, and "-" on
        ''' an exception.
        ''' </summary>
        Private Function AddErrorHandlerToProcedure(ByVal sCodeModuleName As String, ByVal ProcedureMatch As Match) As String
            Try

                Dim AddErrorHandler As Boolean = True

                Dim RegexOption As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.ExplicitCapture

                Static GoToLineRegex As Regex = New Regex _
                    ("\bGoTo\s\d+" _
                     , RegexOption)

                Static OnErrorGoToRegex As Regex = New Regex _
                    ("On\sError\sGoTo" _
                     , RegexOption)


                Dim ProcedureText As String = ProcedureMatch.Groups(0).Value

                ' A procedure that already has any On Error GoTo, including On Error GoTo 0, or
                ' any GoTo to a line number gets no new handler or On Error line. Its lines are
                ' still re-indented and renumbered.
                If GoToLineRegex.IsMatch(ProcedureText) _
                    OrElse OnErrorGoToRegex.IsMatch(ProcedureText) Then
                    AddErrorHandler = False
                End If

                Dim ActiveCodeGroup As Group = ProcedureMatch.Groups("ActiveCode")
                Dim CodeGroup As Group = ProcedureMatch.Groups("Code")
                ' When the Code group or ActiveCode is empty, as for a procedure with no body
                ' lines, the text is returned unchanged.
                If CodeGroup Is Nothing OrElse String.IsNullOrEmpty(CodeGroup.Value) Then Return ProcedureText
                If ActiveCodeGroup Is Nothing OrElse String.IsNullOrEmpty(ActiveCodeGroup.Value) Then Return ProcedureText

                ' The Type group keeps the spelling in the source, so every Property, whether Get,
                ' Let or Set, yields "Exit Property".
                Dim ExitProcedure As String = "Exit " & ProcedureMatch.Groups("Type").Value
                Dim ProcedureName As String = ProcedureMatch.Groups("Name").Value
                Dim SplitRegexOption As RegexOptions = RegexOptions.None
                If Me.CompileManyTimesCalledWithManyMatchesRegex Then SplitRegexOption = RegexOptions.Compiled
                Static SplitRegex As Regex = New Regex( _
                     "(?<!_)\r\n", SplitRegexOption)
                ' Splits on CRLFs not preceded by "_", so a statement continued with " _" over
                ' several physical lines stays one element and is numbered once.
                Dim Codes As String() = SplitRegex.Split(CodeGroup.Value)


                If Codes Is Nothing OrElse Codes.Length = 0 _
                    Then _ErrMsg.ErrMsg("Matches Is Nothing OrElse Matches.Count = 0", False, "", False) : Return ProcedureText

                ' Numbering starts at 11 in every procedure and rises by one per numbered line.
                ' These are the numbers that Erl reports in the handler.
                Dim iLineNumber As Integer = 11
                ' Builds a VBA expression rather than a literal. For module Module1 and procedure
                ' Foo it is "Error in: Module1.Foo." & Erl & vbNewLine & Err.Description.
                Dim ERRCaption As String = """Error in: " _
                                            & sCodeModuleName _
                                            & "." _
                                            & ProcedureName _
                                            & ".""" _
                                            & " & Erl" _
                                            & " & vbNewLine" _
                                            & " & Err.Description"

                Dim ActiveMsg As String = Space(8) & "MsgBox " & ERRCaption
                Dim InForm As String = Space(8) & "Debug.Print " & ERRCaption
                Dim OnErrStatement As String = "On Error GoTo " & ErrorHandlerLabel


                Dim ErrCodeLines As String = Space(8) & ExitProcedure & vbCrLf _
                    & ErrorHandlerLabel & ":" & vbCrLf _
                    & InForm & vbCrLf _
                    & Space(8) & "Debug.Assert False" & vbCrLf _
                    & ActiveMsg

                ' Current block depth in tabs. Two tabs (8 characters) is also the width of the
                ' line-number column, and closing keywords never take the depth below 2.
                Dim NextPreTabs As Integer = 2
                ' Multiline and Singleline are added only for the line-level regexes built inside
                ' the loop.
                RegexOption = (RegexOption _
                               Or RegexOptions.Multiline _
                               Or RegexOptions.Singleline)


                For i As Integer = 0 To Codes.Length - 1

                    Static GetLineMatchRegex As Regex = _
                        New Regex( _
                        "^\d*:?\s*(?<Line>.*)\s*$" _
                        , RegexOption)
                    ' Strips a leading line number, optional colon and indentation. Example: "12
                    ' x = 1" becomes "x = 1".
                    Dim CodeLine As String = GetLineMatchRegex.Replace(Codes(i), "${Line}", RegexOption)

                    If String.IsNullOrEmpty(CodeLine) Then CodeLine = ""

                    ' Takes the first word of a statement after an optional "Call " and any dotted
                    ' qualifiers, keeping "End " and "On " as part of it. Examples: "Debug.Print
                    ' x" gives "Print", "Debug.Assert False" gives "Assert", "End If" gives "End
                    ' If", "On Error GoTo EH" gives "On Error", and a comment gives "'".
                    Static KeyWordMatchRegex As Regex = _
                        New Regex( _
    "^(Call\s)?\.?([_A-Za-z]\w*\.)*(?<KeyWord>REM\b|'|(End\s|On\s)?[_A-Za-z]\w*)?.*$" _
    , RegexOption)

                    Dim LineKeyWord As String = KeyWordMatchRegex.Replace(CodeLine, "${KeyWord}", RegexOption)
                    If LineKeyWord Is Nothing Then LineKeyWord = ""

                    Dim iNextPreTabs As Integer = 0
                    Dim iPreTabs As Integer = 0

                    ' Under Option Compare Text these cases match regardless of letter case. Each
                    ' case sets iNextPreTabs, the indent in tabs, and iPreTabs, which is passed to
                    ' PreSpaces as the line number; 0 means no number.
                    Select Case LineKeyWord
                        Case ""
                            If CodeLine = "" Then 'Empty line
                                iNextPreTabs = 0
                                iPreTabs = 0
                            Else
                                ' Non-empty lines with no recognisable keyword are numbered at the
                                ' current indent.
                                iNextPreTabs = NextPreTabs
                                iPreTabs = iLineNumber
                                iLineNumber += 1
                            End If

                        Case ErrorHandlerLabel & ":"
                            iNextPreTabs = 0
                            iPreTabs = 0

                        ' Declarations, comments, Exit and On Error lines stay unnumbered, so Erl
                        ' never points at them.
                        Case "'", "Dim", "Exit", "On Error"
                            iNextPreTabs = NextPreTabs
                            iPreTabs = 0

                        ' Set statements are numbered, and an OpenRecordset call that has no
                        ' option argument gets dbOpenDynaset appended.
                        Case "Set"
                            iNextPreTabs = NextPreTabs
                            iPreTabs = iLineNumber
                            iLineNumber += 1

                            ' This regex is rebuilt on every Set line. It accepts both "Set rs =
                            ' NP.OpenRecordset(db, sql)" and "Set rs = db.OpenRecordset(sql)" and
                            ' writes either as the second form. For example, "Set rs =
                            ' db.OpenRecordset(sSQL)" becomes "Set rs = db.OpenRecordset(sSQL,
                            ' dbOpenDynaset)". A call that already passes an option is left alone,
                            ' judged by the group that scOption names.
                            Dim ReplaceOpenRecordsetRegex As New Regex _
                                ("^Set\s(?<rs>\w+)\s=\s(NP\.OpenRecordset\(" _
                                 & "((?<db>\w+)\,\s)" _
                                 & "|" _
                                 & "((?<db>\w+)\.OpenRecordset\()" _
                                 & ")" _
                                 & "(?<SQL>.*?)" _
                                 & "(,\s(?<Option>\S+))?" _
                                 & "\)$" _
                                 , RegexOptions.IgnoreCase Or RegexOptions.ExplicitCapture Or RegexOptions.IgnorePatternWhitespace)

                            Dim ReplaceOpenRecordsetMatch As Match = ReplaceOpenRecordsetRegex.Match(CodeLine)

                            If ReplaceOpenRecordsetMatch IsNot Nothing AndAlso ReplaceOpenRecordsetMatch.Success Then
                                If ReplaceOpenRecordsetMatch.Groups(scOption) Is Nothing OrElse String.IsNullOrEmpty(ReplaceOpenRecordsetMatch.Groups(scOption).Value) Then
                                    CodeLine = ReplaceOpenRecordsetRegex.Replace(CodeLine, "Set ${rs} = ${db}.OpenRecordset(${SQL}, dbOpenDynaset)")
                                End If
                            End If

                        ' An existing error MsgBox containing the quoted "Error in: text is
                        ' replaced wholesale by the standard one, so the caption reflects the
                        ' current module and procedure names. Other MsgBox calls are ordinary
                        ' numbered lines. Contains is case-sensitive here.
                        Case "MsgBox"
                            If CodeLine.Contains("""Error in:") Then
                                iNextPreTabs = 0
                                iPreTabs = 0
                                CodeLine = ActiveMsg
                            Else
                                iNextPreTabs = NextPreTabs
                                iPreTabs = iLineNumber
                                iLineNumber += 1
                            End If

                        ' Debug.Print and Debug.Assert lines are unnumbered. An existing
                        ' Debug.Print "Error in: line is replaced by the standard one, and
                        ' StartsWith is case-sensitive here.
                        Case "Print", "Assert"

                            If CodeLine.StartsWith("" & "Debug.Print ""Error in:") Then
                                iNextPreTabs = 0
                                iPreTabs = 0
                                CodeLine = InForm
                            Else
                                iNextPreTabs = NextPreTabs
                                iPreTabs = 0
                            End If

                        ' Closing a block lowers the depth first, so the closing line sits at the
                        ' opener's level. For example, For at depth 2 raises the body to 3, and
                        ' Next returns to 2.
                        Case "End If", "End Select", "End With", "Next", "Loop", "Wend"
                            If NextPreTabs > 2 Then NextPreTabs -= 1
                            iNextPreTabs = NextPreTabs
                            iPreTabs = 0

                        ' Case, Else and ElseIf sit one tab left of the block body, at the level
                        ' of the Select or If line.
                        Case "Case", "Else", "ElseIf"
                            iNextPreTabs = NextPreTabs - 1
                            iPreTabs = 0

                        ' Block openers are not numbered and raise the depth for the lines that
                        ' follow. If is handled in Case Else, because only a line ending in Then
                        ' opens a block.
                        Case "Do", "Select", "For", "With", "While"
                            iNextPreTabs = NextPreTabs
                            iPreTabs = 0
                            NextPreTabs += 1

                        ' LogMessage calls go to a fixed 7-tab (28-space) indent without a number,
                        ' whatever the current depth.
                        Case "LogMessage"
                            iNextPreTabs = 7
                            iPreTabs = 0

                        ' A procedure boundary inside the Code group is reported, and numbering
                        ' restarts at 11.
                        Case "End Sub", "End Function", "End Property", "Private", "Public", "Friend", "Sub", "Function", "Property"
                            _ErrMsg.ErrMsg("Mixed Procedures", False, "", False)
                            iNextPreTabs = 0
                            iPreTabs = 0
                            iLineNumber = 11

                        Case Else


                            ' Only a block If ending in "Then" is numbered and raises the depth. A
                            ' single-line "If x Then y = 1" falls through to the last branch.
                            ' EndsWith is case-sensitive.
                            If CodeLine.EndsWith("Then") Then
                                iNextPreTabs = NextPreTabs
                                iPreTabs = iLineNumber
                                NextPreTabs += 1
                                iLineNumber += 1
                            ElseIf CodeLine.EndsWith(":") Then
                                iNextPreTabs = 0
                                iPreTabs = 0
                            Else
                                iNextPreTabs = NextPreTabs
                                iPreTabs = iLineNumber
                                iLineNumber += 1
                            End If
                    End Select


                    ' Rebuilds the line as margin plus stripped statement; for example, number 11
                    ' at depth 2 gives "11      x = 1".
                    If iNextPreTabs <> -1 OrElse String.IsNullOrEmpty(Codes(i)) Then
                        Codes(i) = PreSpaces(iNextPreTabs, iPreTabs) & CodeLine
                    End If
                    Static MultiLine As Regex = New Regex("_\r\n(?<s>\s*)")
                    ' Continuation lines of a multi-line statement are re-indented one tab deeper
                    ' than the statement, so at depth 2 each " _" break is followed by 12 spaces.
                    Codes(i) = MultiLine.Replace(Codes(i), "_" & vbCrLf & PreSpaces(iNextPreTabs + 1))

                Next


                ' The test looks for the label text anywhere in the procedure. Without it, the
                ' standard exit, label, Print, Assert and MsgBox block goes after the last line,
                ' unless the procedure has its own On Error GoTo or GoTo line number.
                If AddErrorHandler AndAlso Not ProcedureText.Contains(ErrorHandlerLabel & ":") Then Codes(UBound(Codes)) &= vbCrLf & ErrCodeLines

                ' Finds the last element equal to the label with its colon, defaulting to the last
                ' element. The block below runs only when the joined text has the label at a line
                ' start.
                Dim EHLineNumber As Integer = UBound(Codes)
                For i As Integer = UBound(Codes) To 0 Step -1
                    If Codes(i) = ErrorHandlerLabel & ":" Then
                        EHLineNumber = i
                        Exit For
                    End If
                Next
                ' The presence checks below run against this joined text, taken before any lines
                ' are added.
                Dim NewCodes As String = Join(Codes, vbCrLf)

                ' With the label on its own line, missing Print, Assert and MsgBox lines are added
                ' right after it. On Error GoTo goes first unless the procedure has its own On Error
                ' GoTo or GoTo line number, or On Error Resume Next.
                If NewCodes.Contains(vbCrLf & ErrorHandlerLabel & ":") Then
                    If Not NewCodes.Contains(InForm.Trim) Then Codes(EHLineNumber) &= vbCrLf & InForm
                    If Not NewCodes.Contains("Debug.Assert False") Then Codes(EHLineNumber) &= vbCrLf & Space(8) & "Debug.Assert False"
                    If Not NewCodes.Contains(ActiveMsg.Trim) Then Codes(EHLineNumber) &= vbCrLf & ActiveMsg
                    ' The On Error line goes in front of the first code line, at 8 spaces.
                    If AddErrorHandler AndAlso Not NewCodes.Contains(OnErrStatement) AndAlso Not NewCodes.Contains("On Error Resume Next") Then Codes(0) = PreSpaces(2) & OnErrStatement & vbCrLf & Codes(0)
                End If


                ' Reassembles the procedure. The old handler lines were part of the Code group, so
                ' they come back only through Codes.
                NewCodes = ""
                If ProcedureMatch.Groups("Pre") IsNot Nothing AndAlso Not String.IsNullOrEmpty(ProcedureMatch.Groups("Pre").Value) Then NewCodes = ProcedureMatch.Groups("Pre").Value

                NewCodes &= ProcedureMatch.Groups("Declaration").Value & vbCrLf _
                    & Join(Codes, vbCrLf) & vbCrLf _
                    & ProcedureMatch.Groups("End").Value & vbCrLf

                If ProcedureMatch.Groups("Footer") IsNot Nothing AndAlso Not String.IsNullOrEmpty(ProcedureMatch.Groups("Footer").Value) Then
                    NewCodes &= ProcedureMatch.Groups("Footer").Value & vbCrLf
                End If

                ' Compares old and new text line by line, ignoring outer spaces and blank lines
                ' and each line's trailing spaces; = ignores case here. Any difference in line
                ' count or content returns the new text. Otherwise the original is returned, so an
                ' unchanged procedure keeps its exact text.
                Dim OldProcedureText As String() = Split(ProcedureText.Trim(" " & vbCrLf), vbCrLf)
                Codes = Split(NewCodes.Trim(" " & vbCrLf), vbCrLf)

                If UBound(Codes) > UBound(OldProcedureText) Then Return NewCodes
                If UBound(Codes) < UBound(OldProcedureText) Then Return NewCodes

                For i As Integer = 0 To UBound(Codes)
                    If Not Codes(i).TrimEnd() = OldProcedureText(i).TrimEnd() Then Return NewCodes
                Next

                Return ProcedureText

            Catch ex As Exception
                If _ErrMsg.ErrMsg(ex) Then System.Diagnostics.Debugger.Break()
                Return "-"
            End Try


        End Function

        ''' <summary>
        ''' Returns the whole module as one string, or "" if reading fails.
        ''' </summary>
        Private Function CodeModuleText(ByVal CodeModule As CodeModule) As String
            Try
                Return CodeModule.Lines(1, CodeModule.CountOfLines)
            Catch ex As Exception
                If _ErrMsg.ErrMsg(ex) Then System.Diagnostics.Debugger.Break()
                Return ""
            End Try
        End Function


        ''' <summary>
        ''' Runs AddErrorHandler on every component of the active project after an OK/Cancel prompt
        ''' that defaults to Cancel. Per-component exceptions are swallowed so that one failing
        ''' component does not stop the rest. Per-module messages are turned off, so only a single
        ''' "Done" is shown. ErrorHandlerLabel carries over from one module to the next.
        ''' </summary>
        Private Sub AddErrorHandlerToProject()
            Try


                Dim Yes As MsgBoxResult = MsgBox("This will reformate all code in VB project, undo is not suported", MsgBoxStyle.OkCancel Or MsgBoxStyle.DefaultButton2)
                If Yes <> MsgBoxResult.Ok Then Return


                Dim VBInstance As VBProject = Application.ActiveVBProject
                If VBInstance Is Nothing Then Return
                Dim Component As Object
                Dim CodeModule As CodeModule
                For Each Component In VBInstance.VBComponents
                    Try
                        CodeModule = CType(Component, VBComponent).CodeModule
                        _ErrMsg.ErrMsg("m02", False, "", False)
                        Me.AddErrorHandler(CodeModule, False)
                        System.Windows.Forms.Application.DoEvents()
                    Catch ex As Exception
                    End Try
                Next


                MsgBox("Done")

            Catch ex As Exception
                If _ErrMsg.ErrMsg(ex) Then System.Diagnostics.Debugger.Break()

            End Try
        End Sub

        ''' <summary>
        ''' With no module passed in, uses the active code pane and, because the parameter is ByRef,
        ''' hands that pane's module back to the caller. The module text is replaced only if the
        ''' processed text differs. Since the comparison ignores case, a change in letter case alone
        ''' is never written.
        ''' </summary>
        Public Sub AddErrorHandler(Optional ByRef CodeModule As CodeModule = Nothing, Optional ByVal bShowMsg As Boolean = True)

            Try
                Dim CodePane As CodePane = Nothing
                ' A module passed in is processed through its own pane; otherwise the active code
                ' pane is required.
                If Application IsNot Nothing AndAlso CodeModule Is Nothing Then
                    CodePane = Application.ActiveCodePane
                ElseIf CodeModule IsNot Nothing Then
                    CodePane = CodeModule.CodePane
                End If

                If CodePane Is Nothing Then
                    If _ErrMsg.DebugInVisualStudio Then System.Diagnostics.Debugger.Break()
                    MsgBox("Please select a code window")
                    Return
                End If

                If CodeModule Is Nothing Then CodeModule = CodePane.CodeModule


                Dim OldModuleText As String = CodeModuleText(CodeModule).TrimEnd(" " & vbCrLf)
                Dim ModuleText As String
                ModuleText = AddErrorHandlerToModuleOrClass(CodeModule.Name, OldModuleText)

                If OldModuleText <> ModuleText Then
                    ' Every line is deleted and the new text is inserted in a single call.
                    CodeModule.DeleteLines(1, CodeModule.CountOfLines)
                    CodeModule.InsertLines(1, ModuleText)
                End If

                If bShowMsg Then

                    If OldModuleText = ModuleText Then
                        MsgBox("No Change")
                    Else
                        MsgBox("Done")
                    End If
                End If
            Catch ex As Exception
                If _ErrMsg.ErrMsg(ex) Then System.Diagnostics.Debugger.Break()
            End Try
        End Sub

        ''' <summary>
        ''' Returns the button captioned sCaption on the Add-Ins command bar. It reuses an existing
        ''' button with that caption, compared without regard to case, or adds a new one, then makes
        ''' it visible and enabled. A missing application or bar yields Nothing, and so does each
        ''' step that throws, after it is reported.
        ''' </summary>
        Private Function AddToAddInCommandBar(ByVal sCaption As String) As CommandBarButton
            Try
                If Application Is Nothing Then Return Nothing
                Dim AddInCommandBar As CommandBarButton = Nothing
                Dim CommandBar As CommandBar = Nothing
                Dim oCommandBarControl As CommandBarControl

                Try
                    CommandBar = Application.CommandBars("Add-Ins")
                Catch ex As Exception
                    _ErrMsg.ErrMsg("VBInstance.CommandBars Is Not Accessed", False, "", False)
                    _ErrMsg.ErrMsg(ex)
                    Return Nothing
                End Try

                If CommandBar Is Nothing Then Return Nothing

                ' Reading Controls.Count only checks that the controls collection can be accessed
                ' before it is enumerated.
                Try
                    Dim ControlsCount As Integer = CommandBar.Controls.Count
                Catch ex As Exception
                    _ErrMsg.ErrMsg("CommandsContainer.Controls Is Not Accessed", False, "", False)
                    _ErrMsg.ErrMsg(ex)
                    Return Nothing
                End Try

                Try
                    For Each oCommandBarControl In CommandBar.Controls
                        If oCommandBarControl.Caption = sCaption AndAlso oCommandBarControl.Type = MsoControlType.msoControlButton Then
                            AddInCommandBar = oCommandBarControl
                            Exit For
                        End If
                    Next
                Catch ex As Exception
                    _ErrMsg.ErrMsg("check in it already exisit", False, "", False)
                    _ErrMsg.ErrMsg(ex)
                    Return Nothing
                End Try

                If AddInCommandBar Is Nothing Then
                    Try
                        AddInCommandBar = CType(CommandBar.Controls.Add(MsoControlType.msoControlButton), CommandBarButton)
                    Catch ex As Exception
                        _ErrMsg.ErrMsg("CommandsContainer.Controls.Add", False, "", False)
                        _ErrMsg.ErrMsg(ex)
                        Return Nothing
                    End Try
                End If

                If AddInCommandBar IsNot Nothing Then
                    AddInCommandBar.Caption = sCaption
                    AddInCommandBar.Visible = True
                    AddInCommandBar.Enabled = True
                End If

                Return AddInCommandBar
            Catch ex As Exception
                If _ErrMsg.ErrMsg(ex) Then System.Diagnostics.Debugger.Break()
                Return Nothing
            End Try

        End Function

        ''' <summary>
        ''' Imports MMW.txt from the folder of the executable that started the process into the
        ''' active project, unless a component named MMW already exists; the name check ignores
        ''' case.
        ''' </summary>
        Public Sub InsertMWC()

            Try
                Dim comMMW As VBComponent
                For Each comMMW In Application.ActiveVBProject.VBComponents
                    If comMMW.Name = "MMW" Then Exit Sub
                Next
                Application.ActiveVBProject.VBComponents.Import(System.Windows.Forms.Application.StartupPath & "\MMW.txt")
            Catch ex As Exception
                If _ErrMsg.ErrMsg(ex) Then System.Diagnostics.Debugger.Break()
            End Try

        End Sub

        ''' <summary>
        ''' Works like InsertMWC, importing NPModule.txt unless a component named NPModule already
        ''' exists.
        ''' </summary>
        Public Sub InsertDBFunctions()

            Try
                Dim comNPModule As VBComponent
                For Each comNPModule In Application.ActiveVBProject.VBComponents
                    If comNPModule.Name = "NPModule" Then Exit Sub
                Next
                Application.ActiveVBProject.VBComponents.Import(System.Windows.Forms.Application.StartupPath & "\NPModule.txt")
            Catch ex As Exception
                If _ErrMsg.ErrMsg(ex) Then System.Diagnostics.Debugger.Break()
            End Try


        End Sub

    End Class

End Namespace

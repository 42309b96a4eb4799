Imports Microsoft.Win32

Public Class LibraryTests
  ''' <summary>
  ''' Each test instance gets its own folder under the temp path, so runs don't share files.
  ''' </summary>
  Private ReadOnly Folder As String = IO.Path.Combine(IO.Path.GetTempPath, "LibraryTests" & Guid.NewGuid.ToString("N"))

  <Fact>
  Public Sub NPHandsOutOneHelperOfEachKindAndRaisesOnRequest()
    ' The object is created by ProgID and then used late-bound.
    Dim NP As Object = CreateObject("VBAExtend.NP")
    ' Text and Directory return the same object on every read.
    Assert.Same(NP.Text, NP.Text)
    Assert.IsType(Of VBAFile)(NP.File)
    Assert.Same(NP.Directory, NP.Directory)
    Assert.Equal(GetType(NP).Assembly.GetName.Version.ToString, NP.Version)
    ' RaiseDotNetError is reached early-bound after a cast and must throw ApplicationException.
    Assert.Throws(Of ApplicationException)(Sub() CType(NP, NP).RaiseDotNetError())
  End Sub

  <Fact>
  Public Sub TextTrimsConvertsAndHashes()
    Dim Text As New VBAText
    Assert.Equal("ab", Text.TrimAny("--ab-", "-"))
    ' Converting to ASCII turns ü and ß into question marks.
    Assert.Equal("Gr??e", Text.EncodingConvert("Grüße", VBATextEncoding.UTF8, VBATextEncoding.ASCII))
    Assert.Equal("Grüße", Text.EncodingConvertByCodePage("Grüße", -8, 1252))
    ' An unknown target code page yields the text "#Error#" instead of an exception.
    Assert.Equal("#Error#", Text.EncodingConvertByCodePage("x", -8, 123456))
    ' This is the well-known MD5 of "abc" in lowercase hex.
    Assert.Equal("900150983cd24fb0d6963f7d28e17f72", Text.Md5Hash("abc"))
  End Sub

  <Fact>
  Public Sub LongerTextIsTallerAtTheSameWidth()
    Dim Text As New VBAText
    Using Font As New Drawing.Font("Arial", 10)
      Dim One As Integer = Text.GetTextHeight("short", Font, 200)
      Assert.True(One > 0)
      ' Thirty repeats wrap to more lines than one word in a 200-wide box, so the height grows;
      ' passing False keeps the short text's height.
      Assert.True(Text.GetTextHeight(String.Join(" ", Enumerable.Repeat("many words", 30)), Font, 200) > One)
      Assert.Equal(One, Text.GetTextHeight("short", Font, 200, False))
    End Using
  End Sub

  <Fact>
  Public Sub TheMacroExampleRunsToItsEndThroughACollection()
    IO.Directory.CreateDirectory("C:/Temp")
    Dim Start As New ProcessStartInfo("mono", """" & IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "MacroExample.exe") & """") With {
      .UseShellExecute = False, .RedirectStandardOutput = True}
    Using p As Process = Process.Start(Start)
      ' Stdout is read to the end before waiting; exit code 0 and the directory line show the
      ' example ran to its end.
      Dim Output As String = p.StandardOutput.ReadToEnd
      p.WaitForExit()
      Assert.Equal(0, p.ExitCode)
      Assert.Contains("Directory.Exists after Delete: False", Output)
    End Using
  End Sub

  <Fact>
  Public Sub ClipboardTextRoundTrips()
    Dim Board As New VBAClipboard
    Board.SetText("hello")
    Assert.Equal("hello", Board.GetText())
    ' Converting ASCII text to Unicode and back leaves "hello" unchanged, and after Clear GetText
    ' gives "".
    Board.Ascii2Unicode()
    Assert.Equal("hello", Board.GetText(VBATextDataFormat.UnicodeText))
    Board.Unicode2Ascii()
    Assert.Equal("hello", Board.GetText())
    Board.Clear()
    Assert.Equal("", Board.GetText())
  End Sub

  <Fact>
  Public Sub ScreenGivesTwipsAndTheDisplaySize()
    Dim Screen As New VBAScreen
    ' 567 is 1440 twips per inch over 2.54 cm, rounded; 15 is 1440 over 96 pixels per inch.
    Assert.Equal(567, Screen.CM)
    Assert.Equal(15.0F, Screen.TwipsPerPixelX)
    ' Width is the primary screen's working area, not its full bounds.
    Assert.Equal(System.Windows.Forms.Screen.PrimaryScreen.WorkingArea.Width, Screen.Width)
    Assert.True(Screen.Height > 0)
  End Sub

  <Fact>
  Public Sub DirectoriesAreCreatedMovedAndDeletedWithTheirContent()
    Dim Directory As New VBADirectory
    Dim Nested As String = IO.Path.Combine(Folder, "a", "b")
    Directory.CreateDirectory(Nested)
    Assert.True(Directory.Exists(Nested))
    IO.File.WriteAllText(IO.Path.Combine(Nested, "f.txt"), "x")
    ' Moving a folder carries its subfolders and files along.
    Directory.Move(IO.Path.Combine(Folder, "a"), IO.Path.Combine(Folder, "c"))
    Assert.True(IO.File.Exists(IO.Path.Combine(Folder, "c", "b", "f.txt")))
    ' Moving a folder that doesn't exist raises nothing.
    Directory.Move(IO.Path.Combine(Folder, "missing"), IO.Path.Combine(Folder, "d"))
    ' Delete removes the folder together with its content.
    Directory.Delete(Folder)
    Assert.False(Directory.Exists(Folder))
  End Sub

  <Fact>
  Public Sub FilesAreCopiedIntoNewFoldersAndMovedOverTargets()
    Dim Files As New VBAFile
    Dim Source As String = IO.Path.Combine(Folder, "a.txt")
    Dim Target As String = IO.Path.Combine(Folder, "new", "b.txt")
    IO.Directory.CreateDirectory(Folder)
    IO.File.WriteAllText(Source, "data")
    ' Copy creates the missing "new" folder for the target.
    Files.Copy(Source, Target)
    Assert.Equal("data", IO.File.ReadAllText(Target))
    ' Create empties the existing file.
    Files.Create(Source)
    Assert.Equal("", IO.File.ReadAllText(Source))
    ' Moving a file onto itself keeps its content, while moving onto an existing target replaces
    ' it.
    Files.Move(Target, Target)
    Assert.Equal("data", IO.File.ReadAllText(Target))
    Files.Move(Source, Target)
    Assert.False(Files.Exists(Source))
    Assert.Equal("", IO.File.ReadAllText(Target))
    ' Exists is also true for a folder.
    Assert.True(Files.Exists(Folder))
    Files.Delete(Target)
    Assert.False(Files.Exists(Target))
    IO.Directory.Delete(Folder, True)
  End Sub

  <Fact>
  Public Sub UrlsGiveLocalPaths()
    Dim Files As New VBAFile
    ' File URLs with or without localhost become Windows paths; other schemes pass through, and
    ' Nothing gives "".
    Assert.Equal("C:\Data\a.txt", Files.GetLocalPathFromUrl("file:///C:/Data/a.txt"))
    Assert.Equal("C:\Data\a.txt", Files.GetLocalPathFromUrl("file://localhost/C:/Data/a.txt"))
    Assert.Equal("http://x/a.txt", Files.GetLocalPathFromUrl("http://x/a.txt"))
    Assert.Equal("", Files.GetLocalPathFromUrl(Nothing))
  End Sub

  <Fact>
  Public Sub WhereAppenQuotesValuesAndRefusesBadOnes()
    Dim SQL As New VBASQL
    Dim Where As String = ""
    SQL.WhereAppen(Where, "Name", "O'Neil")
    SQL.WhereAppen(Where, "Price", 12, True)
    SQL.WhereAppen(Where, "Empty", "  ")
    SQL.WhereAppen(Where, "Null", DBNull.Value)
    SQL.WhereAppen(Where, "Price", "12; DROP TABLE x", True)
    SQL.WhereAppen(Where, "Na]me", "x")
    ' Only Name and Price reach the clause: Name becomes a LIKE with * wildcards and its quote
    ' doubled, and Price is compared as a number. The blank, DBNull, non-numeric and
    ' bracketed-name calls add nothing, and the parts are joined with AND.
    Assert.Equal("( [Name] LIKE '*O''Neil*') AND ( [Price] =12)", Where)
    Assert.Equal(" IN '' [ODBC;DSN=x];", SQL.InClauseODBC("DSN=x"))
    Assert.Contains("DBQ=C:\a.mdb;", SQL.MSAccessConnectionStringByODBC("C:\a.mdb", "pw"))
    Assert.Contains(";Pwd=pw;", SQL.MSAccessConnectionStringByODBC("C:\a.mdb", "pw"))
  End Sub

  <Theory>
  <InlineData(2024, 5, 0, 2024, 4, 30)>
  <InlineData(2024, 1, 0, 2023, 12, 31)>
  <InlineData(2024, 2, 30, 2024, 3, 1)>
  <InlineData(2023, 2, 29, 2023, 3, 1)>
  <InlineData(2024, 12, 32, 2025, 1, 1)>
  <InlineData(2024, 4, 31, 2024, 5, 1)>
  Public Sub DateFixCarriesDaysAndMonths(Y As Integer, M As Integer, D As Integer, Y2 As Integer, M2 As Integer, D2 As Integer)
    Dim SQL As New VBASQL
    ' DateFix changes its ByRef arguments in place. It carries an overflowing day or month forward
    ' and a zero one back: 2024-02-30 becomes 2024-03-01 since February 2024 has 29 days, and
    ' 2024-05-00 becomes 2024-04-30.
    SQL.DateFix(Y, M, D)
    Assert.Equal({Y2, M2, D2}, {Y, M, D})
  End Sub

  <Fact>
  Public Sub DateTimePickerRaisesChangedAndTheControlsRegisterAsActiveXControls()
    Dim Picker As New DateTimePicker
    Dim Changes As Integer
    AddHandler Picker.Changed, Sub() Changes += 1
    Picker.Value = New Date(2020, 1, 2)
    ' Setting Value raises Changed at least once.
    Assert.True(Changes > 0)
    Assert.Equal(New Date(2020, 1, 2), Picker.Value)
    For Each Control As Type In {GetType(DateTimePicker), GetType(MonthCalendar), GetType(Panel)}
      ' Each control's Shared Register is found by reflection and must create a Control key under
      ' HKCR's CLSID entry for the type's GUID in upper case.
      Control.GetMethod("Register").Invoke(Nothing, {Control})
      Assert.NotNull(Registry.ClassesRoot.OpenSubKey("CLSID\{" & Control.GUID.ToString.ToUpper & "}\Control"))
    Next
    ' A new Panel defaults to LightBlue.
    Assert.Equal(Drawing.Color.LightBlue, New Panel().BackColor)
  End Sub
End Class

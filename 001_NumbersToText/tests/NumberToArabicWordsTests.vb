''' <summary>
''' Checks NumberToArabicWords in the nominative and both oblique cases, at the scale boundaries and
''' at both range ends, and runs the NumbersToText program under mono to check its console output
''' line by line. All the theories share one Words instance, and ToWords reads only shared tables,
''' so test order has no effect.
''' </summary>
Public Class NumberToArabicWordsTests
  Private ReadOnly Words As New NumberToArabicWords

  <Fact>
  Public Sub MainWritesEachNumberOnItsOwnLineAndLogsABadOne()
    IO.Directory.CreateDirectory("C:/Temp")
    Dim Start As New ProcessStartInfo("mono", """" & IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "NumbersToText.exe") & """ 21 1234 abc") With {
      .UseShellExecute = False, .RedirectStandardOutput = True, .StandardOutputEncoding = Text.Encoding.UTF8}
    ' LANG and StandardOutputEncoding both set UTF-8, so the Arabic text written by the child
    ' reads back intact.
    Start.EnvironmentVariables("LANG") = "C.UTF-8"
    Dim Lines As String()
    Using p As Process = Process.Start(Start)
      ' Output is read to the end before WaitForExit, so a full pipe cannot block the child.
      ' RemoveEmptyEntries drops blank lines, so Lines(2) is the third non-empty line.
      Lines = p.StandardOutput.ReadToEnd.Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
      p.WaitForExit()
    End Using
    Assert.Equal("واحد وعشرون", Lines(0))
    ' For 1234, group 1 gives "ألف"; the remainder 234 gives "مئتان", "أربعة" and "ثلاث"+"ون", and
    ' all parts are joined with " و".
    Assert.Equal("ألف ومئتان وأربعة وثلاثون", Lines(1))
    Assert.Contains("Conversion from string ""abc""", Lines(2))
  End Sub

  <Theory>
  <InlineData(0, "صفر")>
  <InlineData(1, "واحد")>
  <InlineData(10, "عشرة")>
  <InlineData(11, "أحد عشر")>
  <InlineData(12, "اثنا عشر")>
  <InlineData(15, "خمسة عشر")>
  <InlineData(20, "عشرون")>
  <InlineData(99, "تسعة وتسعون")>
  <InlineData(105, "مئة وخمسة")>
  <InlineData(200, "مئتان")>
  <InlineData(310, "ثلاثمئة وعشرة")>
  Public Sub BelowAThousand(Number As Long, Expected As String)
    ' No case is passed, so the default Rafe3 gives the nominative forms.
    Assert.Equal(Expected, Words.ToWords(Number))
  End Sub

  <Theory>
  <InlineData(1000, "ألف")>
  <InlineData(2000, "ألفان")>
  <InlineData(3000, "ثلاثة آلاف")>
  <InlineData(11000, "أحد عشر ألفا")>
  <InlineData(100000, "مئة ألف")>
  <InlineData(102000, "مئة وألفان")>
  <InlineData(1000000, "مليون")>
  <InlineData(3000000, "ثلاثة ملايين")>
  <InlineData(3000000000L, "ثلاثة مليارات")>
  <InlineData(1002003004, "مليار ومليونان وثلاثة آلاف وأربعة")>
  Public Sub Scales(Number As Long, Expected As String)
    Assert.Equal(Expected, Words.ToWords(Number))
  End Sub

  <Theory>
  <InlineData(2, "اثنين")>
  <InlineData(12, "اثني عشر")>
  <InlineData(22, "اثنين وعشرين")>
  <InlineData(200, "مئتين")>
  <InlineData(2000, "ألفين")>
  <InlineData(2000000000, "مليارين")>
  Public Sub NasubAndJarTakeTheObliqueForms(Number As Long, Expected As String)
    ' For 22, Dual turns "اثنان" into "اثنين" and the tens take "ين", giving "اثنين وعشرين". Nasub
    ' and Jar must give the same text.
    Assert.Equal(Expected, Words.ToWords(Number, I3rab.Nasub))
    Assert.Equal(Expected, Words.ToWords(Number, I3rab.Jar))
  End Sub

  <Fact>
  Public Sub NumbersOutsideTheRangeAreRefused()
    Assert.Throws(Of ArgumentOutOfRangeException)(Function() Words.ToWords(-1))
    ' The upper bound is exclusive: 999,999,999,999 is accepted and 10^12 is refused.
    Assert.Throws(Of ArgumentOutOfRangeException)(Function() Words.ToWords(1000000000000L))
  End Sub
End Class

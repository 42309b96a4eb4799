Imports System.ComponentModel

''' <summary>
''' Plain has a Category but no ComVisible, DisplayName or Description attribute, so it exercises
''' every fallback.
''' </summary>
<Category("Tools")> Public Class Plain
End Class

Public Class RulesTests
  <Fact>
  Public Sub TestSuccessKeepsTheFirstFailure()
    Dim Stored As Cer = Cer.Success
    TestSuccess(Stored, Cer.Success)
    Assert.Equal(Cer.Success, Stored)
    ' A None result is stored as MayFail, not as None.
    TestSuccess(Stored, Cer.None)
    Assert.Equal(Cer.MayFail, Stored)
    ' Once a failure is stored, a later Success does not clear it.
    TestSuccess(Stored, Cer.Success)
    Assert.Equal(Cer.MayFail, Stored)
    Stored = Cer.None
    ' A stored None is already a failure, so MayFail does not replace it.
    TestSuccess(Stored, Cer.MayFail)
    Assert.Equal(Cer.None, Stored)
  End Sub

  <Fact>
  Public Sub TypePropertiesFallBackWhenAttributesAreMissing()
    ' With no attribute, DisplayName and Description both fall back to the type's full name.
    Assert.Equal(GetType(Plain).FullName, TypeProperties.DisplayName(GetType(Plain)))
    Assert.Equal(GetType(Plain).FullName, TypeProperties.Description(GetType(Plain)))
    Assert.Equal("Sample add-in", TypeProperties.DisplayName(GetType(SampleAddin)))
    Assert.Equal("Tools", TypeProperties.Category(GetType(Plain)))
    Assert.Null(TypeProperties.Category(GetType(SampleAddin)))
    Assert.True(TypeProperties.ComVisible(GetType(Plain)))
    Assert.False(TypeProperties.ComVisible(GetType(HiddenClass)))
    ' A Nothing type gives False rather than an exception.
    Assert.False(TypeProperties.ComVisible(CType(Nothing, Type)))
    Assert.Equal(GetType(Plain).Assembly.GetName.Name, TypeProperties.AssemblyTitle(GetType(Plain)))
    Assert.Equal("{5A3C0A11-0000-4000-8000-0000000000A1}", TypeProperties.ClassGuid(GetType(SampleAddin)))
    Dim Folder As String = IO.Path.GetDirectoryName(GetType(Plain).Assembly.Location)
    ' ProjectDirectory ends with the directory separator.
    Assert.Equal(Folder & IO.Path.DirectorySeparatorChar, TypeProperties.ProjectDirectory(GetType(Plain).Assembly.Location))
  End Sub

  <Fact>
  Public Sub ErrMsgLogsEachMessageOnce()
    ' Under Mono's IOMAP, C:\Temp\Errors.txt lands in C:/Temp below the working folder.
    IO.Directory.CreateDirectory("C:/Temp")
    Dim LogFile As String = If(Environment.GetEnvironmentVariable("MONO_IOMAP") Is Nothing, "C:\Temp\Errors.txt", "C:/Temp/Errors.txt")
    ' A new GUID makes the message unique, so log lines from earlier runs cannot affect the count.
    Dim Message As String = "logged once " & Guid.NewGuid.ToString
    ErrMsg(Message)
    ErrMsg(Message)
    Dim Log As String = IO.File.ReadAllText(LogFile)
    ' The length lost by removing every copy, divided by the message length, counts the copies.
    ' One copy shows that the second ErrMsg call wrote nothing.
    Assert.Equal(1, (Log.Length - Log.Replace(Message, "").Length) \ Message.Length)
    ' ErrMsg of Nothing returns False, so callers' "If ErrMsg(ex) Then Stop" does not break.
    Assert.False(ErrMsg(CType(Nothing, Exception)))
  End Sub
End Class

''' <summary>
''' Writes a whole number in Arabic words, as the number of a masculine counted noun: 3 to 10 take
''' the feminine form, and the parts are joined with " و".
''' </summary>
Public Class NumberToArabicWords
    Private Shared ReadOnly Units As String() = {"", "واحد", "اثنان", "ثلاثة", "أربعة", "خمسة", "ستة", "سبعة", "ثمانية", "تسعة", "عشرة"}
    Private Shared ReadOnly TensStems As String() = {"", "", "عشر", "ثلاث", "أربع", "خمس", "ست", "سبع", "ثمان", "تسع"}
    Private Shared ReadOnly Hundreds As String() = {"", "مئة", "مئتان", "ثلاثمئة", "أربعمئة", "خمسمئة", "ستمئة", "سبعمئة", "ثمانمئة", "تسعمئة"}
    ''' <summary>
    ''' Singular, dual and plural of thousand, million and billion.
    ''' </summary>
    Private Shared ReadOnly Scales As String(,) = {{"ألف", "ألفان", "آلاف"}, {"مليون", "مليونان", "ملايين"}, {"مليار", "ملياران", "مليارات"}}

    ''' <summary>
    ''' Rafe3 gives the nominative forms (اثنان، عشرون، مئتان); any other case the accusative and
    ''' genitive forms (اثنين، عشرين، مئتين). Numbers from 0 to 999,999,999,999.
    ''' </summary>
    Public Function ToWords(ByVal Number As Long, Optional ByVal Case3rab As I3rab = I3rab.Rafe3) As String
        If Number < 0 OrElse Number >= 1000000000000L Then Throw New ArgumentOutOfRangeException("Number")
        If Number = 0 Then Return "صفر"
        Dim Parts As New List(Of String)
        For Scale As Integer = 2 To 0 Step -1
            Dim Group As Integer = CInt((Number \ CLng(1000 ^ (Scale + 1))) Mod 1000)
            If Group > 0 Then Parts.Add(ScaleWords(Group, Scale, Case3rab))
        Next
        If Number Mod 1000 > 0 Then Parts.Add(Below1000(CInt(Number Mod 1000), Case3rab))
        Return String.Join(" و", Parts)
    End Function

    Private Function ScaleWords(ByVal Group As Integer, ByVal Scale As Integer, ByVal Case3rab As I3rab) As String
        Dim Rest As Integer = Group Mod 100
        If Group = 1 Then Return Scales(Scale, 0)
        If Group = 2 Then Return Dual(Scales(Scale, 1), Case3rab)
        If Group > 100 AndAlso (Rest = 1 OrElse Rest = 2) Then
            Return Below1000(Group - Rest, Case3rab) & " و" & ScaleWords(Rest, Scale, Case3rab)
        End If
        If Rest >= 3 AndAlso Rest <= 10 Then Return Below1000(Group, Case3rab) & " " & Scales(Scale, 2)
        ' From 11 to 99 the counted word is singular and accusative: أحد عشر ألفا.
        If Rest >= 11 Then Return Below1000(Group, Case3rab) & " " & Scales(Scale, 0) & "ا"
        Return Below1000(Group, Case3rab) & " " & Scales(Scale, 0)
    End Function

    Private Function Below1000(ByVal Number As Integer, ByVal Case3rab As I3rab) As String
        Dim Parts As New List(Of String)
        If Number >= 100 Then Parts.Add(Dual(Hundreds(Number \ 100), Case3rab))
        Dim Rest As Integer = Number Mod 100
        If Rest = 11 Then
            Parts.Add("أحد عشر")
        ElseIf Rest = 12 Then
            Parts.Add(If(Case3rab = I3rab.Rafe3, "اثنا عشر", "اثني عشر"))
        ElseIf Rest > 12 AndAlso Rest < 20 Then
            Parts.Add(Units(Rest - 10) & " عشر")
        Else
            If Rest Mod 10 > 0 OrElse Rest = 10 Then Parts.Add(Dual(Units(If(Rest = 10, 10, Rest Mod 10)), Case3rab))
            If Rest >= 20 Then Parts.Add(TensStems(Rest \ 10) & If(Case3rab = I3rab.Rafe3, "ون", "ين"))
        End If
        Return String.Join(" و", Parts)
    End Function

    ''' <summary>
    ''' The accusative and genitive dual ends in ين where the nominative ends in ان.
    ''' </summary>
    Private Function Dual(ByVal Word As String, ByVal Case3rab As I3rab) As String
        If Case3rab = I3rab.Rafe3 OrElse Not Word.EndsWith("ان") Then Return Word
        Return Word.Substring(0, Word.Length - 2) & "ين"
    End Function
End Class

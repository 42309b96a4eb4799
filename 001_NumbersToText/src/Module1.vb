' Prints each command-line argument as words through NumberToArabicWords; the enum below gives
' each pair of names the same value.
Option Compare Text

Module Module1

    Public Sub main()
        Try
            Dim n As New NumberToArabicWords
            For Each sNumber As String In Environment.GetCommandLineArgs.Skip(1)
                ' A non-numeric argument makes CLng throw, which skips the remaining arguments and
                ' goes to the Catch.
                Console.WriteLine(n.ToWords(CLng(sNumber)))
            Next
            If _ErrMsg.DebugInVisualStudio() Then Stop
        Catch ex As Exception
            If _ErrMsg.ErrMsg(ex) Then Stop
        End Try

    End Sub

End Module

    Public Enum I3rab
        Sukun = 1618
        Jazem = 1618

        Fatha = 1614
        Nasub = 1614

        Kasra = 1616
        Jar = 1616

        Damma = 1615
        Rafe3 = 1615

        Tanween = 4096
    End Enum

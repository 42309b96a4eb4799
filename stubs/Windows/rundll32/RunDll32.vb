' Stand-in for Windows' rundll32.exe: for "url.dll,FileProtocolHandler" and a file it says which
' file the program associated with it would open; it opens nothing.
Module RunDll32
    Sub Main(ByVal Args As String())
        Console.WriteLine("rundll32 stand-in: " & Args.FirstOrDefault & " would open " & String.Join(" ", Args.Skip(1)))
    End Sub
End Module

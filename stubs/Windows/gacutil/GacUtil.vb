' Stand-in for the Windows SDK's gacutil.exe, which RegCommndLine runs: /i copies an assembly into
' the global assembly cache folder under %windir%, the folder that RegHelper.ClearGAC clears, and
' /u removes an assembly's folder from it.
Imports System.Reflection
Imports System.Text.RegularExpressions

Module GacUtil
    Function Main(ByVal Args As String()) As Integer
        Dim Options As String() = Args.Where(Function(a) Regex.IsMatch(a, "^/\w+(:|$)")).Select(Function(a) a.ToLower).ToArray
        Dim Target As String = Args.Last(Function(a) Not Regex.IsMatch(a, "^/\w+(:|$)")).Replace("\"c, IO.Path.DirectorySeparatorChar)
        Dim Cache As String = IO.Path.Combine(Environment.GetEnvironmentVariable("windir"), "Microsoft.NET", "assembly", "GAC_MSIL")
        Dim Done As String = ""
        If Options.Contains("/u") Then
            If IO.Directory.Exists(IO.Path.Combine(Cache, Target)) Then IO.Directory.Delete(IO.Path.Combine(Cache, Target), True)
            Done = "Uninstalled: " & Target
        ElseIf Options.Contains("/i") Then
            Dim Name As AssemblyName = AssemblyName.GetAssemblyName(Target)
            Dim Token As String = String.Concat(If(Name.GetPublicKeyToken, {}).Select(Function(b) b.ToString("x2")))
            Dim Folder As String = IO.Path.Combine(Cache, Name.Name, "v4.0_" & Name.Version.ToString & "__" & Token)
            IO.Directory.CreateDirectory(Folder)
            IO.File.Copy(Target, IO.Path.Combine(Folder, IO.Path.GetFileName(Target)), True)
            Done = "Installed: " & Folder
        End If
        If Not Options.Contains("/silent") Then Console.WriteLine(Done)
        Return 0
    End Function
End Module

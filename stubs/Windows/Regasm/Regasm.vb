' Stand-in for .NET's Regasm.exe, which RegCommndLine runs: for the assembly given it writes the
' COM keys of its registrable classes in Mono's registry and calls their ComRegisterFunction
' methods (base classes' too); with /unregister it calls the ComUnregisterFunction methods and
' removes the keys. It can make no type library.
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports Microsoft.Win32

Module Regasm
    Function Main(ByVal Args As String()) As Integer
        Dim Options As String() = Args.Where(AddressOf IsOption).Select(Function(a) a.ToLower).ToArray
        Dim Unregister As Boolean = Options.Contains("/unregister")
        Dim Target As Assembly = Assembly.LoadFrom(Args.First(Function(a) Not IsOption(a)).Replace("\"c, IO.Path.DirectorySeparatorChar))
        If Options.Any(Function(o) o.StartsWith("/tlb")) Then Console.WriteLine("Regasm stand-in: no type library can be made here.")
        Dim Services As New RegistrationServices
        For Each Registrable As Type In Target.GetExportedTypes.Where(Function(t) t.IsClass AndAlso Not t.IsAbstract AndAlso
                                                                          t.GetConstructor(Type.EmptyTypes) IsNot Nothing AndAlso ComVisible(t))
            Dim ProgId As String = Services.GetProgIdForType(Registrable)
            Dim ClassId As String = Registrable.GUID.ToString("B").ToUpper
            Dim ClassKey As String = "CLSID\" & ClassId
            If Unregister Then
                CallFunctions(Registrable, GetType(ComUnregisterFunctionAttribute))
                Registry.ClassesRoot.DeleteSubKeyTree(ProgId, False)
                Registry.ClassesRoot.DeleteSubKeyTree(ClassKey, False)
            Else
                Registry.ClassesRoot.CreateSubKey(ProgId & "\CLSID").SetValue("", ClassId)
                Registry.ClassesRoot.CreateSubKey(ClassKey).SetValue("", ProgId)
                Registry.ClassesRoot.CreateSubKey(ClassKey & "\ProgId").SetValue("", ProgId)
                Using Server As RegistryKey = Registry.ClassesRoot.CreateSubKey(ClassKey & "\InprocServer32")
                    Server.SetValue("", "mscoree.dll")
                    Server.SetValue("Class", Registrable.FullName)
                    Server.SetValue("Assembly", Target.FullName)
                    Server.SetValue("RuntimeVersion", Target.ImageRuntimeVersion)
                    If Options.Contains("/codebase") Then Server.SetValue("CodeBase", Target.CodeBase)
                End Using
                CallFunctions(Registrable, GetType(ComRegisterFunctionAttribute))
            End If
            If Not Options.Contains("/silent") Then Console.WriteLine(If(Unregister, "Unregistered: ", "Registered: ") & ProgId)
        Next
        Return 0
    End Function

    ''' <summary>
    ''' The type's ComVisible, else its assembly's, else True.
    ''' </summary>
    Private Function ComVisible(ByVal Candidate As Type) As Boolean
        Dim Attributes As Object() = Candidate.GetCustomAttributes(GetType(ComVisibleAttribute), False)
        If Attributes.Length = 0 Then Attributes = Candidate.Assembly.GetCustomAttributes(GetType(ComVisibleAttribute), False)
        Return Attributes.Length = 0 OrElse CType(Attributes(0), ComVisibleAttribute).Value
    End Function

    ''' <summary>
    ''' An option such as /u or /tlb:file, not a Unix path.
    ''' </summary>
    Private Function IsOption(ByVal Arg As String) As Boolean
        Return Regex.IsMatch(Arg, "^/\w+(:|$)")
    End Function

    ''' <summary>
    ''' Calls the registration functions of that kind declared on the type or its base classes.
    ''' </summary>
    Private Sub CallFunctions(ByVal Registrable As Type, ByVal Kind As Type)
        Dim Current As Type = Registrable
        Do While Current IsNot Nothing
            For Each Method As MethodInfo In Current.GetMethods(BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.DeclaredOnly)
                If Method.IsDefined(Kind, False) Then Method.Invoke(Nothing, {Registrable})
            Next
            Current = Current.BaseType
        Loop
    End Sub
End Module

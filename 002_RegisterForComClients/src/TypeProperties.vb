' Reads descriptive metadata about a Type and its assembly through reflection, with text
' comparison turned case-insensitive for the whole module. Most public properties get their values
' through two private generic GetAttributeValue overloads, one for assemblies and one for types.
' Each overload finds the first attribute of the requested kind, works out a property name from
' the attribute's class name, and reads that property through Properties. Properties tries
' TypeDescriptor first and then falls back to late-bound CallByName. Errors go to ErrMsg, and the
' caller gets a fallback value (Nothing, False, an empty string or a supplied default) instead of
' an exception.
Option Compare Text

#Region " Imports "

Imports System.ComponentModel
Imports System.Reflection
Imports System.Reflection.Assembly
Imports System.IO.Path
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions

#End Region

Public Module TypeProperties

    ''' <summary>
    ''' The assembly's setting acts as the default, and a ComVisibleAttribute on the type overrides
    ''' it. For example, an assembly marked False with a type marked True gives True, and the same
    ''' type without the attribute gives False.
    ''' </summary>
    Public ReadOnly Property ComVisible(ByVal vType As Type) As Boolean
        Get
            Try
                If vType Is Nothing Then Return False
                Dim vEnabled As Boolean = ComVisible(vType.Assembly)

                Return GetAttributeValue(Of ComVisibleAttribute, Boolean)(vType, vEnabled)
            Catch objException As Exception
                ' Execution breaks into the debugger only when ErrMsg returns True; either way the
                ' getter then returns False.
                If ErrMsg(objException) Then Stop
                Return False
            End Try
        End Get
    End Property

    ''' <summary>
    ''' An assembly without ComVisibleAttribute counts as visible, because True is passed as the
    ''' default.
    ''' </summary>
    Public ReadOnly Property ComVisible(ByVal asm As System.Reflection.Assembly) As Boolean
        Get
            Try
                Return GetAttributeValue(Of ComVisibleAttribute, Boolean)(asm, True)
            Catch objException As Exception
                If ErrMsg(objException) Then Stop
                Return False
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Falls back to the assembly's simple name when there is no title attribute or its title is
    ''' empty.
    ''' </summary>
    Public ReadOnly Property AssemblyTitle(ByVal vType As Type) As String
        Get
            Try
                Return GetAttributeValue(Of AssemblyTitleAttribute, String) _
                (vType.Assembly, vType.Assembly.GetName.Name)
            Catch objException As Exception
                If ErrMsg(objException) Then Stop
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' The guard lets through only ComVisibleAttribute and attribute classes whose names start with
    ''' "Assembly". Any other attribute throws, and the outer Catch sends that to ErrMsg and returns
    ''' DefaultValue.
    ''' </summary>
    Private Function GetAttributeValue(Of [Attribute] As System.Attribute, ReturnType) _
    (ByVal vAssembly As System.Reflection.Assembly, Optional ByVal DefaultValue As ReturnType = Nothing) _
    As ReturnType
        Try
            If GetType([Attribute]) IsNot GetType(ComVisibleAttribute) AndAlso _
            GetType([Attribute]).Name.StartsWith("Assembly") = False Then ' Skip this check for ComVisibleAttribute
                Throw New ApplicationException("Attribute is not for this Assembly")
            End If

            Dim vAttrib As [Attribute] = Nothing

            ' When the assembly lacks the attribute, indexing element 0 of the empty array throws,
            ' and the Catch turns that into DefaultValue.
            Try
                vAttrib = CType(vAssembly.GetCustomAttributes _
                (GetType([Attribute]), True)(0), [Attribute])
            Catch
                Return DefaultValue
            End Try

            If vAttrib Is Nothing Then Return DefaultValue

            ' This step and the next derive the property to read, so AssemblyTitleAttribute
            ' becomes "Title", AssemblyCompanyAttribute becomes "Company" and ComVisibleAttribute
            ' becomes "ComVisible".
            Dim vPropertyName As String = Replace(GetType([Attribute]).Name, "Attribute", "", , , CompareMethod.Text)
            vPropertyName = Replace(vPropertyName, "Assembly", "", , , CompareMethod.Text)

            ' These two attributes expose their data through a property called Value rather than
            ' one named after the class.
            Select Case vPropertyName
                Case "Guid", "ComVisible"
                    vPropertyName = "Value"
            End Select

            Dim property_value As ReturnType = CType _
            (Properties(vAttrib, vPropertyName), ReturnType)

            ' An empty string is treated as missing, so an AssemblyTitle of "" still falls back to
            ' the assembly name.
            If property_value Is Nothing OrElse property_value.ToString = "" Then
                Return DefaultValue
            Else
                Return property_value
            End If

        Catch objException As Exception
            If ErrMsg(objException) Then Stop
            Return DefaultValue
        End Try
    End Function

    ''' <summary>
    ''' The type-level overload only removes "Attribute" from the class name, so
    ''' DescriptionAttribute reads Description and CategoryAttribute reads Category. Unlike the
    ''' assembly overload, it returns an empty string as is instead of replacing it with
    ''' DefaultValue.
    ''' </summary>
    Private Function GetAttributeValue(Of [Attribute] As System.Attribute, ReturnType) _
    (ByVal vType As Type, Optional ByVal DefaultValue As ReturnType = Nothing) _
    As ReturnType
        Try
            ' Throws when vType represents Assembly itself or a class derived from it, because the
            ' assembly overload handles assemblies.
            If GetType(System.Reflection.Assembly).IsAssignableFrom(vType) Then Throw New ApplicationException("Parameter vType is Assembly")
            Dim vAttrib As [Attribute] = Nothing
            Dim attribs As Object()
            Try
                ' With inherit set to True, an attribute declared on a base class also counts.
                attribs = vType.GetCustomAttributes(GetType([Attribute]), True)
                If attribs.Length = 0 Then Return DefaultValue
                vAttrib = CType(attribs(0), [Attribute])
            Catch
                Return DefaultValue
            End Try

            If vAttrib Is Nothing Then Return Nothing

            Dim vPropertyName As String = Replace(GetType([Attribute]).Name, "Attribute", "", , , CompareMethod.Text)

            Select Case vPropertyName
                Case "Guid", "ComVisible"
                    vPropertyName = "Value"
            End Select

            Return CType(Properties(vAttrib, vPropertyName), ReturnType)

        Catch objException As Exception
            If ErrMsg(objException) Then Stop
            Return DefaultValue
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing for a null object and whenever a getter throws. These failures are not
    ''' passed to ErrMsg.
    ''' </summary>
    Public ReadOnly Property Properties(ByVal ComponentObject As Object, ByVal propName As String) As Object
        Get
            If ComponentObject Is Nothing Then Return Nothing
            'This is the code for accessing a property using the TypeDescriptor class
            'which is how the .Net Framework exposes properties with custom Attributes

            Dim Prop As System.ComponentModel.PropertyDescriptor = TypeDescriptor.GetProperties(ComponentObject).Item(propName)

            If Prop IsNot Nothing Then
                Try
                    Return Prop.GetValue(ComponentObject)
                Catch objException As Exception
                    Return Nothing
                End Try
            Else
                Try
                    ' Used when TypeDescriptor exposes no property by that name, and reads it
                    ' late-bound.
                    Return CallByName(ComponentObject, propName, CallType.Get)
                Catch objException As Exception
                    Return Nothing
                End Try
            End If
        End Get
    End Property

    ''' <summary>
    ''' Uses the type's full name when no DisplayNameAttribute is present.
    ''' </summary>
    Public ReadOnly Property DisplayName(ByVal vType As Type) As String
        Get
            Try
                Return GetAttributeValue(Of DisplayNameAttribute, String) _
                (vType, vType.FullName)
            Catch objException As Exception
                If ErrMsg(objException) Then Stop
                Return Nothing
            End Try
        End Get
    End Property

    Public ReadOnly Property AssemblyFileName(ByVal vType As Type) As String
        Get
            Try
                Return System.IO.Path.GetFileName(vType.Assembly.Location)
            Catch objException As Exception
                If ErrMsg(objException) Then Stop
                Return Nothing
            End Try
        End Get
    End Property

    Public ReadOnly Property ClassGuid(ByVal vType As Type) As String
        Get
            Try
                ' Wraps the type's GUID in braces and upper-cases it, giving the registry-style
                ' form.
                Return "{" & vType.GUID.ToString.ToUpper & "}"
            Catch objException As Exception
                If ErrMsg(objException) Then Stop
                Return Nothing
            End Try
        End Get
    End Property

    Public Function Category(ByVal vType As Type) As String
        Try
            ' No default is passed, so a missing CategoryAttribute gives Nothing. Only an
            ' exception gives the empty string.
            Return GetAttributeValue(Of CategoryAttribute, String) _
            (vType)
        Catch objException As Exception
            If ErrMsg(objException) Then Stop
            Return ""
        End Try
    End Function

    Private ReadOnly Property AssemblyVersion(ByVal vType As Type) As String
        Get
            Try
                Return vType.Assembly.GetName.Version.ToString
            Catch objException As Exception
                If ErrMsg(objException) Then Stop
                Return Nothing
            End Try
        End Get
    End Property

    Private ReadOnly Property AssemblyShortVersion(ByVal vType As Type) As String
        Get
            Try
                Return Regex.Replace(AssemblyVersion(vType), "(^\d+\.\d+)\..*$", "$1")
            Catch objException As Exception
                If ErrMsg(objException) Then Stop
                Return Nothing
            End Try
        End Get
    End Property

    Public ReadOnly Property AssemblyCompany(ByVal vType As Type) As String
        Get
            Try
                ' No default is passed, so a missing or empty company attribute gives Nothing.
                Return GetAttributeValue(Of AssemblyCompanyAttribute, String) _
                (vType.Assembly)

            Catch objException As Exception
                If ErrMsg(objException) Then Stop
                Return Nothing
            End Try
        End Get
    End Property

    Public ReadOnly Property Description(ByVal vType As Type) As String
        Get
            Try
                ' Uses the type's full name when no DescriptionAttribute is present.
                Return GetAttributeValue(Of DescriptionAttribute, String) _
                (vType, vType.FullName)
            Catch objException As Exception
                If ErrMsg(objException) Then Stop
                Return Nothing
            End Try
        End Get
    End Property

    Public Function ProjectDirectory() As String
        Try
            ' Starts from the file location of the assembly that defines RegCommndLine.
            Return ProjectDirectory(GetType(RegCommndLine).Assembly.Location)
        Catch objException As Exception
            If ErrMsg(objException) Then Stop
            Return ""
        End Try
    End Function

    Public Function ProjectDirectory(ByVal sAssemblyLocation As String) As String
        Try
            ' A path to an existing file is cut back to its folder. A folder path, or a file path
            ' that doesn't exist, is used as given.
            If System.IO.File.Exists(sAssemblyLocation) Then
                sAssemblyLocation = System.IO.Path.GetDirectoryName(sAssemblyLocation)
            End If

            ' Removes a trailing run of \Bin, \Debug or \Release folders, in any order and case,
            ' plus one trailing backslash, then adds the system's folder separator. On Windows,
            ' "C:\Proj\bin\Debug\" becomes "C:\Proj\".
            Return Regex.Replace(sAssemblyLocation, "((\\Bin|\\Debug|\\Release)+\\?)$", "", Text.RegularExpressions.RegexOptions.IgnoreCase) & IO.Path.DirectorySeparatorChar

        Catch objException As Exception
            If ErrMsg(objException) Then Stop
            Return ""
        End Try
    End Function

End Module

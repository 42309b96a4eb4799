' Stand-in plumbing for Visual Studio's automation interfaces (EnvDTE, CommandBars): a Castle
' DynamicProxy carries each call, by member name, to a small class of this stand-in that holds only
' the members the add-in calls. A result that is not yet of the interface the call returns is
' wrapped in turn; a member the class lacks throws MissingMemberException.
Imports Castle.DynamicProxy

Public Class StandIn
    Implements IInterceptor
    Private Shared ReadOnly Generator As New ProxyGenerator
    Private ReadOnly m_Target As Object

    Private Sub New(ByVal Target As Object)
        m_Target = Target
    End Sub

    ''' <summary>
    ''' The interface T, and any More, over the Target's members.
    ''' </summary>
    Public Shared Function Wrap(Of T)(ByVal Target As Object, ByVal ParamArray More As Type()) As T
        Return CType(Generator.CreateInterfaceProxyWithoutTarget(GetType(T), More, New StandIn(Target)), T)
    End Function

    ''' <summary>
    ''' The object of this stand-in behind an interface that it wrapped.
    ''' </summary>
    Public Shared Function TargetOf(ByVal Proxy As Object) As Object
        Return CType(CType(Proxy, IProxyTargetAccessor).GetInterceptors()(0), StandIn).m_Target
    End Function

    Public Sub Intercept(ByVal Invocation As IInvocation) Implements IInterceptor.Intercept
        Dim Name As String = Invocation.Method.Name
        Dim Result As Object
        If Name.StartsWith("get_") Then
            Result = CallByName(m_Target, Name.Substring(4), CallType.Get, Invocation.Arguments)
        ElseIf Name.StartsWith("set_") Then
            Result = CallByName(m_Target, Name.Substring(4), CallType.Let, Invocation.Arguments)
        Else
            Result = CallByName(m_Target, Name, CallType.Method, Invocation.Arguments)
        End If
        Dim Face As Type = Invocation.Method.ReturnType
        If Result IsNot Nothing AndAlso Face.IsInterface AndAlso Not Face.IsInstanceOfType(Result) Then
            Result = Generator.CreateInterfaceProxyWithoutTarget(Face, New StandIn(Result))
        End If
        If Face IsNot GetType(Void) Then Invocation.ReturnValue = Result
    End Sub
End Class

' Stand-in for the VBA editor's object model (Microsoft.Vbe.Interop): a VBE holding a project of
' components whose code modules keep real lines, with only the members that the add-ins call.
Imports Microsoft.Office.Core

Namespace Microsoft.Vbe.Interop

    Public Class VBE
        Public ReadOnly Property CommandBars As New CommandBars
        Public ReadOnly Property Addins As New Addins
        Public Property ActiveVBProject As VBProject
        Public Property ActiveCodePane As CodePane
    End Class

    ''' <summary>
    ''' The editor's own add-ins; the stand-in loads none.
    ''' </summary>
    Public Class Addins
        Public ReadOnly Property Count As Integer
    End Class

    Public Class VBProject
        Public ReadOnly Property VBComponents As New VBComponents
    End Class

    Public Class VBComponents
        Implements IEnumerable(Of VBComponent)
        Private ReadOnly m_Components As New List(Of VBComponent)

        ''' <summary>
        ''' Takes a component name, where the VBA editor's Add takes a component type and names the
        ''' new component itself.
        ''' </summary>
        Public Function Add(ByVal Name As String) As VBComponent
            Dim Component As New VBComponent(Name)
            m_Components.Add(Component)
            Return Component
        End Function

        ''' <summary>
        ''' Adds a module from an exported file; its Attribute VB_Name line names it.
        ''' </summary>
        Public Function Import(ByVal FileName As String) As VBComponent
            Dim Lines As String() = IO.File.ReadAllLines(FileName)
            Dim Name As String = IO.Path.GetFileNameWithoutExtension(FileName)
            For Each Line As String In Lines.Where(Function(l) l.StartsWith("Attribute VB_Name = "))
                Name = Line.Substring("Attribute VB_Name = ".Length).Trim(""""c)
            Next
            Dim Component As VBComponent = Add(Name)
            Component.CodeModule.InsertLines(1, String.Join(vbCrLf, Lines.Where(Function(l) Not l.StartsWith("Attribute "))))
            Return Component
        End Function

        Public Function GetEnumerator() As IEnumerator(Of VBComponent) Implements IEnumerable(Of VBComponent).GetEnumerator
            Return m_Components.ToList.GetEnumerator
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class VBComponent
        Public ReadOnly Property Name As String
        Public ReadOnly Property CodeModule As CodeModule

        Public Sub New(ByVal ComponentName As String)
            Name = ComponentName
            CodeModule = New CodeModule(Me)
        End Sub
    End Class

    Public Class CodeModule
        Private ReadOnly m_Lines As New List(Of String)
        Private ReadOnly m_Component As VBComponent
        Public ReadOnly Property CodePane As CodePane

        Public Sub New(ByVal Component As VBComponent)
            m_Component = Component
            CodePane = New CodePane(Me)
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return m_Component.Name
            End Get
        End Property

        Public ReadOnly Property CountOfLines As Integer
            Get
                Return m_Lines.Count
            End Get
        End Property

        Public ReadOnly Property Lines(ByVal StartLine As Integer, ByVal Count As Integer) As String
            Get
                Return String.Join(vbCrLf, m_Lines.Skip(StartLine - 1).Take(Count))
            End Get
        End Property

        Public Sub DeleteLines(ByVal StartLine As Integer, Optional ByVal Count As Integer = 1)
            m_Lines.RemoveRange(StartLine - 1, Count)
        End Sub

        Public Sub InsertLines(ByVal Line As Integer, ByVal Code As String)
            m_Lines.InsertRange(Line - 1, Code.Replace(vbCrLf, vbLf).Split(CChar(vbLf)))
        End Sub
    End Class

    Public Class CodePane
        Public ReadOnly Property CodeModule As CodeModule

        Public Sub New(ByVal OwnModule As CodeModule)
            CodeModule = OwnModule
        End Sub
    End Class

    Public Class Reference
    End Class

    ''' <summary>
    ''' Empty here; the VBA editor's CommandBarEvents raises Click for the control it is bound to.
    ''' </summary>
    Public Class CommandBarEvents
    End Class

End Namespace

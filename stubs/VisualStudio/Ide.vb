' Stand-in for Visual Studio's automation model (DTE2) over one project folder and its active VB
' document: project items are the folder's files, and the code model is read from a document's
' current text with Roslyn's Visual Basic parser. Edit points change that text; Save writes it.
Imports Microsoft.CodeAnalysis
Imports Microsoft.CodeAnalysis.VisualBasic.Syntax

Public Class Ide
    Public ReadOnly Property ActiveDocument As Document
    Public ReadOnly Property ActiveWindow As Document
    Public ReadOnly Property Commands As EnvDTE80.Commands2 = StandIn.Wrap(Of EnvDTE80.Commands2)(New CommandList)
    Public ReadOnly Property CommandBars As Object = StandIn.Wrap(Of Microsoft.VisualStudio.CommandBars.CommandBars)(New Bars)

    Public Sub New(ByVal ProjectFolder As String, ByVal ActiveFile As String)
        ActiveDocument = New Document(New Project(ProjectFolder).ItemOf(IO.Path.Combine(ProjectFolder, ActiveFile)))
        ActiveWindow = ActiveDocument
    End Sub
End Class

''' <summary>
''' The active document, which is also the active window.
''' </summary>
Public Class Document
    Public ReadOnly Property ProjectItem As ProjectItem

    Public Sub New(ByVal Item As ProjectItem)
        ProjectItem = Item
    End Sub

    Public ReadOnly Property Project As Project
        Get
            Return ProjectItem.ContainingProject
        End Get
    End Property

    Public Sub Save()
        ProjectItem.Save()
    End Sub
End Class

Public Class Project
    Public ReadOnly Property Folder As String
    Public ReadOnly Property ProjectItems As ProjectItems
    Private ReadOnly m_Items As New Dictionary(Of String, ProjectItem)

    Public Sub New(ByVal ProjectFolder As String)
        Folder = ProjectFolder
        ProjectItems = New ProjectItems(Me)
    End Sub

    ''' <summary>
    ''' One item a file, so that its edited text stays until it is saved.
    ''' </summary>
    Friend Function ItemOf(ByVal File As String) As ProjectItem
        If Not m_Items.ContainsKey(File) Then m_Items(File) = New ProjectItem(Me, File)
        Return m_Items(File)
    End Function
End Class

Public Class ProjectItems
    Implements IEnumerable
    Private ReadOnly m_Project As Project

    Public Sub New(ByVal Owner As Project)
        m_Project = Owner
    End Sub

    Private ReadOnly Property Files As String()
        Get
            ' Only files directly in the folder count; Visual Studio lists the project's own
            ' items, folders among them.
            Return IO.Directory.GetFiles(m_Project.Folder).OrderBy(Function(f) f).ToArray
        End Get
    End Property

    Public ReadOnly Property Count As Integer
        Get
            Return Files.Length
        End Get
    End Property

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return Files.Select(Function(f) StandIn.Wrap(Of EnvDTE.ProjectItem)(m_Project.ItemOf(f))).GetEnumerator
    End Function

    ''' <summary>
    ''' Copies a file, named by a Windows or a Unix path, into the project folder.
    ''' </summary>
    Public Function AddFromFileCopy(ByVal FilePath As String) As ProjectItem
        Dim Target As String = IO.Path.Combine(m_Project.Folder, FilePath.Split("\"c, "/"c).Last)
        IO.File.Copy(FilePath, Target)
        Return m_Project.ItemOf(Target)
    End Function
End Class

Public Class ProjectItem
    Public ReadOnly Property ContainingProject As Project
    Public ReadOnly Property FileName As String
    Public ReadOnly Property ProjectItems As ProjectItems = Nothing
    Friend ReadOnly Lines As List(Of String)
    Friend ReadOnly NewLine As String

    Friend Sub New(ByVal Owner As Project, ByVal File As String)
        ContainingProject = Owner
        FileName = File
        Dim Text As String = IO.File.ReadAllText(File)
        NewLine = If(Text.Contains(vbCrLf), vbCrLf, vbLf)
        Lines = Text.Replace(vbCrLf, vbLf).Split(CChar(vbLf)).ToList
    End Sub

    Public ReadOnly Property Name As String
        Get
            Return IO.Path.GetFileName(FileName)
        End Get
    End Property

    ''' <summary>
    ''' NewFileName is ignored, where Visual Studio saves under the new name.
    ''' </summary>
    Public Sub Save(Optional ByVal NewFileName As String = "")
        IO.File.WriteAllText(FileName, String.Join(NewLine, Lines))
    End Sub

    Public ReadOnly Property FileCodeModel As FileCodeModel
        Get
            ' Only a .vb file has a code model here; Visual Studio also gives one for files of its
            ' other languages such as C#.
            If Not FileName.EndsWith(".vb", StringComparison.OrdinalIgnoreCase) Then Return Nothing
            Return New FileCodeModel(Me)
        End Get
    End Property
End Class

Public Class FileCodeModel
    Private ReadOnly m_Item As ProjectItem

    Public Sub New(ByVal Item As ProjectItem)
        m_Item = Item
    End Sub

    Public ReadOnly Property Language As String = EnvDTE.CodeModelLanguageConstants.vsCMLanguageVB

    Public ReadOnly Property CodeElements As CodeElements
        Get
            Dim Root As SyntaxNode = VisualBasic.VisualBasicSyntaxTree.ParseText(String.Join(vbLf, m_Item.Lines)).GetRoot
            Return New CodeElements(m_Item, Root.ChildNodes)
        End Get
    End Property
End Class

''' <summary>
''' The namespaces, types, procedures and properties among the nodes, numbered from 1.
''' </summary>
Public Class CodeElements
    Private ReadOnly m_Elements As List(Of CodeElement)

    Public Sub New(ByVal Item As ProjectItem, ByVal Nodes As IEnumerable(Of SyntaxNode))
        ' Nodes of other kinds are dropped, so enums, interfaces, events and fields are missing
        ' here, though Visual Studio's code model lists them.
        m_Elements = Nodes.Where(Function(n) CodeElement.KindOf(n) <> EnvDTE.vsCMElement.vsCMElementOther).Select(Function(n) New CodeElement(Item, n)).ToList
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return m_Elements.Count
        End Get
    End Property

    Public Function Item(ByVal Index As Object) As EnvDTE.CodeElement
        ' Takes only a number from 1, where Visual Studio also finds an element by name; each
        ' element also offers CodeFunction, whatever its kind.
        Return StandIn.Wrap(Of EnvDTE.CodeElement)(m_Elements(CInt(Index) - 1), GetType(EnvDTE.CodeFunction))
    End Function
End Class

Public Class CodeElement
    Private ReadOnly m_Item As ProjectItem
    Private ReadOnly m_Node As SyntaxNode

    Public Sub New(ByVal Item As ProjectItem, ByVal Node As SyntaxNode)
        m_Item = Item
        m_Node = Node
    End Sub

    Friend Shared Function KindOf(ByVal Node As SyntaxNode) As EnvDTE.vsCMElement
        If TypeOf Node Is NamespaceBlockSyntax Then Return EnvDTE.vsCMElement.vsCMElementNamespace
        If TypeOf Node Is ClassBlockSyntax Then Return EnvDTE.vsCMElement.vsCMElementClass
        If TypeOf Node Is ModuleBlockSyntax Then Return EnvDTE.vsCMElement.vsCMElementModule
        If TypeOf Node Is StructureBlockSyntax Then Return EnvDTE.vsCMElement.vsCMElementStruct
        If TypeOf Node Is MethodBlockBaseSyntax AndAlso Not TypeOf Node Is AccessorBlockSyntax Then Return EnvDTE.vsCMElement.vsCMElementFunction
        If TypeOf Node Is PropertyBlockSyntax Then Return EnvDTE.vsCMElement.vsCMElementProperty
        Return EnvDTE.vsCMElement.vsCMElementOther
    End Function

    Public ReadOnly Property Kind As EnvDTE.vsCMElement
        Get
            Return KindOf(m_Node)
        End Get
    End Property

    Public ReadOnly Property Name As String
        Get
            If TypeOf m_Node Is ConstructorBlockSyntax Then Return "New"
            If TypeOf m_Node Is MethodBlockSyntax Then Return CType(m_Node, MethodBlockSyntax).SubOrFunctionStatement.Identifier.Text
            If TypeOf m_Node Is PropertyBlockSyntax Then Return CType(m_Node, PropertyBlockSyntax).PropertyStatement.Identifier.Text
            If TypeOf m_Node Is TypeBlockSyntax Then Return CType(m_Node, TypeBlockSyntax).BlockStatement.Identifier.Text
            If TypeOf m_Node Is NamespaceBlockSyntax Then Return CType(m_Node, NamespaceBlockSyntax).NamespaceStatement.Name.ToString
            Return ""
        End Get
    End Property

    ''' <summary>
    ''' The members of a namespace or a type; a procedure or a property has none.
    ''' </summary>
    Public ReadOnly Property Children As CodeElements
        Get
            If Kind = EnvDTE.vsCMElement.vsCMElementFunction OrElse Kind = EnvDTE.vsCMElement.vsCMElementProperty Then Return New CodeElements(m_Item, {})
            Return New CodeElements(m_Item, m_Node.ChildNodes)
        End Get
    End Property

    ''' <summary>
    ''' The whole starts at the declaration's line; the body starts on the line after the
    ''' declaration and ends at the line of its End statement.
    ''' </summary>
    Public Function GetStartPoint(Optional ByVal Part As EnvDTE.vsCMPart = EnvDTE.vsCMPart.vsCMPartWholeWithAttributes) As TextPoint
        Dim Header As SyntaxNode = m_Node.ChildNodes.First
        If Part = EnvDTE.vsCMPart.vsCMPartBody Then Return New TextPoint(m_Item, LineOf(Header.Span.End) + 1)
        Return New TextPoint(m_Item, LineOf(Header.SpanStart))
    End Function

    Public Function GetEndPoint(Optional ByVal Part As EnvDTE.vsCMPart = EnvDTE.vsCMPart.vsCMPartWholeWithAttributes) As TextPoint
        ' Part is ignored and the end is the start of the End statement's line, where Visual
        ' Studio's whole element ends after that statement.
        Return New TextPoint(m_Item, LineOf(m_Node.ChildNodes.Last.SpanStart))
    End Function

    Public ReadOnly Property StartPoint As TextPoint
        Get
            Return GetStartPoint()
        End Get
    End Property

    Public ReadOnly Property EndPoint As TextPoint
        Get
            Return GetEndPoint()
        End Get
    End Property

    Private Function LineOf(ByVal Position As Integer) As Integer
        Return m_Node.SyntaxTree.GetLineSpan(New Text.TextSpan(Position, 0)).StartLinePosition.Line + 1
    End Function
End Class

Public Class TextPoint
    Private ReadOnly m_Item As ProjectItem
    Public ReadOnly Property Line As Integer

    Public Sub New(ByVal Item As ProjectItem, ByVal AtLine As Integer)
        m_Item = Item
        Line = AtLine
    End Sub

    Public Function CreateEditPoint() As EditPoint
        Return New EditPoint(m_Item, Line)
    End Function
End Class

''' <summary>
''' A place in the document's text, from which lines are read and where text is inserted.
''' </summary>
Public Class EditPoint
    Private ReadOnly m_Item As ProjectItem
    Private m_Line As Integer
    Private m_Offset As Integer = 1

    Public Sub New(ByVal Item As ProjectItem, ByVal AtLine As Integer)
        m_Item = Item
        m_Line = AtLine
    End Sub

    ''' <summary>
    ''' The lines from Start up to, and not including, ExclusiveEnd.
    ''' </summary>
    Public Function GetLines(ByVal Start As Integer, ByVal ExclusiveEnd As Integer) As String
        Return String.Join(vbCrLf, m_Item.Lines.Skip(Start - 1).Take(ExclusiveEnd - Start))
    End Function

    ''' <summary>
    ''' The text from this point's line up to the start of the given point's line.
    ''' </summary>
    Public Function GetText(ByVal PointOrCount As Object) As String
        ' Only a TextPoint is accepted, though Visual Studio also takes a character count; each
        ' line gets CRLF whatever the file's own line ending.
        Dim EndLine As Integer = CType(PointOrCount, EnvDTE.TextPoint).Line
        Return String.Concat(m_Item.Lines.Skip(m_Line - 1).Take(EndLine - m_Line).Select(Function(l) l & vbCrLf))
    End Function

    Public Sub MoveToLineAndOffset(ByVal Line As Integer, ByVal LineOffset As Integer)
        m_Line = Line
        m_Offset = LineOffset
    End Sub

    Public Sub Insert(ByVal Text As String)
        Dim Current As String = m_Item.Lines(m_Line - 1)
        ' The point stays where it was, where Visual Studio moves an edit point to the end of the
        ' text it inserted.
        Dim Joined As String = Current.Substring(0, m_Offset - 1) & Text & Current.Substring(m_Offset - 1)
        m_Item.Lines.RemoveAt(m_Line - 1)
        m_Item.Lines.InsertRange(m_Line - 1, Joined.Replace(vbCrLf, vbLf).Split(CChar(vbLf)))
    End Sub
End Class

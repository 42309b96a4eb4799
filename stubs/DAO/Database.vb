' Stand-in for DAO, the Access database engine: a Database on an SQLite file with the members that
' VBADatabase calls. It takes the Access SQL it is given (DELETE * FROM …, [names], Access
' criteria in FindFirst); attached tables keep their Connect text in memory.
Imports System.Data
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Public Class Database
    Friend ReadOnly Connection As SqliteConnection
    Friend ReadOnly Links As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    Public Sub New(ByVal FileName As String)
        Connection = New SqliteConnection("Data Source=" & FileName)
        Connection.Open()
    End Sub

    Public Sub Execute(ByVal Query As String)
        Using Command As New SqliteCommand(Regex.Replace(Query, "^\s*DELETE\s+\*\s+FROM\b", "DELETE FROM", RegexOptions.IgnoreCase), Connection)
            Command.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' A table's name opens that table for editing, a saved query's name opens its rows; any other
    ''' source is SQL.
    ''' </summary>
    Public Function OpenRecordset(ByVal Source As String, Optional ByVal Type As Integer = 2) As Recordset
        If Names("view").Contains(Source, StringComparer.OrdinalIgnoreCase) Then Source = "SELECT * FROM [" & Source & "]"
        Return New Recordset(Me, Source, Names("table").Contains(Source, StringComparer.OrdinalIgnoreCase))
    End Function

    Public ReadOnly Property TableDefs As Named(Of TableDef)
        Get
            Return New Named(Of TableDef)(Names("table").Select(Function(n) New TableDef(Me, n)), Function(d) d.Name)
        End Get
    End Property

    ''' <summary>
    ''' The queries are SQLite's views.
    ''' </summary>
    Public ReadOnly Property QueryDefs As Named(Of TableDef)
        Get
            Return New Named(Of TableDef)(Names("view").Select(Function(n) New TableDef(Me, n)), Function(d) d.Name)
        End Get
    End Property

    Private Function Names(ByVal Kind As String) As List(Of String)
        Using Command As New SqliteCommand("SELECT name FROM sqlite_master WHERE type = @kind ORDER BY name", Connection)
            Command.Parameters.AddWithValue("@kind", Kind)
            Return Fill(Command).Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToList
        End Using
    End Function

    Friend Function Fill(ByVal Command As SqliteCommand) As DataTable
        Dim Rows As New DataTable
        Using Adapter As New SqliteDataAdapter(Command)
            Adapter.Fill(Rows)
        End Using
        Return Rows
    End Function

    Friend Function Fill(ByVal Query As String) As DataTable
        Using Command As New SqliteCommand(Query, Connection)
            Return Fill(Command)
        End Using
    End Function
End Class

''' <summary>
''' A table or a query (a view) by name, with its fields; Connect names the file an attached table
''' comes from, "" for a local one.
''' </summary>
Public Class TableDef
    Private ReadOnly m_Db As Database
    Public ReadOnly Property Name As String

    Friend Sub New(ByVal Db As Database, ByVal TableName As String)
        m_Db = Db
        Name = TableName
    End Sub

    Public ReadOnly Property Fields As Named(Of Field)
        Get
            Return New Named(Of Field)(m_Db.Fill("SELECT * FROM [" & Name & "] WHERE 0").Columns.Cast(Of DataColumn).Select(Function(c) New Field(Nothing, c.ColumnName)), Function(f) f.Name)
        End Get
    End Property

    Public Property Connect As String
        Get
            Return If(m_Db.Links.ContainsKey(Name), m_Db.Links(Name), "")
        End Get
        Set(ByVal value As String)
            m_Db.Links(Name) = value
        End Set
    End Property

    ''' <summary>
    ''' Reconnects an attached table: the file its Connect names must exist.
    ''' </summary>
    Public Sub RefreshLink()
        Dim File As String = Regex.Match(Connect, "DATABASE=(.*)$").Groups(1).Value
        If Not IO.File.Exists(File) Then Throw New IO.FileNotFoundException("Could not find file '" & File & "'.", File)
    End Sub
End Class

''' <summary>
''' A collection read by index or by name, as DAO's are.
''' </summary>
Public Class Named(Of T)
    Inherits List(Of T)
    Private ReadOnly m_NameOf As Func(Of T, String)

    Friend Sub New(ByVal Items As IEnumerable(Of T), ByVal NameOfItem As Func(Of T, String))
        MyBase.New(Items)
        m_NameOf = NameOfItem
    End Sub

    Default Public Overloads ReadOnly Property Item(ByVal Name As String) As T
        Get
            Return Me.First(Function(x) String.Equals(m_NameOf(x), Name, StringComparison.OrdinalIgnoreCase))
        End Get
    End Property
End Class

Public Class Field
    Private ReadOnly m_Recordset As Recordset
    Public ReadOnly Property Name As String

    Friend Sub New(ByVal Owner As Recordset, ByVal FieldName As String)
        m_Recordset = Owner
        Name = FieldName
    End Sub

    Public Property Value As Object
        Get
            Return m_Recordset.Row(Name)
        End Get
        Set(ByVal NewValue As Object)
            m_Recordset.Row(Name) = NewValue
        End Set
    End Property
End Class

Public Class Recordset
    Private Const RowId As String = "__rowid"
    Private ReadOnly m_Db As Database
    Private ReadOnly m_Table As String
    Private ReadOnly m_Rows As DataTable
    Private m_Position As Integer
    Private m_Buffer As DataRow
    Public ReadOnly Property NoMatch As Boolean

    Friend Sub New(ByVal Db As Database, ByVal Source As String, ByVal IsTable As Boolean)
        m_Db = Db
        If IsTable Then
            m_Table = Source
            m_Rows = Db.Fill("SELECT rowid AS " & RowId & ", * FROM [" & Source & "]")
        Else
            m_Rows = Db.Fill(Source)
        End If
    End Sub

    Public ReadOnly Property EOF As Boolean
        Get
            Return m_Position >= m_Rows.Rows.Count
        End Get
    End Property

    Public ReadOnly Property Fields As Named(Of Field)
        Get
            Return New Named(Of Field)(m_Rows.Columns.Cast(Of DataColumn).Where(Function(c) c.ColumnName <> RowId).Select(Function(c) New Field(Me, c.ColumnName)), Function(f) f.Name)
        End Get
    End Property

    ''' <summary>
    ''' The row being added or edited, else the current one.
    ''' </summary>
    Friend ReadOnly Property Row As DataRow
        Get
            Return If(m_Buffer, m_Rows.Rows(m_Position))
        End Get
    End Property

    ''' <summary>
    ''' Moves to the first row that meets the Access criteria, or sets NoMatch.
    ''' </summary>
    Public Sub FindFirst(ByVal Criteria As String)
        Dim Found As DataRow() = m_Rows.Select(Criteria)
        _NoMatch = Found.Length = 0
        If Not NoMatch Then m_Position = m_Rows.Rows.IndexOf(Found(0))
    End Sub

    Public Sub AddNew()
        m_Buffer = m_Rows.NewRow
    End Sub

    Public Sub Edit()
        m_Buffer = m_Rows.Rows(m_Position)
    End Sub

    ''' <summary>
    ''' Writes the added or edited row to its table.
    ''' </summary>
    Public Sub Update()
        Dim Columns As List(Of String) = Fields.Select(Function(f) f.Name).ToList
        Using Command As New SqliteCommand(m_Db.Connection)
            For i As Integer = 0 To Columns.Count - 1
                Command.Parameters.AddWithValue("@p" & i, m_Buffer(Columns(i)))
            Next
            If m_Buffer.RowState = DataRowState.Detached Then
                Command.CommandText = "INSERT INTO [" & m_Table & "] ([" & String.Join("], [", Columns) & "]) VALUES (" & String.Join(", ", Columns.Select(Function(c, i) "@p" & i)) & ")"
                m_Rows.Rows.Add(m_Buffer)
            Else
                Command.CommandText = "UPDATE [" & m_Table & "] SET " & String.Join(", ", Columns.Select(Function(c, i) "[" & c & "] = @p" & i)) & " WHERE rowid = @rowid"
                Command.Parameters.AddWithValue("@rowid", m_Buffer(RowId))
            End If
            Command.ExecuteNonQuery()
        End Using
        m_Buffer = Nothing
    End Sub

    Public Sub Close()
    End Sub
End Class

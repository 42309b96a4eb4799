''' <summary>
''' Each test gets a fresh database on a new temp file, seeded from Setting.sql plus an Orders table
''' and a BigOrders view that renames ID to OrderID and keeps IDs above 10. That database is wrapped
''' in VBADatabase. The tests drive settings storage, the next free number of a field, field lists,
''' table-or-query checks and relinking of attached tables through the wrapper. Db is used directly
''' to insert rows and set link text.
''' </summary>
Public Class DatabaseTests
  Private ReadOnly Db As DAO.Database
  Private ReadOnly Data As VBADatabase

  Public Sub New()
    Db = New DAO.Database(IO.Path.GetTempFileName)
    Db.Execute(IO.File.ReadAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Setting.sql")))
    Db.Execute("CREATE TABLE Orders (ID INTEGER, Customer TEXT)")
    Db.Execute("CREATE VIEW BigOrders AS SELECT ID AS OrderID FROM Orders WHERE ID > 10")
    Data = New VBADatabase(Db)
  End Sub

  <Fact>
  Public Sub SettingsAreSavedReadAndDeleted()
    Data.SettingSave("Color", "Blue", "Look")
    ' Saving the same key and section again overwrites the value, so Red replaces Blue.
    Data.SettingSave("Color", "Red", "Look")
    Data.SettingSave("Size", "9")
    Assert.Equal("Red", Data.SettingGet("Color", "none", "Look"))
    Assert.Equal("Red", Data("Color", "Look"))
    Assert.Equal("9", Data.SettingGet("Size"))
    ' Sections keep keys apart: Color without the Look section is not found, so the default comes
    ' back.
    Assert.Equal("none", Data.SettingGet("Color", "none"))
    ' Saving an empty value removes the key, so the given default is returned.
    Data.SettingSave("Color", "", "Look")
    Assert.Equal("gone", Data.SettingGet("Color", "gone", "Look"))
    ' Single quotes in key, value and section round-trip intact.
    Data.SettingSave("O'Key", "it's", "Sec'tion")
    Assert.Equal("it's", Data.SettingGet("O'Key", "", "Sec'tion"))
    Data.SettingDelete("-")
    Assert.Equal("", Data.SettingGet("Size"))
  End Sub

  <Fact>
  Public Sub NextValueStartsAtOneAndFollowsTheMaximum()
    ' An empty table yields 1.
    Assert.Equal(1, Data.NextValueOfFiendInTable("Orders", "ID"))
    Db.Execute("INSERT INTO Orders VALUES (41, 'A')")
    Db.Execute("INSERT INTO Orders VALUES (7, 'B')")
    ' The result is the maximum plus one: rows 41 and 7 give 42, while the Customer = 'B' filter
    ' leaves only 7, giving 8.
    Assert.Equal(42, Data.NextValueOfFiendInTable("Orders", "ID"))
    Assert.Equal(8, Data.NextValueOfFiendInTable("Orders", "ID", "Customer = 'B'"))
    Assert.Equal("ID" & vbCrLf & "Customer", Data.ListFields("Orders"))
    Assert.Equal("A", Data.OpenRecordset("SELECT Customer FROM Orders WHERE ID = 41").Fields(0).Value)
    Assert.Equal("OrderID", Data.ListFields("BigOrders"))
    ' A view's name opens its rows, and SQLite integers come back as Long, hence 41L.
    Assert.Equal(41L, Data.OpenRecordset("BigOrders").Fields("OrderID").Value)
  End Sub

  <Fact>
  Public Sub TablesQueriesAndTheirFieldsAreTold()
    Assert.Equal("Table", Data.IsTableOrQuery("Orders"))
    Assert.Equal("Query", Data.IsTableOrQuery("BigOrders"))
    Assert.Equal("", Data.IsTableOrQuery("Nothing"))
    Assert.True(Data.IsField("Orders", "Customer"))
    Assert.True(Data.IsField("BigOrders", "OrderID"))
    ' Field checks on a query use its own output columns, so the source table's Customer is not
    ' among them.
    Assert.False(Data.IsField("BigOrders", "Customer"))
    Assert.False(Data.IsField("Nothing", "ID"))
  End Sub

  <Fact>
  Public Sub RefreshLinkPointsAttachedTablesAtTheNewFile()
    MessageBoxes.AnswerAll()
    Dim NewFile As String = IO.Path.Combine(IO.Path.GetTempPath, "Data.mdb")
    ' The target file must exist, so an empty one is written.
    IO.File.WriteAllText(NewFile, "")
    Db.TableDefs("Orders").Connect = ";DATABASE=old.mdb"
    Data.RefreshLink(NewFile)
    Assert.Equal("MS Access;PWD=0;DATABASE=" & NewFile, Db.TableDefs("Orders").Connect)
    ' Only tables whose Connect is set are repointed; the local Setting table keeps an empty
    ' Connect.
    Assert.Equal("", Db.TableDefs("Setting").Connect)
    Data.RefreshLink(NewFile & ".txt")
    ' Relinking to a file that doesn't exist leaves the previous link in place.
    Assert.Equal("MS Access;PWD=0;DATABASE=" & NewFile, Db.TableDefs("Orders").Connect)
  End Sub
End Class

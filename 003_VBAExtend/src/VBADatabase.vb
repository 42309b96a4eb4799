' Wraps a DAO Database object handed in from VBA through COM, keeping key/value settings in a
' Setting table with Section, Key and Value columns, and adding helpers for recordsets, field
' lists, next numbers, telling tables from queries, and relinking attached tables to another
' Access file. SetDB, or the constructor that takes a database, must run first: nearly every
' member calls dbFail and, without a database, shows a message and returns a neutral value. Errors
' go to _ErrMsg.ErrMsg, and Stop runs when it returns True. Option Compare Text makes = and Like
' in this file ignore case.
Option Compare Text
Imports System.Windows.Forms
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)>
<System.Runtime.InteropServices.Guid("AAA00961-7605-8392-AAAA-000000000024")>
<System.Runtime.InteropServices.ComVisible(True)>
Public Class VBADatabase
    'بعمل string connection للبيانات 
    'ويقوم بمسح ارتباطات الجداول بجدوال جديدة والتي تلملس في مكان ثاني

#Region "Variables & Constants"
    Const m_sStarter As String = "-"
    Const m_sCurrent As String = "{Current}"
    ''' <summary>
    ''' Late-bound DAO Database. Only SetDB assigns it, and only after its TypeName check passes.
    ''' </summary>
    Private _db
#End Region

#Region "Constructers"
    ''' <summary>
    ''' Returns True, after warning the user, when no database has been set. Callers then exit with
    ''' their own fallback value: "", False, -1 or Nothing.
    ''' </summary>
    Private Function dbFail() As Boolean
        Try
            If _db Is Nothing Then
                MsgBox("Please SetDB before using this class")
                Return True
            End If
            Return False
        Catch ex As Exception
            If _ErrMsg.ErrMsg(ex) Then Stop
            Return False
        End Try
    End Function

    'حذف جميع المعلومات المخزنة

    Public Sub SettingDelete(Section As String)
        Try
            If dbFail() Then Exit Sub
            ' Removes every row in the section. Single quotes are doubled so a name like O'Neil
            ' becomes 'O''Neil' and stays inside the SQL literal.
            _db.Execute("DELETE * FROM Setting WHERE Section ='" & Replace(Section, "'", "''") & "'")
        Catch ex As Exception
            If _ErrMsg.ErrMsg(ex) Then Stop
        End Try
    End Sub

    Public Sub SetDB([db] As Object)
        Try
            ' Any object that is not a DAO Database, including Nothing, is rejected with a
            ' message, and any earlier _db is kept.
            If TypeName([db]) <> "Database" Then
                MsgBox("Please choose Dao.Database")
            Else
                _db = [db]
            End If

        Catch ex As Exception
            If _ErrMsg.ErrMsg(ex) Then Stop
        End Try
    End Sub

    Public Sub New([db] As Object)
        SetDB([db])
    End Sub

    ''' <summary>
    ''' Needed for COM creation, where constructor arguments cannot be passed. SetDB has to follow
    ''' before any other call.
    ''' </summary>
    Public Sub New()
    End Sub
#End Region

#Region "Method Data"
    'اضافة والحصول علي معلومات عن الاعدادات 

    Default Public Property [Setting](Key As String, Optional Section As String = "-", Optional DefaultValue As String = "") As String
        Get
            ' Works like SettingGet, but Section comes before DefaultValue here. The Set block is
            ' empty, so assigning through this default property stores nothing.
            Dim rst = Nothing
            Try
                If dbFail() Then Return ""
                ' Opens the whole table as a dynaset (type 2), which FindFirst needs in order to
                ' search on Section and Key.
                rst = OpenRecordset("Setting")
                rst.FindFirst("Section = '" & Replace(Section, "'", "''") _
                               & "' AND Key = '" & Replace(Key, "'", "''") & "'")
                ' A missing row and a Null value both give DefaultValue. An exception gives ""
                ' instead.
                If rst.NoMatch Then Return DefaultValue
                If IsDBNull(rst.Fields("Value").Value) Then Return DefaultValue
                Return rst.Fields("Value").Value.ToString
            Catch ex As Exception
                If _ErrMsg.ErrMsg(ex) Then Stop
                Return ""
            Finally
                ' Runs on every exit, including the early Returns, so the recordset is always
                ' released.
                If rst IsNot Nothing Then rst.Close()
            End Try
        End Get

        Set(value As String)


        End Set
    End Property

    'البحث فى بيبانات الاعدادات
    Public Function SettingGet(Key As String, Optional DefaultValue As String = "", Optional Section As String = "-") As String
        Dim rst = Nothing
        Try
            If dbFail() Then Return ""
            rst = OpenRecordset("Setting")
            rst.FindFirst("Section = '" & Replace(Section, "'", "''") _
                   & "' AND Key = '" & Replace(Key, "'", "''") & "'")
            If rst.NoMatch Then Return DefaultValue
            If IsDBNull(rst.Fields("Value").Value) Then Return DefaultValue
            Return rst.Fields("Value").Value.ToString
        Catch ex As Exception
            If _ErrMsg.ErrMsg(ex) Then Stop
            Return ""
        Finally
            If rst IsNot Nothing Then rst.Close()
        End Try
    End Function
    'تخزين البيانات

    Public Sub SettingSave(Key As String, Value As String, Optional Section As String = "-")
        Try
            If dbFail() Then Exit Sub
            Dim rst
            ' An empty value deletes the row instead of storing "", so a later SettingGet returns
            ' its DefaultValue for that key.
            If Value = "" Then
                Dim sql = "DELETE * FROM Setting WHERE (Section ='" & Replace(Section, "'", "''") & "') AND (Key = '" & Replace(Key, "'", "''") & "')"
                _db.Execute(sql)
            Else
                rst = OpenRecordset("Setting")
                rst.FindFirst("Section = '" & Replace(Section, "'", "''") _
                & "' AND Key = '" & Replace(Key, "'", "''") & "'")
                ' Upsert: AddNew when the pair is absent, otherwise Edit the first match. Update
                ' then commits all three fields.
                If rst.NoMatch Then
                    rst.AddNew()
                Else
                    rst.Edit()
                End If
                rst.Fields("Section").Value = Section
                rst.Fields("Key").Value = Key
                rst.Fields("Value").Value = Value
                rst.Update()
                rst.Close()
            End If
        Catch ex As Exception
            If _ErrMsg.ErrMsg(ex) Then Stop
        End Try
    End Sub
#End Region

#Region "Method Sysem"
    Public Function OpenRecordset(SQL As String)
        Try
            If dbFail() Then Return Nothing
            ' Takes a table name or a SQL statement and opens it as a dynaset. The caller owns the
            ' returned recordset and must Close it.
            Return _db.OpenRecordset(SQL, 2)
        Catch ex As Exception
            If _ErrMsg.ErrMsg(ex) Then Stop
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads only the field schema, not the rows. For fields ID and Name the result is "ID" &amp;
    ''' vbCrLf &amp; "Name", with no trailing line break.
    ''' </summary>
    Public Function ListFields(SQL As String) As String
        Try
            If dbFail() Then Return ""
            Dim rst = OpenRecordset(SQL)
            Dim sRes = ""
            For i = 0 To rst.Fields.Count - 1
                If sRes <> "" Then sRes = sRes & vbCrLf
                sRes = sRes & rst.Fields(i).Name
            Next
            rst.Close()
            Return sRes
        Catch ex As Exception
            If _ErrMsg.ErrMsg(ex) Then Stop
            Return Nothing
        End Try
    End Function

    'اضافة معلومات لجدول  بأخر حقل 
    Public Function NextValueOfFiendInTable(TableName As String, FieldName As String, Optional Where As String = "") As Integer
        Try
            If dbFail() Then Return -1
            ' FieldName, TableName and Where are inserted without escaping, so the caller must
            ' pass valid SQL fragments.
            Dim sql = "SELECT MAX (" & FieldName & ") From " & TableName
            If Where <> "" Then sql = sql & " WHERE " & Where
            Dim rst = OpenRecordset(sql)
            ' An empty table yields MAX = Null, which gives 1. A maximum of 41 gives 42. The
            ' result is -1 when no database is set and 0 on error.
            If rst.EOF Then
                NextValueOfFiendInTable = 1
            Else
                If IsDBNull(rst.Fields(0).Value) Then
                    NextValueOfFiendInTable = 1
                Else
                    NextValueOfFiendInTable = CInt(rst.Fields(0).Value) + 1
                End If
            End If
            rst.Close()
            rst = Nothing
        Catch ex As Exception
            If _ErrMsg.ErrMsg(ex) Then Stop
            Return 0
        End Try
    End Function

    Public Sub RefreshLink(sFile As String, Optional sPwd As String = "0")
        Try
            If dbFail() Then Exit Sub
            ' When sFile names a folder rather than a file, the first file matching *data*.mdb
            ' inside it is used. For example, C:\App becomes C:\App\xdata.mdb. If none matches,
            ' the folder path is kept and fails the extension check.
            If Dir(sFile) = "" And Dir(sFile, vbDirectory) <> "" Then
                Dim sdata = Dir(sFile & "\*data*.mdb")
                If sdata <> "" Then sFile = sFile & "\" & sdata
            End If
            ' EndsWith is a .NET call and ignores Option Compare Text, so an upper-case ".MDB"
            ' extension is rejected here.
            If Not (sFile.EndsWith(".mdb") OrElse sFile.EndsWith(".accdb")) Then
                MsgBox("database file should be with .mdb or .accdb formats")
                Exit Sub
            End If
            Dim tbd

            For Each tbd In _db.TableDefs
                ' Only linked tables, whose Connect is not empty, are touched. Links already
                ' ending in ;DATABASE= plus this file are skipped, so RefreshLink runs only where
                ' the target changes.
                If tbd.Connect <> "" Then
                    If Not tbd.Connect Like "*;DATABASE=" & sFile Then
                        tbd.Connect = TabelConnect(sFile, sPwd)
                        tbd.RefreshLink()
                    End If
                End If
            Next
        Catch ex As Exception
            If _ErrMsg.ErrMsg(ex) Then Stop
        End Try
    End Sub
    ''' <summary>
    ''' Lets the user pick the file. Cancelling leaves FileName empty, and the method exits without
    ''' relinking. Note that sPwd defaults to "0", so a password of "0" is sent unless "" is passed
    ''' explicitly.
    ''' </summary>
    Public Sub RefreshLinkChooseDB(Optional sPwd As String = "0")
        Try
            If dbFail() Then Exit Sub
            Dim DialogOpen = New OpenFileDialog()
            DialogOpen.Filter = "*.mdb;*.accdb|*.mdb;*.accdb"
            Call DialogOpen.ShowDialog()
            Dim sFile As String = DialogOpen.FileName
            DialogOpen.Dispose()
            If Err.Number <> 0 Or sFile = "" Then
                sFile = ""
                Exit Sub
            End If
            ' Dir returns "" for a path that does not exist, which stops relinking to a missing
            ' file.
            If Dir(sFile) = "" Then Exit Sub
            If Not (sFile.EndsWith(".mdb") OrElse sFile.EndsWith(".accdb")) Then
                MsgBox("database file should be with .mdb or .accdb formats")
                Exit Sub
            End If

            RefreshLink(sFile, sPwd)
        Catch ex As Exception
            If _ErrMsg.ErrMsg(ex) Then Stop
        End Try
    End Sub

    Public Function IsField(sQuery As String, sField As String) As Boolean
        Try
            If dbFail() Then Return False
            ' The name's kind decides whether TableDefs or QueryDefs is scanned. An unknown name
            ' gives False, and field names match regardless of case.
            Dim sTableOrQuery = IsTableOrQuery(sQuery)
            If sTableOrQuery = "" Then Return False
            If sTableOrQuery = "Table" Then
                For i = 0 To _db.TableDefs(sQuery).Fields.Count - 1
                    If _db.TableDefs(sQuery).Fields(i).Name = sField Then Return True
                Next
            ElseIf sTableOrQuery = "Query" Then
                For i = 0 To _db.QueryDefs(sQuery).Fields.Count - 1
                    If _db.QueryDefs(sQuery).Fields(i).Name = sField Then Return True
                Next
            End If
            Return False
        Catch ex As Exception
            If _ErrMsg.ErrMsg(ex) Then Stop
            Return False
        End Try
    End Function

    'الحصول علي ما اذا كانت الاسمزويس جدول او تقرير
    Public Function IsTableOrQuery(sQuery As String) As String
        ' Returns "Table", "Query" or "". Tables are searched first, so a name found in both
        ' collections reports "Table".
        Try
            If dbFail() Then Return ""
            Dim sRes = ""
            For i = 0 To _db.TableDefs.Count - 1
                If _db.TableDefs(i).Name = sQuery Then
                    sRes = "Table"
                    Exit For
                End If
            Next
            If sRes = "" Then
                For i = 0 To _db.QueryDefs.Count - 1
                    If _db.QueryDefs(i).Name = sQuery Then
                        sRes = "Query"
                        Exit For
                    End If
                Next
            End If
            Return sRes
        Catch ex As Exception
            If _ErrMsg.ErrMsg(ex) Then Stop
            Return Nothing
        End Try
    End Function

#End Region

#Region "Method Private"

    Private Function TabelConnect(dbFile As String, sPwd As String) As String
        Try
            If dbFail() Then Return ""
            ' An empty password gives a bare ";DATABASE=path" link. Otherwise the string becomes
            ' "MS Access;PWD=secret;DATABASE=path".
            If sPwd = "" Then Return ";DATABASE=" & dbFile
            Return "MS Access;PWD=" & sPwd & ";DATABASE=" & dbFile
        Catch ex As Exception
            If _ErrMsg.ErrMsg(ex) Then Stop
            Return Nothing
        End Try

    End Function

#End Region

End Class

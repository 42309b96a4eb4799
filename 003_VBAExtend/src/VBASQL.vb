' Builds SQL fragments and connection strings for Access (Jet) and ODBC data sources by plain
' string concatenation, and normalizes year, month and day values. WhereAppen grows a WHERE
' condition across repeated calls that pass the same ByRef string each time. The other builders
' return strings to paste into a query or connection. Errors are caught and sent to ErrMsg, and
' the methods then return an empty or null string or leave their ByRef arguments as they stand.
Option Compare Text
Imports System
Imports System.Globalization
Imports System.Windows.Forms
Imports System.Runtime.InteropServices

<ClassInterface(ClassInterfaceType.AutoDual), ComVisible(True), Guid("AAA00961-7605-8392-AAAA-000000000033")> _
Public Class VBASQL

    Private Const m_sStarter As String = "-"
    Private Const m_sCurrent As String = "{Current}"

    ''' <summary>
    ''' Appends one condition to SQL, joined by AND when SQL already holds text. Nothing, DBNull and
    ''' blank values add nothing, so only non-blank values narrow the query. Example: SQL "" with
    ''' sField Name and Value O'Neil gives ( [Name] LIKE '*O''Neil*'), a contains-match using the
    ''' Access * wildcard. A further call with Qty, " 5 " and Numeric True appends AND ( [Qty] =5).
    ''' </summary>
    Public Sub WhereAppen( _
        ByRef SQL As String, _
        ByVal sField As String, _
        ByVal Value As Object, _
        Optional ByVal Numeric As Boolean = False _
    )
        Try
            If Value Is Nothing Then
                Exit Sub
            ElseIf IsDBNull(Value) Then
                Exit Sub
            ElseIf Trim(Value.ToString) = "" Then
                Exit Sub
            End If
            ' The field name goes inside square brackets, so a bracket in it could end the
            ' identifier early. Such names, and Nothing, raise an exception that ends in ErrMsg
            ' with SQL unchanged.
            If sField Is Nothing OrElse sField.IndexOfAny(New Char() {"["c, "]"c}) >= 0 Then
                Throw New ArgumentException("Invalid field name.", "sField")
            End If
            Dim sValue As String = Trim(Value.ToString)
            If Numeric Then
                Dim d As Double
                ' Parsing with the current culture accepts numbers as the user typed them. A value
                ' that does not parse is rejected rather than pasted into the query.
                If Not Double.TryParse(sValue, NumberStyles.Float, CultureInfo.CurrentCulture, d) Then
                    Throw New ArgumentException("Value is not numeric.", "Value")
                End If
                ' SQL takes a decimal point whatever the culture, e.g. 12,5 in German gives 12.5.
                sValue = d.ToString(CultureInfo.InvariantCulture)
            End If
            If SQL <> "" Then
                SQL = SQL & " AND "
            End If
            If Numeric Then
                SQL = SQL & "( [" & sField & "] =" & sValue & ")"
            Else
                ' Doubling single quotes keeps the value inside the string literal.
                SQL = SQL & "( [" & sField & "] LIKE '*" & Replace(Value.ToString, "'", "''") & "*')"
            End If
        Catch ex As Exception
            If ErrMsg(ex) Then Stop
        End Try
    End Sub

    Public Function InClauseAccess( _
           ByVal dbPath As String, _
           ByVal Pwd As String _
       ) As String
        Try
            ' Returns an IN clause that points a Jet query at another Access file, e.g. " IN ''
            ' [MS Access;PWD=pw;DATABASE=C:\d.mdb];". The trailing semicolon ends the statement,
            ' so the clause belongs last.
            Return " IN '' [MS Access;PWD=" & Pwd & ";DATABASE=" & dbPath & "];"
        Catch ex As Exception
            If ErrMsg(ex) Then Stop
            Return Nothing
        End Try
    End Function

    Public Function InClauseODBC( _
           ByVal ConnectionString As String _
       ) As String
        Try
            ' Same form as InClauseAccess, with the ODBC connection string placed inside the
            ' brackets.
            Return " IN '' [ODBC;" & ConnectionString & "];"
        Catch ex As Exception
            If ErrMsg(ex) Then Stop
            Return ""
        End Try
    End Function

    Public Function MSAccessConnectionStringByJet( _
            ByVal db_Path As String, _
            ByVal Pwd As String _
        ) As String
        Try
            ' Connection string for the Jet 4.0 OLE DB provider with a database password. Path and
            ' password are inserted as given, without quoting.
            Return "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & db_Path & ";Jet OLEDB:Database Password=" & Pwd & ";"
        Catch ex As Exception
            If ErrMsg(ex) Then Stop
            Return ""
        End Try
    End Function

    Public Function MSAccessConnectionStringByODBC( _
            ByVal db_Path As String, _
            ByVal Pwd As String _
        ) As String
        Try
            Dim sCon As String
            ' Template for the Access ODBC driver reached through MSDASQL. The %db% and %Pwd%
            ' markers are replaced below with the path and password.
            sCon = "Provider=MSDASQL.1;Persist Security Info=False;DBQ=%db%;Driver={Driver do Microsoft Access (*.mdb)};DriverId=25;FIL=MS Access;MaxBufferSize=2048;MaxScanRows=8;PageTimeout=5;SafeTransactions=0;Threads=3;UID=admin;Pwd=%Pwd%;UserCommitSync=Yes;"
            sCon = Replace(sCon, "%db%", db_Path)
            sCon = Replace(sCon, "%Pwd%", Pwd)
            Return sCon
        Catch ex As Exception
            If ErrMsg(ex) Then Stop
            Return Nothing
        End Try
    End Function

    ' 年月日を正規化する
    Public Sub DateFix( _
        ByRef nYear As Integer, _
        ByRef nMonth As Integer, _
        ByRef nDay As Integer _
    )
        ' Day 0 or less borrows the length of the month before; e.g. 2024/5/0 becomes 2024/4/30
        ' and 2024/1/0 becomes 2023/12/31.
        Try
            ' 日を修正
            If nDay < 1 Then
                nMonth = nMonth - 1
                ' The length is taken from the month now in nMonth, the one before the original.
                ' (nMonth + 11) Mod 12 + 1 maps 0 to 12 and 4 to 4, and the year drops by one when
                ' that month is December of the year before.
                nDay = nDay + Date.DaysInMonth(nYear + If(nMonth < 1, -1, 0), (nMonth + 11) Mod 12 + 1)
            End If

            ' 月を修正
            If nMonth < 1 Then
                ' Turns month 0, which the day step above can produce, into month 12 of the year
                ' before.
                nMonth = nMonth + 12
                nYear = nYear - 1
            End If

            ' その月の日数を求める
            Dim MaxDay As Integer
            ' Month lengths for the overflow check below. February gets 29 days when the year
            ' divides by 4.
            Select Case nMonth
                Case 1, 3, 5, 7, 8, 10, 12  ' 大の月
                    MaxDay = 31
                Case 2  ' 小の月
                    If (nYear Mod 4) = 0 Then
                        MaxDay = 29
                    Else
                        MaxDay = 28
                    End If
                Case Else
                    MaxDay = 30
            End Select

            ' 日と月を修正
            If nDay > MaxDay Then
                ' Moves the surplus days into the next month: 2023/2/30 becomes 2023/3/2, and
                ' 2024/12/32 becomes 2024/13/1, which the year step then turns into 2025/1/1.
                nDay = nDay - MaxDay
                nMonth = nMonth + 1
            End If

            ' 年を修正
            If nMonth > 12 Then
                nMonth = nMonth - 12
                nYear = nYear + 1
            End If
        Catch ex As Exception
            If ErrMsg(ex) Then Stop
        End Try

    End Sub

End Class

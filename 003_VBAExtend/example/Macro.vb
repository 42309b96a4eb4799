' The library as a VBA macro uses it: each object is made by its ProgId and called late-bound.
'   mono MacroExample.exe
Module Macro
    Sub Main()
        ' Each object is created from its ProgId and called late-bound, as a macro would.
        Dim NP As Object = CreateObject("VBAExtend.NP")
        Console.WriteLine("Version: " & NP.Version)
        Console.WriteLine("TrimAny: " & NP.Text.TrimAny("--ab-", "-"))
        Console.WriteLine("EncodingConvert UTF8 to ASCII: " & NP.Text.EncodingConvert("Grüße", -8, -1))
        Console.WriteLine("Md5Hash: " & NP.Text.Md5Hash("abc"))
        Using Font As New Drawing.Font("Arial", 10)
            Console.WriteLine("GetTextHeight short, long: " & NP.Text.GetTextHeight("one two", Font, 100) & ", " & NP.Text.GetTextHeight(String.Join(" ", Enumerable.Repeat("word", 40)), Font, 100))
        End Using
        ' The host collects garbage while the macro runs.
        GC.Collect() : GC.WaitForPendingFinalizers()

        Dim Folder As String = IO.Path.Combine(IO.Path.GetTempPath, "MacroExample")
        NP.Directory.CreateDirectory(IO.Path.Combine(Folder, "sub"))
        NP.File.Create(IO.Path.Combine(Folder, "sub", "a.txt"))
        ' The "copy" folder is not created before this call.
        NP.File.Copy(IO.Path.Combine(Folder, "sub", "a.txt"), IO.Path.Combine(Folder, "copy", "b.txt"))
        Console.WriteLine("File.Exists copy: " & NP.File.Exists(IO.Path.Combine(Folder, "copy", "b.txt")))
        Console.WriteLine("GetLocalPathFromUrl: " & NP.File.GetLocalPathFromUrl("file://localhost/C:/Data/a.txt"))

        Dim SQL As Object = CreateObject("VBAExtend.VBASQL")
        ' Where starts empty and is passed by reference to each WhereAppen call, so the printed
        ' value holds both conditions.
        Dim Where As String = ""
        SQL.WhereAppen(Where, "Name", "O'Neil")
        SQL.WhereAppen(Where, "Price", 12, True)
        Console.WriteLine("WhereAppen: " & Where)
        Console.WriteLine("InClauseAccess: " & SQL.InClauseAccess("C:\Data\a.mdb", "pw"))
        Console.WriteLine("Jet: " & SQL.MSAccessConnectionStringByJet("C:\Data\a.mdb", "pw"))
        ' The variables are passed by reference, so the printed values are whatever DateFix leaves
        ' in them for month 13 and day 0.
        Dim Year As Integer = 2024, Month As Integer = 13, Day As Integer = 0
        SQL.DateFix(Year, Month, Day)
        Console.WriteLine("DateFix 2024/13/0: " & Year & "/" & Month & "/" & Day)

        Dim DbFile As String = IO.Path.Combine(Folder, "Example.db")
        Dim Db As New DAO.Database(DbFile)
        ' The Setting table is created from Setting.sql only when it is absent, so later runs
        ' reuse the existing database file.
        If Not Db.TableDefs.Any(Function(t) t.Name = "Setting") Then Db.Execute(IO.File.ReadAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Setting.sql")))
        Dim Data As Object = CreateObject("VBAExtend.VBADatabase")
        ' SetDB must come before the Setting, ListFields and IsTableOrQuery calls that use the
        ' database.
        Data.SetDB(Db)
        Data.SettingSave("Color", "Blue", "Look")
        Console.WriteLine("SettingGet Color: " & Data.SettingGet("Color", "none", "Look"))
        ' Saving "" and then reading with the default "none" shows how an empty value is stored.
        Data.SettingSave("Color", "", "Look")
        Console.WriteLine("SettingGet Color after saving """": " & Data.SettingGet("Color", "none", "Look"))
        ' The CRLF between field names is replaced with ", " to print them on one line.
        Console.WriteLine("ListFields Setting: " & Replace(Data.ListFields("Setting"), vbCrLf, ", "))
        Console.WriteLine("IsTableOrQuery Setting: " & Data.IsTableOrQuery("Setting"))
        ' The folder still holds the copied files and the database file when it is deleted.
        NP.Directory.Delete(Folder)
        Console.WriteLine("Directory.Exists after Delete: " & NP.Directory.Exists(Folder))
    End Sub
End Module

Imports mjDBLibBase

' Uses the library as a calling program does, on the database file named by the one argument.
Module Program
    Sub Main(args() As String)
        Dim db As New mjMDB
        ' The first command-line argument becomes the Data Source; DBOpen's True or False is
        ' printed as is.
        Console.WriteLine("DBOpen: " & db.DBOpen("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & args(0)))
        ' If `Member` already exists, ExecuteNonQuery shows its error box and the line prints -1.
        Console.WriteLine("CREATE TABLE: " & db.ExecuteNonQuery("CREATE TABLE `Member` (`id` INTEGER PRIMARY KEY, `name` VARCHAR(50))"))
        For Each sName In {"Kim", "Lee", "Park"}
            ' `id` is left out, so the INTEGER PRIMARY KEY takes the next value, giving Kim, Lee
            ' and Park the ids 1, 2 and 3 in a new table.
            db.ExecuteNonQuery("INSERT INTO `Member` (`name`) VALUES (@name)", db.CreateDbParameter("@name", sName))
            ' GetInsertID reads the id of the insert just run on this same connection, so it must
            ' come before any other statement.
            Console.WriteLine("Inserted " & sName & ", id " & db.GetInsertID())
        Next
        ' With SQL_Update "DEF_UPDATE", the rows already present also get the default, so all
        ' three rows get age 20.
        Console.WriteLine("AddColumn: " & db.AddColumn("Member", "age", enmFieldType.clInteger, defVal:="20", SQL_Update:="DEF_UPDATE"))

        Dim rows As New DataTable
        ' GetSQL_Limit(…, 2) turns the query into "SELECT TOP 2 * …", so at most two of the three
        ' rows come back.
        Dim adapter = db.CreateDataAdapter(db.GetSQL_Limit("SELECT * FROM `Member` WHERE `id` > @id", 2))
        ' The @id value has to be on the adapter's SelectCommand before Fill runs the query.
        adapter.SelectCommand.Parameters.Add(db.CreateDbParameter("@id", 0))
        adapter.Fill(rows)
        Print("Rows", rows)
        Print("GetSchema_Tables", db.GetSchema_Tables())
        Print("GetSchema_Fields", db.GetSchema_Fields("Member"))
        Print("GetSchema_Indexes", db.GetSchema_Indexes("Member"))
        ' The single quote is doubled, printing "Kim''s".
        Console.WriteLine("CnvSQLData: " & db.CnvSQLData("Kim's"))
        db.DBClose()
    End Sub

    Sub Print(sTitle As String, tbl As DataTable)
        Console.WriteLine(sTitle & ": " & String.Join(", ", tbl.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName)))
        For Each row As DataRow In tbl.Rows
            Console.WriteLine("  " & String.Join(", ", row.ItemArray))
        Next
    End Sub
End Module

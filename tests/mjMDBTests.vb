Imports mjDBLibBase
Imports System.IO
Imports Xunit

''' <summary>
''' xUnit makes a new instance for each test, so every test starts from its own temp file holding
''' `T` with ids 1–3 and n = 1–3.
''' </summary>
Public Class mjMDBTests
    Implements IDisposable

    ''' <summary>
    ''' GetTempFileName creates the empty file, so DBOpen finds an existing file; a missing one
    ''' fails, as DBOpen_MissingFileShowsErrorAndFails shows.
    ''' </summary>
    Private ReadOnly sFile As String = Path.GetTempFileName()
    Private ReadOnly db As New mjMDB

    Public Sub New()
        Assert.True(db.DBOpen("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & sFile))
        db.ExecuteNonQuery("CREATE TABLE `T` (`id` INTEGER PRIMARY KEY, `n` INTEGER)")
        For n = 1 To 3
            db.ExecuteNonQuery("INSERT INTO `T` (`n`) VALUES (@n)", db.CreateDbParameter("@n", n))
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The connection is closed before the file is removed. DBClose_ClosesTheConnection reaches
        ' here a second time.
        db.DBClose()
        File.Delete(sFile)
    End Sub

    ''' <summary>
    ''' Parameters go onto the adapter's SelectCommand before Fill, matching the placeholders in
    ''' sSQL.
    ''' </summary>
    Private Function Rows(sSQL As String, ParamArray params() As Common.DbParameter) As DataTable
        Dim tbl As New DataTable
        Dim adapter = db.CreateDataAdapter(sSQL)
        adapter.SelectCommand.Parameters.AddRange(params)
        adapter.Fill(tbl)
        Return tbl
    End Function

    <Fact>
    Public Sub GetSQL_Limit_PutsTopAfterTheKeyword()
        Assert.Equal("SELECT TOP 10 * FROM T", db.GetSQL_Limit("SELECT * FROM T", 10))
    End Sub

    <Fact>
    Public Sub CnvSQLData_DoublesQuotesAndDropsTextAfterNull()
        Assert.Equal("it''s", db.CnvSQLData("it's"))
        ' Everything from the null character on is dropped, so only "a'b" is kept and its quote
        ' doubled.
        Assert.Equal("a''b", db.CnvSQLData("a'b" & vbNullChar & "c'd"))
        Assert.Equal("", db.CnvSQLData(""))
    End Sub

    <Fact>
    Public Sub DBOpen_MissingFileShowsErrorAndFails()
        Dim ok = True
        ' ok starts True, so the assert proves DBOpen set it to False; CloseBoxes closes the error
        ' box that would otherwise block.
        Dim boxes = CloseBoxes(Sub() ok = New mjMDB().DBOpen("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & sFile & ".missing"))
        Assert.False(ok)
        Assert.Equal({"DBConnect Error"}, boxes)
    End Sub

    <Fact>
    Public Sub DBClose_ClosesTheConnection()
        ' After this, commands on db fail, so ExecuteNonQuery shows its box and returns -1.
        db.DBClose()
        Dim nResult = 0
        Assert.Equal({"ExecuteNonQuery Error"}, CloseBoxes(Sub() nResult = db.ExecuteNonQuery("DELETE FROM `T`")))
        Assert.Equal(-1, nResult)
    End Sub

    <Fact>
    Public Sub ExecuteNonQuery_ReturnsRowsAffectedOrMinusOne()
        ' Of n = 1, 2, 3, only 2 and 3 are greater than 1, so two rows change.
        Assert.Equal(2, db.ExecuteNonQuery("UPDATE `T` SET `n` = 0 WHERE `n` > @n", db.CreateDbParameter("@n", 1)))
        Dim nResult = 0
        Assert.Equal({"ExecuteNonQuery Error"}, CloseBoxes(Sub() nResult = db.ExecuteNonQuery("UPDATE `Nowhere` SET `n` = 0")))
        Assert.Equal(-1, nResult)
    End Sub

    <Fact>
    Public Sub CreateDataAdapter_FillsRowsWithParameterAndLimit()
        ' n > 1 leaves 2 and 3; ORDER BY with TOP 1 keeps only 2, read back as a Long.
        Dim tbl = Rows(db.GetSQL_Limit("SELECT `n` FROM `T` WHERE `n` > @n ORDER BY `n`", 1), db.CreateDbParameter("@n", 1))
        Assert.Equal(1, tbl.Rows.Count)
        Assert.Equal(2L, tbl.Rows(0)("n"))
    End Sub

    <Fact>
    Public Sub GetInsertID_ReadsTheLastInsert()
        db.ExecuteNonQuery("INSERT INTO `T` (`n`) VALUES (9)")
        ' The constructor's inserts took ids 1 to 3, so this insert gets 4.
        Assert.Equal(4L, db.GetInsertID())
    End Sub

    <Fact>
    Public Sub AddColumn_AddsTypedColumnsAndFillsOldRows()
        Dim ok As Boolean
        ' A successful AddColumn shows one box with an empty caption.
        Assert.Equal({""}, CloseBoxes(Sub() ok = db.AddColumn("T", "i", enmFieldType.clInteger, defVal:="5", SQL_Update:="DEF_UPDATE")))
        Assert.True(ok)
        ' A text column with size 20 and no default; the old rows get "", as checked below.
        CloseBoxes(Sub() ok = db.AddColumn("T", "s", enmFieldType.clText, 20, SQL_Update:="DEF_UPDATE"))
        Assert.True(ok)
        CloseBoxes(Sub() ok = db.AddColumn("T", "d", enmFieldType.clDouble, defVal:=2, SQL_Update:="DEF_UPDATE"))
        Assert.True(ok)
        Dim tbl = Rows("SELECT `i`, `s`, `d` FROM `T`")
        Assert.All(tbl.Rows.Cast(Of DataRow), Sub(r) Assert.Equal({5L, "", 2.0}, {r("i"), r("s"), r("d")}))

        ' The undefined type 99 shows two boxes and returns False.
        Assert.Equal({"", ""}, CloseBoxes(Sub() ok = db.AddColumn("T", "x", CType(99, enmFieldType))))
        Assert.False(ok)
    End Sub

    <Fact>
    Public Sub GetSchema_Tables_ListsTablesInNameOrder()
        db.ExecuteNonQuery("CREATE TABLE `A` (`x` BLOB)")
        db.ExecuteNonQuery("CREATE VIEW `V` AS SELECT * FROM `T`")
        Dim tbl = db.GetSchema_Tables()
        ' The view `V` is left out; TABLE_NUM counts from 1 in name order, so `A` comes before
        ' `T`.
        Assert.Equal({"1 A", "2 T"}, tbl.Rows.Cast(Of DataRow).Select(Function(r) r("TABLE_NUM") & " " & r("TABLE_NAME")))
    End Sub

    <Fact>
    Public Sub GetSchema_Fields_NamesTypesDefaultsAndKeys()
        db.ExecuteNonQuery("CREATE TABLE `F` (`id` INTEGER PRIMARY KEY, `code` VARCHAR(20) NOT NULL UNIQUE, `w` DOUBLE DEFAULT 0, `memo` MEMO, `at` DATETIME DEFAULT (Now()), `x` BLOB)")
        db.ExecuteNonQuery("CREATE INDEX `F_w` ON `F` (`w`)")
        Dim tbl = db.GetSchema_Fields("F")
        Dim lines = tbl.Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", r.ItemArray))
        Assert.Equal({"1|P|id|Long||(x)|True|",
                      "2|U|code|Text|20|(x)|False|",
                      "3|I|w|Double||0|True|",
                      "4||memo|Memo||(x)|True|",
                      "5||at|DateTime||now|True|",
                      "6||x|128||(x)|True|"}, lines)
    End Sub

    <Fact>
    Public Sub GetSchema_Indexes_GivesOneRowPerIndexedColumn()
        db.ExecuteNonQuery("CREATE UNIQUE INDEX `T_n` ON `T` (`n`)")
        Dim tbl = db.GetSchema_Indexes("T")
        Dim lines = tbl.Rows.Cast(Of DataRow).Select(Function(r) r("INDEX_NAME") & " " & r("COLUMN_NAME") & " " & r("PRIMARY_KEY") & " " & r("UNIQUE"))
        ' The unique index comes first, then the primary key as "PrimaryKey" on `id`, marked both
        ' primary and unique.
        Assert.Equal({"T_n n False True", "PrimaryKey id True True"}, lines)
    End Sub
End Class

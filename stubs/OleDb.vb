' Stand-in for System.Data.OleDb and the Access (Jet) engine, for machines without them (Mono has
' no OLE DB). It hands the work to SQLite through Microsoft.Data.Sqlite: the file at Data Source is
' a SQLite database, and the Access SQL that mjMDB writes is turned into SQLite's.
Imports System.Data.Common
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite

Namespace Global.System.Data.OleDb

    Public Class OleDbConnection
        Inherits SqliteConnection

        ' "Provider=...;Data Source=<file>": a missing file fails at Open, as it does in Jet.
        Public Sub New(connectionString As String)
            MyBase.New(New SqliteConnectionStringBuilder With {
                .DataSource = New DbConnectionStringBuilder With {.ConnectionString = connectionString}("Data Source"),
                .Mode = SqliteOpenMode.ReadWrite}.ToString())
        End Sub

        Protected Overrides Function CreateDbCommand() As DbCommand
            Return New OleDbCommand(Nothing, Me)
        End Function

        ' The collections and restrictions that mjMDB asks for; restriction i is the parameter $i.
        Public Overrides Function GetSchema(collectionName As String, restrictionValues() As String) As DataTable
            Dim sql As String, tbl As New DataTable
            ' SQLite gives flags as 0 and 1: their columns are Boolean, as in OLE DB; the others take any value.
            Select Case collectionName
                Case OleDbMetaDataCollectionNames.Tables
                    sql = "SELECT name AS TABLE_NAME, CASE WHEN type = 'view' THEN 'VIEW' WHEN name LIKE 'sqlite\_%' ESCAPE '\' THEN 'SYSTEM TABLE' ELSE 'TABLE' END AS TABLE_TYPE, '' AS DESCRIPTION " &
                          "FROM sqlite_master WHERE type IN ('table', 'view') AND name = ifnull($2, name) AND TABLE_TYPE = ifnull($3, TABLE_TYPE)"
                Case OleDbMetaDataCollectionNames.Columns
                    sql = "SELECT name AS COLUMN_NAME, cid + 1 AS ORDINAL_POSITION, CASE " &
                          "WHEN t IN ('VARCHAR', 'CHAR', 'TEXT') THEN 130 WHEN t IN ('INTEGER', 'INT', 'LONG', 'COUNTER') THEN 3 " &
                          "WHEN t IN ('SMALLINT', 'SHORT') THEN 2 WHEN t = 'BYTE' THEN 17 WHEN t IN ('REAL', 'SINGLE') THEN 4 " &
                          "WHEN t IN ('DOUBLE', 'FLOAT') THEN 5 WHEN t IN ('CURRENCY', 'MONEY') THEN 6 WHEN t IN ('DATETIME', 'DATE') THEN 7 " &
                          "WHEN t IN ('MEMO', 'LONGTEXT') THEN 203 WHEN t IN ('BIT', 'YESNO') THEN 11 WHEN t IN ('BLOB', 'LONGBINARY') THEN 128 ELSE 12 END AS DATA_TYPE, " &
                          "CASE WHEN t IN ('VARCHAR', 'CHAR', 'TEXT') THEN ifnull(nullif(CAST(substr(type, instr(type || '(', '(') + 1) AS INTEGER), 0), 255) END AS CHARACTER_MAXIMUM_LENGTH, " &
                          "dflt_value IS NOT NULL AS COLUMN_HASDEFAULT, dflt_value AS COLUMN_DEFAULT, NOT ""notnull"" AS IS_NULLABLE, '' AS DESCRIPTION " &
                          "FROM (SELECT *, upper(trim(substr(type, 1, instr(type || '(', '(') - 1))) AS t FROM pragma_table_info($2))"
                    tbl.Columns.Add("COLUMN_HASDEFAULT", GetType(Boolean))
                    tbl.Columns.Add("IS_NULLABLE", GetType(Boolean))
                Case OleDbMetaDataCollectionNames.Indexes
                    ' A primary key that SQLite keeps as the row id has no index of its own.
                    sql = "SELECT l.name AS INDEX_NAME, i.name AS COLUMN_NAME, l.origin = 'pk' AS PRIMARY_KEY, l.""unique"" AS ""UNIQUE"" " &
                          "FROM pragma_index_list($4) AS l, pragma_index_info(l.name) AS i UNION ALL " &
                          "SELECT 'PrimaryKey', name, 1, 1 FROM pragma_table_info($4) WHERE pk > 0 AND NOT EXISTS (SELECT 1 FROM pragma_index_list($4) WHERE origin = 'pk')"
                    tbl.Columns.Add("PRIMARY_KEY", GetType(Boolean))
                    tbl.Columns.Add("UNIQUE", GetType(Boolean))
                Case Else
                    Throw New NotSupportedException(collectionName)
            End Select
            Using cmd As New OleDbCommand(sql, Me)
                For i = 0 To restrictionValues.Length - 1
                    cmd.Parameters.AddWithValue("$" & i, If(CObj(restrictionValues(i)), DBNull.Value))
                Next
                Using reader = cmd.ExecuteReader()
                    For i = 0 To reader.FieldCount - 1
                        If Not tbl.Columns.Contains(reader.GetName(i)) Then tbl.Columns.Add(reader.GetName(i), GetType(Object))
                    Next
                    While reader.Read()
                        Dim row = tbl.NewRow()
                        For i = 0 To reader.FieldCount - 1
                            row(reader.GetName(i)) = reader.GetValue(i)
                        Next
                        tbl.Rows.Add(row)
                    End While
                End Using
            End Using
            Return tbl
        End Function
    End Class

    Public Class OleDbCommand
        Inherits SqliteCommand

        Public Sub New(cmdText As String, connection As OleDbConnection)
            MyBase.New(cmdText, connection)
        End Sub

        ' Access SQL to SQLite's: "SELECT TOP n ..." becomes "SELECT ... LIMIT n", @@Identity the last row id.
        Public Overrides Property CommandText As String
            Get
                Return MyBase.CommandText
            End Get
            Set(value As String)
                value = Regex.Replace(If(value, ""), "^\s*SELECT\s+TOP\s+(\d+)\s+(.*?);?\s*$", "SELECT $2 LIMIT $1", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                MyBase.CommandText = Regex.Replace(value, "@@Identity", "last_insert_rowid()", RegexOptions.IgnoreCase)
            End Set
        End Property
    End Class

    Public Class OleDbParameter
        Inherits SqliteParameter

        Public Sub New(name As String, value As Object)
            MyBase.New(name, value)
        End Sub
    End Class

    Public Class OleDbDataAdapter
        Inherits DbDataAdapter

        Public Sub New(selectCommandText As String, selectConnection As OleDbConnection)
            SelectCommand = New OleDbCommand(selectCommandText, selectConnection)
        End Sub
    End Class

    Public NotInheritable Class OleDbMetaDataCollectionNames
        Public Const Tables As String = "Tables"
        Public Const Columns As String = "Columns"
        Public Const Indexes As String = "Indexes"
    End Class

End Namespace

' Wraps a Microsoft Access database reached through OLE DB, supplying the connection, the SQL
' dialect and the schema queries that the mjDBBase base class calls. The shared connection m_Conn
' is opened by DBOpen, and every other method here reads through it, so DBOpen must succeed first.
' Schema data flows from the OLE DB metadata collections into fixed-column DataTables:
' GetSchema_Fields builds the column rows, then marks key columns from GetSchema_Indexes.
Imports mjDBLibBase
Imports System.Data.OleDb
Imports System.Data.Common
Imports System.Windows.Forms

Public NotInheritable Class mjMDB
    Inherits mjDBBase

    Public Sub New()

    End Sub

    '----------------------------------------------------------------------
    '   DB파일을 연다
    '----------------------------------------------------------------------
    Public Overrides Function DBOpen(connectionString As String) As Boolean
        ' The kind is recorded before the connection attempt, so it is set even when opening
        ' fails.
        m_eDbKind = enmDbTypes.isMDB

        ' Any earlier connection is closed and dropped, so one instance never holds two open
        ' connections.
        If (m_Conn IsNot Nothing) Then
            If m_Conn.State <> ConnectionState.Closed Then m_Conn.Close()
            m_Conn = Nothing
        End If
        m_Conn = New OleDbConnection(connectionString)
        Try
            m_Conn.Open()
            Return True
        Catch ex As Exception
            MessageBox.Show(ex.Message, "DBConnect Error")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns quietly when there is no connection or it is already closed, so it may be called
    ''' more than once.
    ''' </summary>
    Public Overrides Sub DBClose(Optional bClearPool As Boolean = True)
        If (m_Conn Is Nothing) Then Return
        If (m_Conn.State = ConnectionState.Closed) Then Return
        m_Conn.Close()
    End Sub

    Public Overrides Function GetSQL_Limit(sSQL As String, nLimit As Integer) As String
        ' Assumes sSQL starts with the six-letter SELECT keyword; "SELECT * FROM t" with 10 gives
        ' "SELECT TOP 10 * FROM t". Strings shorter than six characters make Substring throw.
        Return sSQL.Substring(0, 6) + " TOP " & nLimit & sSQL.Substring(6)
    End Function

    Public Overrides Function CreateDbParameter(name As String, value As Object) As DbParameter
        Return New OleDbParameter(name, value)
    End Function

    Public Overrides Function CreateDataAdapter(sSQL As String) As DbDataAdapter
        Return New OleDbDataAdapter(sSQL, m_Conn)
    End Function

    Public Overrides Function AddColumn(TBLname As String, FieldName As String, DType As enmFieldType, Optional nSize As Long = 0, Optional defVal As Object = Nothing, Optional SQL_Update As String = "") As Boolean
        MessageBox.Show("TODO Here: SchemaAddField()")
        Dim DValue As String, SQL As String, sColType As String
        Select Case DType
            Case enmFieldType.clInteger
                sColType = "INTEGER"
                If (defVal Is Nothing) Then DValue = "NULL" Else DValue = defVal
            Case enmFieldType.clDouble
                sColType = "REAL"
                If (defVal Is Nothing) Then DValue = "NULL" Else DValue = defVal
            Case enmFieldType.clText
                ' A zero size falls back to 255 characters.
                If (nSize = 0) Then nSize = 255
                sColType = "VARCHAR(" & nSize & ")"
                ' Text columns use an empty string literal as the backfill value even when no
                ' default was given.
                DValue = "''"
            Case enmFieldType.clBlob
                sColType = "BLOB"
                DValue = "NULL"
            Case Else
                MessageBox.Show("정의되지 않은 필드타입입니다.")
                Return False
        End Select

        SQL = ""
        SQL = SQL + "ALTER TABLE `" + TBLname + "` "
        SQL = SQL + " ADD COLUMN `" + FieldName + "`"
        SQL = SQL + " " + sColType
        ' NOT NULL DEFAULT is added only for a real default, appended unquoted, so text defaults
        ' must arrive already quoted; integer default 0 on T.F gives "ALTER TABLE `T`  ADD COLUMN
        ' `F` INTEGER NOT NULL DEFAULT 0".
        If (defVal IsNot Nothing) AndAlso (defVal.ToString <> "NULL") Then
            SQL = SQL + " NOT NULL"
            SQL = SQL + " DEFAULT " & defVal
        End If
        ' A negative result from ExecuteNonQuery is treated as failure of the ALTER.
        If ExecuteNonQuery(SQL) < 0 Then Return False

        If SQL_Update <> "" Then
            ' The marker DEF_UPDATE fills NULLs in existing rows with DValue; any other non-empty
            ' text runs as its own statement. The results of both are ignored.
            If SQL_Update = "DEF_UPDATE" Then
                If DValue <> "NULL" Then
                    SQL = "UPDATE `" + TBLname + "` SET `" + FieldName + "` = " + DValue + " WHERE `" + FieldName + "` IS NULL"
                    ExecuteNonQuery(SQL)
                End If
            Else
                SQL = SQL_Update
                ExecuteNonQuery(SQL)
            End If
        End If
        Return True
    End Function

    Public Overrides Function GetSchema_Tables() As DataTable
        Dim tblOut As DataTable, sVals(3) As String, svalout() As String
        ' 테스트 결과, PK, FK, Unique, Trigger 등의 정보를 제대로 가져오지 못했다.
        ' 그냥 기록하는 수밖에....

        tblOut = New DataTable
        tblOut.Columns.Add("TABLE_NUM", GetType(String))
        tblOut.Columns.Add("TABLE_NAME", GetType(String))
        tblOut.Columns.Add("TABLE_DESC", GetType(String))

        ' The four restrictions are catalog, schema, table name and table type; only the type is
        ' set, so all tables of type TABLE come back.
        Array.Clear(sVals, 0, sVals.Length)
        '스키마 구조체에서 sVals값을 이용한다.
        sVals(3) = "TABLE"
        Dim schema As DataTable = m_Conn.GetSchema(OleDbMetaDataCollectionNames.Tables, sVals)
        Dim dv As DataView = schema.DefaultView
        dv.Sort = "TABLE_NAME"
        Dim tmp As DataTable = dv.ToTable

        ReDim svalout(2)
        Dim nTableCount As Integer = 0
        For Each row As DataRow In tmp.Rows
            nTableCount += 1
            Array.Clear(svalout, 0, svalout.Length)
            ' Tables are numbered from 1 in name order, stored as strings.
            svalout(0) = nTableCount
            svalout(1) = row("TABLE_NAME")
            svalout(2) = row("DESCRIPTION").ToString

            tblOut.Rows.Add(svalout)
        Next
        Return tblOut
    End Function

    Public Overrides Function GetSchema_Fields(sTableName As String) As DataTable

        Dim svals(3) As String
        Dim tblOut As DataTable

        tblOut = New DataTable
        tblOut.Columns.Add("F_ORD", GetType(Integer))
        tblOut.Columns.Add("F_KEY", GetType(String))
        tblOut.Columns.Add("F_NAME", GetType(String))
        tblOut.Columns.Add("F_TYPE", GetType(String))
        tblOut.Columns.Add("F_SIZE", GetType(String))
        tblOut.Columns.Add("F_DEF", GetType(String))
        tblOut.Columns.Add("F_NULL", GetType(String))
        tblOut.Columns.Add("F_DESC", GetType(String))
        svals(0) = Nothing
        svals(1) = Nothing
        svals(2) = sTableName
        svals(3) = Nothing
        Dim schema As DataTable = m_Conn.GetSchema(OleDbMetaDataCollectionNames.Columns, svals)
        Dim dv As DataView = schema.DefaultView
        dv.Sort = "ORDINAL_POSITION"
        Dim tmp As DataTable = dv.ToTable

        ' F_KEY stays empty here; the helper fills it from the index schema.
        GetSchema_Fields_Sub_MDB(sTableName, tmp, tblOut)
        Return tblOut
    End Function

    Private Sub GetSchema_Fields_Sub_MDB(sTableName As String, tblTmp As DataTable, tblOut As DataTable)
        Dim svalout(7) As String
        Dim sType As String
        Dim sDefault As String
        Dim sSize As String
        Dim tblIndex As DataTable
        Dim drwIndex As DataRow
        Dim sIndex As String
        Dim i As Integer

        For Each row As DataRow In tblTmp.Rows
            ' A missing length (DBNull) becomes an empty string through ToString.
            sSize = row("CHARACTER_MAXIMUM_LENGTH").ToString
            ' Columns without a default are marked "(x)", and an Access Now() default is shown as
            ' "now".
            If (row("COLUMN_HASDEFAULT") = True) Then
                sDefault = row("COLUMN_DEFAULT")
                ' 내부 SQL문으로 추가해야 제대로 된다.
                Select Case sDefault
                    Case "Now()"
                        sDefault = "now"
                End Select
            Else
                sDefault = "(x)"
            End If
            ' DATA_TYPE holds an OleDbType code; known codes map to Access type names and any
            ' other code is written as its number.
            Select Case row("DATA_TYPE")
                Case OleDbType.WChar
                    sType = "Text"
                Case OleDbType.Double
                    sType = "Double"
                Case OleDbType.Integer
                    sType = "Long"
                Case OleDbType.SmallInt
                    sType = "Integer"
                Case OleDbType.UnsignedTinyInt
                    sType = "Byte"
                Case OleDbType.Date
                    sType = "DateTime"
                Case OleDbType.Single
                    sType = "Single"
                Case OleDbType.Currency
                    sType = "Currency"
                Case OleDbType.LongVarWChar
                    sType = "Memo"
                Case Else
                    sType = row("DATA_TYPE")
            End Select
            ' The shared array is cleared each pass so no value carries into the next row.
            Array.Clear(svalout, 0, svalout.Length)
            svalout(0) = row("ORDINAL_POSITION")
            svalout(2) = row("COLUMN_NAME")
            svalout(3) = sType
            svalout(4) = sSize
            svalout(5) = sDefault
            svalout(6) = row("IS_NULLABLE")
            svalout(7) = row("DESCRIPTION").ToString
            tblOut.Rows.Add(svalout)
        Next

        tblIndex = GetSchema_Indexes(sTableName)

        ' Each index row marks its column P for primary, U for unique, else I. A column in several
        ' indexes keeps the mark of the last matching index row.
        For Each drwIndex In tblIndex.Rows
            sIndex = drwIndex("COLUMN_NAME")
            For i = 0 To tblOut.Rows.Count - 1
                If (tblOut.Rows(i)("F_NAME") = sIndex) Then
                    If (drwIndex("PRIMARY_KEY") = True) Then
                        tblOut.Rows(i)("F_KEY") = "P"
                    Else
                        If (drwIndex("UNIQUE") = True) Then
                            tblOut.Rows(i)("F_KEY") = "U"
                        Else
                            tblOut.Rows(i)("F_KEY") = "I"
                        End If
                    End If
                    ' Field names are unique, so the search stops at the first match.
                    Exit For
                End If
            Next
        Next

    End Sub


    Public Overrides Function GetSchema_Indexes(sTableName As String) As DataTable
        Dim svals(4) As String
        svals(0) = Nothing
        svals(1) = Nothing
        svals(2) = Nothing
        svals(3) = Nothing
        ' The Indexes restrictions are catalog, schema, index name, type and table name; only the
        ' table name is set.
        svals(4) = sTableName
        Return m_Conn.GetSchema(OleDbMetaDataCollectionNames.Indexes, svals)
    End Function

    Public Overrides Function CnvSQLData(sData As String) As String
        ' Null or empty input returns String.Empty.
        If (String.IsNullOrEmpty(sData)) Then Return String.Empty
        ' Text after the first null character is dropped, so "ab" followed by a null and "cd"
        ' becomes "ab".
        If InStr(sData, vbNullChar) > 0 Then
            sData = Left(sData, InStr(sData, vbNullChar) - 1)
        End If
        ' Single quotes are doubled for use inside a quoted literal: "O'Brien" becomes "O''Brien".
        sData = Replace(sData, "'", "''")

        Return sData
    End Function

    Protected Overrides Function GetInsertidSQL() As String
        ' @@Identity returns the last AutoNumber made on this connection, so it must run on m_Conn
        ' right after the INSERT.
        Return "SELECT @@Identity"
    End Function
End Class

Imports System.Data.Common
Imports System.Windows.Forms

''' <summary>
''' Only one kind exists; subclasses keep theirs in m_eDbKind.
''' </summary>
Public Enum enmDbTypes
    isMDB
End Enum

''' <summary>
''' AddColumn maps each of these to a column type; a value outside them makes it return False.
''' </summary>
Public Enum enmFieldType
    clInteger
    clDouble
    clText
    clBlob
End Enum

'----------------------------------------------------------------------
'   DB 종류마다 이 클래스를 상속해 연결, 스키마 조회, SQL 변환을 구현한다
'----------------------------------------------------------------------
Public MustInherit Class mjDBBase
    Protected m_eDbKind As enmDbTypes
    ''' <summary>
    ''' Set by the subclass's DBOpen; ExecuteNonQuery and GetInsertID use it and need it open.
    ''' </summary>
    Protected m_Conn As DbConnection

    Public MustOverride Function DBOpen(connectionString As String) As Boolean
    Public MustOverride Sub DBClose(Optional bClearPool As Boolean = True)
    ''' <summary>
    ''' Rewrites the query in the dialect's own form, e.g. "SELECT * FROM T" with 10 becomes "SELECT
    ''' TOP 10 * FROM T".
    ''' </summary>
    Public MustOverride Function GetSQL_Limit(sSQL As String, nLimit As Integer) As String
    Public MustOverride Function CreateDbParameter(name As String, value As Object) As DbParameter
    Public MustOverride Function CreateDataAdapter(sSQL As String) As DbDataAdapter
    Public MustOverride Function AddColumn(TBLname As String, FieldName As String, DType As enmFieldType, Optional nSize As Long = 0, Optional defVal As Object = Nothing, Optional SQL_Update As String = "") As Boolean
    Public MustOverride Function GetSchema_Tables() As DataTable
    Public MustOverride Function GetSchema_Fields(sTableName As String) As DataTable
    Public MustOverride Function GetSchema_Indexes(sTableName As String) As DataTable
    Public MustOverride Function CnvSQLData(sData As String) As String
    ''' <summary>
    ''' Statement that GetInsertID runs to read the last generated id.
    ''' </summary>
    Protected MustOverride Function GetInsertidSQL() As String

    ' Returns the rows affected, or -1 after showing the error, as DBOpen does.
    Public Function ExecuteNonQuery(sSQL As String, ParamArray params() As DbParameter) As Integer
        Try
            Using cmd As DbCommand = m_Conn.CreateCommand()
                cmd.CommandText = sSQL
                ' An empty ParamArray adds nothing, so plain SQL runs without parameters.
                cmd.Parameters.AddRange(params)
                ' Rows affected, e.g. 2 for an UPDATE matching two rows.
                Return cmd.ExecuteNonQuery()
            End Using
        Catch ex As Exception
            ' The box is modal and blocks until closed, so callers wait here; a closed connection
            ' also lands here.
            MessageBox.Show(ex.Message, "ExecuteNonQuery Error")
            Return -1
        End Try
    End Function

    ' Call on the same open connection right after the insert.
    Public Function GetInsertID() As Long
        Using cmd As DbCommand = m_Conn.CreateCommand()
            cmd.CommandText = GetInsertidSQL()
            ' No Try here: errors reach the caller, unlike ExecuteNonQuery. The scalar is
            ' converted to Long on return.
            Return cmd.ExecuteScalar()
        End Using
    End Function
End Class

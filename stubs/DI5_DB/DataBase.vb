' Replacement of the outside library DI5_DB (not to be had): only the members that the
' library in src/ calls. It hands the work on to real ADO.NET providers: MariaDB/MySQL
' through MySqlConnector, SQL Server through SqlClient, Access and SQL Server OLE through
' OleDb, Oracle through the framework's OracleClient.
Imports System.Data.Common

''' <summary>
''' Opens one connection in the constructor, through the ADO.NET factory that the server type picks,
''' and runs every query on that connection until Dispose drops it. ExecuteDataset, ExtractDataView
''' and ExecuteReader all go through Fill. ExecuteReader therefore returns a reader over rows
''' already buffered in a DataSet, not a live cursor, and its behavior argument is ignored.
''' ExtractDataView detaches the first result table and renames it before wrapping it in a view. The
''' shared helpers only build SQL text for each server type; their Case Else branches serve both SQL
''' Server types.
''' </summary>
Public Enum DBServerType
    SQL_Server = 0
    MS_ACCESS = 1
    ORACLE = 2
    MY_SQL = 3
    SQL_Server_OLE = 4
End Enum

Public Class DataBase
    Implements IDisposable

    ' Every table that ExtractDataView hands out has this name, so that callers merge by it
    Private Const ViewTableName As String = "Table"

    Private m_Factory As DbProviderFactory
    Private m_Connection As DbConnection
    Private m_ConnectionString As String

    Public Sub New(ByVal p_ServerType As DBServerType, ByVal p_DbName As String, ByVal p_Password As String, ByVal p_DbSource As String, ByVal p_UserName As String)
        Select Case p_ServerType
            Case DBServerType.MY_SQL
                m_Factory = MySqlConnector.MySqlConnectorFactory.Instance
                m_ConnectionString = "Server=" & p_DbSource & ";Database=" & p_DbName & ";User ID=" & p_UserName & ";Password=" & p_Password & ""
            Case DBServerType.MS_ACCESS
                m_Factory = System.Data.OleDb.OleDbFactory.Instance
                m_ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & p_DbName & ";Jet OLEDB:Database Password=" & p_Password
            Case DBServerType.SQL_Server
                m_Factory = System.Data.SqlClient.SqlClientFactory.Instance
                m_ConnectionString = "Data Source=" & p_DbSource & ";Initial Catalog=" & p_DbName & ";User ID=" & p_UserName & ";Password=" & p_Password
            Case DBServerType.SQL_Server_OLE
                m_Factory = System.Data.OleDb.OleDbFactory.Instance
                m_ConnectionString = "Provider=SQLOLEDB;Data Source=" & p_DbSource & ";Initial Catalog=" & p_DbName & ";User ID=" & p_UserName & ";Password=" & p_Password
            Case DBServerType.ORACLE
                m_Factory = System.Data.OracleClient.OracleClientFactory.Instance
                m_ConnectionString = "Data Source=" & p_DbSource & ";User ID=" & p_UserName & ";Password=" & p_Password
        End Select
        m_Connection = m_Factory.CreateConnection()
        m_Connection.ConnectionString = m_ConnectionString
        m_Connection.Open()
    End Sub

    Public ReadOnly Property ConnectionString() As String
        Get
            Return m_ConnectionString
        End Get
    End Property

    Public Function GetConnection() As IDbConnection
        Return m_Connection
    End Function

    Private Function NewCommand(ByVal p_Sql As String) As DbCommand
        Dim l_Command As DbCommand = m_Connection.CreateCommand()
        l_Command.CommandText = p_Sql
        Return l_Command
    End Function

    Private Function Fill(ByVal p_Sql As String) As DataSet
        Dim l_DataSet As New DataSet
        Using l_Adapter As DbDataAdapter = m_Factory.CreateDataAdapter()
            l_Adapter.SelectCommand = NewCommand(p_Sql)
            l_Adapter.Fill(l_DataSet)
        End Using
        Return l_DataSet
    End Function

    Public Function ExecuteDataset(ByVal p_Sql As String) As DataSet
        Return Fill(p_Sql)
    End Function

    Public Function ExtractDataView(ByVal p_Sql As String) As DataView
        Dim l_DataSet As DataSet = Fill(p_Sql)
        Dim l_Table As DataTable = l_DataSet.Tables(0)
        l_DataSet.Tables.Remove(l_Table)
        l_Table.TableName = ViewTableName
        Return New DataView(l_Table)
    End Function

    ' The rows are read at once, so that callers may keep several readers open on one connection
    Public Function ExecuteReader(ByVal p_Sql As String, Optional ByVal p_Behavior As CommandBehavior = CommandBehavior.Default) As IDataReader
        Return Fill(p_Sql).CreateDataReader()
    End Function

    Public Function ExecuteScalar(ByVal p_Sql As String) As Object
        Using l_Command As DbCommand = NewCommand(p_Sql)
            Return l_Command.ExecuteScalar()
        End Using
    End Function

    Public Function ExecuteNonQuery(ByVal p_Sql As String) As Integer
        Using l_Command As DbCommand = NewCommand(p_Sql)
            Return l_Command.ExecuteNonQuery()
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If m_Connection IsNot Nothing Then
            m_Connection.Dispose()
            m_Connection = Nothing
        End If
    End Sub

#Region "SQL helpers per server type"

    Public Shared Function TypeCastToString(ByVal p_Expression As String, ByVal p_ServerType As DBServerType) As String
        Select Case p_ServerType
            Case DBServerType.MS_ACCESS
                Return "CStr(" & p_Expression & ")"
            Case DBServerType.ORACLE
                Return "TO_CHAR(" & p_Expression & ")"
            Case DBServerType.MY_SQL
                Return "CAST(" & p_Expression & " AS CHAR)"
            Case Else
                Return "CAST(" & p_Expression & " AS VARCHAR(255))"
        End Select
    End Function

    ' Joins the listed expressions with '_' between them
    Public Shared Function GetConcatenatedValues(ByVal p_Expressions As String, ByVal p_ServerType As DBServerType) As String
        Dim l_Parts() As String = p_Expressions.Split(","c)
        Select Case p_ServerType
            Case DBServerType.MS_ACCESS
                Return String.Join(" & '_' & ", l_Parts)
            Case DBServerType.ORACLE
                Return String.Join(" || '_' || ", l_Parts)
            Case DBServerType.MY_SQL
                Return "CONCAT_WS('_'," & String.Join(",", l_Parts) & ")"
            Case Else
                For l_Index As Integer = 0 To l_Parts.Length - 1
                    l_Parts(l_Index) = TypeCastToString(l_Parts(l_Index), p_ServerType)
                Next
                Return String.Join(" + '_' + ", l_Parts)
        End Select
    End Function

    ' A predicate that the value is a number
    Public Shared Function GetNumericValues(ByVal p_Expression As String, ByVal p_ServerType As DBServerType) As String
        Const NumberPattern As String = "'^ *[-+]?([0-9]+[.]?[0-9]*|[.][0-9]+)([eE][-+]?[0-9]+)? *$'"
        Select Case p_ServerType
            Case DBServerType.MS_ACCESS
                Return "IsNumeric(" & p_Expression & ")"
            Case DBServerType.ORACLE
                Return "REGEXP_LIKE(" & p_Expression & ", " & NumberPattern & ")"
            Case DBServerType.MY_SQL
                Return p_Expression & " REGEXP " & NumberPattern
            Case Else
                Return "ISNUMERIC(" & p_Expression & ") = 1"
        End Select
    End Function

    ' The value as a number
    Public Shared Function MakeNumericData(ByVal p_ServerType As DBServerType, ByVal p_Expression As String) As String
        Select Case p_ServerType
            Case DBServerType.MS_ACCESS
                Return "Val(" & p_Expression & ")"
            Case DBServerType.ORACLE
                Return "TO_NUMBER(" & p_Expression & ")"
            Case DBServerType.MY_SQL
                Return "CAST(" & p_Expression & " AS DOUBLE)"
            Case Else
                Return "CAST(" & p_Expression & " AS FLOAT)"
        End Select
    End Function

    ' The value as a number, where it may be written with a decimal comma
    Public Shared Function MakeRegionalNumericData(ByVal p_ServerType As DBServerType, ByVal p_Expression As String) As String
        Select Case p_ServerType
            Case DBServerType.MS_ACCESS
                Return "CDbl(" & p_Expression & ")"
            Case Else
                Return MakeNumericData(p_ServerType, "REPLACE(" & p_Expression & ", ',', '.')")
        End Select
    End Function

    ' The name of the sample standard deviation
    Public Shared Function GetStdDevFunction(ByVal p_ServerType As DBServerType) As String
        Select Case p_ServerType
            Case DBServerType.MS_ACCESS
                Return "StDev"
            Case DBServerType.ORACLE
                Return "STDDEV"
            Case DBServerType.MY_SQL
                Return "STDDEV_SAMP"
            Case Else
                Return "STDEV"
        End Select
    End Function

    ' The ORDER BY list, with Data_Value sorted as a number
    Public Shared Function GetAccurateSort(ByVal p_Sort As String, ByVal p_ServerType As DBServerType) As String
        Dim l_Items() As String = p_Sort.Split(","c)
        For l_Index As Integer = 0 To l_Items.Length - 1
            Dim l_Words() As String = l_Items(l_Index).Trim().Split(" "c)
            Dim l_Column As String = l_Words(0)
            If l_Column.Substring(l_Column.LastIndexOf("."c) + 1).ToLower() = "data_value" Then
                l_Words(0) = MakeNumericData(p_ServerType, l_Column)
            End If
            l_Items(l_Index) = String.Join(" ", l_Words)
        Next
        Return String.Join(",", l_Items)
    End Function

    ' Doubles single quotes for use inside an SQL string
    Public Shared Function RemoveQuotes(ByVal p_Text As String) As String
        Return p_Text.Replace("'", "''")
    End Function

#End Region

End Class

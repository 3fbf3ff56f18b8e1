' Stand-in for the maker's TORTERIO.XMLStructure assembly (not served): its data source, with
' the members that the library calls, running the library's SQL through Npgsql on PostgreSQL,
' which stands in for SQL Server here (see stubs/standin.sql).
Imports System.Data.Common
Imports System.Text.RegularExpressions
Imports Npgsql

Namespace TORTERIO.XMLStructure

    Public Class TORTERIODataSource
        Private ReadOnly m_Connection As NpgsqlConnection

        Public Sub New(ByVal ConnectionString As String)
            m_Connection = New NpgsqlConnection(ConnectionString)
        End Sub

        Public Sub OpenConnection()
            If m_Connection.State <> ConnectionState.Open Then m_Connection.Open()
        End Sub

        Public Sub CloseConnection()
            m_Connection.Close()
        End Sub

        Public Function RunQuery(ByVal sql As String, ByVal ParamArray parameters() As DbParameter) As DataTable
            Return Execute(sql, parameters,
                           Function(cmd)
                               Dim dt As New DataTable
                               Using da As New NpgsqlDataAdapter(cmd)
                                   da.Fill(dt)
                               End Using
                               Return dt
                           End Function)
        End Function

        ''' <summary>The first column of the first row as text; Nothing where there is no row.</summary>
        Public Function GetValue(ByVal sql As String) As String
            Dim dt As DataTable = RunQuery(sql)
            If dt.Rows.Count = 0 Then Return Nothing
            Return dt.Rows(0)(0).ToString()
        End Function

        Public Function ExcecuteNonQuery(ByVal sql As String) As Integer
            Return ExcecuteNonQuery(sql, Nothing)
        End Function

        Public Function ExcecuteNonQuery(ByVal sql As String, ByVal parameters() As DbParameter) As Integer
            Return Execute(sql, parameters, Function(cmd) cmd.ExecuteNonQuery())
        End Function

        ''' <summary>
        ''' The name may come with or without "@". An enum value goes in as its integer, Nothing
        ''' as NULL.
        ''' </summary>
        Public Function GetNewParameter(ByVal name As String, ByVal value As Object) As DbParameter
            If TypeOf value Is [Enum] Then value = Convert.ToInt32(value)
            If value Is Nothing Then value = DBNull.Value
            Return New NpgsqlParameter(name, value)
        End Function

        ''' <summary>
        ''' Runs on the open connection, or opens one for this call alone. [Bracketed] identifiers
        ''' lose their brackets, since PostgreSQL does not know them.
        ''' </summary>
        Private Function Execute(Of T)(ByVal sql As String, ByVal parameters() As DbParameter, ByVal work As Func(Of NpgsqlCommand, T)) As T
            Dim wasOpen As Boolean = m_Connection.State = ConnectionState.Open
            OpenConnection()
            Try
                Using cmd As New NpgsqlCommand(Regex.Replace(sql, "\[(\w+)\]", "$1"), m_Connection)
                    If parameters IsNot Nothing Then cmd.Parameters.AddRange(parameters)
                    Try
                        Return work(cmd)
                    Finally
                        cmd.Parameters.Clear()
                    End Try
                End Using
            Finally
                If Not wasOpen Then CloseConnection()
            End Try
        End Function
    End Class

End Namespace

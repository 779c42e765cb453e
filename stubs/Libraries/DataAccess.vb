' Small replacement for the maker's IXNERIA.Data.Access library (not to be had): Connection and
' DataAccess, plain ADO.NET over System.Data.SqlClient, with only the members the program calls.

Namespace IXNERIA.Data.Access

    Public Class Connection
        Private Const DEFAULT_KEY As String = "ConnectionString"
        Private strConnectionString As String

        ''' <summary>The connection string named ConnectionString in the program's config.</summary>
        Public Sub New()
            Me.New(DEFAULT_KEY, False)
        End Sub

        ''' <summary>Either a connection string itself or the name of one in the config.</summary>
        Public Sub New(ByVal key As String, ByVal isConnectionString As Boolean)
            strConnectionString = If(isConnectionString, key, GetConnectionString(key))
        End Sub

        Public Function GetConnectionString(ByVal key As String) As String
            Dim objSetting As ConnectionStringSettings = ConfigurationManager.ConnectionStrings(key)
            If objSetting Is Nothing Then
                Throw New ConfigurationErrorsException("No connection string named " & key)
            End If
            Return objSetting.ConnectionString
        End Function

        ''' <summary>A new command on a newly opened connection.</summary>
        Public Function GetCommandObject(ByVal blnWithTransaction As Boolean) As SqlCommand
            Dim objSqlConnection As New SqlConnection(strConnectionString)
            objSqlConnection.Open()
            Dim objCommand As SqlCommand = objSqlConnection.CreateCommand()
            If blnWithTransaction Then
                objCommand.Transaction = objSqlConnection.BeginTransaction()
            End If
            Return objCommand
        End Function

        Public Sub DisposeCommandObject(ByVal objCommand As SqlCommand)
            If objCommand Is Nothing Then Return
            If objCommand.Connection IsNot Nothing Then
                objCommand.Connection.Close()
                objCommand.Connection.Dispose()
            End If
            objCommand.Dispose()
        End Sub
    End Class

    Public Class DataAccess
        Private objCommand As SqlCommand

        Public Sub New(ByVal command As SqlCommand)
            objCommand = command
        End Sub

        ''' <summary>Clears the command's parameters and sets the statement and its values.</summary>
        Private Sub Prepare(ByVal sql As String, ByVal type As CommandType, ByVal names As String(), ByVal values As Object())
            objCommand.Parameters.Clear()
            objCommand.CommandText = sql
            objCommand.CommandType = type
            For i As Integer = 0 To names.Length - 1
                objCommand.Parameters.AddWithValue(names(i), If(values(i), DBNull.Value))
            Next
        End Sub

        Public Function ExecuteScalar(ByVal sql As String, ByVal type As CommandType, ByVal names As String(), ByVal values As Object()) As Object
            SyncLock objCommand
                Prepare(sql, type, names, values)
                Return objCommand.ExecuteScalar()
            End SyncLock
        End Function

        Public Function GetTableBySQLQuery(ByVal sql As String, ByVal type As CommandType, ByVal names As String(), ByVal values As Object()) As DataTable
            SyncLock objCommand
                Prepare(sql, type, names, values)
                Dim dtResult As New DataTable()
                Using objAdapter As New SqlDataAdapter(objCommand)
                    objAdapter.Fill(dtResult)
                End Using
                Return dtResult
            End SyncLock
        End Function

        Public Function ExecuteNonQuery(ByVal sql As String, ByVal type As CommandType, ByVal names As String(), ByVal values As Object()) As Integer
            SyncLock objCommand
                Prepare(sql, type, names, values)
                Return objCommand.ExecuteNonQuery()
            End SyncLock
        End Function
    End Class

End Namespace

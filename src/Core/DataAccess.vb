Namespace Cylaza.Mediware.CAS.Core
    ''' <summary>Reaches the EMR database named by the "EMR" connection string of the configuration,
    ''' through the ADO.NET provider that the connection string names. Values always go in as the
    ''' parameters @p0, @p1, ... of the SQL, in the order given.</summary>
    Friend NotInheritable Class DataAccess
        Private Sub New()
        End Sub

        Public Shared Function Open() As DbConnection
            Dim setting As ConnectionStringSettings = ConfigurationManager.ConnectionStrings("EMR")
            Dim connection As DbConnection = DbProviderFactories.GetFactory(setting.ProviderName).CreateConnection()
            connection.ConnectionString = setting.ConnectionString
            connection.Open()
            Return connection
        End Function

        Public Shared Function Command(connection As DbConnection, sql As String, ParamArray values() As Object) As DbCommand
            Dim cmd As DbCommand = connection.CreateCommand()
            cmd.CommandText = sql
            For i As Integer = 0 To values.Length - 1
                Dim parameter As DbParameter = cmd.CreateParameter()
                parameter.ParameterName = "@p" & i
                parameter.Value = If(values(i), DBNull.Value)
                cmd.Parameters.Add(parameter)
            Next
            Return cmd
        End Function

        ''' <summary>The first column of the first row, or Nothing when there is no row or it is null.</summary>
        Public Shared Function Scalar(sql As String, ParamArray values() As Object) As Object
            Using connection As DbConnection = Open(), cmd As DbCommand = Command(connection, sql, values)
                Dim value As Object = cmd.ExecuteScalar()
                Return If(IsDBNull(value), Nothing, value)
            End Using
        End Function

        Public Shared Function Table(sql As String, ParamArray values() As Object) As DataTable
            Using connection As DbConnection = Open(), cmd As DbCommand = Command(connection, sql, values), reader As DbDataReader = cmd.ExecuteReader()
                Dim result As New DataTable
                result.Load(reader)
                Return result
            End Using
        End Function

        Public Shared Sub Execute(sql As String, ParamArray values() As Object)
            Using connection As DbConnection = Open(), cmd As DbCommand = Command(connection, sql, values)
                cmd.ExecuteNonQuery()
            End Using
        End Sub
    End Class
End Namespace

''' <summary>Reaches an SQLite database file directly, to seed and read what the tests check.</summary>
Public Class Sqlite
    ''' <summary>
    ''' Set on first use of the class and shared by Site and every TestDatabase.
    ''' </summary>
    Public Shared ReadOnly RepositoryRoot As String = FindRoot()
    Public ReadOnly Path As String

    Public Sub New(path As String)
        Me.Path = path
    End Sub

    Private Shared Function FindRoot() As String
        Dim folder As String = AppDomain.CurrentDomain.BaseDirectory
        Do Until File.Exists(IO.Path.Combine(folder, "src", "App_Data", "schema.sql"))
            ' Trimming the trailing slash makes GetDirectoryName return the parent rather than the
            ' same folder, so each pass climbs one level until schema.sql is found.
            folder = IO.Path.GetDirectoryName(folder.TrimEnd("/"c))
        Loop
        Return folder
    End Function

    Public Function Query(sql As String, ParamArray values() As Object) As DataTable
        ' A new connection per call, closed when the call ends, so nothing stays open between
        ' seeding and checking.
        Using connection As DbConnection = DbProviderFactories.GetFactory("Mono.Data.Sqlite").CreateConnection()
            connection.ConnectionString = "Data Source=" & Path & ";Version=3"
            connection.Open()
            Using cmd As DbCommand = connection.CreateCommand()
                cmd.CommandText = sql
                For i As Integer = 0 To values.Length - 1
                    Dim parameter As DbParameter = cmd.CreateParameter()
                    ' Values are bound by position: Query("SELECT * FROM T WHERE A=@p0 AND B=@p1",
                    ' "x", 2) binds "x" to @p0 and 2 to @p1.
                    parameter.ParameterName = "@p" & i
                    parameter.Value = values(i)
                    cmd.Parameters.Add(parameter)
                Next
                Dim result As New DataTable
                Using reader As DbDataReader = cmd.ExecuteReader()
                    ' Rows are loaded fully before the connection closes; a statement that returns
                    ' no rows yields an empty table.
                    result.Load(reader)
                End Using
                Return result
            End Using
        End Using
    End Function

    Public Function Value(sql As String, ParamArray values() As Object) As Object
        Dim rows As DataTable = Query(sql, values)
        ' Gives the first column of the first row, or Nothing when no row matches.
        Return If(rows.Rows.Count = 0, Nothing, rows.Rows(0)(0))
    End Function
End Class

''' <summary>A fresh database made from src/App_Data/schema.sql in a folder of its own, which the data layer
''' reaches through the tests' App.config (|DataDirectory|).</summary>
Public Class TestDatabase
    Inherits Sqlite

    Public Sub New()
        ' A GUID-named folder per instance keeps each test's database apart.
        MyBase.New(IO.Path.Combine(IO.Path.GetTempPath(), "emr-tests-" & Guid.NewGuid().ToString("N"), "emr.db"))
        Directory.CreateDirectory(IO.Path.GetDirectoryName(Path))
        ' |DataDirectory| in the data layer's connection string resolves to this folder from here
        ' on, so this must run before that layer connects.
        AppDomain.CurrentDomain.SetData("DataDirectory", IO.Path.GetDirectoryName(Path))
        ' The whole schema script runs as a single command on the new, empty file.
        Query(File.ReadAllText(IO.Path.Combine(RepositoryRoot, "src", "App_Data", "schema.sql")))
    End Sub
End Class

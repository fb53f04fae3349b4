' Stand-in for the host program's library EarthSoft.Common and its database server: not the host's
' code. The database is a SQLite file made from database.sql, read through Mono.Data.Sqlite.
Imports System.IO
Imports Mono.Data.Sqlite

Namespace EarthSoft.Common

    Public Class Message
        Public Shared Sub Show(ByVal ex As Exception)
            Console.Error.WriteLine(ex.Message)
        End Sub
    End Class

End Namespace

Namespace EarthSoft.Common.Utilities

    Public Class [String]
        ''' <summary>The text upper-cased; "" for DBNull or Nothing.</summary>
        Public Shared Function ToUpper(ByVal value As Object) As String
            If value Is Nothing OrElse IsDBNull(value) Then Return ""
            Return value.ToString().ToUpper()
        End Function
    End Class

End Namespace

Namespace EarthSoft.Common.Data

    Public Class SafeSqlString
        Private ReadOnly sql As String

        Public Sub New(ByVal sql As String)
            Me.sql = sql
        End Sub

        Public Overrides Function ToString() As String
            Return sql
        End Function
    End Class

    ''' <summary>A facility's database: a SQLite file, given database.sql's tables when it has none.</summary>
    Public Class Connection
        Public Enum Ids
            SampleId
        End Enum

        Public ReadOnly Property FacilityId As Integer
        Friend ReadOnly Property Database As SqliteConnection
        Private lastSampleId As Long

        Public Sub New(ByVal databaseFile As String, ByVal facilityId As Integer)
            Me.FacilityId = facilityId
            Database = OpenDatabase(databaseFile)
        End Sub

        ''' <summary>Runs the SQL as given into ds.Tables(tableName).</summary>
        Public Sub Fill(ByVal ds As DataSet, ByVal tableName As String, ByVal sql As SafeSqlString)
            Using adapter As New SqliteDataAdapter(sql.ToString(), Database)
                adapter.Fill(ds, tableName)
            End Using
        End Sub

        ''' <summary>A new id above every dt_sample.sample_id and every id given before.</summary>
        Public Function NewId(ByVal id As Ids) As Integer
            Using command As New SqliteCommand("SELECT IFNULL(MAX(sample_id), 0) FROM dt_sample", Database)
                lastSampleId = Math.Max(lastSampleId, CLng(command.ExecuteScalar())) + 1
            End Using
            Return CInt(lastSampleId)
        End Function

        Friend Shared Function OpenDatabase(ByVal file As String) As SqliteConnection
            Dim database As New SqliteConnection("Data Source=" & file)
            database.Open()
            Using count As New SqliteCommand("SELECT COUNT(*) FROM sqlite_master", database)
                If CLng(count.ExecuteScalar()) = 0 Then
                    Dim schema As String = Path.Combine(Path.GetDirectoryName(New Uri(GetType(Connection).Assembly.CodeBase).LocalPath), "database.sql")
                    Using create As New SqliteCommand(System.IO.File.ReadAllText(schema), database)
                        create.ExecuteNonQuery()
                    End Using
                End If
            End Using
            Return database
        End Function
    End Class

End Namespace

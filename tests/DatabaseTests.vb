Imports EarthSoft.Common.Data
Imports EarthSoft.EDP
Imports Mono.Data.Sqlite
Imports Xunit

''' <summary>Each test makes its own database from stubs/database.sql in a temporary folder.</summary>
Public Class DatabaseTests
    Implements IDisposable
    ''' <summary>
    ''' xUnit makes a new instance for each fact, so each test gets its own database file under a
    ''' new GUID name.
    ''' </summary>
    Private ReadOnly file As String = System.IO.Path.Combine(System.IO.Path.GetTempPath(), Guid.NewGuid().ToString() & ".db")
    Private ReadOnly connection As New Connection(file, 1)

    ''' <summary>
    ''' xUnit calls Dispose after each fact, so the file is removed when the test ends.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        System.IO.File.Delete(file)
    End Sub

    Private Sub Insert(ByVal table As String, ByVal ParamArray values() As Object)
        Using db As New SqliteConnection("Data Source=" & file)
            db.Open()
            Dim names As IEnumerable(Of String) = values.Select(Function(v, i) "@p" & i)
            Using command As New SqliteCommand("INSERT INTO " & table & " VALUES (" & String.Join(", ", names) & ")", db)
                For i As Integer = 0 To values.Length - 1
                    command.Parameters.AddWithValue("@p" & i, values(i))
                Next
                command.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub SampleLocationIsFoundInTheDatabase()
        ' The location exists only in dt_location, and MW-9 is flagged even though Location_v1 has
        ' no rows, unlike the Host without a connection.
        Insert("dt_location", 1, "MW-1", 1)
        Dim h As New Host(connection)
        Dim code15 As String = h.Text(EddErrors.AnyLocationHasParent)
        Assert.Equal("", h.Add("Sample_v1", "sys_sample_code", "S-1", "sys_loc_code", "MW-1").GetColumnError("sys_loc_code"))
        Assert.Equal(code15, h.Add("Sample_v1", "sys_sample_code", "S-2", "sys_loc_code", "MW-9").GetColumnError("sys_loc_code"))
    End Sub

    <Fact>
    Public Sub LocationIsLookedUpForTheConnectionsFacility()
        ' MW-2 is inserted before the Host is built, MW-3 after. Only MW-3, whose first value is
        ' 1, is accepted, so rows are read when the check runs and only rows for the connection's
        ' facility count.
        Insert("dt_location", 2, "MW-2", 1)
        Dim h As New Host(connection)
        Insert("dt_location", 1, "MW-3", 1)
        Dim row As DataRow = h.Add("Well_v1", "sys_loc_code", "MW-2")
        Assert.Equal(h.Text(EddErrors.AnyLocationHasParent), row.GetColumnError("sys_loc_code"))
        row("sys_loc_code") = "MW-3"
        Assert.Equal("", row.GetColumnError("sys_loc_code"))
    End Sub

    <Fact>
    Public Sub CompanyCodeMayNotBeADataProviderCode()
        ' P1 is inserted before the Host and D1 after, and both are flagged, so company codes are
        ' read when the check runs.
        Insert("rt_company", "P1", "In the package", 1)
        Dim h As New Host(connection)
        Insert("rt_company", "D1", "Only in the database", 1)
        Dim row As DataRow = h.Add("DataProvider_v1", "data_provider_code", "P1")
        Assert.Equal(h.Text(EddErrors.RetainIfDBValue), row.GetColumnError("data_provider_code"))
        row("data_provider_code") = "X"
        Assert.Equal("", row.GetColumnError("data_provider_code"))
        row("data_provider_code") = "D1"
        Assert.Equal(h.Text(EddErrors.RetainIfDBValue), row.GetColumnError("data_provider_code"))
    End Sub

    <Fact>
    Public Sub SiteCodeMustBeASiteOrASubfacility()
        Dim h As New Host(connection)
        ' "s1" matches the package's Site_v1 row S1 and "sub1" matches SUB1 in dt_subfacility, so
        ' case is ignored. The subfacility is inserted after the Host is built.
        Insert("dt_subfacility", 1, "SUB1", 1)
        h.Add("Site_v1", "site_code", "S1")
        Dim row As DataRow = h.Add("Location_v1", "sys_loc_code", "MW-1", "site_code", "s1")
        Assert.Equal("", row.GetColumnError("site_code"))
        row("site_code") = "X"
        Assert.Equal(h.Text(EddErrors.SubfacilityCheck), row.GetColumnError("site_code"))
        row("site_code") = "sub1"
        Assert.Equal("", row.GetColumnError("site_code"))
    End Sub

    <Fact>
    Public Sub SampleTypeNeedsAParentWhenItsReferenceRowSaysSo()
        ' The third value marks whether a parent is required: FD (Y) needs parent_sample_code and
        ' TB (N) does not.
        Insert("rt_sample_type", "FD", "Field duplicate", "Y", 1)
        Insert("rt_sample_type", "TB", "Trip blank", "N", 1)
        Dim h As New Host(connection)
        Dim row As DataRow = h.Add("Sample_v1", "sys_sample_code", "S-1", "sample_type_code", "FD")
        Assert.Equal(h.Text(EddErrors.SampleParentRelation), row.GetColumnError("parent_sample_code"))
        row("sample_type_code") = "TB"
        Assert.Equal("", row.GetColumnError("parent_sample_code"))
    End Sub

    <Fact>
    Public Sub SampleIdComesFromThePackageOrANewId()
        Insert("dt_sample", 7, 1, "S-1", 1)
        Dim h As New Host(connection)
        Dim sample As DataRow = h.Add("Sample_v1", "sys_sample_code", "S-1")
        Dim target As DataRow = h.Efd.Package.Tables("dt_sample").NewRow()
        ' S-1 is found with id 7. Codes not in the database get 8 and then 9, so an id handed out
        ' is not given again. A dt_test target row gives -1.
        Assert.Equal(7, h.Handler.GetSampleId(sample, target))
        sample("sys_sample_code") = "S-8"
        Assert.Equal(8, h.Handler.GetSampleId(sample, target))
        sample("sys_sample_code") = "S-9"
        Assert.Equal(9, h.Handler.GetSampleId(sample, target))
        sample("sys_sample_code") = "S-10"
        Assert.Equal(-1, h.Handler.GetSampleId(sample, h.Efd.Package.Tables("dt_test").NewRow()))
    End Sub

    <Fact>
    Public Sub GroupTypeIsAddedOnlyWhenNeitherPackageNorDatabaseHoldsIt()
        Dim offline As New Host()
        ' Without a connection the row is never added. With one, it is added only while neither
        ' the package table nor st_group_type in the database holds file_id.
        Assert.False(offline.Handler.Populate_st_group_type(Nothing, offline.Efd.Package.Tables("st_group_type").NewRow()))
        Dim h As New Host(connection)
        Dim groups As DataTable = h.Efd.Package.Tables("st_group_type")
        Assert.True(h.Handler.Populate_st_group_type(Nothing, groups.NewRow()))
        groups.Rows.Add("file_id", "in the package")
        Assert.False(h.Handler.Populate_st_group_type(Nothing, groups.NewRow()))
        groups.Clear()
        Insert("st_group_type", "file_id", "in the database")
        Assert.False(h.Handler.Populate_st_group_type(Nothing, groups.NewRow()))
    End Sub
End Class

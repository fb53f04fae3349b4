Imports EarthSoft.EDP
Imports Xunit

''' <summary>The host calls these by name with an EDD row and a row of the package's target table.</summary>
Public Class MappingTests
    ''' <summary>
    ''' Calls the handler's mapping functions directly, each with an EDD row built through the Host
    ''' and, where needed, a target row of a package table. Package rows are seeded by column
    ''' position, so their values follow the package schema's column order. Several tests check that
    ''' lookups and inserts into package reference tables avoid duplicates.
    ''' </summary>
    Private ReadOnly h As New Host()

    ''' <summary>
    ''' Gives the package table, not the EDD table of the same format.
    ''' </summary>
    Private Function Package(ByVal table As String) As DataTable
        Return h.Efd.Package.Tables(table)
    End Function

    <Fact>
    Public Sub LongSubcontractorNamesAreCutTo20()
        ' The 25-letter name is cut to its first 20 letters whichever of the three tables and
        ' columns carries it.
        Dim name As String = "ABCDEFGHIJKLMNOPQRSTUVWXY"
        Assert.Equal("ABCDEFGHIJKLMNOPQRST", h.Handler.HandleSubcontractorLongNames(h.Add("Location_v1", "subcontractor_name_code", name)))
        Assert.Equal("ABCDEFGHIJKLMNOPQRST", h.Handler.HandleSubcontractorLongNames(h.Add("TestResultQC_v1", "lab_name_code", name)))
        Assert.Equal("ABCDEFGHIJKLMNOPQRST", h.Handler.HandleSubcontractorLongNames(h.Add("Well_v1", "construct_contractor", name)))
        Assert.Equal("SHORT", h.Handler.HandleSubcontractorLongNames(h.Add("Well_v1", "construct_contractor", "SHORT")))
    End Sub

    <Fact>
    Public Sub TestIdIsFoundByTheRowsAlternateKey()
        ' The 7 here reappears as the third value of each test row, tying all three tests to
        ' sample S-1.
        Package("dt_sample").Rows.Add(7, 1, "S-1", 1)
        Dim tests As DataTable = Package("dt_test")
        tests.Rows.Add(1, 1, 7, "M1", #1/5/2020 10:00:00 AM#, "T", "INITIAL", "NA", 1)
        tests.Rows.Add(2, 1, 7, "FIELD MEASURE", #1/5/2020 2:30:00 PM#, "N", "INITIAL", "NA", 1)
        ' Test 3 differs from test 1 only in its eighth value, C2 instead of NA, so column_number
        ' alone tells them apart.
        tests.Rows.Add(3, 1, 7, "M1", #1/5/2020 10:00:00 AM#, "T", "INITIAL", "C2", 1)
        Dim target As DataRow = tests.NewRow()
        Dim key() As String = {"sys_sample_code", "S-1", "lab_anl_method_name", "M1", "analysis_date", "2020-01-05 10:00", "total_or_dissolved", "T", "test_type", "INITIAL"}
        Assert.Equal(1, h.Handler.GetTestID(h.Add("BasicChemistry_v1", key), target))
        ' A field result gives no method name, yet resolves to test 2 by its sample and its date
        ' and time combined to 14:30.
        Assert.Equal(2, h.Handler.GetTestID(h.Add("FieldResults_v1", "sys_sample_code", "S-1", "result_date", "2020-01-05", "result_time", "14:30"), target))
        Dim result As DataRow = h.Add("TestResultQC_v1", key.Concat({"column_number", "C2"}).ToArray())
        Assert.Equal(3, h.Handler.GetTestID(result, target))
        result("column_number") = DBNull.Value
        ' With column_number cleared, the same key falls back to test 1, whose eighth value is NA.
        Assert.Equal(1, h.Handler.GetTestID(result, target))
        result("test_type") = "DILUTION"
        ' No test has type DILUTION, so the lookup returns -1 instead of throwing.
        Assert.Equal(-1, h.Handler.GetTestID(result, target))
    End Sub

    <Fact>
    Public Sub FiltersAreFalseWithoutAValueAndTrueWithOne()
        ' Each entry holds the filter's method name, the EDD table of the row it tests and the
        ' column whose value decides it.
        For Each line As String In {"Populate_dt_measure_datum Location_v1 datum_start_date", "Populate_dt_static_props GeologySamples_v1 k",
                "Populate_dt_atterberg GeologySamples_v1 liquid_limit", "Populate_dt_coordinate Location_v1 alt_y_coord",
                "Populate_rt_company Location_v1 subcontractor_name_code", "Populate_construct_contractor Well_v1 construct_contractor",
                "Populate_lab_name_code TestResultQC_v1 lab_name_code", "Populate_dt_well_segment Location_v1 depth_to_top_of_screen",
                "Populate_dt_well Location_v1 depth_to_bedrock", "Populate_dt_basic_well BasicLocations_v1 well_ID",
                "HasTaskCode Sample_v1 task_code", "HasCOC Sample_v1 chain_of_custody", "HasSiteTaskCode Sample_v1 site_task_code",
                "HasLabSdg TestResultQC_v1 lab_SDG"}
            Dim filter() As String = line.Split(" "c)
            Dim row As DataRow = h.Add(filter(1))
            ' The method is called by name, as the host does; the name is passed as the assertion
            ' message so a failure shows which filter broke.
            Assert.False(CallByName(h.Handler, filter(0), CallType.Method, row), filter(0))
            row(filter(2)) = "1"
            Assert.True(CallByName(h.Handler, filter(0), CallType.Method, row), filter(0))
        Next
    End Sub

    <Fact>
    Public Sub UnitsDatesAndTitles()
        Assert.Equal("ft", h.Handler.GetDepthUnit(h.Add("BasicLocations_v1", "top_casing_elev", "100")))
        ' A location row with no depth value gets DBNull rather than a unit.
        Assert.Equal(DBNull.Value, h.Handler.GetDepthUnit(h.Add("Location_v1", "sys_loc_code", "MW-1")))
        Assert.Equal("ft", h.Handler.GetLocationUnits(h.Add("Location_v1", "total_depth", "30")))
        Assert.Equal(#1/5/2020 2:30:00 PM#, h.Handler.GetResultDate(h.Add("FieldResults_v1", "result_date", "2020-01-05", "result_time", "14:30")))
        ' The seconds are dropped: 10:42:37 becomes 10:42.
        Assert.Equal(#1/5/2020 10:42:00 AM#, h.Handler.GetFileDate(h.Add("Files_v1", "file_date", "2020-01-05 10:42:37")))
        ' Without a title, the file name minus its extension is used; a given title wins.
        Assert.Equal("report", h.Handler.GetTitle(h.Add("Files_v1", "file_name", "report.pdf")))
        Assert.Equal("Map", h.Handler.GetTitle(h.Add("Files_v1", "file_name", "report.pdf", "title", "Map")))
        ' y maps to Yes regardless of case, N to No, and any other value passes through unchanged.
        Assert.Equal("Yes", h.Handler.GetReportableResult(h.Add("TestResultQC_v1", "reportable_result", "y")))
        Assert.Equal("No", h.Handler.GetReportableResult(h.Add("TestResultQC_v1", "reportable_result", "N")))
        Assert.Equal("X", h.Handler.GetReportableResult(h.Add("TestResultQC_v1", "reportable_result", "X")))
    End Sub

    <Fact>
    Public Sub GroupCodeComesFromTheFileNameOrTheBatch()
        Dim target As DataRow = Package("dt_sample").NewRow()
        target("ebatch") = 5
        ' With no EDD file name set, the group code is built from the batch number: ebatch 5 gives
        ' Ebatch 5.
        Assert.Equal("Ebatch 5", h.Handler.GetGroupCode(Nothing, target))
        target("facility_id") = 47
        h.Efd.EddFilename = "/data/site.batch.txt"
        ' Once a file name is set, it takes over: the part before the first dot, site, joined by
        ' an asterisk to facility 47.
        Assert.Equal("site*47", h.Handler.GetGroupCode(Nothing, target))
        Assert.Equal("site", h.Handler.GetEddIdentifier(Nothing, target))
    End Sub

    <Fact>
    Public Sub MatrixClassesAndFileTypesAreAddedOnce()
        Dim target As DataRow = Package("dt_sample").NewRow()
        Assert.Equal("LAB", h.Handler.MatrixClass_LAB(Nothing, target))
        Assert.Equal("LAB", h.Handler.MatrixClass_LAB(Nothing, target))
        Assert.Equal("FIELD", h.Handler.MatrixClass_FIELD(Nothing, target))
        ' Two LAB calls and one FIELD call leave two rows, so a class already present is not added
        ' again.
        Assert.Equal(2, Package("rt_matrix_class").Rows.Count)
        Dim file As DataRow = h.Add("Files_v1", "file_type", "PDF")
        Assert.True(h.Handler.AddFileType(file))
        Package("rt_file_type").Rows.Add("PDF", ".pdf")
        ' After PDF is in rt_file_type, the same row no longer adds it and returns False.
        Assert.False(h.Handler.AddFileType(file))
    End Sub

    <Fact>
    Public Sub SelectDistinctKeepsTheFirstRowOfEachKey()
        Dim table As New DataTable()
        table.Columns.Add("code")
        table.Columns.Add("value")
        table.Rows.Add("B", "1")
        table.Rows.Add("A", "2")
        table.Rows.Add("B", "3")
        Dim distinct As DataTable = EPAR9Handler.SelectDistinct(table, "code")
        ' The first B row, with value 1, is kept and the later B is dropped; the result comes back
        ' ordered by code.
        Assert.Equal({"A2", "B1"}, distinct.Rows.Cast(Of DataRow)().Select(Function(r) r(0) & r(1)))
        ' Calling it with no key columns throws ArgumentNullException.
        Assert.Throws(Of ArgumentNullException)(Function() EPAR9Handler.SelectDistinct(table))
    End Sub
End Class

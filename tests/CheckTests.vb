Imports EarthSoft.EDP
Imports Xunit

Public Class CheckTests
    ''' <summary>
    ''' xUnit builds a new CheckTests for every fact, so each test starts with a fresh Host that has
    ''' no database connection, and rows added in one test never reach another.
    ''' </summary>
    Private ReadOnly h As New Host()

    <Fact>
    Public Sub ErrorMessageGivesOwnTextsAndTheHostsForOtherCodes()
        ' The first two codes have texts of their own; UniqueSample expects only its name, which
        ' is what the test Host's Text gives for a code with no text of its own.
        Assert.Equal("Sys_loc_code is required where sample_type_code=N.", h.Text(EddErrors.SysLocRequired))
        Assert.Equal("Site code must exist in the database or as an entry in the Site table section.", h.Text(EddErrors.SubfacilityCheck))
        Assert.Equal("UniqueSample", h.Text(EddErrors.UniqueSample))
    End Sub

    <Fact>
    Public Sub SampleTypeNNeedsLocation()
        ' A row of sample type N with no sys_loc_code gets the error on that column. Setting a
        ' value reruns the check and clears it, so checks follow each cell change.
        Dim row As DataRow = h.Add("Sample_v1", "sys_sample_code", "S-1", "sample_type_code", "N")
        Assert.Equal(h.Text(EddErrors.SysLocRequired), row.GetColumnError("sys_loc_code"))
        row("sys_loc_code") = "MW-1"
        Assert.Equal("", row.GetColumnError("sys_loc_code"))
    End Sub

    <Fact>
    Public Sub SampleCodeMustDifferFromLocationAndCasFillsChemicalName()
        ' The codes differ only in case ("MW-1" against "mw-1"), so the comparison of sample and
        ' location codes ignores case.
        Dim sample As DataRow = h.Add("Sample_v1", "sys_sample_code", "MW-1", "sys_loc_code", "mw-1")
        Assert.Equal(h.Text(EddErrors.SampleNotLocation), sample.GetColumnError("sys_sample_code"))
        ' The rt_analyte row must exist before the result row is added, since chemical_name is
        ' filled from it when cas_rn is checked.
        h.Efd.Package.Tables("rt_analyte").Rows.Add("71-43-2", "Benzene")
        Dim result As DataRow = h.Add("TestResultQC_v1", "cas_rn", "71-43-2")
        Assert.Equal("Benzene", result("chemical_name"))
    End Sub

    <Fact>
    Public Sub ResultDateBeforeSampleDateIsFlaggedNotTheSameDay()
        ' VI results are checked against VI_Samples_v1: prep 2020-01-02 is before sample
        ' 2020-01-03. Later, analysis 2020-01-04 passes on the VI row even though Sample_v1 holds
        ' 2020-01-05, so the two table families are not mixed.
        h.Add("VI_Samples_v1", "sys_sample_code", "S-1", "sample_date", "2020-01-03")
        Dim viResult As DataRow = h.Add("VI_TestResultsQC_v1", "sys_sample_code", "S-1", "prep_date", "2020-01-02")
        Assert.Equal(h.Text(EddErrors.BeforeSampleDate), viResult.GetColumnError("prep_date"))
        h.Add("Sample_v1", "sys_sample_code", "S-1", "sample_date", "2020-01-05")
        ' Sample S-1 is dated 2020-01-05: analysis on 01-04 is flagged, while prep on 01-05, the
        ' same day, is not, so only a strictly earlier date counts.
        Dim result As DataRow = h.Add("TestResultQC_v1", "sys_sample_code", "S-1", "analysis_date", "2020-01-04", "prep_date", "2020-01-05")
        Assert.Equal(h.Text(EddErrors.BeforeSampleDate), result.GetColumnError("analysis_date"))
        Assert.Equal("", result.GetColumnError("prep_date"))
        result("analysis_date") = "2020-01-05"
        Assert.Equal("", result.GetColumnError("analysis_date"))
        viResult("analysis_date") = "2020-01-04"
        Assert.Equal("", viResult.GetColumnError("analysis_date"))
        ' BasicChemistry_v1 carries its own sample_date, so its row is checked within itself and
        ' gets a different error code.
        Dim chemistry As DataRow = h.Add("BasicChemistry_v1", "sample_date", "2020-01-05", "analysis_date", "2020-01-04")
        Assert.Equal(h.Text(EddErrors.DateTimeBeforeSample), chemistry.GetColumnError("analysis_date"))
    End Sub

    <Fact>
    Public Sub NegativeLimitNeedsARadiologicalFieldAndCountingErrorNeedsUncertainty()
        ' -1 is flagged while no radiological field is filled. counting_error 0.5 lifts that error
        ' but moves one to uncertainty, which must come with a counting error.
        Dim row As DataRow = h.Add("TestResultQC_v1", "reporting_detection_limit", "-1")
        Assert.Equal(h.Text(EddErrors.GreaterThanZero), row.GetColumnError("reporting_detection_limit"))
        row("counting_error") = "0.5"
        Assert.Equal("", row.GetColumnError("reporting_detection_limit"))
        Assert.Equal(h.Text(EddErrors.InvalidFieldValue), row.GetColumnError("uncertainty"))
    End Sub

    <Fact>
    Public Sub LabFieldsAreRequiredUnlessAnalysedInTheField()
        ' "LB" needs lab_name_code; qc_level is given and stays clear. "fi" in lower case still
        ' counts as analysed in the field.
        Dim row As DataRow = h.Add("VI_TestResultsQC_v1", "analysis_location", "LB", "qc_level", "1")
        Assert.Equal(h.Text(EddErrors.LabQC), row.GetColumnError("lab_name_code"))
        Assert.Equal("", row.GetColumnError("qc_level"))
        row("analysis_location") = "fi"
        Assert.Equal("", row.GetColumnError("lab_name_code"))
    End Sub

    <Fact>
    Public Sub DetectFlagNeedsResultOrLimit()
        ' For a TRG result, detect_flag Y with no result value and N with no reporting limit give
        ' different errors on detect_flag; a limit of 1 clears the second.
        Dim row As DataRow = h.Add("TestResultQC_v1", "result_type_code", "TRG", "detect_flag", "Y")
        Assert.Equal(h.Text(EddErrors.ResultValueRequired), row.GetColumnError("detect_flag"))
        row("detect_flag") = "N"
        Assert.Equal(h.Text(EddErrors.RepDetLimitRequired), row.GetColumnError("detect_flag"))
        row("reporting_detection_limit") = "1"
        Assert.Equal("", row.GetColumnError("detect_flag"))
    End Sub

    <Fact>
    Public Sub QualifierRuleFlagsValidatorThenInterpretedThenNeither()
        Dim invalid As String = h.Text(EddErrors.InvalidFieldValue)
        ' Validated Y with a lab qualifier and no validator qualifier flags validator_qualifiers
        ' first, and interpreted_qualifiers stays clear.
        Dim row As DataRow = h.Add("BasicChemistry_v1", "validated_yn", "Y", "lab_qualifiers", "J", "interpreted_qualifiers", "Z")
        Assert.Equal(invalid, row.GetColumnError("validator_qualifiers"))
        Assert.Equal("", row.GetColumnError("interpreted_qualifiers"))
        row("validator_qualifiers") = "J"
        ' Once validator_qualifiers is filled, an empty interpreted_qualifiers is the one flagged;
        ' with validated_yn empty, neither is flagged.
        row("interpreted_qualifiers") = DBNull.Value
        Assert.Equal(invalid, row.GetColumnError("interpreted_qualifiers"))
        Assert.Equal("", row.GetColumnError("validator_qualifiers"))
        row("validated_yn") = DBNull.Value
        Assert.Equal("", row.GetColumnError("interpreted_qualifiers"))
    End Sub

    <Fact>
    Public Sub ParentSampleCodeRules()
        ' The sample type table marks FD with Y, so FD rows need a parent code. An empty parent
        ' and a parent not in the package give two different errors.
        h.Efd.Package.Tables("rt_sample_type").Rows.Add("FD", "duplicate", "Y")
        Dim row As DataRow = h.Add("BasicChemistry_v1", "sys_sample_code", "S-2", "sample_type_code", "FD")
        Assert.Equal(h.Text(EddErrors.SampleParentRelation), row.GetColumnError("parent_sample_code"))
        row("parent_sample_code") = "S-1"
        Assert.Equal(h.Text(EddErrors.ParentSampleRelationship), row.GetColumnError("parent_sample_code"))
        h.Add("BasicChemistry_v1", "sys_sample_code", "S-1")
        ' The same value is set again so that the row's check runs now that S-1 exists.
        row("parent_sample_code") = "S-1"
        Assert.Equal("", row.GetColumnError("parent_sample_code"))
    End Sub

    <Fact>
    Public Sub LocationMustExistInAParentTableThatHasRows()
        ' While Location_v1 has no rows, an unknown location is not flagged; once it holds MW-1,
        ' setting MW-9 again gets the error.
        Dim sample As DataRow = h.Add("Sample_v1", "sys_sample_code", "S-1", "sys_loc_code", "MW-9")
        Assert.Equal("", sample.GetColumnError("sys_loc_code"))
        h.Add("Location_v1", "sys_loc_code", "MW-1")
        sample("sys_loc_code") = "MW-9"
        Assert.Equal(h.Text(EddErrors.AnyLocationHasParent), sample.GetColumnError("sys_loc_code"))
        sample("sys_loc_code") = "MW-1"
        Assert.Equal("", sample.GetColumnError("sys_loc_code"))
        ' A sample code starting with "#" marks a comment row, and its location is not checked.
        Dim comment As DataRow = h.Add("Sample_v1", "sys_sample_code", "# note", "sys_loc_code", "MW-9")
        Assert.Equal("", comment.GetColumnError("sys_loc_code"))
    End Sub

    <Fact>
    Public Sub LocationChecks()
        Dim allFilled As String = h.Text(EddErrors.AllFilled), invalid As String = h.Text(EddErrors.InvalidFieldValue)
        ' Each group must be filled together: alt_x without alt_y and alt_coord_type_code,
        ' datum_value without its start date, a screen bottom without its top, latitude without
        ' coord_sys_desc. Without a connection, site_code S1 is not flagged.
        Dim row As DataRow = h.Add("Location_v1", "sys_loc_code", "MW-1", "alt_x_coord", "1", "datum_value", "5", "depth_to_bottom_of_screen", "10", "latitude", "45", "site_code", "S1")
        Assert.Equal("", row.GetColumnError("alt_x_coord"))
        Assert.Equal(allFilled, row.GetColumnError("alt_y_coord"))
        Assert.Equal(allFilled, row.GetColumnError("alt_coord_type_code"))
        Assert.Equal(invalid, row.GetColumnError("datum_start_date"))
        Assert.Equal(invalid, row.GetColumnError("depth_to_top_of_screen"))
        Assert.Equal(invalid, row.GetColumnError("coord_sys_desc"))
        Assert.Equal("", row.GetColumnError("site_code"))
        Dim basic As DataRow = h.Add("BasicLocations_v1", "depth_to_bottom_of_screen", "10")
        Assert.Equal(invalid, basic.GetColumnError("depth_to_top_of_screen"))
        basic("depth_to_top_of_screen") = "5"
        Assert.Equal("", basic.GetColumnError("depth_to_top_of_screen"))
    End Sub

    <Fact>
    Public Sub WaterLevelWellFieldAndGeologyChecks()
        ' AtLeastOneOf shows only after remark is cleared, since the check runs on the change; it
        ' is set on remark.
        Dim level As DataRow = h.Add("WaterLevel_v1", "remark", "x")
        level("remark") = DBNull.Value
        Assert.Equal(h.Text(EddErrors.AtLeastOneOf), level.GetColumnError("remark"))
        ' With dry_indicator_yn N, water_level_depth is required; 3 clears it.
        Dim basic As DataRow = h.Add("BasicWater_Level_v1", "dry_indicator_yn", "N")
        Assert.Equal(h.Text(EddErrors.NotRequiredIfNotDry), basic.GetColumnError("water_level_depth"))
        basic("water_level_depth") = "3"
        Assert.Equal("", basic.GetColumnError("water_level_depth"))
        Dim well As DataRow = h.Add("Well_v1", "top_casing_elev", "100")
        Assert.Equal(h.Text(EddErrors.UnitCheck), well.GetColumnError("depth_unit"))
        Dim field As DataRow = h.Add("FieldResults_v1", "start_depth", "1")
        Assert.Equal(h.Text(EddErrors.InvalidFieldValue), field.GetColumnError("depth_unit"))
        Dim geology As DataRow = h.Add("GeologySamples_v1", "geo_sample_code", "MW-1", "sys_loc_code", "mw-1")
        Assert.Equal(h.Text(EddErrors.GeoSampleNotLocation), geology.GetColumnError("geo_sample_code"))
    End Sub

    <Fact>
    Public Sub EveryLocationTableIsCheckedAgainstItsParent()
        ' MW-1 is in both location tables, so each child table finds it whatever its parent is.
        ' The table name goes into each assertion so that a failure names the table.
        h.Add("Location_v1", "sys_loc_code", "MW-1")
        h.Add("BasicLocations_v1", "sys_loc_code", "MW-1")
        For Each name As String In {"VI_Samples_v1", "FieldResults_v1", "GeologySamples_v1", "WaterLevel_v1", "Well_v1", "ExtractionInjectionWells_v1",
                "WellConstruction_v1", "Lithology_v1", "DrillActivity_v1", "DownholePoint_v1", "WaterTable_v1", "SoilGas_v1",
                "BasicWater_Level_v1", "BasicGeology_v1", "BasicChemistry_v1"}
            Dim row As DataRow = h.Add(name, "sys_loc_code", "MW-9")
            Assert.Equal(name & h.Text(EddErrors.AnyLocationHasParent), name & row.GetColumnError("sys_loc_code"))
            row("sys_loc_code") = "MW-1"
            Assert.Equal(name, name & row.GetColumnError("sys_loc_code"))
        Next
    End Sub

    <Fact>
    Public Sub BatchNeedsAResultAndSampleNeedsResults()
        ' The batch matches the result on all five keys, so it has no row error. DILUTION leaves
        ' it with no matching result; "#" is also flagged, so a "#" in test_type does not make a
        ' comment row.
        h.Add("TestResultQC_v1", "sys_sample_code", "S-1", "lab_anl_method_name", "M1", "analysis_date", "2020-01-05", "total_or_dissolved", "T", "test_type", "INITIAL")
        Dim batch As DataRow = h.Add("Batch_v1", "sys_sample_code", "S-1", "lab_anl_method_name", "M1", "analysis_date", "2020-01-05", "total_or_dissolved", "T", "test_type", "INITIAL")
        Assert.Equal("", batch.RowError)
        batch("test_type") = "DILUTION"
        Assert.Equal(h.Text(EddErrors.UniqueSample), batch.RowError)
        batch("test_type") = "#"
        Assert.Equal(h.Text(EddErrors.UniqueSample), batch.RowError)
        ' S-1 has a result and S-2 has none. "#S-3" is a comment row and is not flagged.
        Assert.Equal("", h.Add("Sample_v1", "sys_sample_code", "S-1").RowError)
        Assert.Equal(h.Text(EddErrors.SampleNoChild), h.Add("Sample_v1", "sys_sample_code", "S-2").RowError)
        Assert.Equal("", h.Add("Sample_v1", "sys_sample_code", "#S-3").RowError)
    End Sub

    <Fact>
    Public Sub DataProviderRowsReplaceTheLookupByARelationUntilTheLastIsRemoved()
        ' A provider row with no code keeps the lookup. Once it has a code, the lookup is dropped
        ' and the FK_data_provider relations are used in its place.
        Dim column As EddColumn = CType(h.T("Sample_v1").Columns("data_provider"), EddColumn)
        Dim lookup As EddLookup = column.Lookup
        Assert.NotNull(lookup)
        Dim provider As DataRow = h.Add("DataProvider_v1")
        Assert.Same(lookup, column.Lookup)
        provider("data_provider_code") = "ACME"
        Assert.Null(column.Lookup)
        Assert.NotNull(CType(h.T("Location_v1"), EddTable).ParentRelations("FK_data_provider_Location_v1"))
        ' Delete on an Added row removes it from the table, while on an accepted row it only marks
        ' it Deleted. Both give back the same lookup object.
        provider.Delete()
        Assert.Same(lookup, column.Lookup)
        Assert.Null(CType(h.T("Sample_v1"), EddTable).ParentRelations("FK_data_provider_Sample_v1"))
        Dim loaded As DataRow = h.Add("DataProvider_v1", "data_provider_code", "ACME")
        loaded.AcceptChanges()
        loaded.Delete()
        Assert.Same(lookup, column.Lookup)
    End Sub
End Class

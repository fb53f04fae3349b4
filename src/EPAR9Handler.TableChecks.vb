Imports EarthSoft.Common.Base
Imports EarthSoft.Common.Collections
Imports EarthSoft.Common.Data
Imports EarthSoft.Common
Imports EarthSoft.EDP
Imports EarthSoft.EDP.Checks

Partial Public Class EPAR9Handler
    Inherits EddCustomHandler


    'These entries also need to be maintained in the version of the file within the oEdp installation in setupTool/assets/source/formats


    Private Sub CheckLocation(ByVal sender As System.Object, ByVal e As DataColumnChangeEventArgs)
        ' Column names are lower-cased before matching, so the Case labels must be lower case. A
        ' column that is not listed runs no check.
        Dim col As String = e.Column.ColumnName.ToLower
        Select Case col
            Case "datum_start_date", "datum_value", "datum_unit", "step_or_linear",
                "datum_collection_method_code", "datum_desc"
                ERR27(e)
            Case "depth_to_bottom_of_screen", "depth_to_top_of_screen"
                ERR28(e)
            Case "coord_sys_desc", "observation_date", "source_scale", "subcontractor_name_code",
                "horz_accuracy_value", "horz_accuracy_unit", "horz_datum_code", "horz_collect_method_code",
                "elev_accuracy_value", "elev_accuracy_unit", "elev_datum_code", "elev_collect_method_code",
                "verification_code", "reference_point", "geometric_type_code", "rank"
                ERR29(e)
            Case "longitude", "latitude"
                ERR29(e)
            Case "alt_x_coord", "alt_y_coord", "alt_identifier", "alt_coord_type_code"
                ERR04(e)
            Case "site_code"
                ERR17(e)
        End Select
    End Sub


    Private Sub CheckBatch(ByVal sender As System.Object, ByVal e As DataRowChangeEventArgs)
        Dim sampleCode As String
        Dim labMethodName As String
        Dim analysisDate As String
        Dim testType As String
        Dim totalOrDissolved As String

        Dim datarow As DataRow = e.Row
        ' A detached row belongs to no table, so there is nothing to match it against and no error
        ' is set.
        If e.Row.RowState = DataRowState.Detached Then Exit Sub

        ' Single quotes are doubled for the Select expression syntax, so MW-1'A becomes MW-1''A
        ' inside the quoted literal.
        sampleCode = datarow("sys_sample_code").ToString.Replace("'", "''")
        labMethodName = datarow("lab_anl_method_name").ToString.Replace("'", "''")
        analysisDate = datarow("analysis_date").ToString.Replace("'", "''")
        totalOrDissolved = datarow("total_or_dissolved").ToString.Replace("'", "''")
        testType = datarow("test_type").ToString.Replace("'", "''")

        Dim criteria As String = String.Format(TEST_CRITERIA, sampleCode, labMethodName, analysisDate, totalOrDissolved, testType)
        ' A row with '#' in any of its five values is skipped, so its UniqueSample state stays as
        ' it was.
        If criteria.IndexOf("#") >= 0 Then
            'If criteria has a >= and <= with same parameters above will produce an error
            Exit Sub
        End If
        ' The error is added when TestResultQC has no row that matches all five values, and
        ' removed when at least one row does.
        If TestResultQC.Select(criteria).Length > 0 Then
            RemoveError(e.Row, EddErrors.UniqueSample)
        Else
            AddError(e.Row, EddErrors.UniqueSample)
        End If

    End Sub

    Private Sub CheckVIBatch(ByVal sender As System.Object, ByVal e As DataRowChangeEventArgs)
        Dim sampleCode As String
        Dim labMethodName As String
        Dim analysisDate As String
        Dim testType As String
        Dim totalOrDissolved As String

        Dim datarow As DataRow = e.Row
        If e.Row.RowState = DataRowState.Detached Then Exit Sub

        sampleCode = datarow("sys_sample_code").ToString.Replace("'", "''")
        labMethodName = datarow("lab_anl_method_name").ToString.Replace("'", "''")
        analysisDate = datarow("analysis_date").ToString.Replace("'", "''")
        totalOrDissolved = datarow("total_or_dissolved").ToString.Replace("'", "''")
        testType = datarow("test_type").ToString.Replace("'", "''")

        Dim criteria As String = String.Format(TEST_CRITERIA, sampleCode, labMethodName, analysisDate, totalOrDissolved, testType)
        If criteria.IndexOf("#") >= 0 Then
            'If criteria has a >= and <= with same parameters above will produce an error
            Exit Sub
        End If
        ' Same rule as CheckBatch, but matched against VITestResultQC.
        If VITestResultQC.Select(criteria).Length > 0 Then
            RemoveError(e.Row, EddErrors.UniqueSample)
        Else
            AddError(e.Row, EddErrors.UniqueSample)
        End If

    End Sub


    Private Sub CheckBasicChemistry(ByVal sender As System.Object, ByVal e As DataColumnChangeEventArgs)
        ' A column can run several checks. sys_loc_code runs ERR19, ERR05 and then ERR06 against
        ' BasicLocations.
        Dim col As String = e.Column.ColumnName.ToLower
        Select Case col
            Case "cas_rn"
                LookupChemicalName(e)
            Case "analysis_date", "sample_date"
                ERR08ForBasicChem(e)
            Case "sample_type_code"
                ERR19(e)
                ERR21(e)
            Case "sys_loc_code"
                ERR19(e)
                ERR05(e)
                ERR06(e, BasicLocations)
            Case "reporting_detection_limit"
                ERR23(e)
            Case "reportable_result"
            Case "result_value"
                ERR22(e)
            Case "detect_flag"
                ERR22(e)
                ERR23(e)
            Case "interpreted_qualifiers"
                ERR30(e)
                VerifyQualifiers(e)
            Case "validated_yn", "validator_qualifiers", "lab_qualifiers"
                ERR30(e)
            Case "parent_sample_code"
                ERR21(e)
                ERR24(e)
            Case "sys_sample_code"
                ERR05(e)

        End Select
    End Sub


    Private Sub CheckBasicLocations(ByVal sender As System.Object, ByVal e As DataColumnChangeEventArgs)
        Dim col As String = e.Column.ColumnName.ToLower
        Select Case col
            Case "depth_to_bottom_of_screen", "depth_to_top_of_screen"
                ERR28(e)
        End Select
    End Sub


    Private Sub CheckBasicWater_Level(ByVal sender As System.Object, ByVal e As DataColumnChangeEventArgs)
        Dim col As String = e.Column.ColumnName.ToLower
        Select Case col
            ' water_level_depth and dry_indicator_yn also run ERR07. remark runs only ERR01.
            Case "water_level_depth", "dry_indicator_yn"
                ERR01(e)
                ERR07(e)
            Case "remark"
                ERR01(e)
            Case "sys_loc_code"
                ERR06(e, BasicLocations)
        End Select

    End Sub

    Private Sub CheckBasicGeology(ByVal sender As System.Object, ByVal e As DataColumnChangeEventArgs)
        Dim col As String = e.Column.ColumnName.ToLower
        Select Case col
            Case "sys_loc_code"
                ERR06(e, BasicLocations)
        End Select
    End Sub


    Private Sub CheckFieldResults(ByVal sender As System.Object, ByVal e As DataColumnChangeEventArgs)
        Dim col As String = e.Column.ColumnName.ToLower
        Select Case col
            Case "start_depth", "end_depth", "depth_unit"
                ERR31(e)
            Case "sys_sample_code"
                ERR05(e)
            ' Field results check locations against Location, while the basic tables use
            ' BasicLocations.
            Case "sys_loc_code"
                ERR05(e)
                ERR06(e, Location)
            Case "qualifier"
                VerifyQualifiers(e)
        End Select
    End Sub


    Private Sub CheckGeologySamples(ByVal sender As System.Object, ByVal e As DataColumnChangeEventArgs)
        Dim col As String = e.Column.ColumnName.ToLower
        Select Case col
            Case "geo_sample_code"
                ERR05(e)
            Case "sys_loc_code"
                ERR05(e)
                ERR06(e, Location)
        End Select
    End Sub


    Private Sub CheckWaterLevel(ByVal sender As System.Object, ByVal e As DataColumnChangeEventArgs)
        Dim col As String = e.Column.ColumnName.ToLower
        Select Case col
            Case "water_level_depth", "dry_indicator_yn", "remark"
                ERR01(e)
            Case "sys_loc_code"
                ERR06(e, Location)
        End Select
    End Sub

    Private Sub CheckExtractionInjectionWells(ByVal sender As System.Object, ByVal e As DataColumnChangeEventArgs)
        Dim col As String = e.Column.ColumnName.ToLower
        Select Case col
            Case "sys_loc_code"
                ERR06(e, Location)
        End Select
    End Sub

    Private Sub CheckWellConstruction(ByVal sender As System.Object, ByVal e As DataColumnChangeEventArgs)
        Dim col As String = e.Column.ColumnName.ToLower
        Select Case col
            Case "sys_loc_code"
                ERR06(e, Location)
        End Select
    End Sub

    '=====================================================================

    Private Sub CheckLithology(ByVal sender As System.Object, ByVal e As DataColumnChangeEventArgs)
        Dim col As String = e.Column.ColumnName.ToLower
        Select Case col
            Case "sys_loc_code"
                ERR06(e, Location)
        End Select
    End Sub

    '=====================================================================

    Private Sub CheckDrillActivity(ByVal sender As System.Object, ByVal e As DataColumnChangeEventArgs)
        Dim col As String = e.Column.ColumnName.ToLower
        Select Case col
            Case "sys_loc_code"
                ERR06(e, Location)
        End Select
    End Sub

    '=====================================================================

    Private Sub CheckDownholePoint(ByVal sender As System.Object, ByVal e As DataColumnChangeEventArgs)
        Dim col As String = e.Column.ColumnName.ToLower
        Select Case col
            Case "sys_loc_code"
                ERR06(e, Location)
        End Select
    End Sub

    '=====================================================================

    Private Sub CheckWaterTable(ByVal sender As System.Object, ByVal e As DataColumnChangeEventArgs)
        Dim col As String = e.Column.ColumnName.ToLower
        Select Case col
            Case "sys_loc_code"
                ERR06(e, Location)
        End Select
    End Sub

    '=====================================================================


    Private Sub CheckSoilGas(ByVal sender As System.Object, ByVal e As DataColumnChangeEventArgs)
        Dim col As String = e.Column.ColumnName.ToLower
        Select Case col
            Case "sys_loc_code"
                ERR06(e, Location)
        End Select
    End Sub


    '=====================================================================


    Private Sub VerifyQualifiers(ByVal e As DataColumnChangeEventArgs)
        resultChecker.VerifyQualifiers(e)
        ' This removal runs after the checker, so this column never keeps a ValidQualifier error
        ' set here.
        RemoveError(e.Row, e.Column, EddErrors.ValidQualifier)

    End Sub

#Region "Error Checks"
    '-----------------------------------------------------------------------------
    ' Name:		ERR01
    ' Inputs:	e As System.Data.DataColumnChangeEventArgs - The event data from the original DataColumnChanged event.
    ' Returns:	None.
    ' Purpose:	This function gets executed when the contents of the WaterLevel.WATER_LEVEL_DEPTH, WaterLevel.DRY_INDICATOR_YN or WaterLevel.REMARK field's is checked against the ERR01 rule is no longer subject to that rule.
    '-----------------------------------------------------------------------------
    '
    Private Sub ERR01(ByVal e As DataColumnChangeEventArgs)
        'Attributes for condition
        'WaterLevel	REMARK
        'WaterLevel	WATER_LEVEL_DEPTH
        'WaterLevel	DRY_INDICATOR_YN
        'Programatic conditions and consequences
        'If all fields in the granule are not provided, then attach an error to the appropriate field(s)
        Dim datarow As DataRow = e.Row

        ' The error always goes on remark, whichever of the three columns changed. It is cleared
        ' as soon as any one of them has a value.
        If (datarow.IsNull("water_level_depth") AndAlso datarow.IsNull("dry_indicator_yn") AndAlso datarow.IsNull("remark")) Then
            AddError(e.Row, e.Row.Table.Columns("remark"), EddErrors.AtLeastOneOf)
        Else
            RemoveError(e.Row, e.Row.Table.Columns("remark"), EddErrors.AtLeastOneOf)
        End If
    End Sub
    '-----------------------------------------------------------------------------
    ' Name:		ERR02
    ' Inputs:	e As System.Data.DataColumnChangeEventArgs - The event data from the original DataColumnChanged event.
    ' Returns:	None.
    ' Purpose:	This function gets executed when the contents of the WaterLevel.DATA_PROVIDER_CODE field's is checked against the ERR02 rule is no longer subject to that rule.
    '-----------------------------------------------------------------------------
    '
    Private Sub ERR02(ByVal e As DataColumnChangeEventArgs)
        'Attributes for condition
        'WaterLevel	DATA_PROVIDER_CODE
        Dim datarow As DataRow = e.Row
        ' With no connection, or an empty data_provider_code, no lookup is made and the error is
        ' cleared.
        If Not datarow.IsNull("data_provider_code") AndAlso Not _eddFormatDefinition.package.Connection Is Nothing Then
            Dim dataProviderCode As String = datarow("data_provider_code").ToString
            If _eddFormatDefinition.package.Tables("rt_company").Rows.Count > 0 Then
                'look in the package for a match
                If _eddFormatDefinition.package.Tables("rt_company").Select(String.Format("company_code='{0}'", dataProviderCode.Replace("'", "''"))).Length > 0 Then
                    AddError(e.Row, e.Row.Table.Columns("data_provider_code"), EddErrors.RetainIfDBValue)
                    ' A match in the package skips the database query.
                    Exit Sub   'no point in looking at the DB
                End If
            End If
            'If we get this far, look in the db
            Dim myData As New DataSet
            _eddFormatDefinition.package.Connection.Fill(myData, "rt_company", New SafeSqlString(String.Format("select company_code from rt_company where company_code='{0}'", dataProviderCode.Replace("'", "''"))))
            If myData.Tables("rt_company").Rows.Count > 0 Then
                AddError(e.Row, e.Row.Table.Columns("data_provider_code"), EddErrors.RetainIfDBValue)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("data_provider_code"), EddErrors.RetainIfDBValue)
            End If
        Else
            RemoveError(e.Row, e.Row.Table.Columns("data_provider_code"), EddErrors.RetainIfDBValue)
        End If

    End Sub

    Private Sub ERR03(ByVal e As DataColumnChangeEventArgs)
        Dim datarow As DataRow = e.Row
        Dim dbValue As Double

        'Attributes for condition
        'BasicChemistry	REPORTING_DETECTION_LIMIT	True
        'BasicChemistry	MINIMUM_DETECTABLE_CONC	False
        'BasicChemistry	COUNTING_ERROR	False
        'BasicChemistry	UNCERTAINTY	False
        'BasicChemistry	CRITICAL_VALUE	False
        If (Not datarow.IsNull("reporting_detection_limit") AndAlso datarow.IsNull("minimum_detectable_conc") AndAlso datarow.IsNull("counting_error") AndAlso datarow.IsNull("uncertainty") AndAlso datarow.IsNull("critical_value") AndAlso Double.TryParse(datarow("reporting_detection_limit").ToString, dbValue) AndAlso dbValue < 0) Then
            AddError(e.Row, e.Row.Table.Columns("reporting_detection_limit"), EddErrors.GreaterThanZero)
        Else
            RemoveError(e.Row, e.Row.Table.Columns("reporting_detection_limit"), EddErrors.GreaterThanZero)
        End If

    End Sub

    ''' <summary>
    ''' Check to ensure that none of the set of fields dealing with alternate locations are empty.
    ''' Same result as exists in AldReqd - combined here for file editor use.
    ''' ALT_X_COORD, ALT_Y_COORD, ALT_COORD_TYPE_CODE, and ALT_IDENTIFIER
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Friend Sub ERR04(ByVal e As DataColumnChangeEventArgs)
        Dim datarow As DataRow = e.Row
        'Attributes for condition
        'Location or PlanLocation	ALT_X_COORD	False
        'Location or PlanLocation	ALT_Y_COORD	False
        'Location or PlanLocation	ALT_COORD_TYPE_CODE	False
        'Location or PlanLocation	ALT_IDENTIFIER	False
        If datarow.IsNull("alt_x_coord") AndAlso (((Not datarow.IsNull("alt_y_coord") OrElse Not datarow.IsNull("alt_identifier")) OrElse Not datarow.IsNull("alt_coord_type_code"))) Then
            AddError(e.Row, e.Row.Table.Columns("alt_x_coord"), EddErrors.AllFilled)
        Else
            RemoveError(e.Row, e.Row.Table.Columns("alt_x_coord"), EddErrors.AllFilled)
        End If

        If datarow.IsNull("alt_y_coord") AndAlso ((Not datarow.IsNull("alt_x_coord") OrElse Not datarow.IsNull("alt_identifier")) OrElse Not datarow.IsNull("alt_coord_type_code")) Then
            AddError(e.Row, e.Row.Table.Columns("alt_y_coord"), EddErrors.AllFilled)
        Else
            RemoveError(e.Row, e.Row.Table.Columns("alt_y_coord"), EddErrors.AllFilled)
        End If


        If datarow.IsNull("alt_identifier") AndAlso ((Not datarow.IsNull("alt_y_coord") OrElse Not datarow.IsNull("alt_x_coord")) OrElse Not datarow.IsNull("alt_coord_type_code")) Then
            AddError(e.Row, e.Row.Table.Columns("alt_identifier"), EddErrors.AllFilled)
        Else
            RemoveError(e.Row, e.Row.Table.Columns("alt_identifier"), EddErrors.AllFilled)
        End If

        If datarow.IsNull("alt_coord_type_code") AndAlso ((Not datarow.IsNull("alt_y_coord") OrElse Not datarow.IsNull("alt_identifier")) OrElse Not datarow.IsNull("alt_x_coord")) Then
            AddError(e.Row, e.Row.Table.Columns("alt_coord_type_code"), EddErrors.AllFilled)
        Else
            RemoveError(e.Row, e.Row.Table.Columns("alt_coord_type_code"), EddErrors.AllFilled)
        End If

    End Sub

    ''' <summary>
    ''' Ensures that the values entered in either GEO_SAMPLE_CODE or SYS_SAMPLE_CODE is different than the value in SYS_LOC_CODE.
    ''' </summary>
    Friend Sub ERR05(ByVal e As DataColumnChangeEventArgs)
        Dim datarow As DataRow = e.Row
        'Attributes for condition
        'GeologySamples	GEO_SAMPLE_CODE	False
        'GeologySamples	SYS_LOC_CODE	False
        'BasicChemistry	SYS_SAMPLE_CODE	False
        'BasicChemistry	SYS_LOC_CODE	False
        If (e.Row.Table.TableName.ToLower = "geologysamples_v1") Then
            ' The comparison ignores case, so "mw-01" against "MW-01" is flagged. A null on either
            ' side clears the error.
            If Not datarow.IsNull("geo_sample_code") AndAlso Not datarow.IsNull("sys_loc_code") AndAlso datarow("geo_sample_code").ToString.ToUpper = datarow("sys_loc_code").ToString.ToUpper Then
                AddError(e.Row, e.Row.Table.Columns("geo_sample_code"), EddErrors.GeoSampleNotLocation)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("geo_sample_code"), EddErrors.GeoSampleNotLocation)
            End If
        Else
            If Not datarow.IsNull("sys_sample_code") AndAlso Not datarow.IsNull("sys_loc_code") AndAlso datarow("sys_sample_code").ToString.ToUpper = datarow("sys_loc_code").ToString.ToUpper Then
                AddError(e.Row, e.Row.Table.Columns("sys_sample_code"), EddErrors.SampleNotLocation)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("sys_sample_code"), EddErrors.SampleNotLocation)
            End If

        End If

    End Sub


    Friend Sub ERR06(ByVal e As DataColumnChangeEventArgs, ByVal parentTable As DataTable)
        Dim datarow As DataRow = e.Row

        ' An empty code, or a comment row, is never flagged.
        If Not datarow.IsNull("sys_loc_code") AndAlso datarow("sys_loc_code").ToString.Length > 0 AndAlso Not Me.IsCommentRow(e.Row) Then
            Dim loc_id As String = datarow("sys_loc_code").ToString
            Dim found As Boolean = False
            'first ask ourselves if we've already found the value in the db
            If DbLocations.Contains(loc_id) Then
                found = True
            End If
            If Not found AndAlso parentTable.Rows.Count > 0 Then
                'first, look in the parent table 
                Dim parentRows() As DataRow = parentTable.Select(String.Format("sys_loc_code='{0}'", loc_id.Replace("'", "''")))
                For Each parentRow As DataRow In parentRows
                    'Don't tell us that a comment row is ok
                    If Not Me.IsCommentRow(parentRow) Then
                        found = True
                        Exit For
                    End If
                Next
            End If
            ' Without a connection the search ends here. The code is flagged only if the parent
            ' table has rows; an empty parent table leaves nothing to compare against, so the
            ' error is cleared.
            If Not found AndAlso _eddFormatDefinition.package.Connection Is Nothing Then
                If parentTable.Rows.Count > 0 Then
                    AddError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors.AnyLocationHasParent)
                Else
                    RemoveError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors.AnyLocationHasParent)
                End If
                Exit Sub
            End If

            'now, hit the package and then the db (if necessary)
            If Not found AndAlso _eddFormatDefinition.package.Tables("dt_location").Rows.Count > 0 Then
                ' facility_id is inserted unquoted, so FacilityId must format as a plain number.
                Dim myData() As DataRow = _eddFormatDefinition.package.Tables("dt_location").Select(String.Format("facility_id={0} and sys_loc_code='{1}'", _eddFormatDefinition.package.Connection.FacilityId, loc_id.Replace("'", "''")))
                If myData.Length > 0 Then
                    found = True
                End If
            End If
            'If we get this far, let's look in the db, if necessary
            If Not found Then
                Dim myData As New DataSet
                _eddFormatDefinition.package.Connection.Fill(myData, "dt_location", New SafeSqlString(String.Format("select sys_loc_code from dt_location where facility_id={0} and sys_loc_code='{1}'", _eddFormatDefinition.package.Connection.FacilityId, loc_id.Replace("'", "''"))))
                If myData.Tables("dt_location").Rows.Count > 0 Then
                    found = True
                    ' Only database hits are cached. Matches from the parent table or the package
                    ' are searched again on every change.
                    DbLocations.Add(loc_id)
                End If
            End If

            'show the error if we did NOT find it
            If Not found Then
                AddError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors.AnyLocationHasParent)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors.AnyLocationHasParent)
            End If
        Else
            RemoveError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors.AnyLocationHasParent)
        End If

    End Sub


    ''' <summary>
    ''' Fires on changes to water_level_depth or dry_indicator_yn, so a fix to either column clears
    ''' the error.
    ''' </summary>
    Friend Sub ERR07(ByVal e As DataColumnChangeEventArgs)
        Dim datarow As DataRow = e.Row
        'Attributes for condition
        'WaterLevel	WATER_LEVEL_DEPTH	False
        'WaterLevel	DRY_INDICATOR_YN	False
        If (datarow.IsNull("water_level_depth") AndAlso datarow("dry_indicator_yn").ToString.ToUpper = "N") Then
            AddError(e.Row, e.Row.Table.Columns("water_level_depth"), EddErrors.NotRequiredIfNotDry)
        Else
            RemoveError(e.Row, e.Row.Table.Columns("water_level_depth"), EddErrors.NotRequiredIfNotDry)
        End If

    End Sub

    '''-----------------------------------------------------------------------------
    ''' Name:	ERR08_09_10
    ''' Inputs: e as DataColumnChangeEventArgs - The event data from the original DataColumnChanged event
    ''' Returns: None
    ''' Purpose:   This function gets executed when the contents of the Field_QA.Check_Date/Chain_NA_Date and Field_Results.RESULT_DATE field is checked against the ERR08 rule
    ''' -----------------------------------------------------------------------------
    '''
    Private Sub ERR08_09_10(ByVal e As DataColumnChangeEventArgs, ByVal date_field As String, ByVal relation As EddRelation)
        ' With an empty parent sample table no date is compared, so no BeforeSampleDate error is
        ' added or removed.
        If relation.ParentTable.Rows.Count > 0 Then
            Dim datarow As DataRow = e.Row
            Try
                ' The cached parent row is reused only while it is still attached, not deleted,
                ' and has the same sys_sample_code as this row, in the relation's parent table. Otherwise
                ' it is fetched again through the relation, so a run of rows for one sample needs one lookup.
                If Not (Me.sampleRow IsNot Nothing AndAlso Me.sampleRow.RowState <> DataRowState.Detached AndAlso sampleRow.RowState <> System.Data.DataRowState.Deleted) OrElse Not Me.sampleRow.Item("sys_sample_code").ToString.Equals(datarow.Item("sys_sample_code")) OrElse Me.sampleRow.Table IsNot relation.ParentTable Then
                    Me.sampleRow = relation.GetParentRow(e.Row)

                    ' With no parent sample row the check stops, and this column keeps whatever
                    ' BeforeSampleDate state it had before.
                    If Me.sampleRow Is Nothing Then
                        Exit Sub
                    End If
                End If


                ' Both dates must be present, and only a strictly earlier date is flagged. An
                ' analysis one day before the sample date gets the error; the same day does not.
                If datarow.Item(date_field) IsNot System.DBNull.Value AndAlso Me.sampleRow.Item("sample_date") IsNot System.DBNull.Value AndAlso CType(datarow.Item(date_field), Date) < CType(Me.sampleRow.Item("sample_date"), Date) Then
                    AddError(e.Row, datarow.Table.Columns(date_field), EddErrors.BeforeSampleDate)
                Else
                    RemoveError(e.Row, datarow.Table.Columns(date_field), EddErrors.BeforeSampleDate)
                End If
            Catch ex As Exception
            End Try
        End If
    End Sub

#End Region

End Class

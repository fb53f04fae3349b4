' Runs the field-level validation for this EDD handler: each check reads one row and either flags
' or clears one error code on a column through AddError and RemoveError, so re-running a check
' after an edit also clears errors that no longer apply. Most checks take a column-change event,
' while ERR20 and DPR_CrossCheck take row-change events. ERR17 shares the DbSubfacilities cache
' across calls. DPR_CrossCheck keeps DPR_HasDataRow and DPR_Lookup between calls so that it can
' attach and later detach data_provider relations and lookups on the other tables. IsCommentRow
' and IsEmptyRow are the shared helpers, and Grid_AfterCellUpdate sends grid edits to a per-table
' refresh routine.
Imports EarthSoft.EDP
Imports EarthSoft.Common.Controls
Imports System.Xml.Serialization

Partial Public Class EPAR9Handler
    Inherits EddCustomHandler

#Region "Field Checks"

#Region "Cross Row Table Checks"

    ''' <summary>
    ''' Error 08: Analysis date should not occur before the sample date
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Friend Sub ERR08ForBasicChem(ByVal e As System.Data.DataColumnChangeEventArgs)
        ' Both dates must be present before they are compared; if either one is null, the Else
        ' branch clears the error, so blanking a date removes an earlier flag.
        Dim dr As DataRow = e.Row
        ' If a value cannot be converted to Date, the exception is swallowed and the column's
        ' error state stays as it was.
        Try
            ' Full Date values are compared, so the time of day counts: an analysis one hour
            ' before sampling on the same day is flagged.
            If dr.Item("sample_date") IsNot DBNull.Value AndAlso dr.Item("analysis_date") IsNot DBNull.Value AndAlso CType(dr.Item("analysis_date"), Date) < CType(dr.Item("sample_date"), Date) Then
                AddError(e.Row, dr.Table.Columns("analysis_date"), EddErrors.DateTimeBeforeSample)
            Else
                RemoveError(e.Row, dr.Table.Columns("analysis_date"), EddErrors.DateTimeBeforeSample)
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Error 17: Invalid Subfacility Code
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Friend Sub ERR17(ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim dr As DataRow = e.Row
        Dim key As String
        ' The check runs only when site_code is non-empty, the row is not a comment and the
        ' package has a connection; otherwise the Else branch clears the error, so with no
        ' connection this check never flags.
        If Not dr.IsNull("site_code") AndAlso dr.Item("site_code").ToString.Length > 0 AndAlso Not IsCommentRow(e.Row) AndAlso Not _eddFormatDefinition.package.Connection Is Nothing Then
            ' The key is upper-cased, so codes that differ only in case share one cache entry.
            key = dr.Item("site_code").ToString.ToUpperInvariant

            ' Only a cached True ends the check early. A cached False does not, so a code that was
            ' missing before is looked up again in Site and the database, and can pass once it has
            ' been added.
            If DbSubfacilities.ContainsKey(key) AndAlso DbSubfacilities.Item(key) Then
                RemoveError(e.Row, e.Row.Table.Columns("site_code"), EddErrors.SubfacilityCheck)
                Exit Sub
            End If
            If Site.Rows.Count > 0 Then
                ' A Site row in the same EDD also makes the code valid. Single quotes are doubled
                ' for the filter literal, so O'B becomes O''B.
                Dim sdr() As DataRow = Site.Select(String.Format("site_code='{0}'", key.Replace("'", "''")))
                For Each r As DataRow In sdr
                    ' Comment rows in Site do not count as defining the code.
                    If Not IsCommentRow(r) Then
                        RemoveError(e.Row, e.Row.Table.Columns("site_code"), EddErrors.SubfacilityCheck)
                        Exit Sub
                    End If
                Next
            End If

            Dim ds As New DataSet
            ' The database query is limited to the connection's current facility, so a code that
            ' exists only under another facility fails.
            _eddFormatDefinition.package.Connection.Fill(ds, "dt_subfacility", New EarthSoft.Common.Data.SafeSqlString(String.Format("select subfacility_code from dt_subfacility where facility_id={0} and subfacility_code='{1}'", _eddFormatDefinition.package.Connection.FacilityId, key.Replace("'", "''"))))
            If ds.Tables("dt_subfacility").Rows.Count > 0 Then
                RemoveError(e.Row, e.Row.Table.Columns("site_code"), EddErrors.SubfacilityCheck)
                ' Only database matches are cached. Matches from the Site table are not, so
                ' deleting that Site row lets the check flag the code again later.
                DbSubfacilities.Item(key) = True
            Else
                AddError(e.Row, e.Row.Table.Columns("site_code"), EddErrors.SubfacilityCheck)
                DbSubfacilities.Item(key) = False
            End If
        Else
            ' comment and/or null row 
            RemoveError(e.Row, e.Row.Table.Columns("site_code"), EddErrors.SubfacilityCheck)
        End If
    End Sub

    ''' <summary>
    ''' Error 18: Missing Units on Water Level or Well Construction
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Friend Sub ERR18(ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim dr As DataRow = e.Row
        ' depth_unit is required only when top_casing_elev or depth_of_well holds a value; with
        ' both empty, a missing unit is allowed.
        If dr.IsNull("depth_unit") AndAlso (Not dr.IsNull("top_casing_elev") OrElse Not dr.IsNull("depth_of_well")) Then
            AddError(e.Row, e.Row.Table.Columns("depth_unit"), EddErrors.UnitCheck)
        Else
            RemoveError(e.Row, e.Row.Table.Columns("depth_unit"), EddErrors.UnitCheck)
        End If
    End Sub

    ''' <summary>
    ''' Error 19: Missing Primary Sample
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Friend Sub ERR19(ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim dr As DataRow = e.Row
        ' Only sample type N, in any case, requires sys_loc_code. A null or other type clears the
        ' error.
        If (Not dr.Item("sample_type_code") Is DBNull.Value AndAlso EarthSoft.Common.Utilities.String.ToUpper(dr.Item("sample_type_code")) = "N") AndAlso dr.Item("sys_loc_code") Is DBNull.Value Then
            AddError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors.SysLocRequired)
        Else
            RemoveError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors.SysLocRequired)
        End If
    End Sub

    ''' <summary>
    ''' Error 20: Missing Child Data
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Public Sub ERR20(ByVal sender As Object, ByVal e As System.Data.DataRowChangeEventArgs)
        ' Detached rows are skipped, and their error state is left as it is.
        If e.Row.RowState = DataRowState.Detached Then
            Exit Sub
        End If

        ' While TestResultQC is empty, no sample is flagged, so an EDD with no results loaded does
        ' not mark every sample.
        If TestResultQC.Rows.Count = 0 Then
            RemoveError(e.Row, EddErrors.SampleNoChild)
        ElseIf e.Row.IsNull(0) OrElse IsCommentRow(e.Row) Then
            RemoveError(e.Row, EddErrors.SampleNoChild)
        ElseIf Smp_TrsQc.GetChildRows(e.Row).Length > 0 Then
            RemoveError(e.Row, EddErrors.SampleNoChild)
        Else
            AddError(e.Row, EddErrors.SampleNoChild)
        End If
    End Sub

    ''' <summary>
    ''' Error 21: Missing Parent Sample
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Friend Sub ERR21(ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim dr As DataRow = e.Row
        ' The check applies only when parent_sample_code is empty and a sample type is given.
        ' Rows.Find looks up the type by rt_sample_type's primary key.
        If dr.IsNull("parent_sample_code") AndAlso Not dr.IsNull("sample_type_code") Then
            Dim stdr As DataRow = _eddFormatDefinition.package.Tables("rt_sample_type").Rows.Find(dr.Item("sample_type_code"))
            ' An unknown sample type (Find returns Nothing) clears the error instead of flagging
            ' it.
            If Not stdr Is Nothing AndAlso stdr.Item("needs_parent_sample").ToString.ToUpper = "Y" Then
                AddError(e.Row, e.Row.Table.Columns("parent_sample_code"), EddErrors.SampleParentRelation)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("parent_sample_code"), EddErrors.SampleParentRelation)
            End If
        Else
            RemoveError(e.Row, e.Row.Table.Columns("parent_sample_code"), EddErrors.SampleParentRelation)
        End If
    End Sub

    ''' <summary>
    ''' Error 22: Missing result for a reported detection
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Friend Sub ERR22(ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim dr As DataRow = e.Row

        ' detect_flag = Y and result_value is null and result_type_code is TRG or TIC
        If Not dr.IsNull("detect_flag") AndAlso EarthSoft.Common.Utilities.String.ToUpper(dr.Item("detect_flag")) = "Y" AndAlso dr.IsNull("result_value") AndAlso Not dr.IsNull("result_type_code") AndAlso (EarthSoft.Common.Utilities.String.ToUpper(dr.Item("result_type_code")) = "TRG" Or EarthSoft.Common.Utilities.String.ToUpper(dr.Item("result_type_code")) = "TIC") Then
            ' The error is attached to detect_flag, not to result_value. For example Y, TIC and a
            ' null result is flagged, while Y, SC and a null result is not.
            AddError(e.Row, e.Row.Table.Columns("detect_flag"), EddErrors.ResultValueRequired)
        Else
            RemoveError(e.Row, e.Row.Table.Columns("detect_flag"), EddErrors.ResultValueRequired)
        End If
    End Sub

    ''' <summary>
    ''' Error 23: Missing Reporting Detection Limit
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Friend Sub ERR23(ByVal e As System.Data.DataColumnChangeEventArgs)
        ' With no result type, resultType stays empty and matches none of TRG, TIC or SC, so the
        ' error is cleared.
        Dim resultType As String = String.Empty
        Dim dr As DataRow = e.Row
        If Not dr.IsNull("result_type_code") Then
            resultType = EarthSoft.Common.Utilities.String.ToUpper(dr.Item("result_type_code").ToString)
        End If
        ' Example: detect_flag N, result type SC and no reporting_detection_limit is flagged on
        ' detect_flag; entering a limit of 0.5 clears it.
        If Not dr.IsNull("detect_flag") AndAlso EarthSoft.Common.Utilities.String.ToUpper(dr.Item("detect_flag")) = "N" AndAlso _
          (resultType = "TRG" OrElse resultType = "TIC" OrElse resultType = "SC") AndAlso dr.IsNull("reporting_detection_limit") Then
            AddError(e.Row, e.Row.Table.Columns("detect_flag"), EddErrors.RepDetLimitRequired)
        Else
            RemoveError(e.Row, e.Row.Table.Columns("detect_flag"), EddErrors.RepDetLimitRequired)
        End If
    End Sub

#End Region

#Region "Cross Table Checks"

    ''' <summary>
    ''' Error 24: Parent Sample Relationship
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Friend Sub ERR24(ByVal e As System.Data.DataColumnChangeEventArgs)
        ' While _IsLoading is set, this check neither adds nor removes the error, so its state
        ' only changes on edits made after loading.
        If Not _IsLoading Then
            ' The parent code must equal sys_sample_code of some BasicChemistry row, comment rows
            ' included. Quotes are doubled for the Select filter.
            If Not e.Row.IsNull("parent_sample_code") AndAlso Not IsCommentRow(e.Row) AndAlso Not BasicChemistry.Select("sys_sample_code='" & e.Row.Item("parent_sample_code").ToString.Replace("'", "''") & "'").Length > 0 Then
                AddError(e.Row, e.Row.Table.Columns("parent_sample_code"), EddErrors.ParentSampleRelationship)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("parent_sample_code"), EddErrors.ParentSampleRelationship)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Error 25: Invalid Lab QC Values
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Friend Sub ERR25(ByVal e As System.Data.DataColumnChangeEventArgs)
        ' Unless analysis_location is FI in any case, five lab fields are required. Each is
        ' flagged on its own column, so only the missing ones are marked.
        If e.Row.Item("analysis_location") Is DBNull.Value OrElse Not e.Row.Item("analysis_location").ToString.ToUpper.Equals("FI") Then
            If e.Row.IsNull("lab_name_code") Then
                AddError(e.Row, e.Row.Table.Columns("lab_name_code"), EddErrors.LabQC)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("lab_name_code"), EddErrors.LabQC)
            End If
            If e.Row.IsNull("qc_level") Then
                AddError(e.Row, e.Row.Table.Columns("qc_level"), EddErrors.LabQC)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("qc_level"), EddErrors.LabQC)
            End If
            If e.Row.IsNull("lab_sample_id") Then
                AddError(e.Row, e.Row.Table.Columns("lab_sample_id"), EddErrors.LabQC)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("lab_sample_id"), EddErrors.LabQC)
            End If
            If e.Row.IsNull("lab_matrix_code") Then
                AddError(e.Row, e.Row.Table.Columns("lab_matrix_code"), EddErrors.LabQC)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("lab_matrix_code"), EddErrors.LabQC)
            End If
            If e.Row.IsNull("dilution_factor") Then
                AddError(e.Row, e.Row.Table.Columns("dilution_factor"), EddErrors.LabQC)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("dilution_factor"), EddErrors.LabQC)
            End If
        Else
            ' Field-analysed (FI) rows need none of the lab fields, so all five errors are
            ' cleared.
            RemoveError(e.Row, e.Row.Table.Columns("lab_name_code"), EddErrors.LabQC)
            RemoveError(e.Row, e.Row.Table.Columns("qc_level"), EddErrors.LabQC)
            RemoveError(e.Row, e.Row.Table.Columns("lab_sample_id"), EddErrors.LabQC)
            RemoveError(e.Row, e.Row.Table.Columns("lab_matrix_code"), EddErrors.LabQC)
            RemoveError(e.Row, e.Row.Table.Columns("dilution_factor"), EddErrors.LabQC)
        End If
    End Sub

    ''' <summary>
    ''' Error 27: Water Level cannot be interpreted
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Friend Sub ERR27(ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim dr As DataRow = e.Row
        ' If any datum field has a value, datum_start_date must also be given.
        If (dr.Item("datum_value") IsNot DBNull.Value OrElse _
            dr.Item("datum_unit") IsNot DBNull.Value OrElse _
            dr.Item("step_or_linear") IsNot DBNull.Value OrElse _
            dr.Item("datum_collection_method_code") IsNot DBNull.Value OrElse _
            dr.Item("datum_desc") IsNot DBNull.Value) AndAlso _
             dr.Item("datum_start_date") Is DBNull.Value Then
            AddError(dr, dr.Table.Columns("datum_start_date"), EddErrors.InvalidFieldValue)
        Else
            RemoveError(dr, dr.Table.Columns("datum_start_date"), EddErrors.InvalidFieldValue)
        End If
    End Sub

    ''' <summary>
    ''' Error 28: Geologic Sample cannot be interpreted
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Friend Sub ERR28(ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim dr As DataRow = e.Row
        ' A bottom-of-screen depth without a top-of-screen depth is flagged on the top column. A
        ' top depth on its own is allowed.
        If dr.Item("depth_to_bottom_of_screen") IsNot DBNull.Value AndAlso dr.Item("depth_to_top_of_screen") Is DBNull.Value Then
            AddError(dr, dr.Table.Columns("depth_to_top_of_screen"), EddErrors.InvalidFieldValue)
        Else
            RemoveError(dr, dr.Table.Columns("depth_to_top_of_screen"), EddErrors.InvalidFieldValue)
        End If
    End Sub


    ''' <summary>
    ''' Error 29: Basic Locations cannot be interpreted
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Friend Sub ERR29(ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim dr As DataRow = e.Row

        ' If any of these seventeen location fields has a value, coord_sys_desc is required.
        If (dr.Item("observation_date") IsNot DBNull.Value OrElse _
            dr.Item("Longitude") IsNot DBNull.Value OrElse _
            dr.Item("Latitude") IsNot DBNull.Value OrElse _
            dr.Item("source_scale") IsNot DBNull.Value OrElse _
            dr.Item("subcontractor_name_code") IsNot DBNull.Value OrElse _
            dr.Item("horz_accuracy_value") IsNot DBNull.Value OrElse _
            dr.Item("horz_accuracy_unit") IsNot DBNull.Value OrElse _
            dr.Item("horz_datum_code") IsNot DBNull.Value OrElse _
            dr.Item("horz_collect_method_code") IsNot DBNull.Value OrElse _
            dr.Item("elev_accuracy_value") IsNot DBNull.Value OrElse _
            dr.Item("elev_accuracy_unit") IsNot DBNull.Value OrElse _
            dr.Item("elev_datum_code") IsNot DBNull.Value OrElse _
            dr.Item("elev_collect_method_code") IsNot DBNull.Value OrElse _
            dr.Item("verification_code") IsNot DBNull.Value OrElse _
            dr.Item("reference_point") IsNot DBNull.Value OrElse _
            dr.Item("geometric_type_code") IsNot DBNull.Value OrElse _
            dr.Item("rank") IsNot DBNull.Value) AndAlso _
            dr.Item("coord_sys_desc") Is DBNull.Value Then
            AddError(dr, dr.Table.Columns("coord_sys_desc"), EddErrors.InvalidFieldValue)
        Else
            RemoveError(dr, dr.Table.Columns("coord_sys_desc"), EddErrors.InvalidFieldValue)
        End If
    End Sub

    ''' <summary>
    ''' Error 30: Validated qualifiers cannot be interpreted
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Friend Sub ERR30(ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim dr As DataRow = e.Row
        Dim validated_yn As String
        Dim empty_valqual As Boolean
        Dim empty_intqual As Boolean
        Dim empty_labqual As Boolean
        ' ToString of a null cell is an empty string, so null and empty qualifiers are treated the
        ' same. Each branch flags at most one of the two columns and clears the other.
        If Not dr.IsNull("validated_yn") Then
            validated_yn = dr.Item("validated_yn").ToString.ToUpper
            empty_valqual = String.IsNullOrEmpty(dr.Item("validator_qualifiers").ToString)
            empty_intqual = String.IsNullOrEmpty(dr.Item("interpreted_qualifiers").ToString)
            empty_labqual = String.IsNullOrEmpty(dr.Item("lab_qualifiers").ToString)
            ' Example: validated_yn Y, lab and interpreted qualifiers set, validator qualifiers
            ' empty: validator_qualifiers is flagged.
            If empty_valqual AndAlso Not empty_labqual AndAlso Not empty_intqual AndAlso validated_yn = "Y" Then
                RemoveError(dr, dr.Table.Columns("interpreted_qualifiers"), EddErrors.InvalidFieldValue)
                AddError(dr, dr.Table.Columns("validator_qualifiers"), EddErrors.InvalidFieldValue)
            ElseIf empty_intqual AndAlso (Not empty_valqual OrElse (Not empty_labqual AndAlso empty_valqual AndAlso validated_yn = "N")) Then
                RemoveError(dr, dr.Table.Columns("validator_qualifiers"), EddErrors.InvalidFieldValue)
                AddError(dr, dr.Table.Columns("interpreted_qualifiers"), EddErrors.InvalidFieldValue)
            Else
                RemoveError(dr, dr.Table.Columns("interpreted_qualifiers"), EddErrors.InvalidFieldValue)
                RemoveError(dr, dr.Table.Columns("validator_qualifiers"), EddErrors.InvalidFieldValue)
            End If
        Else
            ' With validated_yn null, both qualifier errors are cleared, whatever the qualifiers
            ' contain.
            RemoveError(dr, dr.Table.Columns("interpreted_qualifiers"), EddErrors.InvalidFieldValue)
            RemoveError(dr, dr.Table.Columns("validator_qualifiers"), EddErrors.InvalidFieldValue)
        End If
    End Sub

    ''' <summary>
    ''' Error 31: Depth Unit Invalid
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Friend Sub ERR31(ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim dr As DataRow = e.Row
        ' A start or end depth without depth_unit is flagged on depth_unit.
        If (dr.Item("start_depth") IsNot DBNull.Value OrElse dr.Item("end_depth") IsNot DBNull.Value) AndAlso dr.Item("depth_unit") Is DBNull.Value Then
            AddError(dr, dr.Table.Columns("depth_unit"), EddErrors.InvalidFieldValue)
        Else
            RemoveError(dr, dr.Table.Columns("depth_unit"), EddErrors.InvalidFieldValue)
        End If
    End Sub
    ''' <summary>
    ''' Error 32: Uncertainty blank, but count error not blank
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Friend Sub ERR32(ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim dr As DataRow = e.Row
        ' Comparing ToString results treats null and empty text the same, so counting_error with a
        ' null uncertainty is flagged.
        If dr.Item("counting_error").ToString <> String.Empty AndAlso dr.Item("uncertainty").ToString = String.Empty Then
            AddError(e.Row, e.Row.Table.Columns("uncertainty"), EddErrors.InvalidFieldValue)
        Else
            RemoveError(e.Row, e.Row.Table.Columns("uncertainty"), EddErrors.InvalidFieldValue)
        End If
    End Sub
#End Region

#End Region

#Region "Data Provider Relations"
    ''' <summary>
    ''' Tracks in DPR_HasDataRow whether the changed row's table holds any data row. When that flag
    ''' changes, every other table with a data_provider column is linked to DataProvider or unlinked
    ''' from it.
    ''' </summary>
    Public Sub DPR_CrossCheck(ByVal sender As Object, ByVal e As System.Data.DataRowChangeEventArgs)
        Try
            Dim hasData As Boolean = False
            ' On delete, hasData starts as True and means the table has become empty and must be
            ' torn down. It is reset to False as soon as one live, non-empty, non-comment row is
            ' found.
            If e.Row.RowState = DataRowState.Deleted OrElse e.Row.RowState = DataRowState.Detached Then
                'Table being deleted from?
                hasData = True
                ' The flag is recomputed from the rows still in the table; deleted rows that stay in
                ' it are skipped. Relations are torn down only when no non-empty, non-comment row is left.
                DPR_HasDataRow = False
                For Each dr As DataRow In e.Row.Table.Rows
                    If dr.RowState <> DataRowState.Deleted AndAlso Not IsEmptyRow(dr) AndAlso Not IsCommentRow(dr) Then
                        hasData = False
                        DPR_HasDataRow = True
                        Exit For
                    End If
                Next
                'Or no rows are left with data (remaining rows = 0 or comments)
            Else
                ' On add or change, only the first data row starts the link-up. Later edits exit
                ' at once, and an edit that empties a row does not reset the flag; only a deletion
                ' recomputes it.
                If DPR_HasDataRow = False AndAlso Not IsEmptyRow(e.Row) AndAlso Not IsCommentRow(e.Row) Then
                    DPR_HasDataRow = True
                    hasData = True
                Else
                    Exit Sub
                End If
            End If

            ' Reaching here means the flag has just changed, in either direction.
            If hasData Then
                ' drop data_provider column lookup if parent table contains data
                For Each dt As EarthSoft.EDP.EddTable In e.Row.Table.DataSet.Tables
                    If Not dt.TableName.Equals(DataProvider.TableName) AndAlso dt.Columns.Contains("data_provider") Then
                        Dim rname As String = "FK_data_provider_" & dt.TableName
                        ' A live row with DataProvider rows present builds the links; a deleted or
                        ' detached row, or an empty DataProvider, takes the Else path and removes
                        ' them.
                        If e.Row.RowState <> DataRowState.Detached AndAlso e.Row.RowState <> DataRowState.Deleted AndAlso DataProvider.Rows.Count > 0 Then
                            If Not DataProvider.DataSet.Relations.Contains(rname) Then
                                Dim parentcolumns() As DataColumn = {DataProvider.Columns("data_provider")}
                                Dim childcolumns() As DataColumn = {dt.Columns("data_provider")}
                                ' The relation is registered on both the child's ParentRelations
                                ' and DataProvider's ChildRelations, and the Else branch removes
                                ' it from both by the same name.
                                Dim myrelation As New EddRelation(New DataRelation(rname, parentcolumns, childcolumns), parentcolumns, childcolumns)
                                dt.ParentRelations.Add(myrelation)
                                CType(DataProvider, EddTable).ChildRelations.Add(myrelation)
                            End If
                            ' The column's original lookup is saved only the first time for each
                            ' table, so later toggles do not overwrite it with the Nothing set
                            ' just below.
                            If Not DPR_Lookup.ContainsKey(dt.TableName) Then
                                DPR_Lookup.Add(dt.TableName, CType(dt.Columns("data_provider"), EddColumn).Lookup)
                            End If
                            ' The lookup is cleared while the relation supplies the values, and
                            ' DataProviderRequired is cleared on every row of that table.
                            CType(dt.Columns("data_provider"), EddColumn).Lookup = Nothing
                            For Each dr As DataRow In dt.Rows
                                RemoveError(dr, dr.Table.Columns("data_provider"), EddErrors.DataProviderRequired)
                            Next
                        Else
                            ' Teardown removes the relation from both sides, resets the column's
                            ' ParentRelations, and restores the saved lookup if one was kept.
                            dt.ParentRelations.Remove(rname)
                            CType(DataProvider, EddTable).ChildRelations.Remove(rname)
                            If CType(dt.Columns("data_provider"), EddColumn).ParentRelations IsNot Nothing Then
                                CType(dt.Columns("data_provider"), EddColumn).ParentRelations = Nothing
                            End If
                            If DPR_Lookup.ContainsKey(dt.TableName) Then
                                CType(dt.Columns("data_provider"), EddColumn).Lookup = DPR_Lookup(dt.TableName)
                            End If
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
            ' Exceptions are shown to the user and not passed back into the row-change event.
            EarthSoft.Common.Message.Show(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Only EddColumn columns are considered, and text that is only whitespace counts as empty: a
    ''' row holding a few spaces in one column and nulls elsewhere is empty.
    ''' </summary>
    Private Function IsEmptyRow(ByVal dr As DataRow) As Boolean
        Dim dc As DataColumn
        For Each dc In dr.Table.Columns
            If TypeOf (dc) Is EddColumn Then
                If Not dr.IsNull(dc) AndAlso dr(dc).ToString.Trim.Length > 0 Then
                    Return False
                End If
            End If
        Next
        Return True
    End Function
#End Region

    ''' <summary>
    ''' Replaces chemical_name from rt_analyte table when user inputs a CAS_RN.
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Public Sub LookupChemicalName(ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim dr As DataRow = e.Row
        ' Nothing happens if cas_rn is empty or the package has no rt_analyte table.
        If Not dr.IsNull("cas_rn") AndAlso dr.Item("cas_rn").ToString.Length > 0 AndAlso _eddFormatDefinition.package.Tables.Contains("rt_analyte") Then
            Dim rt As DataTable = _eddFormatDefinition.package.Tables("rt_analyte")
            ' The first matching analyte row supplies chemical_name. With no match, the existing
            ' chemical_name is kept.
            Dim rows() As DataRow = rt.Select(String.Format("cas_rn='{0}'", dr.Item("cas_rn").ToString.Replace("'", "''")))
            If rows.Length > 0 Then
                dr.Item("chemical_name") = rows(0).Item("chemical_name")
            End If
        End If
    End Sub

    ''' <summary>
    ''' A row is a comment when the text of its first column starts with any of the format's comment
    ''' indicators. A null first column gives empty text.
    ''' </summary>
    Private Function IsCommentRow(ByVal row As DataRow) As Boolean
        For Each cc As String In _eddFormatDefinition.CommentIndicator
            If row.Item(0).ToString.StartsWith(cc) Then
                Return True
            End If
        Next
        Return False
    End Function

    ' Some data are better viewed with respect to other data.
    ' In these cases, refreshing the edited table/view might be cost effective.
    ' Whenever a cell of one of the listed tables is edited, this routine will automatically execute
    Public Overrides Sub Grid_AfterCellUpdate(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
        Try
            ' The table name of the edited row's DataView picks the refresh routine. Tables that
            ' are not listed get no refresh, and any exception, such as an event object without
            ' these members, is swallowed.
            Select Case CType(e.cell.row.listObject, System.Data.DataRowView).DataView.Table.TableName
                Case BasicChemistry.TableName
                    BasicChemistry_Refresh(sender, e, edp)
                Case BasicLocations.TableName
                    BasicLocations_Refresh(sender, e, edp)
                Case "BasicWater_Level_v1"
                    BasicWater_Level_Refresh(sender, e, edp)
                Case FieldResults.TableName
                    FieldResults_Refresh(sender, e, edp)
                Case "GeologySamples_v1"
                    GeologySamples_Refresh(sender, e, edp)
                Case Location.TableName
                    Location_Refresh(sender, e, edp)
                Case Sample.TableName
                    Sample_Refresh(sender, e, edp)
                Case TestResultQC.TableName
                    TestResultQC_Refresh(sender, e, edp)
                Case "WaterLevel_v1"
                    WaterLevel_Refresh(sender, e, edp)
                Case "Well_v1"
                    Well_Refresh(sender, e, edp)
            End Select
        Catch ex As Exception
        End Try
    End Sub

End Class

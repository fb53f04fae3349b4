' Supplies grid event handling and mapping helpers for a data import handler. Refresh handlers
' re-run cell updates on dependent columns, and a cell button loads a chosen file into a Files row
' as its name, type, date and Base64 content. The remaining functions take a source row and either
' decide whether a target table gets a row (the Populate_ functions return False when every
' relevant source field is null) or compute the value a target column receives. GetTestID builds
' on GetSampleId, GetResultDate and GetColumnNumber, and both ID lookups keep their last key and
' result in static locals, so consecutive rows with the same key reuse the earlier lookup.
Imports EarthSoft.EDP
Imports System.Text
Imports EarthSoft.Common.Data
Imports System.IO
Imports System.Windows.Forms

Partial Public Class EPAR9Handler
    Inherits EarthSoft.EDP.EddCustomHandler


#Region "Class Level events"

    Private Sub WaterLevel_Refresh(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)

        ' The column key is lowercased before matching, so a key of any casing selects the same
        ' branch. Changing dry_indicator_yn re-runs the update logic on both remark and
        ' water_level_depth, so values that depend on the dry flag are re-evaluated. Changing
        ' water_level_depth re-evaluates only remark.
        Select Case e.Cell.Column.Key.ToLower()
            Case "dry_indicator_yn"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("remark"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("water_level_depth"))
            Case "water_level_depth"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("remark"))
        End Select


    End Sub

    Private Sub Well_Refresh(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
        ' An edit to either top_casing_elev or depth_of_well re-runs the update on depth_unit, so
        ' the unit cell is re-evaluated whenever one of the measured values it goes with changes.
        Select Case e.Cell.Column.Key.ToLower()
            Case "top_casing_elev", "depth_of_well"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("depth_unit"))
        End Select
    End Sub


#End Region

#Region "Class Level Functions"


    ' called when a cellbutton was clicked. If the button is in a child table then "e.cell.row.parentRow" is the row that owns the button.
    Public Overrides Sub Grid_ClickCellButton(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)

        Dim fd As OpenFileDialog = New OpenFileDialog
        With fd
            .Title = "Select File"
            .Filter = "All Files (*.*)|*.*|PDF Files (*.pdf)|*.pdf|Image Files (*.jpg; *jpeg; *.bmp; *.png; *.gif)|" _
                & "*.jpg; *.jpeg; *.bmp; *.png; *.gif"

            ' Cancelling the dialog returns before the flag is set, so the cell and its sibling
            ' fields keep their earlier values.
            If .ShowDialog() = DialogResult.Cancel Then
                Return
            End If
        End With

        ' PopulateFileFields does nothing unless this flag is set. It is cleared again once the
        ' fields are filled.
        _ButtonClicked = True
        ' The cell keeps only the bare file name, while the full path goes to PopulateFileFields
        ' so it can read the file from disk.
        e.Cell.Value = Path.GetFileName(fd.FileName)
        PopulateFileFields(e, fd.FileName)
    End Sub

    Private Sub PopulateFileFields(ByVal e As Object, ByVal filename As String)
        ' The flag guard means the method only fills fields when the button handler has just set
        ' _ButtonClicked, and the flag is cleared at the end of this block.
        If _ButtonClicked = True Then

            Dim cells As Object = e.cell.row.cells

            If (File.Exists(filename)) Then
                ' Path.GetExtension keeps the leading dot, so "report.pdf" yields ".pdf". When the
                ' file_type column has a lookup view, that extension is searched with FindRows,
                ' which matches on the view's sort key. The first match's file_type value is used,
                ' and with no match or no lookup the raw extension is stored.
                Dim col As EddColumn = CType(Files.Columns("file_type"), EddColumn)
                If col.Lookup Is Nothing Then
                    cells.Item("file_type").value = Path.GetExtension(filename)
                Else
                    Dim rows() As System.Data.DataRowView = CType(col.Lookup, DataView).FindRows(Path.GetExtension(filename))
                    If rows.Length > 0 Then
                        cells.Item("file_type").value = rows(0).Item("file_type")
                    Else
                        cells.Item("file_type").value = Path.GetExtension(filename)
                    End If

                End If

                ' The stored date is the file's creation time on disk, not its last-write time.
                cells.Item("file_date").value = File.GetCreationTime(filename)


                Dim fi As FileStream = New FileStream(filename, FileMode.Open, FileAccess.Read)
                Try
                    ' The array is sized to the stream length, so the whole file is read into
                    ' memory before it is encoded. Base64 turns every 3 bytes into 4 characters,
                    ' so a 300-byte file becomes 400 characters of content text.
                    Dim bytes(fi.Length - 1) As Byte
                    fi.Read(bytes, 0, fi.Length)
                    Dim text As String = Convert.ToBase64String(bytes)
                    cells.Item("content").value = text
                Catch ex As Exception

                Finally
                    ' The Finally block closes the stream whether or not the read and encoding
                    ' succeed.
                    fi.Close()
                End Try

            Else
                ' When the chosen path does not exist, the three derived fields are set to DBNull
                ' instead of being left with values from an earlier file.
                cells.Item("file_type").value = DBNull.Value
                cells.Item("file_date").value = DBNull.Value
                cells.Item("content").value = DBNull.Value
            End If
            _ButtonClicked = False

        End If
    End Sub

    ' Function to increment the sample, if we come across a new sys_sample_code for each record
    Public Function GetSampleId(ByVal eddRow As DataRow, ByVal targetRow As DataRow) As Integer

        ' Static locals persist across calls on the same handler instance. If a row has the same
        ' sys_sample_code as the previous call, the earlier sample_id is returned without a new
        ' lookup, so this cache pays off when rows arrive grouped by sample code.
        Static _cachedSampleCode As String = String.Empty
        Static _sampleId As Integer
        Dim strSysSampleCode As String = eddRow("sys_sample_code").ToString()

        If _cachedSampleCode.Equals(strSysSampleCode) = False Then
            _cachedSampleCode = strSysSampleCode
            Dim dvDtsample As DataView = targetRow.Table.DataSet.Tables("dt_sample").DefaultView
            ' Doubling single quotes keeps a code such as O'Brien-1 a valid RowFilter literal. The
            ' filter stays set on the dt_sample DefaultView after this call.
            dvDtsample.RowFilter = "sys_sample_code = '" & _cachedSampleCode.Replace("'", "''") & "'"
            If dvDtsample.Count > 0 Then
                _sampleId = dvDtsample(0).Item("sample_id")
            Else
                ' A sample_id is only drawn from the connection's ID generator when the target row
                ' belongs to dt_sample. For any other target table, an unknown sample code yields
                ' -1.
                If (targetRow.Table.TableName.ToLower() = "dt_sample") Then
                    _sampleId = _eddFormatDefinition.package.Connection.NewId(EarthSoft.Common.Data.Connection.Ids.SampleId)
                Else
                    _sampleId = -1
                End If
            End If
        End If

        Return _sampleId

    End Function

    ''' <summary>
    ''' The alternate key of a dt_test row: the fields GetTestID matches a test on.
    ''' </summary>
    Private Structure TestAlternateKey
        ''' <summary>
        ''' Together these six fields form the key. Because the structure is compared with
        ''' ValueType.Equals, two keys match only when every field is equal.
        ''' </summary>
        Public sample_id As Integer
        Public analytic_method As String
        Public analysis_date As Date
        Public fraction As String
        Public test_type As String
        Public column_number As String
    End Structure

    ' function to get the test id
    Public Function GetTestID(ByVal eddRow As DataRow, ByVal targetRow As DataRow) As Integer
        Static _testId As Integer
        Static _alternateKey As TestAlternateKey
        Try

            Dim TestAlternateKey As TestAlternateKey
            TestAlternateKey.sample_id = GetSampleId(eddRow, targetRow)


            ' Field results have no method, fraction or test-type columns, so fixed values stand
            ' in and the date comes from GetResultDate. Basic chemistry rows take their values
            ' from the row but fix column_number to "NA". Any other table also reads column_number
            ' through GetColumnNumber, which gives "NA" for null.
            If eddRow.Table.TableName = FieldResults.TableName Then
                TestAlternateKey.analytic_method = "FIELD MEASURE"
                TestAlternateKey.analysis_date = GetResultDate(eddRow)
                TestAlternateKey.fraction = "N"
                TestAlternateKey.test_type = "INITIAL"
                TestAlternateKey.column_number = "NA"
            ElseIf eddRow.Table.TableName = BasicChemistry.TableName Then
                TestAlternateKey.analytic_method = eddRow("lab_anl_method_name").ToString()
                ' The String result is converted implicitly to Date. A value that cannot convert
                ' raises an exception, which the Catch below turns into a test_id of -1.
                TestAlternateKey.analysis_date = eddRow("analysis_date").ToString()
                TestAlternateKey.fraction = eddRow("total_or_dissolved").ToString()
                TestAlternateKey.test_type = eddRow("test_type").ToString()
                TestAlternateKey.column_number = "NA"
            Else
                TestAlternateKey.analytic_method = eddRow("lab_anl_method_name").ToString()
                TestAlternateKey.analysis_date = eddRow("analysis_date").ToString()
                TestAlternateKey.fraction = eddRow("total_or_dissolved").ToString()
                TestAlternateKey.test_type = eddRow("test_type").ToString()
                TestAlternateKey.column_number = GetColumnNumber(eddRow)
            End If


            ' When the key equals the one from the previous call, the DataView query is skipped
            ' and the cached _testId is returned.
            If _alternateKey.Equals(TestAlternateKey) = False Then
                _alternateKey = TestAlternateKey

                Dim Filter As New StringBuilder(255)
                Filter.Append("sample_id = '" & TestAlternateKey.sample_id & "' " &
                      "AND analytic_method = '" & TestAlternateKey.analytic_method.Replace("'", "''") & "' ")

                ' GetResultDate returns Nothing for a missing date, which is Date.MinValue, so the
                ' date condition is left out and the filter matches any analysis_date. Fraction,
                ' test_type and column_number are likewise only constrained when non-empty. For a
                ' field measure this gives a filter like sample_id = '12' AND analytic_method =
                ' 'FIELD MEASURE' AND analysis_date = #...# AND fraction = 'N' AND test_type =
                ' 'INITIAL' AND column_number = 'NA'.
                If (Not TestAlternateKey.analysis_date.Equals(Date.MinValue)) Then
                    Filter.Append(" AND analysis_date = #" & TestAlternateKey.analysis_date.ToString("yyyy-MM-dd HH:mm:ss") & "# ")
                End If

                If (TestAlternateKey.fraction.Length > 0) Then
                    Filter.Append(" AND fraction = '" & TestAlternateKey.fraction.Replace("'", "''") & "' ")
                End If
                If (TestAlternateKey.test_type.Length > 0) Then
                    Filter.Append(" AND test_type = '" & TestAlternateKey.test_type.Replace("'", "''") & "' ")
                End If
                If (TestAlternateKey.column_number.Length > 0) Then
                    Filter.Append(" AND column_number = '" & TestAlternateKey.column_number.Replace("'", "''") & "' ")
                End If

                Dim dv As DataView = targetRow.Table.DataSet.Tables("dt_test").DefaultView
                dv.RowFilter = Filter.ToString()
                If (dv.Count > 0) Then
                    ' When several dt_test rows match, the first row in the view supplies the
                    ' test_id. With none, the result is -1.
                    _testId = dv(0).Item("test_id")
                Else
                    _testId = -1
                End If

            End If
        Catch ex As Exception
            ' Any exception during key building or lookup yields -1 rather than propagating to the
            ' caller.
            _testId = -1
        End Try
        Return _testId
    End Function


    ''' <summary>
    ''' A measure datum row is only created when the source row carries a datum_start_date.
    ''' </summary>
    Public Function Populate_dt_measure_datum(ByVal eddRow As DataRow) As Boolean
        Return (Not eddRow.IsNull("datum_start_date"))
    End Function

    Public Function Populate_dt_static_props(ByVal eddRow As DataRow) As Boolean
        ' The method returns False, so no static-properties row is made, only when geo_sample_code
        ' and every listed property column are all null. Any single non-null column makes it True.
        If (eddRow("geo_sample_code") Is DBNull.Value _
            AndAlso eddRow("e") Is DBNull.Value _
        AndAlso eddRow("e_max") Is DBNull.Value _
        AndAlso eddRow("e_min") Is DBNull.Value _
        AndAlso eddRow("n") Is DBNull.Value _
        AndAlso eddRow("specific_gravity") Is DBNull.Value _
        AndAlso eddRow("w") Is DBNull.Value _
        AndAlso eddRow("opt_w") Is DBNull.Value _
        AndAlso eddRow("s") Is DBNull.Value _
        AndAlso eddRow("k") Is DBNull.Value _
        AndAlso eddRow("k_unit") Is DBNull.Value _
        AndAlso eddRow("unit_wt") Is DBNull.Value _
        AndAlso eddRow("sat_unit_wt") Is DBNull.Value _
        AndAlso eddRow("dry_unit_wt") Is DBNull.Value _
        AndAlso eddRow("dry_unit_wt_max") Is DBNull.Value _
        AndAlso eddRow("dry_unit_wt_min") Is DBNull.Value _
        AndAlso eddRow("density_unit") Is DBNull.Value _
        AndAlso eddRow("rel_density") Is DBNull.Value _
        AndAlso eddRow("rel_compaction") Is DBNull.Value _
        AndAlso eddRow("consistency") Is DBNull.Value _
        AndAlso eddRow("organic_carbon") Is DBNull.Value _
        AndAlso eddRow("organic_carbon_unit") Is DBNull.Value _
        AndAlso eddRow("material_type") Is DBNull.Value _
        AndAlso eddRow("geologic_unit_code") Is DBNull.Value) Then

            Return False

        End If


        Return True
    End Function


    Public Function Populate_dt_atterberg(ByVal eddRow As DataRow) As Boolean
        ' Although the parentheses close before activity, AndAlso makes the result the same: False
        ' only when all seven columns are null.
        If (eddRow("geo_sample_code") Is DBNull.Value AndAlso eddRow("liquid_limit") Is DBNull.Value AndAlso eddRow("plastic_limit") Is DBNull.Value _
            AndAlso eddRow("shrinkage_limit") Is DBNull.Value AndAlso eddRow("flow_index") Is DBNull.Value AndAlso eddRow("plasticity_index") Is DBNull.Value) _
            AndAlso eddRow("activity") Is DBNull.Value Then

            Return False

        End If

        Return True
    End Function


    Public Function HandleSubcontractorLongNames(ByVal eddRow As DataRow)

        Dim targetColumn As String = ""
        ' Only these three source tables choose a column. The column's value is cut to its first
        ' 20 characters, so a 25-character name returns characters 1 to 20, and shorter values or
        ' DBNull pass through unchanged.
        Select Case eddRow.Table.TableName
            Case Location.TableName
                targetColumn = "subcontractor_name_code"
            Case TestResultQC.TableName
                targetColumn = "lab_name_code"
            Case "Well_v1"
                targetColumn = "construct_contractor"
        End Select

        If eddRow.Item(targetColumn) IsNot DBNull.Value AndAlso eddRow.Item(targetColumn).length > 20 Then
            Return CStr(eddRow.Item(targetColumn)).Substring(0, 20)
        Else
            Return eddRow.Item(targetColumn)
        End If

    End Function
    '_________________dt_coordinate___________________

    Public Function Populate_dt_coordinate(ByVal eddRow As DataRow) As Boolean

        ' A coordinate row is skipped only when all four alternate-coordinate fields are null.
        If (eddRow.IsNull("alt_identifier") _
            AndAlso eddRow.IsNull("alt_x_coord") _
            AndAlso eddRow.IsNull("alt_y_coord")) _
            AndAlso eddRow.IsNull("alt_coord_type_code") _
            Then

            Return False

        End If

        Return True
    End Function

    '_________________rt_company___________________

    Public Function Populate_rt_company(ByVal eddRow As DataRow) As Boolean

        ' Without a subcontractor name there is no company to add, so the row is skipped.
        If eddRow.IsNull("subcontractor_name_code") Then
            Return False
        End If

        Return True

    End Function

    Public Function Populate_construct_contractor(ByVal eddRow As DataRow) As Boolean

        If eddRow.IsNull("construct_contractor") Then
            Return False
        End If

        Return True

    End Function

    Public Function Populate_lab_name_code(ByVal eddRow As DataRow) As Boolean
        '07292019 validation to skip null values
        If eddRow.IsNull("lab_name_code") Then
            Return False
        End If

        Return True

    End Function

    '_________________dt_well_segment___________________

    Public Function Populate_dt_well_segment(ByVal eddRow As DataRow) As Boolean

        ' A well segment row needs at least the top-of-screen depth, and a null value skips the
        ' row.
        If eddRow.IsNull("depth_to_top_of_screen") Then
            Return False
        End If

        Return True
    End Function

    '_________________dt_well___________________

    Public Function Populate_dt_well(ByVal eddRow As DataRow) As Boolean

        With eddRow
            ' The row is skipped only when bedrock depth, casing elevation, screen depth and datum
            ' start date are all null.
            If (.IsNull("depth_to_bedrock") AndAlso .IsNull("top_casing_elev") AndAlso .IsNull("depth_to_top_of_screen")) AndAlso .IsNull("datum_start_date") Then
                Return False

            End If

        End With

        Return True

    End Function

    Public Function GetDepthUnit(ByVal eddRow As DataRow)

        ' AndAlso binds tighter than OrElse, so each column is tested for existence before its
        ' value is read. The unit "ft" is returned when any of the three depth or elevation
        ' columns exists with a value, and DBNull otherwise.
        If eddRow.Table.Columns.Contains("depth_to_bedrock") AndAlso Not eddRow.IsNull("depth_to_bedrock") OrElse (eddRow.Table.Columns.Contains("top_casing_elev") AndAlso Not eddRow.IsNull("top_casing_elev")) OrElse (eddRow.Table.Columns.Contains("depth_to_bottom_of_well") AndAlso Not eddRow.IsNull("depth_to_bottom_of_well")) Then
            Return "ft"
        Else
            Return System.DBNull.Value
        End If

    End Function

    Public Function GetLocationUnits(ByVal eddRow As DataRow)

        ' The unit is only filled in when total_depth has a value, so an empty depth leaves the
        ' unit null too.
        If Not eddRow.IsNull("total_depth") Then
            Return "ft"
        Else
            Return System.DBNull.Value
        End If

    End Function

    Public Function Populate_dt_basic_well(ByVal eddRow As DataRow) As Boolean

        ' A basic well row is skipped only when well_ID and the three measurement fields are all
        ' null.
        If (eddRow.IsNull("well_ID") AndAlso eddRow.IsNull("top_casing_elev") AndAlso eddRow.IsNull("depth_to_bottom_of_well")) AndAlso eddRow.IsNull("depth_to_top_of_screen") Then
            Return False
        End If


        Return True
    End Function

    Public Function GetResultDate(ByVal eddRow As DataRow) As Date
        Dim resultDate = eddRow("result_date")
        Dim resulttime = eddRow("result_time")

        Dim datetimestring = ""

        ' A null result_date returns Nothing, which is Date.MinValue. GetTestID relies on that
        ' value to leave the date out of its filter.
        If eddRow.IsNull("result_date") Then
            Return Nothing
        Else
            ' The date part is formatted as yyyy-MM-dd and result_time is appended as given, so a
            ' time of 14:30 produces a string of the form yyyy-MM-dd 14:30. A null time leaves
            ' only the date, which parses as midnight.
            datetimestring = String.Format("{0:yyyy-MM-dd} {1}", CDate(resultDate), resulttime)

        End If
        Return DateTime.Parse(datetimestring)
    End Function

    Public Function GetFileDate(ByVal eddRow As DataRow)

        If eddRow.IsNull("file_date") Then
            Return DBNull.Value
        Else
            Dim convertedValue As Date = eddRow.item("file_date")
            ' Seconds and smaller parts are dropped, so a file time of 10:15:42 is stored as
            ' 10:15:00.
            Dim datereturn As New DateTime(convertedValue.Year, convertedValue.Month, convertedValue.Day, convertedValue.Hour, convertedValue.Minute, 0)
            Return datereturn
        End If

    End Function

    Public Function GetGroupCode(ByVal eddRow As DataRow, ByVal targetRow As DataRow) As String
        Dim groupcode As String = ""
        ' The group code is the EDD file name up to its first dot, so "batch1.site.txt" gives
        ' "batch1". Without a file name it becomes "Ebatch " plus the target row's ebatch value. A
        ' facility_id is appended after an asterisk, so facility 42 turns "batch1" into
        ' "batch1*42".
        If _eddFormatDefinition.EddFilename <> "" Then
            groupcode = Path.GetFileName(_eddFormatDefinition.EddFilename)
            groupcode = groupcode.Split(".")(0)
        Else
            groupcode = "Ebatch " & targetRow("ebatch").ToString
        End If

        If Not targetRow.IsNull("facility_id") Then
            groupcode = groupcode & "*" & targetRow("facility_id")
        End If

        Return groupcode
    End Function

    Public Function GetEddIdentifier(ByVal eddRow As DataRow, ByVal targetRow As DataRow) As String
        Dim groupcode As String = ""
        ' Same base name as GetGroupCode, but the facility suffix is never added.
        If _eddFormatDefinition.EddFilename <> "" Then
            groupcode = Path.GetFileName(_eddFormatDefinition.EddFilename)
            groupcode = groupcode.Split(".")(0)
        Else
            groupcode = "Ebatch " & targetRow("ebatch").ToString
        End If


        Return groupcode
    End Function

    Public Function Populate_st_group_type(ByVal eddRow As DataRow, ByVal targetRow As DataRow) As Boolean

        Dim IsNewGroupType As Boolean = False

        ' The result is True only when the 'file_id' group type is missing both from the in-memory
        ' st_group_type table and from the database query. With no connection, a row already
        ' present, or an exception, the result is False.
        If _eddFormatDefinition.package.Connection IsNot Nothing Then
            Try
                Dim dtStSampleGroup As DataTable = targetRow.Table.DataSet.Tables("st_group_type")
                Dim dr() As DataRow = dtStSampleGroup.Select(String.Format("group_type = '{0}'", "file_id"))
                If dr.Length = 0 Then
                    Dim selectOtherStGroup = "select group_type from st_group_type where group_type = 'file_id'"
                    Dim ds As New DataSet
                    _eddFormatDefinition.package.connection.Fill(ds, "group_type", New EarthSoft.Common.Data.SafeSqlString(selectOtherStGroup))
                    If ds.Tables("group_type").Rows.Count = 0 Then
                        IsNewGroupType = True
                    End If
                Else
                    IsNewGroupType = False
                End If
            Catch ex As Exception

            End Try
        End If

        Return IsNewGroupType
    End Function

    Public Function GetColumnNumber(ByVal eddRow As DataRow) As String
        ' A null column_number becomes "NA", which keeps the test key comparable with rows from
        ' the other tables that also use "NA".
        If eddRow.IsNull("column_number") Then
            Return "NA"
        Else
            Return eddRow("column_number").ToString()
        End If
    End Function

    Public Function HasTaskCode(ByVal eddRow As DataRow) As Boolean
        ' The Has functions report whether the named source field is non-null.
        Return Not eddRow.IsNull("task_code")
    End Function

    Public Function HasCOC(ByVal eddRow As DataRow) As Boolean
        Return Not eddRow.IsNull("chain_of_custody")
    End Function

    Public Function HasSiteTaskCode(ByVal eddRow As DataRow) As Boolean
        Return Not eddRow.IsNull("site_task_code")
    End Function

    Public Function HasLabSdg(ByVal eddRow As DataRow) As Boolean
        Return Not eddRow.IsNull("lab_SDG")
    End Function

    Public Function MatrixClass_LAB(ByVal eddRow As DataRow, ByVal targetRow As DataRow) As String
        Dim tbRT As System.Data.DataTable = targetRow.Table.DataSet.Tables("rt_matrix_class")
        If Not tbRT Is Nothing Then
            ' When no LAB matrix class exists yet, one is added before "LAB" is returned, so the
            ' returned code has a matching rt_matrix_class row in this data set. The values are
            ' placed by column position, and the last one takes the target row's ebatch.
            Dim rows() As DataRow = tbRT.Select(" matrix_class = 'LAB' ")
            If rows.Length = 0 Then
                tbRT.Rows.Add("LAB", "LAB", "A", targetRow("ebatch"))
            End If
        End If
        Return "LAB"
    End Function

    Public Function MatrixClass_FIELD(ByVal eddRow As DataRow, ByVal targetRow As DataRow) As String
        Dim tbRT As System.Data.DataTable = targetRow.Table.DataSet.Tables("rt_matrix_class")
        If Not tbRT Is Nothing Then
            ' Same as MatrixClass_LAB, but for the FIELD matrix class.
            Dim rows() As DataRow = tbRT.Select(" matrix_class = 'FIELD' ")
            If rows.Length = 0 Then
                tbRT.Rows.Add("FIELD", "FIELD", "A", targetRow("ebatch"))
            End If
        End If
        Return "FIELD"
    End Function

    Public Function AddFileType(ByVal eddRow As DataRow) As Boolean
        With eddRow
            Dim rt_file_type As DataTable = _eddFormatDefinition.package.Tables("rt_file_type")
            ' The result is True when the row's file_type is not yet in the package's rt_file_type
            ' table, meaning a new file type entry is needed.
            Dim rows() As DataRow = rt_file_type.Select(String.Format("file_type='{0}'", .Item("file_type").ToString.Replace("'", "''")))
            If rows.Length = 0 Then
                Return True
            Else
                Return False
            End If
        End With
    End Function

    Public Function GetTitle(ByVal eddRow As DataRow) As String
        With eddRow
            ' With no title, the file name without its extension is used, so "site_map.png" gives
            ' "site_map".
            If .IsNull("title") Then
                Return Path.GetFileNameWithoutExtension(.Item("file_name").ToString)
            Else
                Return .Item("title").ToString
            End If
        End With
    End Function

    Public Function GetReportableResult(ByVal eddRow As DataRow) As String
        Dim reportableResult As String = eddRow("reportable_result").ToString
        ' The comparison ignores case, so "y" and "Y" both give "Yes" and "n" or "N" give "No".
        ' Any other value is returned unchanged.
        Select Case reportableResult.ToUpper
            Case "Y"
                reportableResult = "Yes"
            Case "N"
                reportableResult = "No"
        End Select

        Return reportableResult
    End Function


#End Region
End Class

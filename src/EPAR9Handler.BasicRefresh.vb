' Cascades a cell edit to dependent columns in the same row. Each Refresh method matches the
' edited cell's column key, in lower case, and passes related cells from that row back to
' edp.AfterCellUpdate with the same sender, so they are handled again. Edits to columns that are
' not listed trigger nothing.
Imports EarthSoft.Common
Imports EarthSoft.EDP

Partial Public Class EPAR9Handler
    Inherits EddCustomHandler


#Region "BasicChemistry"
    Private Sub BasicChemistry_Refresh(ByVal sender, ByVal e, ByVal edp)
        ' Lowercasing the key makes the match ignore its case, but the target cells are still
        ' looked up by their exact key strings.
        Select Case e.Cell.Column.Key.ToLower()
            Case "cas_rn"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("chemical_name"))
            Case "interpreted_qualifiers"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("validator_qualifiers"))
            ' Either column refreshes interpreted_qualifiers first and then validator_qualifiers.
            Case "lab_qualifiers", "validated_yn"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("interpreted_qualifiers"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("validator_qualifiers"))
            Case "sample_type_code"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sys_loc_code"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("parent_sample_code"))
            ' Each of these three inputs sends detect_flag back through AfterCellUpdate.
            Case "result_value", "result_type_code", "reporting_detection_limit"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("detect_flag"))
            Case "sys_loc_code"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sys_sample_code"))
            Case "validator_qualifiers"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("interpreted_qualifiers"))
        End Select
    End Sub

#End Region

#Region "BasicLocations"
    Private Sub BasicLocations_Refresh(ByVal sender, ByVal e, ByVal edp)
        Select Case e.Cell.Column.Key.ToLower
            Case "depth_to_bottom_of_screen"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("depth_to_top_of_screen"))
        End Select
    End Sub

#End Region

#Region "BasicWaterLevel"
    Private Sub BasicWater_Level_Refresh(ByVal sender, ByVal e, ByVal edp)
        Select Case e.Cell.Column.Key.ToLower
            ' A dry indicator edit refreshes both remark and depth, but a depth edit refreshes
            ' only remark.
            Case "dry_indicator_yn"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("remark"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("water_level_depth"))
            Case "water_level_depth"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("remark"))
        End Select
    End Sub

#End Region



End Class

' Makes an edit to one grid cell also call edp.AfterCellUpdate on related cells in the same row,
' for field results, geology samples and location rows. Each handler matches the edited column key
' and passes the same sender with a sibling cell taken from e.Cell.Row. The parameters are plain
' Object and are used late-bound, so e and edp must provide these members at run time.
Option Explicit

Imports System
Imports System.Drawing
Imports System.Windows.Forms

Imports EarthSoft.Common
Imports EarthSoft.Common.Utilities

Imports EarthSoft.EDP
Imports EarthSoft.EDP.Common

Partial Public Class EPAR9Handler
	Inherits EddCustomHandler

#Region " Private Methods " 
	Private Sub FieldResults_Refresh(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
		' The key is lowercased, so matching ignores case; columns not listed do nothing.
		Select Case e.Cell.Column.Key.ToLower
			Case "start_depth", "end_depth"
				edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("depth_unit"))
			Case "sys_loc_code"
				edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sys_sample_code"))
		End Select
	End Sub

	Private Sub GeologySamples_Refresh(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
		Select Case e.Cell.Column.Key.ToLower
			Case "sys_loc_code"
				edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("geo_sample_code"))
		End Select

	End Sub

	Private Sub Location_Refresh(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
		Select Case e.Cell.Column.Key.ToLower
			Case "alt_x_coord", "alt_y_coord", "alt_identifier", "alt_coord_type_code"
				' Editing any of the four alt columns refreshes all four, the edited cell
				' included.
				edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("alt_x_coord"))
				edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("alt_y_coord"))
				edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("alt_identifier"))
				edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("alt_coord_type_code"))
			Case "datum_value", "datum_unit", "step_or_linear", "datum_collection_method_code", "datum_desc"
				edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("datum_start_date"))
			Case "depth_to_bottom_of_screen"
				edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("depth_to_top_of_screen"))
			' coord_sys_desc is in this list, so editing it refreshes itself.
			Case "observation_date", "source_scale", "subcontractor_name_code", "horz_accuracy_value", _
				"horz_accuracy_unit", "horz_datum_code", "horz_collect_method_code", "elev_accuracy_value", _
				"elev_accuracy_unit", "elev_datum_code", "elev_collect_method_code", "verification_code", _
				"reference_point", "geometric_type_code", "rank", "coord_sys_desc"
				edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("coord_sys_desc"))
			' Longitude and latitude have their own cases but do the same as the case above.
			Case "longitude"
				edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("coord_sys_desc"))
			Case "latitude"
				edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("coord_sys_desc"))
		End Select
    End Sub
#End Region

End Class

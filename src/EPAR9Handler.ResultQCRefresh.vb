' When a cell in a result QC grid row changes, this re-runs the after-update step on the cells in
' that same row that depend on it. The changed column's key picks which cells to refresh, and each
' one is passed back to edp.AfterCellUpdate with the original sender.
Imports EarthSoft.EDP
Imports EarthSoft.Common
Imports EarthSoft.EDP.Utils

Partial Public Class EPAR9Handler
    Inherits EddCustomHandler

    ''' <summary>
    ''' Because e and edp are typed Object, every member call here is late-bound. A column key with
    ''' no matching Case does nothing.
    ''' </summary>
    Private Sub TestResultQC_Refresh(sender As Object, e As Object, edp As Object)


        ' The key is lowercased, so it matches the lowercase literals whatever its original case.
        Select Case e.Cell.Column.Key.ToLower
            Case "analysis_location"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("lab_name_code"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("qc_level"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("lab_sample_id"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("lab_matrix_code"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("dilution_factor"))
            Case "cas_rn"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("chemical_name"))
            ' Uncertainty is refreshed before reporting_detection_limit, which also depends on
            ' uncertainty.
            Case "counting_error"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("uncertainty"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("reporting_detection_limit"))
            Case "critical_value"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("reporting_detection_limit"))
            Case "interpreted_qualifiers"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("validator_qualifiers"))
            Case "lab_qualifiers", "validated_yn"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("interpreted_qualifiers"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("validator_qualifiers"))
            Case "minimum_detectable_conc"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("reporting_detection_limit"))

            ' Any of these three inputs may change detect_flag.
            Case "result_value", "result_type_code", "reporting_detection_limit"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("detect_flag"))

            Case "uncertainty"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("reporting_detection_limit"))

            ' This pairs with the interpreted_qualifiers case above, so each qualifier column
            ' refreshes the other.
            Case "validator_qualifiers"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("interpreted_qualifiers"))


        End Select


    End Sub


End Class

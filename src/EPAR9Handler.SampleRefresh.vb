' When a sample row's cell changes, this calls edp.AfterCellUpdate on dependent cells in the same
' row, so a sample type change reaches the location and parent sample code cells.
Imports EarthSoft.EDP
Imports System.Data.SqlClient
Imports System.Windows.Forms
Imports EarthSoft.Common.ExtensionMethods


Partial Public Class EPAR9Handler
    Inherits EddCustomHandler


#Region "Events"


    Private Sub Sample_Refresh(sender As Object, e As Object, edp As Object)
        ' Column keys are lowercased before matching, and any other column triggers nothing.
        Select Case e.Cell.Column.Key.ToLower
            Case "sample_type_code"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sys_loc_code"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("parent_sample_code"))
            Case "sys_loc_code"
                ' A location change re-triggers only the sys_sample_code cell.
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sys_sample_code"))
        End Select
    End Sub

#End Region

End Class

' Fills generated sample codes into an EDD data table and offers a distinct-row filter for data
' tables. CreateSysSampleCode treats row 0 as the header row to find its columns, then writes
' name, date and matrix into every sys_sample_code column of qualifying rows. SelectDistinct sorts
' the source rows by the key fields and keeps each row whose keys differ from the last kept row.
' fieldValuesAreEqual, createRowClone and setLastValues share a lastValues array that holds those
' last kept keys. A small class holds latitude and longitude bounds.
Imports EarthSoft.EDP

Partial Public Class EPAR9Handler
    Inherits EddCustomHandler

#Region " Methods "

    'CER VES-918: add sample code with date, matrix code, and name data. Only creates codes when sample source is "LAB" or the sample code is blank
    Private Sub CreateSysSampleCode(ByVal table As DataTable)
        Dim sys_sample_code_idx As New List(Of Integer)
        Dim sample_source_idx As Integer = -1
        Dim collection_date_idx As Integer = -1
        Dim matrix_code_idx As Integer = -1
        Dim name_idx As Integer = -1
        Try
            For ii As Integer = 0 To table.Columns.Count - 1
                ' Column names come from the first data row, not from DataColumn names. A table
                ' with no rows throws here, and the catch below returns with nothing changed.
                Dim column_name As String = table.Rows(0)(ii).ToString().ToLower()

                If column_name = "sys_sample_code" Then
                    sys_sample_code_idx.Add(ii)

                ElseIf column_name = "sample_source" AndAlso sample_source_idx < 0 Then
                    sample_source_idx = ii

                ElseIf column_name = "sample_date" AndAlso collection_date_idx < 0 Then
                    collection_date_idx = ii

                ElseIf column_name = "sample_matrix_code" AndAlso matrix_code_idx < 0 Then
                    matrix_code_idx = ii

                ElseIf column_name = "sample_name" AndAlso name_idx < 0 Then
                    name_idx = ii

                End If
            Next

            ' Without a sample_source column or any sys_sample_code column, no row is touched.
            If sample_source_idx < 0 OrElse sys_sample_code_idx.Count = 0 Then Return

            Dim collection_date As String = String.Empty
            Dim sample_name As String = String.Empty
            Dim matrix_code As String = String.Empty


            For Each row As DataRow In table.Rows
                ' A row qualifies if its source is "LAB" in any letter case, or if its first code
                ' column is blank. The header row holds the text "sample_source" and a non-blank
                ' code header, so it is skipped.
                If (sample_source_idx >= 0 AndAlso row(sample_source_idx).ToString.ToUpper = "LAB") OrElse row(sys_sample_code_idx(0)).ToString() = String.Empty Then

                    ' A column that was not found leaves its part as an empty string, so the code
                    ' becomes, for example, "_<date>_WG".
                    If collection_date_idx >= 0 Then collection_date = row(collection_date_idx).ToString()
                    If matrix_code_idx >= 0 Then matrix_code = row(matrix_code_idx).ToString()
                    If name_idx >= 0 Then sample_name = row(name_idx).ToString()

                    'for each val in sys sample codes
                    For Each idx As Integer In sys_sample_code_idx

                        Dim parsed_date As Date
                        ' A parsable date is rewritten in the current culture's short date
                        ' pattern, so name MW1 and matrix WG give "MW1_<short date>_WG". Text that
                        ' does not parse is kept as it is.
                        If Date.TryParse(collection_date, parsed_date) Then
                            row(idx) = String.Format("{0}_{1}_{2}", sample_name, parsed_date.ToString("d"), matrix_code)
                        Else
                            row(idx) = String.Format("{0}_{1}_{2}", sample_name, collection_date, matrix_code)
                        End If
                    Next

                End If
            Next
        Catch ex As Exception
        End Try

    End Sub

    Public Shared Function SelectDistinct(ByVal SourceTable As DataTable, ByVal ParamArray FieldNames() As String) As DataTable
        If FieldNames Is Nothing OrElse FieldNames.Length = 0 Then
            ' A missing or empty key list is rejected, because no sort or comparison would be
            ' possible.
            Throw New ArgumentNullException("FieldNames")
        End If

        Dim lastValues(FieldNames.Length - 1) As Object
        Dim newTable As New DataTable()

        For Each Field As DataColumn In SourceTable.Columns
            ' The result copies only the schema and starts with no rows.
            newTable.Columns.Add(Field.ColumnName, SourceTable.Columns(Field.ColumnName).DataType)
        Next

        Dim Row As DataRow
        ' An empty filter returns all rows, sorted on the key fields. Equal keys are then
        ' adjacent, so comparing each row only with the last kept row removes every duplicate.
        For Each Row In SourceTable.Select("", String.Join(", ", FieldNames))
            If Not fieldValuesAreEqual(lastValues, Row, FieldNames) Then
                newTable.Rows.Add(createRowClone(Row, newTable.NewRow(), SourceTable))

                setLastValues(lastValues, Row, FieldNames)
            End If
        Next

        Return newTable
    End Function

    Private Shared Function fieldValuesAreEqual(ByVal lastValues() As Object, ByVal currentRow As DataRow, ByVal fieldNames() As String) As Boolean
        Dim areEqual As Boolean = True

        For ii As Integer = 0 To fieldNames.Length - 1
            ' The slots are Nothing before the first row is kept, so the first row always counts
            ' as new.
            If lastValues(ii) Is Nothing OrElse Not lastValues(ii).Equals(currentRow(fieldNames(ii))) Then
                areEqual = False
                Exit For
            End If
        Next

        Return areEqual
    End Function

    Private Shared Function createRowClone(ByVal sourceRow As DataRow, ByVal newRow As DataRow,
                             ByVal table As DataTable) As DataRow
        Dim field As DataColumn

        For Each field In table.Columns
            newRow(field.ColumnName) = sourceRow(field.ColumnName)
        Next

        Return newRow
    End Function

    ''' <summary>
    ''' Records the keys of the row just added, for comparison with the next sorted row.
    ''' </summary>
    Private Shared Sub setLastValues(ByVal lastValues() As Object, ByVal sourceRow As DataRow, ByVal fieldNames() As String)
        For ii As Integer = 0 To fieldNames.Length - 1
            lastValues(ii) = sourceRow(fieldNames(ii))
        Next
    End Sub

#End Region

    ''' <summary>
    ''' Lat long bounding box
    ''' </summary>
    Private Class BoundingBox
        Public lat_min As Double
        Public lat_max As Double
        Public long_min As Double
        Public long_max As Double

        Public Sub New(ByVal LatMin As Double, ByVal LatMax As Double, ByVal LongMin As Double, ByVal LongMax As Double)
            lat_min = LatMin
            lat_max = LatMax
            long_min = LongMin
            long_max = LongMax
        End Sub
    End Class

End Class

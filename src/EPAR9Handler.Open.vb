' Loads an EDD file into the format definition, picking a reader by file extension and sending
' workbooks whose names contain ".clp." through a superset path. In that path, LoadSuperset
' imports the first workbook table and hands it to CreateDataSet, which splits each row into
' sample, results and batch parts at the "break_1" and "break_2" header markers.
' PopulateSampleDate then fills blank sample dates from matching result rows. Each part is copied
' into its EDD table by column name or position, and CLPRemap adjusts values on the way in. Open
' keeps _IsLoading set while a reader runs.
Imports EarthSoft.Common
Imports EarthSoft.EDP
Imports System.Data.OleDb
Imports System.Text
Imports System.Text.RegularExpressions

Partial Class EPAR9Handler
    Inherits EddCustomHandler

    Public Overrides Sub SetupOpenFileDialog(ByVal dialog As Object, ByVal FormatName As String)
        ' Because dialog is typed as Object, Title, MultiSelect, Filter and FilterIndex are
        ' resolved by late binding at run time.
        dialog.Title = String.Format("Select {0} Data File", FormatName)
        dialog.MultiSelect = False

        With dialog
            ' The superset entry is appended to whatever filter the dialog already holds, so the
            ' earlier entries stay selectable.
            .Filter &= "|Superset EDDs (*.clp.xls, *.clp.xlsx)|*.clp.xls;*.clp.xlsx"
        End With
        dialog.FilterIndex = 0
        ' The configured dialog is kept in OpenDialog for use after this call returns.
        OpenDialog = dialog
    End Sub


    ''' <summary>
    ''' Returns True only when the chosen reader reports success; any exception from a reader is
    ''' swallowed and gives False.
    ''' </summary>
    Public Overrides Function Open(ByVal filename As String, ByRef Efd As EddFormatDefinition, Optional ByVal tablename As String = "") As Boolean
        Dim success As Boolean = False
        ' _IsLoading stays True while a reader runs and is cleared before the parent_sample_code
        ' replay below, even when the load fails.
        _IsLoading = True
        Try
            ' The extension is lowercased before matching, so "DATA.XLSX" and "data.xlsx" both
            ' take the workbook branch.
            Select Case System.IO.Path.GetExtension(filename).ToLower
                Case ".xls", ".xlsx"
                    'to load superset which checks .clp.
                    Dim fn As String = filename.ToLower
                    ' The match is on the lowercased full name, so "site.CLP.xlsx" gives extension
                    ' ".xlsx", contains ".clp." and loads as a superset, while "site.xlsx" loads
                    ' as a plain workbook.
                    If fn.Contains(".clp.") Then
                        success = LoadSuperset(filename, Efd)
                    Else
                        success = EarthSoft.EDP.IO.ExcelFile.LoadWorkbook(filename, Efd)
                    End If
                Case ".xml"
                    success = EarthSoft.EDP.IO.XmlFile.LoadFile(filename, Efd)
                Case ".csv"
                    ' CSV files go into the single table named by tablename, with comma as the
                    ' separator and the double quote as the text qualifier.
                    success = EarthSoft.EDP.IO.TextFile.LoadFile(filename, Efd.GetTable(tablename), ","c, """"c)
                Case ".edd", ".zip"
                    success = EarthSoft.EDP.IO.ZipFile.LoadFile(filename, Efd)
                Case ".mdb"
                    success = EarthSoft.EDP.IO.MdbFile.LoadDatabase(filename, Efd)
                Case Else
                    ' Any other extension is read as delimited text into the tablename table,
                    ' using the reader's default settings.
                    success = EarthSoft.EDP.IO.TextFile.LoadFile(filename, Efd.GetTable(tablename))
            End Select


        Catch ex As Exception
            success = False
        End Try
        _IsLoading = False
        ' Runs after _IsLoading is cleared, whatever success is. It replays a parent_sample_code
        ' change for every BasicChemistry row not deleted, with the current value as the proposed value.
        For Each Row In BasicChemistry.Select()
            ERR24(New DataColumnChangeEventArgs(Row, BasicChemistry.Columns.Item("parent_sample_code"), Row.item("parent_sample_code")))
        Next
        Return success
    End Function

    ''' <summary>
    ''' Returns False when the workbook has no rows or when any step throws; an exception is also
    ''' shown to the user.
    ''' </summary>
    Function LoadSuperset(ByVal xlsFilename As String, ByRef Efd As EddFormatDefinition) As Boolean

        ' Only the first table of the imported workbook is used as the superset sheet.
        Dim dt As DataTable = EarthSoft.EDP.IO.ExcelFile.ImportWorkbook(xlsFilename).Tables(0)
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return False

        Try
            Dim ds As DataSet = CreateDataSet(dt)
            Dim Sample As EarthSoft.EDP.EddTable = DirectCast(Efd.Tables.Item("Sample_v1"), EarthSoft.EDP.EddTable)
            Dim TestResultQC As EarthSoft.EDP.EddTable = DirectCast(Efd.Tables.Item("TestResultQC_v1"), EarthSoft.EDP.EddTable)
            Dim Batch As EarthSoft.EDP.EddTable = DirectCast(Efd.Tables.Item("Batch_v1"), EarthSoft.EDP.EddTable)
            ' Each EDD table is opened for loading before any rows are added and finalized after
            ' all three have been filled.
            Sample.InitializeLoad()
            TestResultQC.InitializeLoad()
            Batch.InitializeLoad()

            Dim newRow As DataRow
            ' Sample dates are filled into the split sample sheet before its rows are copied, so
            ' the copied rows carry the borrowed dates.
            PopulateSampleDate(ds)
            With ds.Tables("sample")
                For Each row As DataRow In .Rows
                    newRow = Sample.NewRow
                    For i As Integer = 0 To Sample.Columns.Count - 1
                        Dim ColName As String = Sample.Columns(i).ColumnName
                        ' A column of type EddColumn is matched to the sheet by exact name. Any
                        ' other column is matched only to the sheet column at the same position,
                        ' and only if IsSimilar accepts that sheet column's name.
                        If TypeOf (Sample.Columns(ColName)) Is EarthSoft.EDP.EddColumn Then
                            If .Columns.Contains(ColName) Then
                                If row.Item(ColName).ToString.Trim.Length > 0 Then
                                    ' A leading apostrophe, as Excel uses to force text, is
                                    ' dropped, so "'007" is stored as "007". Values that are blank
                                    ' after trimming are never written, so the new row keeps its
                                    ' default there.
                                    If row.Item(ColName).ToString.Chars(0) = "'"c Then
                                        newRow.Item(ColName) = row.Item(ColName).ToString.Substring(1)
                                    Else
                                        newRow.Item(ColName) = row.Item(ColName)
                                    End If
                                End If
                            End If
                        Else
                            If i < .Columns.Count AndAlso IsSimilar(ColName, .Columns(i).ColumnName) Then
                                If row.Item(i).ToString.Trim.Length > 0 Then
                                    If row.Item(i).ToString.Chars(0) = "'"c Then
                                        newRow.Item(ColName) = row.Item(i).ToString.Substring(1)
                                    Else
                                        newRow.Item(ColName) = row.Item(i)
                                    End If
                                End If
                            End If
                        End If
                    Next
                    ' Rows that IsEmptyRow rejects are skipped, so blank sheet lines produce no
                    ' EDD rows.
                    If Not IsEmptyRow(newRow) Then
                        ' CLPRemap changes the row in place and returns it, so the remapped values
                        ' are what the table receives.
                        Sample.Rows.Add(CLPRemap(newRow))
                    End If
                Next
            End With

            ' Result rows are copied with the same name-or-position rules as sample rows, into
            ' TestResultQC.
            With ds.Tables("results")
                For Each row As DataRow In .Rows
                    newRow = TestResultQC.NewRow
                    For i As Integer = 0 To TestResultQC.Columns.Count - 1
                        Dim ColName As String = TestResultQC.Columns(i).ColumnName
                        If TypeOf (TestResultQC.Columns(ColName)) Is EarthSoft.EDP.EddColumn Then
                            If .Columns.Contains(ColName) Then
                                If row.Item(ColName).ToString.Trim.Length > 0 Then
                                    If row.Item(ColName).ToString.Chars(0) = "'"c Then
                                        newRow.Item(ColName) = row.Item(ColName).ToString.Substring(1)
                                    Else
                                        newRow.Item(ColName) = row.Item(ColName)
                                    End If
                                End If
                            End If
                        Else
                            If i < .Columns.Count AndAlso IsSimilar(ColName, .Columns(i).ColumnName) Then
                                If row.Item(i).ToString.Trim.Length > 0 Then
                                    If row.Item(i).ToString.Chars(0) = "'"c Then
                                        newRow.Item(ColName) = row.Item(i).ToString.Substring(1)
                                    Else
                                        newRow.Item(ColName) = row.Item(i)
                                    End If
                                End If
                            End If
                        End If
                    Next
                    If Not IsEmptyRow(newRow) Then
                        TestResultQC.Rows.Add(CLPRemap(newRow))
                    End If
                Next
            End With

            ' Batch rows use the same copy rules and come from the batch sheet after its
            ' de-duplication in CreateDataSet.
            With ds.Tables("batch")
                For Each row As DataRow In .Rows
                    newRow = Batch.NewRow
                    For i As Integer = 0 To Batch.Columns.Count - 1
                        Dim ColName As String = Batch.Columns(i).ColumnName
                        If TypeOf (Batch.Columns(ColName)) Is EarthSoft.EDP.EddColumn Then
                            If .Columns.Contains(ColName) Then
                                If row.Item(ColName).ToString.Trim.Length > 0 Then
                                    If row.Item(ColName).ToString.Chars(0) = "'"c Then
                                        newRow.Item(ColName) = row.Item(ColName).ToString.Substring(1)
                                    Else
                                        newRow.Item(ColName) = row.Item(ColName)
                                    End If
                                End If
                            End If
                        Else
                            If i < .Columns.Count AndAlso IsSimilar(ColName, .Columns(i).ColumnName) Then
                                If row.Item(i).ToString.Trim.Length > 0 Then
                                    If row.Item(i).ToString.Chars(0) = "'"c Then
                                        newRow.Item(ColName) = row.Item(i).ToString.Substring(1)
                                    Else
                                        newRow.Item(ColName) = row.Item(i)
                                    End If
                                End If
                            End If
                        End If
                    Next
                    If Not IsEmptyRow(newRow) Then
                        Batch.Rows.Add(CLPRemap(newRow))
                    End If
                Next
            End With

            Sample.FinalizeLoad()
            TestResultQC.FinalizeLoad()
            Batch.FinalizeLoad()

            ' The expression works out to true when any of the three tables received rows. For
            ' example, Sample 0, TestResultQC 0 and Batch 3 gives Not(True) OrElse True, which is
            ' True; all three at 0 gives False.
            Return Not (Sample.Rows.Count <= 0 AndAlso TestResultQC.Rows.Count <= 0) OrElse Batch.Rows.Count > 0

        Catch ex As Exception
            Message.Show(ex)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Builds a regex from text2 and tests it against text1. text2 is split on underscores, each
    ''' piece has its spaces replaced by an optional underscore-or-space group, and the pieces are
    ''' joined, each followed by ".*". For example, "sys_sample_code" becomes "sys.*sample.*code.*",
    ''' which matches "sys_sample_code" and also "sys sample code x". The match is case-sensitive,
    ''' is not anchored, and uses the pieces as regex text unchanged.
    ''' </summary>
    Private Function IsSimilar(ByVal text1 As String, ByVal text2 As String) As Boolean
        Dim pattern As String = ""
        Dim words As String() = text2.Split("_"c)
        For Each word In words
            word = word.Replace(" ", "(_| )?")
            pattern &= String.Format("{0}.*", word)
        Next
        Return Regex.IsMatch(text1, pattern)
    End Function

    ''' <summary>
    ''' Every row goes through this, whichever table it belongs to, so each rule first checks that
    ''' its column exists on that row's table.
    ''' </summary>
    Private Function CLPRemap(ByVal newRow As DataRow) As DataRow


        If ContainsColumn(newRow.Table, "validator_qualifiers") AndAlso ContainsColumn(newRow.Table, "interpreted_qualifiers") Then
            ' interpreted_qualifiers is copied from validator_qualifiers only when it is null, so
            ' a value already read from the sheet is kept.
            If newRow.IsNull("interpreted_qualifiers") Then
                newRow.Item("interpreted_qualifiers") = newRow.Item("validator_qualifiers")
            End If
        End If

        ' A null validated_yn defaults to "Y"; any value given in the sheet, including "N", is
        ' left as it is.
        If ContainsColumn(newRow.Table, "validated_yn") AndAlso newRow.IsNull("validated_yn") Then
            newRow.Item("validated_yn") = "Y"
        End If

        ' The comparisons uppercase the value first, so "soil" and "Soil" both become "SO", and
        ' "Reinjection" becomes "REINJECT1".
        If ContainsColumn(newRow.Table, "sample_matrix_code") AndAlso newRow.Item("sample_matrix_code").ToString.ToUpper = "SOIL" Then
            newRow.Item("sample_matrix_code") = "SO"
        End If

        If ContainsColumn(newRow.Table, "test_type") AndAlso newRow.Item("test_type").ToString.ToUpper = "REINJECTION" Then
            newRow.Item("test_type") = "REINJECT1"
        End If

        Return newRow
    End Function


    Private Function ContainsColumn(ByVal table As DataTable, ByVal columnName As String) As Boolean
        Return table.Columns.Contains(columnName)
    End Function


    ''' <summary>
    ''' Fills blank sample dates in the split sample sheet from the results sheet. It returns
    ''' without changes when any of sys_sample_code, sample_date and sample_type_code can't be found
    ''' on the sample sheet, or when sys_sample_code or analysis_date can't be found on the results
    ''' sheet.
    ''' </summary>
    Private Sub PopulateSampleDate(ByVal ds As DataSet)
        Dim SampleDateColumnName As String = String.Empty
        Dim AnalysisDateColumnName As String = String.Empty
        Dim TypeColumnName As String = String.Empty
        Dim SampleCodeColumnName As String = String.Empty
        Dim ResultCodeColumnName As String = String.Empty
        Dim SampleSheet As DataTable = ds.Tables("sample")
        Dim ResultsSheet As DataTable = ds.Tables("results")

        ' Sheet column names are found using the column order of Sample: first by exact name, then
        ' by IsSimilar against the sheet column at the same index. The resolved sheet names are
        ' what the lookups below use.
        For i As Integer = 0 To Sample.Columns.Count - 1
            Dim colNameOriginal As String = Sample.Columns(i).ColumnName
            Dim colNameSample As String = colNameOriginal.ToLower

            If colNameSample <> "sys_sample_code" AndAlso colNameSample <> "sample_date" AndAlso colNameSample <> "sample_type_code" Then
                Continue For
            End If

            Dim sampleFileColName As String = String.Empty
            Dim matchedColumn As Boolean = False

            If SampleSheet.Columns.Contains(colNameOriginal) Then
                matchedColumn = True
                sampleFileColName = colNameOriginal
            Else
                If i < SampleSheet.Columns.Count AndAlso IsSimilar(colNameOriginal, SampleSheet.Columns(i).ColumnName) Then
                    matchedColumn = True
                    sampleFileColName = SampleSheet.Columns(i).ColumnName
                End If
            End If

            If matchedColumn Then
                Select Case colNameOriginal.ToLower
                    Case "sys_sample_code"
                        SampleCodeColumnName = sampleFileColName
                    Case "sample_date"
                        SampleDateColumnName = sampleFileColName
                    Case "sample_type_code"
                        TypeColumnName = sampleFileColName
                End Select
            End If
        Next

        If SampleCodeColumnName.Length = 0 OrElse SampleDateColumnName.Length = 0 OrElse TypeColumnName.Length = 0 Then
            Return
        End If

        ' The results sheet is resolved the same way, using the column order of TestResultQC.
        For i As Integer = 0 To TestResultQC.Columns.Count - 1
            Dim colNameOriginal As String = TestResultQC.Columns(i).ColumnName
            Dim colNameTest As String = colNameOriginal.ToLower

            If colNameTest <> "sys_sample_code" AndAlso colNameTest <> "analysis_date" Then
                Continue For
            End If

            Dim testFileColName As String = String.Empty
            Dim matchedColumn As Boolean = False

            If ResultsSheet.Columns.Contains(colNameOriginal) Then
                matchedColumn = True
                testFileColName = colNameOriginal
            Else
                If i < ResultsSheet.Columns.Count AndAlso IsSimilar(colNameOriginal, ResultsSheet.Columns(i).ColumnName) Then
                    matchedColumn = True
                    testFileColName = ResultsSheet.Columns(i).ColumnName
                End If
            End If

            If matchedColumn Then
                Select Case colNameOriginal.ToLower
                    Case "sys_sample_code"
                        ResultCodeColumnName = testFileColName
                    Case "analysis_date"
                        AnalysisDateColumnName = testFileColName
                End Select
            End If
        Next

        If ResultCodeColumnName.Length = 0 OrElse AnalysisDateColumnName.Length = 0 Then
            Return
        End If

        For Each row As DataRow In SampleSheet.Rows
            ' Only rows that have a sample code, lack a sample date and whose type is not "N" (in
            ' any case) are filled.
            If Not row.IsNull(SampleCodeColumnName) AndAlso row.IsNull(SampleDateColumnName) AndAlso Not row.Item(TypeColumnName).ToString.ToUpper = "N" Then
                Dim resultRows As DataRow() =
                ResultsSheet.Select(String.Format("{0}='{1}'", ResultCodeColumnName, row.Item(SampleCodeColumnName).ToString.Replace("'", "''")))
                If resultRows.Length > 0 Then
                    ' The first matching result row that has an analysis date supplies the sample
                    ' date; result rows without one are passed over.
                    For Each resultRow As DataRow In resultRows
                        If Not resultRow.IsNull(AnalysisDateColumnName) Then
                            row.Item(SampleDateColumnName) = resultRow.Item(AnalysisDateColumnName)
                            Exit For
                        End If
                    Next
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Reads every worksheet of a workbook into one table through the Jet OLE DB provider. Returns
    ''' Nothing after showing the error if opening or reading fails.
    ''' </summary>
    Function GetSupersetTable(ByVal xlsFilename As String) As DataTable
        Dim objcon As OleDbConnection = Nothing
        Try
            Dim dt As New DataTable
            objcon = New OleDbConnection
            Dim objDataAdapter As New OleDbDataAdapter
            Dim strColumns As New StringBuilder

            Dim connBuilder As New OleDbConnectionStringBuilder
            connBuilder.Provider = "Microsoft.Jet.OLEDB.4.0"
            connBuilder.DataSource = xlsFilename
            ' HDR=NO makes the provider name columns F1, F2 and so on and return the header row as
            ' data. IMEX=1 asks it to read mixed-type columns as text.
            connBuilder.Item("Extended Properties") = "Excel 8.0;HDR=NO;IMEX=1"
            objcon.ConnectionString = connBuilder.ConnectionString
            objcon.Open()

            'Loop through each table and prepend columns name with F for proper naming
            Dim objdatatable As DataTable = objcon.GetOleDbSchemaTable(OleDbSchemaGuid.Tables, New Object() {Nothing, Nothing, Nothing, "TABLE"})
            For Each datarow As DataRow In objdatatable.Rows
                ' Only schema entries whose names end in "$" or "$'" are treated as worksheets and
                ' read.
                If datarow("TABLE_NAME").ToString.EndsWith("$") OrElse datarow("TABLE_NAME").ToString.EndsWith("$'") Then
                    ' The column count of each sheet sets how many F columns are selected. Each is
                    ' wrapped in IIF(LEN(Fn)=0,NULL,Fn) so empty strings arrive as NULL. A
                    ' three-column sheet gives "IIF(LEN(F1)=0,NULL,F1),…,IIF(LEN(F3)=0,NULL,F3)".
                    Dim objColTable As DataTable = objcon.GetOleDbSchemaTable(OleDbSchemaGuid.Columns, New Object() {Nothing, Nothing, datarow("TABLE_NAME").ToString, Nothing})
                    Dim colCount As Integer = objColTable.Rows.Count
                    For colNum As Integer = 1 To colCount
                        ' Prepend column name with F to make sure name is valid for parsing
                        strColumns.AppendFormat("IIF(LEN(F{0})=0,NULL,F{0}),", colNum)
                    Next
                    ' Remove last comma
                    strColumns.Remove(strColumns.Length - 1, 1)
                    ' Create command to fill each sheet into datatable
                    objDataAdapter.SelectCommand = New OleDbCommand("SELECT " & strColumns.ToString & " FROM [" & datarow("TABLE_NAME").ToString.Replace("]", "]]") & "] ", objcon)
                    ' Each sheet is filled into the same dt, so rows from later sheets are
                    ' appended after earlier ones.
                    objDataAdapter.Fill(dt)
                    ' The column list is cleared so the next sheet starts its SELECT list empty.
                    strColumns.Remove(0, strColumns.Length)
                End If
            Next

            objcon.Close()
            objcon.Dispose()

            Return dt
        Catch ex As Exception
            objcon?.Dispose()
            Message.Show(ex)
        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' Splits the superset into sample, results and batch tables by the header markers. Any
    ''' exception during the split is shown, and the tables are still returned with whatever rows
    ''' were built before it.
    ''' </summary>
    Private Function CreateDataSet(ByVal superSet As DataTable) As DataSet

        Dim dataset As New DataSet

        'create sample table
        Dim sampleTable As New DataTable("sample")
        'create results table
        Dim resultsTable As New DataTable("results")
        'create batch table
        Dim batchTable As New DataTable("batch")

        Dim sampleBreakIndex As Integer = -1
        Dim resultsBreakIndex As Integer = -1

        Try
            Dim newRow As DataRow
            ' CreateSysSampleCode works on the raw superset before the header row is read here, so
            ' the header names and values below come after it has run.
            CreateSysSampleCode(superSet)

            'Configure Datatable using superset column data
            For c As Integer = 0 To superSet.Columns.Count - 1
                ' Row 0 of the superset is the header, with "#" removed and lowercased. Columns
                ' before "break_1" form the sample table, those between "break_1" and "break_2"
                ' the results table, and the rest the batch table. The marker columns themselves
                ' are dropped. Example: a, b, break_1, c, break_2, d gives sample {a, b}, results
                ' {c} and batch {d}, with sampleBreakIndex 2 and resultsBreakIndex 4.
                Dim columnName As String = superSet.Rows.Item(0).Item(c).ToString.Replace("#", "").ToLower
                'check break position and remember the index
                If columnName = "break_1" Then
                    ' Once break_1 is seen, later columns go to results until break_2 is seen. If
                    ' break_2 comes first, everything after it goes to batch.
                    sampleBreakIndex = c
                ElseIf columnName = "break_2" Then
                    resultsBreakIndex = c
                End If
                If sampleBreakIndex <> -1 And resultsBreakIndex = -1 Then
                    If columnName <> "break_1" Then
                        resultsTable.Columns.Add(columnName)
                    End If
                ElseIf resultsBreakIndex <> -1 Then
                    If columnName <> "break_2" Then
                        batchTable.Columns.Add(columnName)
                    End If
                Else
                    sampleTable.Columns.Add(columnName)
                End If
            Next

            For r As Integer = 1 To superSet.Rows.Count - 1
                ' CChar takes the first character of the cell, so a row whose first cell starts
                ' with a control character is skipped.
                If superSet.Rows(r).Item(0).ToString.Length > 0 AndAlso Char.IsControl(CChar(superSet.Rows(r).Item(0).ToString)) Then
                    Continue For
                End If
                Dim supersetRow As DataRow = superSet.Rows(r)
                If sampleBreakIndex = -1 Then
                    ' Without a break_1 marker no data rows are copied at all, so all three tables
                    ' stay empty.
                    Exit For
                End If
                newRow = sampleTable.NewRow
                For pos As Integer = 0 To sampleBreakIndex - 1
                    ' A column whose name contains "date" turns a number into a date with
                    ' FromOADate, where the whole part counts days and the fraction the time of
                    ' day. Non-numbers, and numbers FromOADate rejects with an exception, are kept
                    ' as read.
                    If sampleTable.Columns(pos).ColumnName.Contains("date") Then
                        Dim datenumber As Double
                        If Double.TryParse(supersetRow.Item(pos).ToString, datenumber) Then
                            Try
                                newRow.Item(pos) = Date.FromOADate(datenumber)
                            Catch ex As Exception
                                newRow.Item(pos) = supersetRow.Item(pos)
                            End Try

                        Else
                            newRow.Item(pos) = supersetRow.Item(pos)
                        End If
                    ElseIf sampleTable.Columns(pos).ColumnName.Contains("time") Then
                        Dim timenumber As Double
                        If Double.TryParse(supersetRow.Item(pos).ToString, timenumber) Then
                            Try
                                ' For "time" columns only the time of day is kept, as text; 0.75
                                ' gives "18:00:00". A name containing both "date" and "time" takes
                                ' the date branch above.
                                newRow.Item(pos) = Date.FromOADate(timenumber).TimeOfDay.ToString
                            Catch ex As Exception
                                newRow.Item(pos) = supersetRow.Item(pos)
                            End Try
                        Else
                            newRow.Item(pos) = supersetRow.Item(pos)
                        End If
                    Else
                        newRow.Item(pos) = supersetRow.Item(pos)
                    End If
                Next
                sampleTable.Rows.Add(newRow)
                ' Result and batch rows are added only when break_2 exists, and then always as a
                ' pair with the sample row. Their source index pos is shifted to targetPos,
                ' counted from just after the marker.
                If resultsBreakIndex <> -1 Then
                    Dim resultsRow As DataRow = resultsTable.NewRow
                    For pos As Integer = sampleBreakIndex + 1 To resultsBreakIndex - 1
                        Dim targetPos As Integer = pos - (sampleBreakIndex + 1)
                        If resultsTable.Columns(targetPos).ColumnName.Contains("date") Then
                            Dim datenumber As Double
                            If Double.TryParse(supersetRow.Item(pos).ToString, datenumber) Then
                                Try
                                    resultsRow.Item(targetPos) = Date.FromOADate(datenumber)
                                Catch ex As Exception
                                    resultsRow.Item(targetPos) = supersetRow.Item(pos)
                                End Try
                            Else
                                resultsRow.Item(targetPos) = supersetRow.Item(pos)
                            End If
                        ElseIf resultsTable.Columns(targetPos).ColumnName.Contains("time") Then
                            Dim timenumber As Double
                            If Double.TryParse(supersetRow.Item(pos).ToString, timenumber) Then
                                Try
                                    resultsRow.Item(targetPos) = Date.FromOADate(timenumber).TimeOfDay.ToString
                                Catch ex As Exception
                                    resultsRow.Item(targetPos) = supersetRow.Item(pos)
                                End Try
                            Else
                                resultsRow.Item(targetPos) = supersetRow.Item(pos)
                            End If
                        Else
                            resultsRow.Item(targetPos) = supersetRow.Item(pos)
                        End If
                    Next
                    resultsTable.Rows.Add(resultsRow)

                    'populate batch rows, if batch index present
                    Dim batchRow As DataRow = batchTable.NewRow
                    ' Batch columns run from just after break_2 to the last superset column.
                    For pos As Integer = resultsBreakIndex + 1 To superSet.Columns.Count - 1
                        Dim targetPos As Integer = pos - (resultsBreakIndex + 1)
                        If batchTable.Columns(targetPos).ColumnName.Contains("date") Then
                            Dim datenumber As Double
                            If Double.TryParse(supersetRow.Item(pos).ToString, datenumber) Then
                                Try
                                    batchRow.Item(targetPos) = Date.FromOADate(datenumber)
                                Catch ex As Exception
                                    batchRow.Item(targetPos) = supersetRow.Item(pos)
                                End Try
                            Else
                                batchRow.Item(targetPos) = supersetRow.Item(pos)
                            End If
                        ElseIf batchTable.Columns(targetPos).ColumnName.Contains("time") Then
                            Dim timenumber As Double
                            If Double.TryParse(supersetRow.Item(pos).ToString, timenumber) Then
                                Try
                                    batchRow.Item(targetPos) = Date.FromOADate(timenumber).TimeOfDay.ToString
                                Catch ex As Exception
                                    batchRow.Item(targetPos) = supersetRow.Item(pos)
                                End Try
                            Else
                                batchRow.Item(targetPos) = supersetRow.Item(pos)
                            End If
                        Else
                            batchRow.Item(targetPos) = supersetRow.Item(pos)
                        End If
                    Next
                    batchTable.Rows.Add(batchRow)
                End If
            Next
        Catch ex As Exception
            Message.Show(ex)
        End Try
        ' Sample rows go through SelectDistinct keyed on sys_sample_code, while results rows are
        ' added without that step.
        dataset.Tables.Add(SelectDistinct(sampleTable, "sys_sample_code"))
        ' Tables are renamed after being added because LoadSuperset and PopulateSampleDate look
        ' them up by the names "sample", "results" and "batch".
        dataset.Tables(0).TableName = "sample"
        dataset.Tables.Add(resultsTable)
        dataset.Tables(1).TableName = "results"
        ' Batch rows go through SelectDistinct keyed on six columns, from sys_sample_code through
        ' test_batch_type.
        dataset.Tables.Add(SelectDistinct(batchTable _
            , "sys_sample_code" _
            , "lab_anl_method_name" _
            , "analysis_date" _
            , "total_or_dissolved" _
            , "test_type" _
            , "test_batch_type"
        ))
        dataset.Tables(2).TableName = "batch"
        Return dataset
    End Function

End Class

' The host's part, standing in for the host program (not its code): builds the format definition
' and its package, creates the handler, shows the tables in a grid with their errors under it,
' opens files and passes cell edits and the file_name cell button on to the handler.
' Start: Example.exe [database file facility_id]
Imports System.IO
Imports System.Windows.Forms
Imports EarthSoft.Common.Data
Imports EarthSoft.EDP

Public Class MainForm
    Inherits Form

    Private ReadOnly efd As EddFormatDefinition
    Private ReadOnly handler As New EPAR9Handler()
    Private ReadOnly host As New GridHost()
    Private ReadOnly tables As New ListBox With {.Dock = DockStyle.Left, .Width = 220}
    Private ReadOnly grid As New DataGridView With {.Dock = DockStyle.Fill, .AutoGenerateColumns = False}
    Private ReadOnly errors As New TextBox With {.Dock = DockStyle.Bottom, .Height = 160, .Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Both}
    Private ReadOnly openButton As New Button With {.Dock = DockStyle.Top, .Text = "Open..."}

    <STAThread>
    Public Shared Sub Main(ByVal args() As String)
        ' With exactly two arguments, the second goes through CInt, so it must be numeric. Any
        ' other count passes Nothing as the connection.
        Application.Run(New MainForm(If(args.Length = 2, New Connection(args(0), CInt(args(1))), Nothing)))
    End Sub

    Public Sub New(ByVal connection As Connection)
        Text = "EPAR9"
        Size = New Drawing.Size(1100, 700)
        ' The schema is read from the executable's folder, not from the working directory.
        efd = New EddFormatDefinition(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "EPAR9.xsd"), New EddPackage(connection))
        ' Runs once, before any table is listed or bound, so the handler is attached to the
        ' definition before any data is shown or opened.
        handler.AddDataHandlers(efd)
        ' WinForms docks controls from the last in the collection to the first, so the button
        ' takes the top, the list the left and the text box the bottom, and the grid, added first,
        ' fills what is left.
        Controls.AddRange({grid, errors, tables, openButton})
        For Each table As DataTable In efd.Tables
            tables.Items.Add(table.TableName)
        Next
        AddHandler tables.SelectedIndexChanged, AddressOf ShowTable
        AddHandler openButton.Click, AddressOf OpenFile
        AddHandler grid.CellValueChanged, AddressOf CellChanged
        AddHandler grid.CellContentClick, AddressOf CellClicked
        ' Setting the index raises SelectedIndexChanged, so ShowTable binds the first table here.
        tables.SelectedIndex = 0
    End Sub

    Private ReadOnly Property Table As DataTable
        Get
            Return efd.Tables(CStr(tables.SelectedItem))
        End Get
    End Property

    ''' <summary>Binds the grid to the chosen table. Pending new rows are cancelled on both tables: one left pending
    ''' keeps Mono's grid from showing a new row on any table, and Mono's grid starts one while it unbinds.</summary>
    Private Sub ShowTable(ByVal sender As Object, ByVal e As EventArgs)
        If grid.DataSource IsNot Nothing Then grid.BindingContext(grid.DataSource).CancelCurrentEdit()
        grid.DataSource = Nothing
        grid.Columns.Clear()
        For Each column As DataColumn In Table.Columns
            ' Only the file_name column of Files_v1 gets a button, and CellClicked ignores every
            ' column that is not a button column.
            Dim button As Boolean = Table.TableName = "Files_v1" AndAlso column.ColumnName = "file_name"
            Dim gridColumn As DataGridViewColumn = If(button, New DataGridViewButtonColumn(), CType(New DataGridViewTextBoxColumn(), DataGridViewColumn))
            gridColumn.Name = column.ColumnName
            ' The column name becomes the data property, which Cell later uses to pick the
            ' matching cell of the bound row.
            gridColumn.DataPropertyName = column.ColumnName
            grid.Columns.Add(gridColumn)
        Next
        grid.BindingContext(Table).CancelCurrentEdit()
        grid.DataSource = Table
        ShowErrors()
    End Sub

    ''' <summary>Lists the table's errors as text: Mono's DataGridView draws no error icons.</summary>
    Private Sub ShowErrors()
        Dim lines As New List(Of String)()
        ' Numbers follow positions in Rows, counted from 1. Deleted rows are skipped but still use
        ' up a number, so with the second row deleted, the third is reported as row 3.
        For i As Integer = 0 To Table.Rows.Count - 1
            Dim row As DataRow = Table.Rows(i)
            If row.RowState = DataRowState.Deleted Then Continue For
            ' Line feeds inside an error become "; ", so text such as "a" line feed "b" shows as
            ' "a; b" on one line.
            If row.RowError <> "" Then lines.Add(String.Format("row {0}: {1}", i + 1, row.RowError.Replace(vbLf, "; ")))
            For Each column As DataColumn In row.GetColumnsInError()
                lines.Add(String.Format("row {0}, {1}: {2}", i + 1, column.ColumnName, row.GetColumnError(column).Replace(vbLf, "; ")))
            Next
        Next
        errors.Text = String.Join(vbCrLf, lines)
    End Sub

    Private Sub OpenFile(ByVal sender As Object, ByVal e As EventArgs)
        Using dialog As New OpenFileDialog With {.Filter = "EDD files (*.txt;*.csv;*.xls;*.xlsx;*.xml;*.zip;*.edd;*.mdb)|*.txt;*.csv;*.xls;*.xlsx;*.xml;*.zip;*.edd;*.mdb|All files (*.*)|*.*"}
            handler.SetupOpenFileDialog(dialog, "EPAR9")
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
            efd.EddFilename = dialog.FileName
            ' Any pending new row is cancelled and the grid unbound before Open changes the
            ' tables.
            grid.BindingContext(grid.DataSource).CancelCurrentEdit()
            grid.DataSource = Nothing
            ' The current table's name goes to Open. A false result only shows a message.
            If Not handler.Open(dialog.FileName, efd, Table.TableName) Then MessageBox.Show(Me, "Could not open " & dialog.FileName)
        End Using
        ' The grid is rebound and the errors are re-listed whether or not the open succeeded.
        ShowTable(sender, e)
    End Sub

    Private Function Cell(ByVal rowIndex As Integer, ByVal columnIndex As Integer) As CellEventArgs
        Dim view As DataRowView = CType(grid.Rows(rowIndex).DataBoundItem, DataRowView)
        ' The handler casts the row's list object to a DataRowView to find the edited table's
        ' name.
        Return New CellEventArgs(New GridRow(view).Cells(grid.Columns(columnIndex).DataPropertyName))
    End Function

    Private Sub CellChanged(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs)
        ' The header row (-1) and the placeholder new row, which has no bound item, are ignored.
        If e.RowIndex < 0 OrElse grid.Rows(e.RowIndex).DataBoundItem Is Nothing Then Return
        ' After the handler's refresh, the error list is rebuilt so changed flags show at once.
        handler.Grid_AfterCellUpdate(grid, Cell(e.RowIndex, e.ColumnIndex), host)
        ShowErrors()
    End Sub

    Private Sub CellClicked(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs)
        If e.RowIndex < 0 OrElse Not TypeOf grid.Columns(e.ColumnIndex) Is DataGridViewButtonColumn Then Return
        ' A click on the placeholder row first adds a real row to the table, so Cell can read a
        ' bound item at that index.
        If grid.Rows(e.RowIndex).IsNewRow Then Table.Rows.Add(Table.NewRow())
        handler.Grid_ClickCellButton(grid, Cell(e.RowIndex, e.ColumnIndex), host)
        ShowErrors()
    End Sub
End Class

Imports System.IO
Imports EarthSoft.EDP
Imports Xunit

''' <summary>The handler's grid entry points, through the grid stand-ins over bound rows.</summary>
<Collection("File dialogs: Mono fills a shared table while it builds one, so one at a time")>
Public Class GridTests
    ''' <summary>
    ''' Drives the handler's grid callbacks against rows added through a fresh Host, which xUnit
    ''' builds anew for each test. Cell wraps a bound row and a column key into the event arguments
    ''' the callbacks take. ClickFileButton starts an xdotool script in the background before the
    ''' cell button call, because that call blocks while the file dialog is open and the script must
    ''' answer it from outside.
    ''' </summary>
    Private ReadOnly h As New Host()

    Private Shared Function Cell(ByVal row As DataRow, ByVal key As String) As CellEventArgs
        ' The row is matched by reference among the default view's DataRowViews, so First throws
        ' if the row is not visible in that view.
        Dim view As DataRowView = row.Table.DefaultView.Cast(Of DataRowView)().First(Function(v) v.Row Is row)
        Return New CellEventArgs(New GridRow(view).Cells(key))
    End Function

    <Fact>
    Public Sub CellUpdateRechecksDependentCellsInTheTablesItNames()
        ' The message text is fetched from the handler so the assertions compare against exactly
        ' what it writes into column errors.
        Dim code15 As String = h.Text(EddErrors.AnyLocationHasParent)
        Dim location As DataRow = h.Add("Location_v1", "sys_loc_code", "MW-1")
        Dim sample As DataRow = h.Add("Sample_v1", "sys_sample_code", "S-1", "sys_loc_code", "MW-9", "sample_type_code", "N")
        Dim other As DataRow = h.Add("VI_Samples_v1", "sys_sample_code", "S-1", "sys_loc_code", "MW-9")
        ' Renaming the location to MW-9 does not clear the sample's error by itself, as the next
        ' assertion shows; only a later cell update rechecks it.
        location("sys_loc_code") = "MW-9"
        Assert.Equal(code15, sample.GetColumnError("sys_loc_code"))
        ' An update to an unrelated cell of the sample still rechecks sys_loc_code, so the now
        ' matching MW-9 clears the error to an empty string.
        h.Handler.Grid_AfterCellUpdate(Nothing, Cell(sample, "sample_type_code"), New GridHost())
        Assert.Equal("", sample.GetColumnError("sys_loc_code"))
        ' Updating a VI_Samples_v1 row's own sys_loc_code leaves its error, so the test expects
        ' the recheck to reach only tables the handler lists.
        h.Handler.Grid_AfterCellUpdate(Nothing, Cell(other, "sys_loc_code"), New GridHost())
        Assert.Equal(code15, other.GetColumnError("sys_loc_code"))
    End Sub

    ''' <summary>Presses the cell button; once the dialog shows, xdotool types a path and presses Return, or Escape.</summary>
    Private Sub ClickFileButton(ByVal row As DataRow, ByVal answer As String)
        ' With no answer nothing is typed and Escape is pressed instead of Return; the key repeats
        ' once a second for up to 30 tries until the dialog has closed.
        Dim keys As String = If(answer Is Nothing, "", "xdotool type --delay 20 '" & answer & "'; ") &
            "for i in $(seq 30); do xdotool key " & If(answer Is Nothing, "Escape", "Return") & "; sleep 1; done"
        ' The script polls up to 60 times at half-second intervals for a visible window named
        ' Select File, then waits 2 seconds before sending keys.
        Using xdotool As Process = Process.Start("bash", "-c ""for i in $(seq 60); do xdotool search --onlyvisible --name 'Select File' && break; sleep 0.5; done; sleep 2; " & keys & """")
            h.Handler.Grid_ClickCellButton(Nothing, Cell(row, "file_name"), New GridHost())
            ' Killing the script once the call returns stops any leftover key presses from
            ' reaching later tests.
            xdotool.Kill()
        End Using
    End Sub

    <Fact>
    Public Sub FileButtonFillsTheFileFields()
        ' A GUID name keeps runs from colliding in the shared temp folder.
        Dim pdf As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".pdf")
        Dim bytes() As Byte = {37, 80, 68, 70, 0, 255}
        File.WriteAllBytes(pdf, bytes)
        ' Both files hold the same bytes, so only the extension differs between the two picks.
        File.WriteAllBytes(pdf & ".txt", bytes)
        ' Registering PDF with its extension lets the .pdf pick resolve to a named type.
        h.Efd.Package.Tables("rt_file_type").Rows.Add("PDF", ".pdf")
        Dim row As DataRow = h.Add("Files_v1")
        ClickFileButton(row, pdf)
        Assert.Equal(Path.GetFileName(pdf), row("file_name"))
        Assert.Equal("PDF", row("file_type"))
        Assert.Equal(File.GetCreationTime(pdf), CDate(row("file_date")), TimeSpan.FromSeconds(1))
        ' The file's bytes are stored base64 encoded in content.
        Assert.Equal(bytes, Convert.FromBase64String(row("content")))
        Dim text As DataRow = h.Add("Files_v1")
        ClickFileButton(text, pdf & ".txt")
        ' No type is registered for .txt, so file_type falls back to the bare extension.
        Assert.Equal(".txt", text("file_type"))
        Dim cancelled As DataRow = h.Add("Files_v1")
        ClickFileButton(cancelled, Nothing)
        ' Cancelling the dialog must leave every field of the new row as DBNull.
        Assert.True(cancelled.ItemArray.All(Function(v) v Is DBNull.Value))
        File.Delete(pdf)
        File.Delete(pdf & ".txt")
    End Sub
End Class

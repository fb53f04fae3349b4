' Stand-in for the host program's file loaders (EarthSoft.EDP.IO): not the host's code. Workbooks
' are read through ExcelDataReader, Access files through mdbtools, zip files through
' System.IO.Compression. Every loader fills a NewRow by column name, so the handler's checks run.
Imports System.Diagnostics
Imports ExcelDataReader
Imports Microsoft.VisualBasic.FileIO

Namespace EarthSoft.EDP.IO

    Public Class TextFile
        ''' <summary>Loads a delimited file whose first row names the columns ("#" before a name dropped).</summary>
        Public Shared Function LoadFile(ByVal fileName As String, ByVal table As DataTable, Optional ByVal delimiter As Char = ChrW(9), Optional ByVal quote As Char = Nothing) As Boolean
            Using parser As New TextFieldParser(fileName)
                Return Load(parser, table, delimiter, quote)
            End Using
        End Function

        Friend Shared Function Load(ByVal parser As TextFieldParser, ByVal table As DataTable, ByVal delimiter As Char, ByVal quote As Char) As Boolean
            parser.SetDelimiters(delimiter.ToString())
            parser.HasFieldsEnclosedInQuotes = quote <> Nothing
            If parser.EndOfData Then Return False
            Dim header() As String = parser.ReadFields()
            Dim rows As New List(Of Object())()
            While Not parser.EndOfData
                rows.Add(parser.ReadFields())
            End While
            Return Fill(table, header, rows)
        End Function

        ''' <summary>Adds one row per value list; a header names a column of the table, case ignored.</summary>
        Friend Shared Function Fill(ByVal table As DataTable, ByVal header() As String, ByVal rows As IEnumerable(Of Object())) As Boolean
            Dim columns() As DataColumn = header.Select(Function(h) table.Columns((h & "").TrimStart("#"c).Trim())).ToArray()
            Dim loaded As Boolean = False
            For Each values As Object() In rows
                Dim row As DataRow = table.NewRow()
                For i As Integer = 0 To Math.Min(values.Length, columns.Length) - 1
                    If columns(i) IsNot Nothing AndAlso Convert.ToString(values(i)).Trim() <> "" Then row(columns(i)) = values(i)
                Next
                table.Rows.Add(row)
                loaded = True
            Next
            Return loaded
        End Function
    End Class

    Public Class ExcelFile
        ''' <summary>Each sheet becomes a table of all its rows, the header row included as row 0.</summary>
        Public Shared Function ImportWorkbook(ByVal fileName As String) As DataSet
            Dim workbook As New DataSet()
            Using stream As System.IO.Stream = System.IO.File.OpenRead(fileName), reader As IExcelDataReader = ExcelReaderFactory.CreateReader(stream)
                Do
                    Dim sheet As DataTable = workbook.Tables.Add(reader.Name)
                    While reader.Read()
                        While sheet.Columns.Count < reader.FieldCount
                            sheet.Columns.Add("F" & (sheet.Columns.Count + 1), GetType(Object))
                        End While
                        sheet.Rows.Add(Enumerable.Range(0, reader.FieldCount).Select(Function(i) reader.GetValue(i)).ToArray())
                    End While
                Loop While reader.NextResult()
            End Using
            Return workbook
        End Function

        ''' <summary>A sheet named like a format table fills that table.</summary>
        Public Shared Function LoadWorkbook(ByVal fileName As String, ByVal Efd As EddFormatDefinition) As Boolean
            Dim loaded As Boolean = False
            For Each sheet As DataTable In ImportWorkbook(fileName).Tables
                If Efd.Tables.Contains(sheet.TableName) AndAlso sheet.Rows.Count > 0 Then
                    Dim header() As String = sheet.Rows(0).ItemArray.Select(Function(v) Convert.ToString(v)).ToArray()
                    loaded = TextFile.Fill(Efd.Tables(sheet.TableName), header, sheet.Rows.Cast(Of DataRow)().Skip(1).Select(Function(r) r.ItemArray)) Or loaded
                End If
            Next
            Return loaded
        End Function
    End Class

    Public Class XmlFile
        ''' <summary>Each element named like a format table is a row; its child elements are the values.</summary>
        Public Shared Function LoadFile(ByVal fileName As String, ByVal Efd As EddFormatDefinition) As Boolean
            Dim loaded As Boolean = False
            For Each element As XElement In XDocument.Load(fileName).Root.Elements()
                If Efd.Tables.Contains(element.Name.LocalName) Then
                    Dim values As List(Of XElement) = element.Elements().ToList()
                    loaded = TextFile.Fill(Efd.Tables(element.Name.LocalName), values.Select(Function(v) v.Name.LocalName).ToArray(), {values.Select(Function(v) CObj(v.Value)).ToArray()}) Or loaded
                End If
            Next
            Return loaded
        End Function
    End Class

    Public Class ZipFile
        ''' <summary>Entries named table.txt (tab-delimited) or table.csv fill that table.</summary>
        Public Shared Function LoadFile(ByVal fileName As String, ByVal Efd As EddFormatDefinition) As Boolean
            Dim loaded As Boolean = False
            Using archive As System.IO.Compression.ZipArchive = System.IO.Compression.ZipFile.OpenRead(fileName)
                For Each entry As System.IO.Compression.ZipArchiveEntry In archive.Entries
                    Dim name As String = System.IO.Path.GetFileNameWithoutExtension(entry.Name)
                    Dim csv As Boolean = entry.Name.ToLower().EndsWith(".csv")
                    If Efd.Tables.Contains(name) AndAlso (csv OrElse entry.Name.ToLower().EndsWith(".txt")) Then
                        Using parser As New TextFieldParser(entry.Open())
                            loaded = TextFile.Load(parser, Efd.Tables(name), If(csv, ","c, ChrW(9)), If(csv, """"c, Nothing)) Or loaded
                        End Using
                    End If
                Next
            End Using
            Return loaded
        End Function
    End Class

    Public Class MdbFile
        ''' <summary>An Access table named like a format table fills it, read through mdbtools.</summary>
        Public Shared Function LoadDatabase(ByVal fileName As String, ByVal Efd As EddFormatDefinition) As Boolean
            Dim loaded As Boolean = False
            For Each name As String In Run("mdb-tables", "-1", fileName).Split({ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
                If Efd.Tables.Contains(name.Trim()) Then
                    Using parser As New TextFieldParser(New System.IO.StringReader(Run("mdb-export", fileName, name.Trim())))
                        loaded = TextFile.Load(parser, Efd.Tables(name.Trim()), ","c, """"c) Or loaded
                    End Using
                End If
            Next
            Return loaded
        End Function

        Private Shared Function Run(ByVal program As String, ByVal ParamArray arguments() As String) As String
            Dim start As New ProcessStartInfo(program, String.Join(" ", arguments.Select(Function(a) """" & a.Replace("""", "\""") & """"))) With {
                .UseShellExecute = False, .RedirectStandardOutput = True}
            Using runner As Process = Process.Start(start)
                Dim output As String = runner.StandardOutput.ReadToEnd()
                runner.WaitForExit()
                If runner.ExitCode <> 0 Then Throw New System.IO.IOException(program & " failed")
                Return output
            End Using
        End Function
    End Class

End Namespace

' Stand-in for the host program's library EarthSoft.EDP: not the host's code. It holds only the
' members that the handler calls, written from what its callers show (see README.md).
Imports EarthSoft.Common.Data

Namespace EarthSoft.EDP

    ''' <summary>Codes 1 to 20 are the handler's own messages; the host's codes lie above them.</summary>
    Public Enum EddErrors
        AtLeastOneOf = 1
        SampleNoChild = 4
        RepDetLimitRequired = 5
        ResultValueRequired = 6
        SysLocRequired = 8
        BeforeSampleDate = 9
        DateTimeBeforeSample = 9
        SampleParentRelation = 10
        GreaterThanZero = 12
        SampleNotLocation = 13
        GeoSampleNotLocation = 14
        AnyLocationHasParent = 15
        LabQC = 16
        NotRequiredIfNotDry = 17
        UnitCheck = 18
        RetainIfDBValue = 19
        SubfacilityCheck = 20
        UniqueSample = 21
        AllFilled = 22
        ValidQualifier = 23
        DataProviderRequired = 24
        ParentSampleRelationship = 25
        InvalidFieldValue = 26
    End Enum

    ''' <summary>The base of a format handler. Errors live in ADO.NET's own slots, one line per code.</summary>
    Public MustInherit Class EddCustomHandler

        Public Overridable Function ErrorMessage(ByVal err As EddErrors) As String
            Return [Enum].GetName(GetType(EddErrors), err)
        End Function

        Public Overridable Sub AddDataHandlers(ByRef Efd As EddFormatDefinition)
        End Sub

        Public Overridable Sub Grid_AfterCellUpdate(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
        End Sub

        Public Overridable Sub Grid_ClickCellButton(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
        End Sub

        Public Overridable Sub SetupOpenFileDialog(ByVal dialog As Object, ByVal FormatName As String)
        End Sub

        Public Overridable Function Open(ByVal filename As String, ByRef Efd As EddFormatDefinition, Optional ByVal tablename As String = "") As Boolean
            Return False
        End Function

        Public Sub AddError(ByVal row As DataRow, ByVal err As EddErrors)
            row.RowError = Edit(row.RowError, ErrorMessage(err), True)
        End Sub

        Public Sub AddError(ByVal row As DataRow, ByVal column As DataColumn, ByVal err As EddErrors)
            row.SetColumnError(column, Edit(row.GetColumnError(column), ErrorMessage(err), True))
        End Sub

        Public Sub RemoveError(ByVal row As DataRow, ByVal err As EddErrors)
            row.RowError = Edit(row.RowError, ErrorMessage(err), False)
        End Sub

        Public Sub RemoveError(ByVal row As DataRow, ByVal column As DataColumn, ByVal err As EddErrors)
            row.SetColumnError(column, Edit(row.GetColumnError(column), ErrorMessage(err), False))
        End Sub

        Private Shared Function Edit(ByVal text As String, ByVal line As String, ByVal add As Boolean) As String
            Dim lines As List(Of String) = text.Split(ControlChars.Lf).Where(Function(l) l <> "").ToList()
            lines.Remove(line)
            If add Then lines.Add(line)
            Return String.Join(ControlChars.Lf, lines)
        End Function
    End Class

    ''' <summary>The format's tables, built from a DataSet schema; no constraint is enforced.</summary>
    Public Class EddFormatDefinition
        Inherits DataSet

        Public Property Package As EddPackage
        Public Property CommentIndicator As New List(Of String) From {"#"}
        Public Property EddFilename As String = ""

        Public Sub New(ByVal fileName As String, ByVal package As EddPackage)
            Me.Package = package
            Dim schema As New DataSet()
            schema.ReadXmlSchema(fileName)
            DataSetName = schema.DataSetName
            EnforceConstraints = False
            For Each source As DataTable In schema.Tables
                Dim table As New EddTable(source.TableName)
                For Each sourceColumn As DataColumn In source.Columns
                    Dim column As New EddColumn(sourceColumn.ColumnName, sourceColumn.DataType)
                    ' A lookup is written "table.sort column"; it is made when the package holds the table.
                    Dim lookup() As String = CStr(sourceColumn.ExtendedProperties("lookup") & "").Split("."c)
                    If lookup.Length = 2 AndAlso package.Tables.Contains(lookup(0)) Then
                        column.Lookup = New EddLookup(package.Tables(lookup(0)), lookup(1))
                    End If
                    table.Columns.Add(column)
                Next
                Tables.Add(table)
            Next
            For Each source As DataRelation In schema.Relations
                Dim parent As EddTable = GetTable(source.ParentTable.TableName)
                Dim child As EddTable = GetTable(source.ChildTable.TableName)
                Dim parentColumns() As DataColumn = source.ParentColumns.Select(Function(c) parent.Columns(c.ColumnName)).ToArray()
                Dim childColumns() As DataColumn = source.ChildColumns.Select(Function(c) child.Columns(c.ColumnName)).ToArray()
                Dim relation As New EddRelation(New DataRelation(source.RelationName, parentColumns, childColumns, False), parentColumns, childColumns)
                child.ParentRelations.Add(relation)
                parent.ChildRelations.Add(relation)
            Next
        End Sub

        Public Function GetTable(ByVal name As String) As EddTable
            Return CType(Tables(name), EddTable)
        End Function
    End Class

    Public Class EddTable
        Inherits DataTable

        Public Shadows ReadOnly Property ParentRelations As New EddRelationCollection()
        Public Shadows ReadOnly Property ChildRelations As New EddRelationCollection()

        Public Sub New(ByVal name As String)
            MyBase.New(name)
        End Sub

        Public Sub InitializeLoad()
            BeginLoadData()
        End Sub

        Public Sub FinalizeLoad()
            EndLoadData()
        End Sub
    End Class

    Public Class EddColumn
        Inherits DataColumn

        Public Property Lookup As EddLookup
        Public Property ParentRelations As EddRelationCollection

        Public Sub New(ByVal name As String, ByVal type As Type)
            MyBase.New(name, type)
        End Sub
    End Class

    ''' <summary>A reference table sorted on the key that FindRows searches.</summary>
    Public Class EddLookup
        Inherits DataView

        Public Sub New(ByVal table As DataTable, ByVal sort As String)
            MyBase.New(table, "", sort, DataViewRowState.CurrentRows)
        End Sub
    End Class

    ''' <summary>Ties rows by value, matching columns by name; never through DataSet.Relations.</summary>
    Public Class EddRelation
        Public ReadOnly Property RelationName As String
        Public ReadOnly Property ParentTable As DataTable
        Private ReadOnly childTable As DataTable
        Private ReadOnly parentNames, childNames As String()

        Public Sub New(ByVal relation As DataRelation, ByVal parentColumns() As DataColumn, ByVal childColumns() As DataColumn)
            RelationName = relation.RelationName
            parentTable = parentColumns(0).Table
            childTable = childColumns(0).Table
            parentNames = parentColumns.Select(Function(c) c.ColumnName).ToArray()
            childNames = childColumns.Select(Function(c) c.ColumnName).ToArray()
        End Sub

        Public Function GetParentRow(ByVal row As DataRow) As DataRow
            Return Matching(ParentTable, parentNames, row, childNames).FirstOrDefault()
        End Function

        Public Function GetChildRows(ByVal row As DataRow) As DataRow()
            Return Matching(childTable, childNames, row, parentNames).ToArray()
        End Function

        Private Shared Function Matching(ByVal table As DataTable, ByVal names() As String, ByVal row As DataRow, ByVal keyNames() As String) As IEnumerable(Of DataRow)
            Dim values() As Object = keyNames.Select(Function(n) row(n)).ToArray()
            If values.Any(Function(v) v Is DBNull.Value) Then Return New DataRow() {}
            Return table.Rows.Cast(Of DataRow)().Where(Function(r) r.RowState <> DataRowState.Deleted AndAlso
                names.Select(Function(n, i) r(n).Equals(values(i))).All(Function(same) same))
        End Function
    End Class

    Public Class EddRelationCollection
        Private ReadOnly relations As New Dictionary(Of String, EddRelation)()

        Default Public ReadOnly Property Item(ByVal name As String) As EddRelation
            Get
                Dim relation As EddRelation = Nothing
                relations.TryGetValue(name, relation)
                Return relation
            End Get
        End Property

        Public Sub Add(ByVal relation As EddRelation)
            relations(relation.RelationName) = relation
        End Sub

        Public Sub Remove(ByVal name As String)
            relations.Remove(name)
        End Sub
    End Class

    ''' <summary>Every table of database.sql with its keys, filled from the connection's database or left empty.</summary>
    Public Class EddPackage
        Inherits DataSet

        Public ReadOnly Property Connection As Connection

        Public Sub New(Optional ByVal connection As Connection = Nothing)
            Me.Connection = connection
            Dim database As Mono.Data.Sqlite.SqliteConnection = If(connection Is Nothing, EarthSoft.Common.Data.Connection.OpenDatabase(":memory:"), connection.Database)
            Dim names As New List(Of String)()
            Using command As New Mono.Data.Sqlite.SqliteCommand("SELECT name FROM sqlite_master WHERE type = 'table'", database)
                Using reader As IDataReader = command.ExecuteReader()
                    While reader.Read()
                        names.Add(reader.GetString(0))
                    End While
                End Using
            End Using
            For Each name As String In names
                Using adapter As New Mono.Data.Sqlite.SqliteDataAdapter("SELECT * FROM " & name, database)
                    adapter.MissingSchemaAction = MissingSchemaAction.AddWithKey
                    adapter.Fill(Me, name)
                End Using
            Next
            If connection Is Nothing Then database.Dispose()
        End Sub
    End Class

End Namespace

Namespace EarthSoft.EDP.Checks

    Public Class Result
        Private ReadOnly owner As EddCustomHandler

        Public Sub New(ByVal owner As EddCustomHandler)
            Me.owner = owner
        End Sub

        ''' <summary>Flags ValidQualifier when the value holds a letter that rt_qualifier lacks.</summary>
        Public Sub VerifyQualifiers(ByVal e As DataColumnChangeEventArgs)
            Dim qualifiers As DataTable = CType(e.Row.Table.DataSet, EddFormatDefinition).Package.Tables("rt_qualifier")
            If e.Row(e.Column).ToString().Any(Function(c) Char.IsLetter(c) AndAlso qualifiers.Rows.Find(c.ToString()) Is Nothing) Then
                owner.AddError(e.Row, e.Column, EddErrors.ValidQualifier)
            Else
                owner.RemoveError(e.Row, e.Column, EddErrors.ValidQualifier)
            End If
        End Sub
    End Class

End Namespace

Imports EarthSoft.EDP

''' <summary>Joins the handler as the host does: format definition, package, handler, AddDataHandlers.</summary>
Public Class Host
    Public ReadOnly Efd As EddFormatDefinition
    Public ReadOnly Handler As New EPAR9Handler()

    Public Sub New(Optional ByVal connection As EarthSoft.Common.Data.Connection = Nothing)
        Efd = New EddFormatDefinition(System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "EPAR9.xsd"), New EddPackage(connection))
        Handler.AddDataHandlers(Efd)
    End Sub

    Public Function T(ByVal name As String) As DataTable
        Return Efd.Tables(name)
    End Function

    ''' <summary>Adds a row to the table, setting the values one by one as a user would.</summary>
    Public Function Add(ByVal table As String, ByVal ParamArray values() As String) As DataRow
        Dim row As DataRow = T(table).NewRow()
        T(table).Rows.Add(row)
        For i As Integer = 0 To values.Length - 1 Step 2
            row(values(i)) = values(i + 1)
        Next
        Return row
    End Function

    Public Function Text(ByVal code As EddErrors) As String
        Return Handler.ErrorMessage(code)
    End Function
End Class


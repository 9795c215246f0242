' Stand-in for the maker's velvovoGcoConnector2022 library (see README): reads a spreadsheet through the
' ExcelDataReader package. Written from its callers only.
Imports System.IO
Imports ExcelDataReader

''' <summary>
''' Reads one sheet of an .xls or .xlsx file as a DataTable. The first row gives the column names,
''' with "." replaced by "#"; a column whose values are all of one type gets that type.
''' </summary>
Public Class XclDataReader

    Public Property FileName As String

    ''' <summary>The sheet named <paramref name="sheet"/>, or the first one when it is "".</summary>
    Public Function ReadDataFile(sheet As String) As DataTable
        Dim rows As New List(Of Object())
        Dim names As New List(Of String)
        Using stream As FileStream = File.Open(FileName, FileMode.Open, FileAccess.Read)
            Using reader As IExcelDataReader = ExcelReaderFactory.CreateReader(stream)
                Do While sheet <> "" AndAlso Not String.Equals(reader.Name, sheet, StringComparison.OrdinalIgnoreCase)
                    If Not reader.NextResult() Then Throw New ArgumentException("Folha <" & sheet & "> não existe em " & FileName)
                Loop
                If reader.Read() Then
                    For i As Integer = 0 To reader.FieldCount - 1
                        names.Add(Convert.ToString(reader.GetValue(i)).Trim().Replace(".", "#"))
                    Next
                End If
                Do While reader.Read()
                    Dim values(names.Count - 1) As Object
                    For i As Integer = 0 To Math.Min(names.Count, reader.FieldCount) - 1
                        values(i) = reader.GetValue(i)
                    Next
                    If values.Any(Function(v) v IsNot Nothing AndAlso Convert.ToString(v).Trim() <> "") Then rows.Add(values)
                Loop
            End Using
        End Using
        Dim dt As New DataTable(sheet)
        For i As Integer = 0 To names.Count - 1
            Dim types = rows.Where(Function(r) r(i) IsNot Nothing).Select(Function(r) r(i).GetType()).Distinct().ToList()
            dt.Columns.Add(names(i), If(types.Count = 1, types(0), GetType(String)))
        Next
        For Each values As Object() In rows
            Dim row As DataRow = dt.NewRow()
            For i As Integer = 0 To names.Count - 1
                row(i) = If(values(i), CObj(DBNull.Value))
            Next
            dt.Rows.Add(row)
        Next
        Return dt
    End Function
End Class

Imports System.IO.Compression
Imports quataLia

' The providers share GcHlpDb's connection fields (Shared), so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Input that the tests make: a folder, a company database, a spreadsheet, and a run of the library's example.</summary>
Public Module TestData

    Public Function NewFolder() As String
        ' A GUID in "N" format makes every folder name unique, so tests never see each other's
        ' files; nothing here deletes the folder.
        Dim dir As String = Path.Combine(Path.GetTempPath(), "quataLia-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Return dir
    End Function

    ''' <summary>Writes company <paramref name="name"/> in <paramref name="folder"/>; each row is "TABLE:COLUMN=value;COLUMN=value".</summary>
    Public Sub WriteDb(folder As String, name As String, ParamArray rows As String())
        ' "CLIENTES:CODIGO=C1;NOME=Loja" becomes a CLIENTES element with CODIGO and NOME children
        ' under BaseDados; ReadDb's ReadXml turns each element name into a table.
        Dim db As New XElement("BaseDados")
        For Each r As String In rows
            ' Split only at the first colon, so values may contain colons; every row needs one, or
            ' parts(1) throws.
            Dim parts As String() = r.Split(New Char() {":"c}, 2)
            Dim row As New XElement(parts(0))
            For Each kv As String In parts(1).Split(";"c)
                ' Key and value are split at the first "=", so "Armazem=" gives an empty element;
                ' a pair with no "=" makes Substring(0, -1) throw, and values cannot contain ";".
                row.Add(New XElement(kv.Substring(0, kv.IndexOf("="c)), kv.Substring(kv.IndexOf("="c) + 1)))
            Next
            db.Add(row)
        Next
        ' Save replaces any earlier file of that name, so each call rewrites the whole company.
        db.Save(Path.Combine(folder, name & ".xml"))
    End Sub

    ''' <summary>Reads back a company database that the providers wrote.</summary>
    Public Function ReadDb(folder As String, name As String) As DataSet
        Dim ds As New DataSet
        ' With the schema inferred, every column is read as a string, and a table with no element
        ' is absent (Nothing) rather than empty.
        ds.ReadXml(Path.Combine(folder, name & ".xml"))
        Return ds
    End Function

    ''' <summary>Writes a one-sheet .xlsx; a cell that reads as a number is stored as one.</summary>
    Public Sub WriteXlsx(file As String, sheet As String, ParamArray rows As String()())
        ' The package holds the fewest parts a reader needs: content types, root relationship, a
        ' workbook naming one sheet, the workbook's relationship and sheet1.
        Const main As String = "http://schemas.openxmlformats.org/spreadsheetml/2006/main"
        Const rels As String = "http://schemas.openxmlformats.org/package/2006/relationships"
        Const offRel As String = "http://schemas.openxmlformats.org/officeDocument/2006/relationships"
        Dim data As New XElement(XName.Get("sheetData", main))
        For Each r As String() In rows
            Dim row As New XElement(XName.Get("row", main))
            For i As Integer = 0 To r.Length - 1
                ' Column letter from the cell index and row number from rows already added, so the
                ' third cell of the second row is "C2"; letters cover only columns A to Z.
                Dim cell As New XElement(XName.Get("c", main), New XAttribute("r", Chr(65 + i) & (data.Elements.Count + 1)))
                Dim n As Double
                ' The invariant culture decides: "2.5" is stored as a number, while "15-12-2026",
                ' "1.234,50" and "" become inline text.
                If Double.TryParse(r(i), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, n) Then
                    cell.Add(New XElement(XName.Get("v", main), r(i)))
                Else
                    cell.Add(New XAttribute("t", "inlineStr"), New XElement(XName.Get("is", main), New XElement(XName.Get("t", main), r(i))))
                End If
                row.Add(cell)
            Next
            data.Add(row)
        Next
        ' The ids chain root .rels to the workbook and rId1 to sheet1; the sheet name goes into
        ' the XML unescaped, so it must not hold quotes or ampersands.
        Dim parts As New Dictionary(Of String, String) From {
            {"[Content_Types].xml", "<Types xmlns=""http://schemas.openxmlformats.org/package/2006/content-types""><Default Extension=""rels"" ContentType=""application/vnd.openxmlformats-package.relationships+xml""/><Default Extension=""xml"" ContentType=""application/xml""/><Override PartName=""/xl/workbook.xml"" ContentType=""application/vnd.openxmlformats-officedocument.spreadsheetml.sheet.main+xml""/><Override PartName=""/xl/worksheets/sheet1.xml"" ContentType=""application/vnd.openxmlformats-officedocument.spreadsheetml.worksheet+xml""/></Types>"},
            {"_rels/.rels", "<Relationships xmlns=""" & rels & """><Relationship Id=""rId1"" Type=""" & offRel & "/officeDocument"" Target=""xl/workbook.xml""/></Relationships>"},
            {"xl/workbook.xml", "<workbook xmlns=""" & main & """ xmlns:r=""" & offRel & """><sheets><sheet name=""" & sheet & """ sheetId=""1"" r:id=""rId1""/></sheets></workbook>"},
            {"xl/_rels/workbook.xml.rels", "<Relationships xmlns=""" & rels & """><Relationship Id=""rId1"" Type=""" & offRel & "/worksheet"" Target=""worksheets/sheet1.xml""/></Relationships>"},
            {"xl/worksheets/sheet1.xml", New XElement(XName.Get("worksheet", main), data).ToString()}}
        ' ZipFile.Open in Create mode refuses an existing file, so each spreadsheet needs a new
        ' path.
        Using zip As ZipArchive = ZipFile.Open(file, ZipArchiveMode.Create)
            For Each p In parts
                ' Each writer is disposed before the next CreateEntry, because a zip in Create
                ' mode allows only one open entry at a time.
                Using w As New StreamWriter(zip.CreateEntry(p.Key).Open())
                    w.Write(p.Value)
                End Using
            Next
        End Using
    End Sub

    ''' <summary>Runs <paramref name="provider"/> through the library's example with these settings; what it printed.</summary>
    Public Function RunExample(provider As Importer.CustumerProviders, folder As String, ParamArray settings As String()) As String
        Dim file As String = Path.Combine(folder, "settings.txt")
        ' One setting per line; the file is rewritten on each run, so settings from an earlier run
        ' in the same folder do not linger.
        IO.File.WriteAllLines(file, settings)
        Dim output As New StringWriter
        quataLiaExample.Program.Run(provider, file, output)
        Return output.ToString()
    End Function
End Module

Imports quataLia

Public Class PelletraInventarioTests

    ''' <summary>
    ''' ExtraParam01 to 07 name the sheet headings for code, quantity, price, warehouse, lot,
    ''' supplier lot and validity. ExtraParam08 and 09 give document type INV and series 1, which
    ''' the log shows as INV/1/1, and Book names the sheet.
    ''' </summary>
    Private Function Settings(folder As String, xlsx As String) As String()
        Return {"DataSource=" & xlsx, "Book=Contagem", "BDServer=" & folder, "BDDataBase=EMP", "XGCOEmpresa=EMP", "XGCOLogin=admin",
                "ExtraParam01=Codigo Artigo", "ExtraParam02=Quantidade", "ExtraParam03=Preco", "ExtraParam04=Armazem",
                "ExtraParam05=Lote", "ExtraParam06=LoteForn", "ExtraParam07=Validade", "ExtraParam08=INV", "ExtraParam09=1",
                "ExtraParam10=S1", "ExtraParam11=15-12-2026"}
    End Function

    Private Function NewCompany() As String
        Dim folder As String = NewFolder()
        ' INV is seeded with TIPOTERCEIRO=0, and the count rows use only A1 and A2.
        WriteDb(folder, "EMP", "TIPOSDOC:CODIGO=INV;TIPOTERCEIRO=0",
                "ARTIGOS:CODIGO=A1;NOME=Parafuso;UNIDADEV=UN;TAXAIVA=23", "ARTIGOS:CODIGO=A2;NOME=Porca;UNIDADEV=UN;TAXAIVA=23")
        Return folder
    End Function

    <Fact>
    Public Sub CountBecomesOneStockDocumentPricedFromFirstRow()
        Dim folder As String = NewCompany()
        Dim xlsx As String = Path.Combine(folder, "contagem.xlsx")
        ' A2 appears twice, in warehouses A01 and A02, with prices 1 and 9.
        WriteXlsx(xlsx, "Contagem", {"Codigo Artigo", "Quantidade", "Preco", "Armazem", "Lote", "LoteForn", "Validade"},
                  {"A1", "5", "2.5", "A01", "L1", "F1", "2027-01-01"},
                  {"A2", "3", "1", "A01", "L2", "F2", "2027-01-01"},
                  {"A2", "4", "9", "A02", "L3", "F3", "2027-01-01"})

        Dim out As String = RunExample(Importer.CustumerProviders.PelletraInventario, folder, Settings(folder, xlsx))

        Assert.Contains("Documento: INV/1/1", out)
        ' Lines sorted by NUMLINHA follow the sheet's row order.
        Dim lines = ReadDb(folder, "EMP").Tables("DOCGCLIN").Rows.Cast(Of DataRow)().OrderBy(Function(r) CInt(r("NUMLINHA"))).ToList()
        ' Each row is a line; both rows of A2 take the first one's price.
        Assert.Equal({"A1", "A2", "A2"}, lines.Select(Function(r) CStr(r("ARTIGO"))))
        ' Quantities and warehouses stay per row, so the two A2 rows are not merged.
        Assert.Equal({5.0, 3.0, 4.0}, lines.Select(Function(r) CDbl(r("QUANT"))))
        Assert.Equal({2.5, 1.0, 1.0}, lines.Select(Function(r) CDbl(r("PRUNIT"))))
        Assert.Equal({"A01", "A01", "A02"}, lines.Select(Function(r) CStr(r("ARMAZEM"))))
        ' The line description comes from the article's NOME in ARTIGOS, not from the sheet.
        Assert.Equal("Porca", lines(1)("DESCRICAO"))
    End Sub

    <Fact>
    Public Sub CodeColumnIsTheOneTheSettingsName()
        Dim folder As String = NewCompany()
        Dim xlsx As String = Path.Combine(folder, "contagem.xlsx")
        WriteXlsx(xlsx, "Contagem", {"Ref", "Quantidade", "Preco", "Armazem", "Lote", "LoteForn", "Validade"}, {"A1", "5", "2.5", "A01", "L1", "F1", "2027-01-01"})

        ' Only the code heading and ExtraParam01 change, to Ref; every other setting still names
        ' its column as before.
        Dim out As String = RunExample(Importer.CustumerProviders.PelletraInventario, folder,
                                       Settings(folder, xlsx).Select(Function(s) If(s.StartsWith("ExtraParam01="), "ExtraParam01=Ref", s)).ToArray())

        Assert.Contains("Documento: INV/1/1", out)
        Assert.Equal("A1", ReadDb(folder, "EMP").Tables("DOCGCLIN").Rows(0)("ARTIGO"))
    End Sub

    <Fact>
    Public Sub CountWithoutRowsIsRefused()
        Dim folder As String = NewCompany()
        Dim xlsx As String = Path.Combine(folder, "vazia.xlsx")
        ' A sheet with headings only.
        WriteXlsx(xlsx, "Contagem", {"Codigo Artigo", "Quantidade", "Preco", "Armazem", "Lote", "LoteForn", "Validade"})

        Dim out As String = RunExample(Importer.CustumerProviders.PelletraInventario, folder, Settings(folder, xlsx))

        ' The file is refused with its full path in the message, and no DOCGCCAB table is created.
        Assert.Contains("Ficheiro de leituras < " & xlsx & " > sem linhas válidas.", out)
        Assert.Null(ReadDb(folder, "EMP").Tables("DOCGCCAB"))
    End Sub
End Class

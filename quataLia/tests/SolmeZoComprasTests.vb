Imports quataLia

Public Class SolmeZoComprasTests

    Private mFolder As String
    ''' <summary>
    ''' Header of the discount column, passed as ExtraParam05; a test sets it to "" before Run so
    ''' that the provider is given no discount column.
    ''' </summary>
    Private mDesconto As String = "Desc"

    Private Function Run(ParamArray rows As String()()) As String
        mFolder = NewFolder()
        ' VFC has third-party type 1, so the document's third party is looked up as a supplier;
        ' R-77 is mapped to A2 for F1 and to A1 for F9, so a reference lookup must take the
        ' supplier into account.
        WriteDb(mFolder, "EMP", "TIPOSDOC:CODIGO=VFC;TIPOTERCEIRO=1", "FORNECEDORES:CODIGO=F1;NOME=SolmeZo;DESCCOM=7",
                "ARTIGOS:CODIGO=A1;NOME=Cimento;UNIDADEV=SC;TAXAIVA=23", "ARTIGOS:CODIGO=A2;NOME=Areia;UNIDADEV=M3;TAXAIVA=23",
                "ARTIGOSFORNECEDOR:ARTIGO=A2;FORNECEDOR=F1;REFFORN=R-77", "ARTIGOSFORNECEDOR:ARTIGO=A1;FORNECEDOR=F9;REFFORN=R-77")
        Dim xlsx As String = Path.Combine(mFolder, "fornecedor.xlsx")
        ' The header names match ExtraParam01 to ExtraParam05, which tell the provider which
        ' columns hold code, supplier reference, quantity, price and discount.
        WriteXlsx(xlsx, "Encomenda", {New String() {"Codigo", "Ref Forn", "Qtd", "Preco", "Desc"}}.Concat(rows).ToArray())
        ' ExtraParam06 and 07 give type VFC and series 1 (the printed VFC/1/1), ExtraParam09 gives
        ' supplier F1 (TERCEIRO) and ExtraParam11 gives A01, the warehouse expected on article
        ' lines.
        Return RunExample(Importer.CustumerProviders.SolmeZoCompras, mFolder, "DataSource=" & xlsx, "Book=Encomenda", "BDServer=" & mFolder,
                          "BDDataBase=EMP", "XGCOEmpresa=EMP", "XGCOLogin=admin", "ExtraParam01=Codigo", "ExtraParam02=Ref Forn",
                          "ExtraParam03=Qtd", "ExtraParam04=Preco", "ExtraParam05=" & mDesconto, "ExtraParam06=VFC", "ExtraParam07=1",
                          "ExtraParam08=S1", "ExtraParam09=F1", "ExtraParam10=<NOVO>", "ExtraParam11=A01")
    End Function

    <Fact>
    Public Sub SheetBecomesOnePurchaseDocumentWithDescriptionLine()
        ' Row 2 has only the reference R-77, which should resolve to A2 through F1's mapping and
        ' not to A1 through F9's; row 3 has quantity 0 and is expected to produce no line.
        Dim out As String = Run({"A1", "", "10", "2.5", "5"}, {"", "R-77", "4", "1.25", "0"}, {"A2", "", "0", "9", "0"})

        Assert.Contains("Documento: VFC/1/1", out)
        Dim db As DataSet = ReadDb(mFolder, "EMP")
        Assert.Equal("F1", db.Tables("DOCGCCAB").Rows(0)("TERCEIRO"))
        Dim lines = db.Tables("DOCGCLIN").Select("", "NUMLINHA")
        Assert.StartsWith("Importação em ", CStr(lines(0)("DESCRICAO")))
        ' The leading description line has no article and zero figures; article lines follow in
        ' sheet order, so A2 at 4 × 1,25 comes from the reference-only row.
        Assert.Equal({"/0/0/0", "A1/10/2,5/5", "A2/4/1,25/0"},
                     lines.Select(Function(r) r("ARTIGO") & "/" & r("QUANT") & "/" & r("PRUNIT") & "/" & r("TAXADESCONTO")))
        Assert.Equal({"", "A01", "A01"}, lines.Select(Function(r) CStr(r("ARMAZEM"))))
    End Sub

    <Fact>
    Public Sub WithoutDiscountColumnLinesTakeTheSupplierDiscount()
        ' Must be set before Run, which reads it; with no discount column, A1's line is expected
        ' to take F1's DESCCOM of 7 instead of the sheet's 5.
        mDesconto = ""
        Dim out As String = Run({"A1", "", "10", "2.5", "5"})

        Assert.Contains("Documento: VFC/1/1", out)
        Assert.Equal("7", ReadDb(mFolder, "EMP").Tables("DOCGCLIN").Select("ARTIGO='A1'")(0)("TAXADESCONTO").ToString)
    End Sub

    <Fact>
    Public Sub PriceThatDoesNotReadIsReportedWithItsRow()
        ' "1.234,50" does not parse with the invariant culture, so WriteXlsx stores it as text;
        ' row 2 has an empty price.
        Dim out As String = Run({"A1", "", "10", "1.234,50", "0"}, {"A2", "", "1", "", "0"})

        ' Row numbers count data rows only, so the first row after the header is line <1>.
        Assert.Contains("Erro: Preço <1.234,50> inválido. Na linha <1> do ficheiro a importar.", out)
        Assert.DoesNotContain("linha <2>", out)
        ' A bad price refuses the whole sheet: no document header is written.
        Assert.Null(ReadDb(mFolder, "EMP").Tables("DOCGCCAB"))
    End Sub

    <Fact>
    Public Sub UnknownCodeIsReportedWithItsRow()
        ' ZZ9 is not among the seeded articles; although row 1 is valid, no partial document is
        ' expected.
        Dim out As String = Run({"A1", "", "10", "2.5", "0"}, {"ZZ9", "", "1", "1", "0"})

        Assert.Contains("Erro: Código artigo (SolmeZo) <ZZ9> não existe. Na linha <2> do ficheiro a importar.", out)
        Assert.Null(ReadDb(mFolder, "EMP").Tables("DOCGCCAB"))
    End Sub
End Class

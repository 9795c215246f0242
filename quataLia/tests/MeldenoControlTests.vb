Imports quataLia

Public Class MeldenoControlTests

    ''' <summary>
    ''' Column headings of the receptions sheet; every row passed to Run must follow this order.
    ''' </summary>
    Private Shared ReadOnly Header As String() = {"Data", "No. Docum.", "Fornecedor", "Artigo", "Quantd.", "Unid.", "Preço Un.", "Armaz.", "Acidez", "Kgs Azeite", "Total"}

    Private Function Run(folder As String, ParamArray rows As String()()) As String
        Dim xlsx As String = Path.Combine(folder, "recepcoes.xlsx")
        WriteXlsx(xlsx, "Recepcoes", {Header}.Concat(rows).ToArray())
        ' ExtraParam01 gives the document as CMP series 1, and ExtraParam03 names AGUA, the
        ' article that takes the leftover amount.
        Return RunExample(Importer.CustumerProviders.MeldenoControl, folder, "DataSource=" & xlsx, "BDServer=" & folder, "BDDataBase=EMP",
                          "XGCOEmpresa=EMP", "XGCOLogin=admin", "ExtraParam01=CMP,1", "ExtraParam02=S1", "ExtraParam03=AGUA")
    End Function

    Private Function NewCompany(ParamArray more As String()) As String
        Dim folder As String = NewFolder()
        ' Supplier codes are five digits, while the sheet gives 42 and 43; the first test expects
        ' TERCEIRO 00042.
        WriteDb(folder, "EMP", {"TIPOSDOC:CODIGO=CMP;TIPOTERCEIRO=1", "FORNECEDORES:CODIGO=00042;NOME=Olival", "FORNECEDORES:CODIGO=00043;NOME=Quinta",
                "ARTIGOS:CODIGO=AZT;NOME=Azeitona;UNIDADEV=KG;TAXAIVA=6", "ARTIGOS:CODIGO=AGUA;NOME=Acerto;UNIDADEV=UN;TAXAIVA=6"}.Concat(more).ToArray())
        Return folder
    End Function

    <Fact>
    Public Sub ReceiptsBecomePurchaseDocumentsWithTheirNumbersAndLeftoverLine()
        Dim folder As String = NewCompany()

        ' For 101, 2345.67 / 1000 = 2.34567 gives unit price 2.345, three decimals cut without
        ' rounding, and the 0.67 not covered by 1000 x 2.345 goes onto one AGUA unit. For 102, 250
        ' / 100 = 2.5 leaves nothing, so there is no extra line. The Preço Un. column plays no
        ' part.
        Dim out As String = Run(folder, {"15-12-2026", "101", "42", "AZT", "1000", "KG", "2.3", "1", "0.3", "180", "2345.67"},
                                {"15-12-2026", "102", "43", "AZT", "100", "KG", "2.5", "1", "0.5", "15", "250"})

        Assert.Contains("Documento: CMP/1/101", out)
        Assert.Contains("Documento: CMP/1/102", out)
        Dim db As DataSet = ReadDb(folder, "EMP")
        Dim lines = db.Tables("DOCGCLIN").Rows.Cast(Of DataRow)().OrderBy(Function(r) CInt(r("NNUMDOC")) * 100 + CInt(r("NUMLINHA"))).ToList()
        Assert.Equal({"101/AZT/1000/2,345", "101/AGUA/1/0,67", "102/AZT/100/2,5"},
                     lines.Select(Function(r) r("NNUMDOC") & "/" & r("ARTIGO") & "/" & r("QUANT") & "/" & r("PRUNIT")))
        ' Warehouse 1 from the sheet is stored as 001.
        Assert.Equal("001", lines(0)("ARMAZEM"))
        Dim cab As DataRow = db.Tables("DOCGCCAB").Select("NNUMDOC=101")(0)
        Assert.Equal("00042", cab("TERCEIRO"))
        Dim livres = db.Tables("DOCGCCABCPLIVRES").Rows.Cast(Of DataRow)().OrderBy(Function(r) CInt(r("NDOC")))
        ' Acidez and Kgs Azeite land in free fields CL01 and CL02, one row per document.
        Assert.Equal({"101:0,3/180", "102:0,5/15"}, livres.Select(Function(r) r("NDOC") & ":" & r("CL01") & "/" & r("CL02")))
    End Sub

    <Fact>
    Public Sub RowsOfOneReceiptMakeOneDocument()
        Dim folder As String = NewCompany()

        ' Both rows carry number 101, so they share one header; their warehouses 1 and 2 become
        ' 001 and 002.
        Dim out As String = Run(folder, {"15-12-2026", "101", "42", "AZT", "100", "KG", "", "1", "0.3", "18", "250"},
                                {"15-12-2026", "101", "42", "AZT", "200", "KG", "", "2", "0.3", "36", "500"})

        ' The receipt is listed once and imports both rows.
        Assert.StartsWith("Importação de 1 documentos.", out)
        Assert.DoesNotContain("Erro", out)
        Dim db As DataSet = ReadDb(folder, "EMP")
        Assert.Equal(1, db.Tables("DOCGCCAB").Rows.Count)
        Assert.Equal({"001", "002"}, db.Tables("DOCGCLIN").Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("ARMAZEM"))))
    End Sub

    <Fact>
    Public Sub ReceiptNumberAlreadyInTheErpIsRefusedAndKept()
        ' CMP/1/101 already exists for supplier 00043; the refused import leaves that row
        ' untouched rather than overwriting it with 00042.
        Dim folder As String = NewCompany("DOCGCCAB:TPDOC=CMP;SERIE=1;NNUMDOC=101;ANO=2026;TERCEIRO=00043")

        Dim out As String = Run(folder, {"15-12-2026", "101", "42", "AZT", "100", "KG", "2.5", "1", "0.3", "15", "250"})

        Assert.Contains("Erro: Documento CMP/1/101/2026 já existe.", out)
        Assert.Equal("00043", ReadDb(folder, "EMP").Tables("DOCGCCAB").Rows(0)("TERCEIRO"))
    End Sub
End Class

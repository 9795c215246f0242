Imports quataLia

Public Class RondaEncFromPrimaveraTests

    ''' <summary>
    ''' Column names written as the sheet's first row; each row passed to Run must give its twelve
    ''' values in this order.
    ''' </summary>
    Private Shared ReadOnly Header As String() = {"Data", "TipoDoc", "NumDoc", "NumLinha", "Entidade", "Artigo", "Armazem", "Quantidade", "PrecUnit", "CONTRAMARCA", "Caixas", "Unidades"}

    ''' <summary>
    ''' Builds a fresh folder with company EMP (document type ECL, customer C1, articles A1 and A2),
    ''' writes the rows under Header into sheet "Encomendas", runs the provider and returns what it
    ''' printed.
    ''' </summary>
    Private Function Run(ParamArray rows As String()()) As String
        Dim folder As String = NewFolder()
        WriteDb(folder, "EMP", "TIPOSDOC:CODIGO=ECL;TIPOTERCEIRO=2", "CLIENTES:CODIGO=C1;NOME=Loja;VENDEDOR=V1;NCONTRIB=500100200",
                "ARTIGOS:CODIGO=A1;NOME=Pao;UNIDADEV=UN;TAXAIVA=6", "ARTIGOS:CODIGO=A2;NOME=Bolo;UNIDADEV=UN;TAXAIVA=13")
        Dim xlsx As String = Path.Combine(folder, "encomendas.xlsx")
        WriteXlsx(xlsx, "Encomendas", {Header}.Concat(rows).ToArray())
        ' Kept so a test can read EMP back after the run; xUnit makes a new class instance for
        ' each Fact, so the folder belongs to that test only.
        mFolder = folder
        ' The equivalence setting pairs spreadsheet type ENC with ECL series 1, which is why the
        ' tests expect documents printed as ECL/1/n.
        Return RunExample(Importer.CustumerProviders.RondaEncFromPrimavera, folder, "DataSource=" & xlsx, "BDServer=" & folder, "BDDataBase=EMP",
                          "XGCOEmpresa=EMP", "XGCOLogin=admin", "Equivalencia=ENC,,,S;ECL,1,,N,x")
    End Function
    Private mFolder As String

    <Fact>
    Public Sub OrdersBecomeSaleDocumentsNumberedNumDocWithExtensionRows()
        ' Rows 7/1 and 7/2 share NumDoc 7 and row 5/1 stands alone, so two documents are expected,
        ' each numbered with its NumDoc rather than by sheet order.
        Dim out As String = Run({"15-12-2026", "ENC", "7", "1", "C1", "A1", "A01", "12", "0.5", "CM-9", "2", "0"},
                                {"15-12-2026", "ENC", "7", "2", "C1", "A2", "A01", "2.5", "4", "CM-9", "0", "5"},
                                {"15-12-2026", "ENC", "5", "1", "C1", "A1", "A02", "6", "0.5", "", "1", "0"})

        Assert.Contains("Documento: ECL/1/5", out)
        Assert.Contains("Documento: ECL/1/7", out)
        Dim db As DataSet = ReadDb(mFolder, "EMP")
        Dim cab As DataRow = db.Tables("DOCGCCAB").Select("NNUMDOC=7")(0)
        ' "ENC-7" joins TipoDoc and NumDoc with a hyphen; V1 is not in the sheet but comes from
        ' customer C1's VENDEDOR in the seeded database.
        Assert.Equal({"C1", "ENC-7", "15-12-2026", "V1"}, {cab("TERCEIRO"), cab("VOSSONODOCUMENTO"), cab("DATA"), cab("VENDEDOR")})
        Dim lines = db.Tables("DOCGCLIN").Select("NNUMDOC=7", "NUMLINHA")
        ' The sheet's 0.5 and 2.5 are expected back as "0,5" and "2,5", with a comma decimal.
        Assert.Equal({"A1/12/0,5", "A2/2,5/4"}, lines.Select(Function(r) r("ARTIGO") & "/" & r("QUANT") & "/" & r("PRUNIT")))
        ' One extension header per document; document 5 had an empty CONTRAMARCA, so it reads
        ' "5:".
        Assert.Equal({"5:", "7:CM-9"}, db.Tables("RONDADOCGCCABEXT").Select("", "NNUMDOC").Select(Function(r) r("NNUMDOC") & ":" & r("CONTRAMARCA")))
        ' One extension line per sheet row, keyed by document and line number, carrying that row's
        ' Caixas and Unidades.
        Assert.Equal({"5/1:1/0", "7/1:2/0", "7/2:0/5"}, db.Tables("RONDADOCGCLINEXT").Select("", "NNUMDOC, NUMLINHA").
                     Select(Function(r) r("NNUMDOC") & "/" & r("NUMLINHA") & ":" & r("CAIXAS") & "/" & r("UNIDADES")))
    End Sub

    <Fact>
    Public Sub TipoDocWithoutRuleIsNotImported()
        ' ORC has no equivalence rule, since only ENC does, so the single document (ID 1) is
        ' refused.
        Dim out As String = Run({"15-12-2026", "ORC", "3", "1", "C1", "A1", "A01", "1", "0.5", "", "0", "1"})

        Assert.Contains("Erro: Documento com ID 1 não tem documento de equivalência. Não foi processado.", out)
        ' The table is Nothing rather than empty because the seed has no DOCGCCAB rows, so no such
        ' element exists for ReadXml to turn into a table.
        Assert.Null(ReadDb(mFolder, "EMP").Tables("DOCGCCAB"))
    End Sub
End Class

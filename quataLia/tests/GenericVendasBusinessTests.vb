Imports quataLia

''' <summary>
''' Pending reading batches (LEITURASCAB headers with LEITURAS lines) are turned into documents
''' according to Equivalencia rules, and each test checks the created documents and the Estado left
''' on every batch.
''' </summary>
Public Class GenericVendasBusinessTests

    ''' <summary>A company with customer C1, articles ART1/ART2, order ENC/1/5/2024 (with a free field) and the given readings.</summary>
    Friend Shared Function NewCompany(ParamArray leituras As String()) As String
        Dim folder As String = NewFolder()
        ' Besides the GR, GT and ENC types, it seeds customer C1 with seller and tax number,
        ' articles ART1 and ART2, and order ENC/1/5. That order has one line, header fields for
        ' unloading, and a CL01 free field that GT documents are expected to copy.
        WriteDb(folder, "EMP", {"TIPOSDOC:CODIGO=GR;TIPOTERCEIRO=2;TPFSTC=2", "TIPOSDOC:CODIGO=GT;TIPOTERCEIRO=2;TPFSTC=2", "TIPOSDOC:CODIGO=ENC;TIPOTERCEIRO=2",
            "CLIENTES:CODIGO=C1;NOME=Cliente;VENDEDOR=V1;NCONTRIB=501;REGIVA=1;DESCCOMP=0",
            "ARTIGOS:CODIGO=ART1;NOME=Parafuso;UNIDADEV=UN;PRECO=2;TAXAIVA=23", "ARTIGOS:CODIGO=ART2;NOME=Porca;UNIDADEV=UN;PRECO=1;TAXAIVA=23",
            "DOCGCCAB:TPDOC=ENC;SERIE=1;NNUMDOC=5;ANO=2024;TERCEIRO=C1;TIPOTERCEIRO=2;MORADADESCARGA=Rua A;OBSERVACOES=Urgente;DATACARGA=01-02-2024;HORACARGA=09:00;MOEDA=EUR",
            "DOCGCLIN:TPDOCUM=ENC;SERIE=1;NNUMDOC=5;ANO=2024;NUMLINHA=1;ARTIGO=ART1;QUANT=5;QTDORIG=5;PRUNIT=6.5",
            "DOCGCCABCPLIVRES:TIPODOC=ENC;SERIE=1;NDOC=5;ANO=2024;CL01=Obra 7"}.Concat(leituras).ToArray())
        Return folder
    End Function

    ''' <summary>Batch <paramref name="id"/> (terminal T1, sync D&lt;id&gt;) and its one line; <paramref name="orig"/> names its original document's columns.</summary>
    Friend Shared Function Lote(id As Integer, mov As String, qtd As Integer, Optional orig As String = "", Optional extra As String = "") As String()
        ' Header and line share the Terminal and DataSync pair, which is what links them. The line
        ' always takes ART1 from warehouse A1 with StockArm 10, which the stock test exceeds with
        ' 12.
        Dim key As String = "Terminal=T1;DataSync=D" & id
        Return {"LEITURASCAB:ID=" & id & ";" & key & ";Terceiro=C1;TipoMov=" & mov & ";Estado=0",
                "LEITURAS:" & key & ";NumeroLinha=1;Armazem=A1;Artigo=ART1;Quantidade=" & qtd & ";TpLinha=1;Unidade=UN;StockArm=10;CtrlStock=-1;TipoMov=" & mov &
                ";Tpterc=2;Terceiro=C1" & orig & extra}
    End Function

    ''' <summary>
    ''' Appending this to a batch line makes it refer to order ENC/1/5, so equivalence rules that
    ''' name ENC and series 1 can match it.
    ''' </summary>
    Friend Const Original As String = ";DocOrigTipo=ENC;DocOrigSerie=1;DocOrigNumero=5;DocOrigAno=2024"

    Private Function Run(folder As String, ParamArray rules As String()) As String
        Return RunExample(Importer.CustumerProviders.GenericVendasBusiness, folder,
            {"BDServer=" & folder, "BDDataBase=EMP", "XGCOEmpresa=EMP", "XGCOLogin=admin"}.Concat(rules.Select(Function(r) "Equivalencia=" & r)).ToArray())
    End Function

    Friend Shared Function Estados(folder As String) As Integer()
        ' Sorted by ID so the array lines up with batches 1, 2 and 3.
        Return ReadDb(folder, "EMP").Tables("LEITURASCAB").Rows.Cast(Of DataRow)().OrderBy(Function(r) r("ID")).Select(Function(r) CInt(r("Estado"))).ToArray()
    End Function

    <Fact>
    Public Sub PendingBatchesBecomeDocumentsByEquivalence()
        Dim folder As String = NewCompany(Lote(1, "S", 3).Concat(Lote(2, "S", 4, Original, ";Ordenaca=2")).
            Concat({"DOCGCLIN:TPDOCUM=ENC;SERIE=1;NNUMDOC=5;ANO=2024;NUMLINHA=2;ARTIGO=ART1;QUANT=9;QTDORIG=9;PRUNIT=18;TAXADESCONTO=10"}).ToArray())

        ' The first rule, with no source document and direction S, turns batch 1 into GR series 1
        ' sector LOJA. The second, for ENC series 1, turns batch 2 into GT series 2 sector ARMZ.
        Dim out As String = Run(folder, ",,,S;GR,1,LOJA,S", "ENC,1,,S;GT,2,ARMZ,N")

        Assert.True(out.Contains("Documento: GR/1/1"), out)
        Assert.Contains("Documento: GT/2/1", out)
        Dim db As DataSet = ReadDb(folder, "EMP")
        Dim gr As DataRow = db.Tables("DOCGCCAB").Select("TPDOC='GR'")(0), gt As DataRow = db.Tables("DOCGCCAB").Select("TPDOC='GT'")(0)
        ' GR has no source order, so seller and tax number come from the customer and the
        ' unloading address stays empty.
        Assert.Equal({"LOJA", "V1", "501", ""}, {gr("SECTOR"), gr("VENDEDOR"), gr("NUMEROCONTRIBUINTE"), gr("MORADADESCARGA")})
        Assert.True(CBool(gr("FINALIZA")))
        Assert.Equal({"ARMZ", "Rua A", "Urgente", "01-02-2024", "09:00", "1"}, {gt("SECTOR"), gt("MORADADESCARGA"), gt("OBSERVACOES"), gt("DATACARGA"), gt("HORACARGA"), gt("REGIMEIVA")})
        Assert.Equal("Obra 7", db.Tables("DOCGCCABCPLIVRES").Select("TIPODOC='GT' AND NDOC=1")(0)("CL01"))
        ' The line takes the price and discount of the order line that it names.
        Dim gtLin As DataRow = db.Tables("DOCGCLIN").Select("TPDOCUM='GT'")(0)
        Assert.Equal({"ENC", "18", "10"}, {gtLin("ORDOC"), gtLin("PRUNIT").ToString, gtLin("TAXADESCONTO").ToString})
        Assert.Equal({2, 2}, Estados(folder))
    End Sub

    <Fact>
    Public Sub EquivalenceMatchesOriginalAndDirectionFirstRuleWins()
        Dim folder As String = NewCompany(Lote(1, "E", 3).Concat(Lote(2, "S", 4, Original)).ToArray())

        ' Batch 1 (E, no original) matches the first rule, since e and E are treated alike, so the
        ' second rule is not used even though it also fits. Batch 2 (S, ENC/1/5) fails the third
        ' rule on series and the fourth on direction, so it stays at Estado 0.
        Dim out As String = Run(folder, ",,,e;GR,1,A,N", ",,,E;GT,1,B,N", "ENC,2,,S;GT,2,C,N", "ENC,1,,E;GT,3,D,N")

        Assert.True(out.Contains("Documento: GR/1/1"), out)
        Assert.Contains("Erro: Documento com ID 2 não tem documento de equivalência. Não foi processado.", out)
        Assert.Equal({2, 0}, Estados(folder))
    End Sub

    <Fact>
    Public Sub OutgoingBatchShortOfStockIsCancelledAndStaysPending()
        ' Batch 3 is already at Estado 2, so only two batches are counted; batch 1 takes 12 where
        ' StockArm is 10.
        Dim folder As String = NewCompany(Lote(1, "S", 12).Concat(Lote(2, "E", 12)).Concat({"LEITURASCAB:ID=3;Terminal=T1;DataSync=D3;TipoMov=S;Estado=2"}).ToArray())

        Dim out As String = Run(folder, ",,,S;GR,1,A,N", ",,,E;GT,1,B,N")

        Assert.StartsWith("Importação de 2 documentos.", out)
        Assert.Contains("Erro: Não existe quantidade suficiente no armazém para os artigos:" & vbCrLf & "ART1 necessita de 12 existem 10 no armazem A1.", out)
        Assert.Contains("Cancelamento: ok", out)
        Assert.True(out.Contains("Documento: GT/1/1"), out)
        ' Batch 1 keeps Estado 0 after the rollback, while the incoming batch 2 is still imported.
        Assert.Equal({0, 2, 2}, Estados(folder))
        Assert.Empty(ReadDb(folder, "EMP").Tables("DOCGCCAB").Select("TPDOC='GR'"))
    End Sub
End Class

Imports quataLia

Public Class VelvovoMobileBusinessTests

    ''' <summary>
    ''' Appended to a batch through extra; the placeholders are destination type, series, sector and
    ''' Finaliza, while PrecoUnitario=3 and ArtAssoc=ART2 are fixed.
    ''' </summary>
    Private Const Destino As String = ";Dest_TpDoc={0};Dest_Serie={1};Dest_Sector={2};Dest_Finaliza={3};PrecoUnitario=3;ArtAssoc=ART2"

    ''' <summary>
    ''' There is no DataSource; ExtraParam06 varies by test ("s" or "N") and decides whether the
    ''' ArtAssoc article is expected to be added.
    ''' </summary>
    Private Function Run(folder As String, assoc As String) As String
        Return RunExample(Importer.CustumerProviders.VelvovoMobileBusiness, folder, "BDServer=" & folder, "BDDataBase=EMP", "XGCOEmpresa=EMP", "XGCOLogin=admin",
                          "ExtraParam03=A9", "ExtraParam05=M622", "ExtraParam06=" & assoc)
    End Function

    Private Function Linhas(folder As String, filtro As String) As String()
        ' Lines matching the filter, in line order, as "article warehouse quantity price".
        Return ReadDb(folder, "EMP").Tables("DOCGCLIN").Select(filtro, "NUMLINHA").Select(Function(r) CStr(r("ARTIGO") & " " & r("ARMAZEM") & " " & r("QUANT") & " " & r("PRUNIT"))).ToArray()
    End Function

    <Fact>
    Public Sub PendingBatchesBecomeDocumentsOfTheirDestination()
        Dim folder As String = GenericVendasBusinessTests.NewCompany(
            GenericVendasBusinessTests.Lote(1, "S", 3, extra:=String.Format(Destino, "GR", 1, "LOJA", "S")).
            Concat({"LEITURAS:Terminal=T1;DataSync=D1;NumeroLinha=2;Armazem=;Artigo=ART2;Quantidade=1;PrecoUnitario=4;StockArm=0;CtrlStock=0;TipoMov=S;Tpterc=2;Terceiro=C1"}).
            Concat(GenericVendasBusinessTests.Lote(2, "S", 4, GenericVendasBusinessTests.Original, String.Format(Destino, "GT", 2, "ARMZ", "N"))).ToArray())

        Dim out As String = Run(folder, "s")

        Assert.True(out.Contains("Documento: GR/1/1") AndAlso out.Contains("Documento: GT/2/1"), out)
        ' With "s", ART2 from ArtAssoc repeats ART1's quantity 3 and warehouse A1; the reading
        ' with no warehouse is expected to take A9, from ExtraParam03.
        Assert.Equal({"ART1 A1 3 3", "ART2 A1 3 1", "ART2 A9 1 4"}, Linhas(folder, "TPDOCUM='GR'"))
        Dim db As DataSet = ReadDb(folder, "EMP")
        Dim gr As DataRow = db.Tables("DOCGCCAB").Select("TPDOC='GR'")(0), gt As DataRow = db.Tables("DOCGCCAB").Select("TPDOC='GT'")(0)
        ' Dest_Finaliza "S" and "N" are expected as FINALIZA True and False.
        Assert.Equal({"LOJA", "V1", "", "True"}, {gr("SECTOR"), gr("VENDEDOR"), gr("MORADADESCARGA"), gr("FINALIZA").ToString})
        Assert.Equal({"ARMZ", "Rua A", "Urgente", "1", "False"}, {gt("SECTOR"), gt("MORADADESCARGA"), gt("OBSERVACOES"), gt("REGIMEIVA"), gt("FINALIZA").ToString})
        Assert.Equal("Obra 7", db.Tables("DOCGCCABCPLIVRES").Select("TIPODOC='GT' AND NDOC=1")(0)("CL01"))
        Assert.Equal({2, 2}, GenericVendasBusinessTests.Estados(folder))
    End Sub

    <Fact>
    Public Sub OutgoingDocumentShortOfStockIsCancelledAndStaysPending()
        Dim folder As String = GenericVendasBusinessTests.NewCompany(
            GenericVendasBusinessTests.Lote(1, "S", 12, extra:=String.Format(Destino, "GR", 1, "LOJA", "N")).
            Concat(GenericVendasBusinessTests.Lote(2, "S", 12, extra:=String.Format(Destino, "ENC", 9, "LOJA", "N"))).ToArray())

        ' With "N", no ArtAssoc line is expected, so the ENC document holds only ART1.
        Dim out As String = Run(folder, "N")

        Assert.Contains("Erro: Não existe quantidade suficiente no armazém para os artigos:" & vbNewLine & "ART1 necessita de 12 existem 10 no armazem A1.", out)
        Assert.Contains("Cancelamento: ok", out)
        ' The short GR is cancelled, yet the ENC batch with the same quantity is still expected to
        ' be written, so the stock refusal depends on the destination.
        Assert.True(out.Contains("Documento: ENC/9/1"), out)
        Assert.Equal({"ART1 A1 12 3"}, Linhas(folder, "TPDOCUM='ENC' AND SERIE=9"))
        Assert.Equal({0, 2}, GenericVendasBusinessTests.Estados(folder))
    End Sub
End Class

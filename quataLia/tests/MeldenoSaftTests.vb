Imports quataLia

Public Class MeldenoSaftTests

    ''' <summary>
    ''' Builds one SAF-T customer; only ID, tax ID and name vary, and the billing address is fixed.
    ''' </summary>
    Private Function Customer(id As String, nif As String, name As String) As String
        Return "<Customer><CustomerID>" & id & "</CustomerID><CustomerTaxID>" & nif & "</CustomerTaxID><CompanyName>" & name & "</CompanyName>" &
            "<BillingAddress><AddressDetail>Rua B 1</AddressDetail><City>Porto</City><PostalCode>4000-001</PostalCode><Country>PT</Country></BillingAddress></Customer>"
    End Function

    ''' <summary>
    ''' The lines go between CustomerID and DocumentTotals, and GrossTotal is given separately, so
    ''' tests can make it differ from the sum of the lines.
    ''' </summary>
    Private Function Invoice(no As String, status As String, type As String, customer As String, gross As String, lines As String) As String
        Return "<Invoice><InvoiceNo>" & no & "</InvoiceNo><DocumentStatus><InvoiceStatus>" & status & "</InvoiceStatus></DocumentStatus>" &
            "<InvoiceDate>2024-03-05</InvoiceDate><InvoiceType>" & type & "</InvoiceType><CustomerID>" & customer & "</CustomerID>" & lines &
            "<DocumentTotals><GrossTotal>" & gross & "</GrossTotal></DocumentTotals></Invoice>"
    End Function

    ''' <summary>
    ''' An empty description omits the Description element; CreditAmount is the line amount, and
    ''' every line is taxed at 23%.
    ''' </summary>
    Private Function Line(n As Integer, code As String, text As String, amount As String, Optional description As String = "") As String
        Return "<Line><LineNumber>" & n & "</LineNumber><ProductCode>" & code & "</ProductCode><ProductDescription>" & text & "</ProductDescription>" &
            If(description = "", "", "<Description>" & description & "</Description>") &
            "<CreditAmount>" & amount & "</CreditAmount><Tax><TaxPercentage>23.00</TaxPercentage></Tax></Line>"
    End Function

    Private Function Run(invoices As String) As Tuple(Of String, DataSet)
        ' CLIENTES holds C1 with the tax number of CUST1 but nothing for CUST2. ExtraParam02 names
        ' the base customer CBASE, ExtraParam05 the adjustment article ADJ, and ExtraParam07 maps
        ' product code @G1 to GASOLEO.
        Dim folder As String = NewFolder()
        WriteDb(folder, "EMP", "TIPOSDOC:CODIGO=FT;TIPOTERCEIRO=2",
                "CLIENTES:CODIGO=CBASE;NUMERO=1;NOME=Base", "CLIENTES:CODIGO=C1;NUMERO=2;NOME=Silva;NCONTRIB=501234567",
                "ARTIGOS:CODIGO=ART1;NOME=Pão;UNIDADEV=UN", "ARTIGOS:CODIGO=GASOLEO;NOME=Gasóleo;UNIDADEV=L", "ARTIGOS:CODIGO=ADJ;NOME=Ajuste;UNIDADEV=UN")
        Dim saft As String = Path.Combine(folder, "saft.xml")
        ' The root element carries the SAF-T PT namespace, which every child element inherits.
        File.WriteAllText(saft, "<AuditFile xmlns=""urn:OECD:StandardAuditFile-Tax:PT_1.04_01""><MasterFiles>" &
            Customer("CUST1", "501234567", "Silva") & Customer("CUST2", "999999990", "Novo Lda") &
            "</MasterFiles><SourceDocuments><SalesInvoices>" & invoices & "</SalesInvoices></SourceDocuments></AuditFile>")
        Dim out As String = RunExample(Importer.CustumerProviders.MeldenoSaft, folder, "DataSource=" & saft,
                          "BDServer=" & folder, "BDDataBase=EMP", "XGCOEmpresa=EMP", "XGCOLogin=admin",
                          "ExtraParam02=CBASE", "ExtraParam03=A1", "ExtraParam05=ADJ", "ExtraParam07=@G1,GASOLEO",
                          "Equivalencia=FT,,,S;FT,1,S1,S,N,N")
        Return Tuple.Create(out, ReadDb(folder, "EMP"))
    End Function

    <Fact>
    Public Sub InvoicesKeepTheirNumbersAndCancelledOneIsDeleted()
        Dim text As String = New String("x"c, 100)
        Dim r = Run(Invoice("FT A/15", "N", "FT", "CUST1", "18.46", Line(1, "ART1", "Pão", "10.00") & Line(2, "@G1", "Gasóleo", "5.00")) &
                    Invoice("FT A/16", "N", "FT", "CUST2", "12.30", Line(1, "0", "Serviço", "10.00", text)) &
                    Invoice("FT A/17", "A", "FT", "CUST1", "12.30", Line(1, "ART1", "Pão", "10.00")))

        ' The number after the slash becomes NNUMDOC, and all three are reported, including the
        ' cancelled 17.
        Assert.Contains("Documento: FT/1/15", r.Item1)
        Assert.Contains("Documento: FT/1/16", r.Item1)
        Assert.Contains("Documento: FT/1/17", r.Item1)
        Dim cab = r.Item2.Tables("DOCGCCAB").Select("", "NNUMDOC")
        Assert.Equal({"15", "16"}, cab.Select(Function(c) c("NNUMDOC").ToString()))
        ' CUST1 is matched to C1 through its tax number, the only value they share. CUST2 has no
        ' match and falls back to CBASE while keeping its own tax number in the header.
        Assert.Equal({"C1", "CBASE"}, cab.Select(Function(c) CStr(c("TERCEIRO"))))
        Assert.Equal("999999990", cab(1)("NUMEROCONTRIBUINTE"))
        Dim l15 = r.Item2.Tables("DOCGCLIN").Select("NNUMDOC=15", "NUMLINHA")
        Assert.Equal({"ART1", "GASOLEO", "ADJ"}, l15.Select(Function(l) CStr(l("ARTIGO"))))
        Assert.Equal({10.0, 5.0, 0.01}, l15.Select(Function(l) CDbl(l("PRUNIT"))))
        Assert.Equal({23.0, 23.0, 0}, l15.Select(Function(l) CDbl(l("TAXAIVA"))))
        Dim l16 = r.Item2.Tables("DOCGCLIN").Select("NNUMDOC=16", "NUMLINHA")
        ' The 100-character description is split into lines of 80 and 20 after the product line,
        ' and these text lines carry quantity 0.
        Assert.Equal({"Serviço", New String("x"c, 80), New String("x"c, 20)}, l16.Select(Function(l) CStr(l("DESCRICAO"))))
        Assert.Equal({1.0, 0, 0}, l16.Select(Function(l) CDbl(l("QUANT"))))
        Assert.Empty(r.Item2.Tables("DOCGCLIN").Select("NNUMDOC=17"))
    End Sub

    <Fact>
    Public Sub EachInvoiceIsReadAloneEvenWhenItsNumberStartsAnother()
        ' FT A/1 is a prefix of FT A/10, so a match by prefix would give invoice 1 the GASOLEO
        ' line as well.
        Dim r = Run(Invoice("FT A/1", "N", "FT", "CUST1", "12.30", Line(1, "ART1", "Pão", "10.00")) &
                    Invoice("FT A/10", "N", "FT", "CUST1", "6.15", Line(1, "GASOLEO", "Gasóleo", "5.00")))

        Assert.Equal({"1", "10"}, r.Item2.Tables("DOCGCCAB").Select("", "NNUMDOC").Select(Function(c) c("NNUMDOC").ToString()))
        Assert.Equal({"ART1"}, r.Item2.Tables("DOCGCLIN").Select("NNUMDOC=1").Select(Function(l) CStr(l("ARTIGO"))))
        Assert.Equal({"GASOLEO"}, r.Item2.Tables("DOCGCLIN").Select("NNUMDOC=10").Select(Function(l) CStr(l("ARTIGO"))))
    End Sub

    <Fact>
    Public Sub InvoiceTypeWithoutRuleIsNotImported()
        Dim r = Run(Invoice("NC B/3", "N", "NC", "CUST1", "12.30", Line(1, "ART1", "Pão", "10.00")))

        ' The error names the InvoiceNo, and no DOCGCCAB table is created.
        Assert.Contains("Erro: Documento com ID NC B/3 não tem documento de equivalência. Não foi processado.", r.Item1)
        Assert.Null(r.Item2.Tables("DOCGCCAB"))
    End Sub
End Class

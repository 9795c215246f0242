Imports System.Xml
Imports quataLia
Imports velvovoGcoConnector2022

''' <summary>
''' Each test builds a fresh company database plus an "in" folder, writes invoice XML files there,
''' runs the DraroFen provider, then checks both the printed log and the rows read back from the
''' database.
''' </summary>
Public Class DraroFenTests

    ''' <summary>
    ''' Seeds the FT and NC document types, base customer CBASE numbered 7 and base articles ABASE
    ''' (3) and SERV (4). The first test expects the new customer and article to get 8 and 5, one
    ''' past the highest numbers seeded.
    ''' </summary>
    Private Function NewCompany() As String
        Dim folder As String = NewFolder()
        WriteDb(folder, "EMP", "TIPOSDOC:CODIGO=FT;TIPOTERCEIRO=2", "TIPOSDOC:CODIGO=NC;TIPOTERCEIRO=2",
                "CLIENTES:CODIGO=CBASE;NUMERO=7;NOME=Base;REGIVA=1",
                "ARTIGOS:CODIGO=ABASE;NUMERO=3;NOME=Base;UNIDADEV=UN;TAXAIVA=23", "ARTIGOS:CODIGO=SERV;NUMERO=4;NOME=Serviço;UNIDADEV=UN;TAXAIVA=23")
        Directory.CreateDirectory(Path.Combine(folder, "in"))
        Return folder
    End Function

    ''' <summary>An invoice file: type, number, customer, the number it refers to, the address and the items.</summary>
    Private Function Invoice(tipo As String, numero As String, cliente As String, origem As String, address As String, items As String) As String
        ' The address argument is spliced in first inside Address, so tests pass either a
        ' CompanyName element or an empty string. An empty origem drops the InvoiceNumberSource
        ' element entirely, and the tax number carries a ": " prefix.
        Return "<Invoice><Meta><DocumentType>" & tipo & "</DocumentType></Meta><InvoiceNumber><InvoiceNumberValue>" & numero & "</InvoiceNumberValue></InvoiceNumber>" &
            If(origem = "", "", "<InvoiceNumberSource><InvoiceNumberSourceValue>" & origem & "</InvoiceNumberSourceValue></InvoiceNumberSource>") &
            "<DateInvoice><Date>2024-03-05</Date></DateInvoice><CustomerNumber><CustomerNumberValue>" & cliente & "</CustomerNumberValue></CustomerNumber>" &
            "<TaxNumberCustomer><TaxNumber>: 501234567</TaxNumber></TaxNumberCustomer><AddressInvoice><Address>" & address &
            "<FirstName>Ana</FirstName><FamilyName>Sousa</FamilyName><PhoneNumberPrefix>+351</PhoneNumberPrefix><PhoneNumber>912345678</PhoneNumber>" &
            "<Street>Rua A</Street><HouseNumber>5</HouseNumber><PostCode>1000-001</PostCode><City>Lisboa</City><Country>PT</Country></Address></AddressInvoice>" & items & "</Invoice>"
    End Function

    Private Function Item(type As String, id As String, idSource As String, code As String, kind As String, gross As String, tax As String) As String
        ' An empty code omits DisplayNumber, and the item name is always the kind followed by "
        ' nome", which is the text the credit-note test expects in REASON.
        Return "<Item><ItemData type=""" & type & """ id=""" & id & """ idSource=""" & idSource & """><ItemKind>" & kind & "</ItemKind><ItemName>" & kind & " nome</ItemName>" &
            If(code = "", "", "<DisplayNumber>" & code & "</DisplayNumber>") & "<Pricing><PriceGross>" & gross & "</PriceGross><TaxValue>" & tax & "</TaxValue><TaxRate>0.23</TaxRate></Pricing></ItemData></Item>"
    End Function

    Private Function Run(folder As String) As String
        ' The two equivalences map the DocumentType values INVOICE and CREDIT to FT and NC; any
        ' other type, such as OFFER in the last test, has no rule.
        Return RunExample(Importer.CustumerProviders.DraroFen, folder, "DataSource=" & Path.Combine(folder, "in"), "InitialCatalog=*.xml",
                          "BDServer=" & folder, "BDDataBase=EMP", "XGCOEmpresa=EMP", "XGCOLogin=admin",
                          "ExtraParam01=ABASE", "ExtraParam02=CBASE", "ExtraParam03=A1", "ExtraParam04=SERV",
                          "Equivalencia=INVOICE,,,S;FT,1,S1,S,N,N", "Equivalencia=CREDIT,,,E;NC,1,S1,S,N,N")
    End Function

    <Fact>
    Public Sub InvoiceAndCreditNoteBecomeTwoDocumentsWithNewCustomerAndArticle()
        Dim folder As String = NewCompany()
        Dim dir As String = Path.Combine(folder, "in")
        Dim company As String = "<CompanyName>Sousa Lda</CompanyName>"
        ' The invoice uses ART9, which ARTIGOS does not hold yet, and customer C100, which
        ' CLIENTES does not hold; its second item names item 1 through idSource.
        File.WriteAllText(Path.Combine(dir, "a.xml"), Invoice("INVOICE", "1001", "C100", "", company,
            Item("product", "1", "", "ART9", "Camisa", "12.30", "2.30") & Item("service", "2", "1", "", "Bordado", "2.46", "0.46") &
            Item("service", "3", "", "", "Portes", "6.15", "1.15")))
        ' The credit note refers back to invoice 1001 and has a zero-value service line whose name
        ' becomes the REASON.
        File.WriteAllText(Path.Combine(dir, "b.xml"), Invoice("CREDIT", "1002", "C100", "1001", company,
            Item("product", "1", "", "ART9", "Camisa", "-12.30", "-2.30") & Item("service", "2", "", "", "Devolução", "0", "0")))

        Dim out As String = Run(folder)

        Assert.Contains("Documento: FT/1/1", out)
        Assert.Contains("Documento: NC/1/1", out)
        Dim db As DataSet = ReadDb(folder, "EMP")
        Dim cab = db.Tables("DOCGCCAB").Rows.Cast(Of DataRow)().OrderBy(Function(r) CStr(r("PROCESSO"))).ToList()
        Assert.Equal({"1001", "1002"}, cab.Select(Function(r) CStr(r("PROCESSO"))))
        ' Headers are sorted by PROCESSO, which receives the source invoice number, so index 1 is
        ' the credit note; its DOCREFERENCE names the FT document and the source number.
        Assert.Equal("FT-1-1-2024  Origem: 1001", cab(1)("DOCREFERENCE"))
        Assert.Equal("Devolução nome", cab(1)("REASON"))
        Assert.Equal("  ", cab(0)("REASON"))
        Dim cli As DataRow = db.Tables("CLIENTES").Select("CODIGO='C100'").Single()
        ' The phone joins prefix and number with a space, and the ": " before the tax number is
        ' gone.
        Assert.Equal({"Sousa Lda", "+351 912345678", "501234567", "8"}, {cli("NOME"), cli("TELEF"), cli("NCONTRIB"), cli("NUMERO").ToString()})
        Dim art As DataRow = db.Tables("ARTIGOS").Select("CODIGO='ART9'").Single()
        Assert.Equal({"Camisa", "5", "UN"}, {art("NOME"), art("NUMERO").ToString(), art("UNIDADEV")})
        Dim lin = db.Tables("DOCGCLIN").Select("TPDOCUM='FT'", "NUMLINHA")
        Assert.Equal({"ART9", "SERV", "", "", "SERV", ""}, lin.Select(Function(r) CStr(r("ARTIGO"))))
        ' Each priced line is gross minus tax: 12.30 - 2.30 = 10, 2.46 - 0.46 = 2 and 6.15 - 1.15
        ' = 5. The lines without an article carry price 0, and the SERV lines are the two services
        ' that had no DisplayNumber.
        Assert.Equal({10.0, 2.0, 0, 0, 5.0, 0}, lin.Select(Function(r) CDbl(r("PRUNIT"))))
        ' Processed files are kept with a _BAK suffix rather than deleted.
        Assert.Equal({"a.xml_BAK", "b.xml_BAK"}, Directory.GetFiles(dir).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f))
    End Sub

    <Fact>
    Public Sub NewCustomerWithoutCompanyNameIsRefusedAndFileGoesBack()
        Dim folder As String = NewCompany()
        Dim file As String = Path.Combine(folder, "in", "a.xml")
        ' An empty address means no CompanyName, and C100 is unknown, so the customer cannot be
        ' created.
        IO.File.WriteAllText(file, Invoice("INVOICE", "1001", "C100", "", "", Item("product", "1", "", "ABASE", "Camisa", "12.30", "2.30")))

        Dim out As String = Run(folder)

        Assert.Contains("Erro: CustFile_ValidarTerceiro Erro: Nome do cliente não está definido no ficheiro de importação.Não foi possivel criar o Cliente <C100>.", out)
        Assert.Contains("Cancelamento: ok", out)
        ' After the rollback the file stays under its original name, not renamed to _BAK, and no
        ' DOCGCCAB table exists at all.
        Assert.True(IO.File.Exists(file))
        Dim db As DataSet = ReadDb(folder, "EMP")
        Assert.Null(db.Tables("DOCGCCAB"))
        Assert.Empty(db.Tables("CLIENTES").Select("CODIGO='C100'"))
    End Sub

    <Fact>
    Public Sub UnknownDocumentTypeHasNoEquivalence()
        Dim folder As String = NewCompany()
        IO.File.WriteAllText(Path.Combine(folder, "in", "a.xml"), Invoice("OFFER", "1001", "CBASE", "", "", Item("product", "1", "", "ABASE", "Camisa", "1", "0")))

        Dim out As String = Run(folder)

        Assert.Contains("Erro: Documento com ID 1 não tem documento de equivalência. Não foi processado.", out)
    End Sub
End Class

Imports quataLia

''' <summary>
''' Each test writes order files into the database folder, runs the QuavivoVendas provider over
''' *.TXT there, and checks the created documents, the orders they draw down and which files were
''' renamed to _BAK.
''' </summary>
Public Class QuavivoVendasTests

    ''' <summary>
    ''' A customer record of 15 quoted fields: the code C1 sits in field 10 and the tax number in
    ''' field 15, and tests swap either through Replace.
    ''' </summary>
    Private Const Cliente As String = """A"",""Cliente Um"","""","""",""Rua 1"",""1000-001"",""Lisboa"",""PT"","""",""C1"","""","""","""","""",""500000001"""

    Private Function Run(folder As String) As String
        ' The expected documents are GT/1, the type and series given in ExtraParam02. ExtraParam01
        ' names BASE, from which an unknown customer is created in a later test.
        Return RunExample(Importer.CustumerProviders.QuavivoVendas, folder, "DataSource=" & folder, "InitialCatalog=*.TXT",
                          "BDServer=" & folder, "BDDataBase=EMP", "XGCOEmpresa=EMP", "XGCOLogin=admin",
                          "ExtraParam01=BASE", "ExtraParam02=GT,1,A,N,N", "ExtraParam03=ARM9", "Equivalencia=ENC,1,,S;GR,1,,N,N,N")
    End Function

    ''' <summary>A "P" record: code, description, unit, price, discount and quantity in fields 4, 5, 11, 13, 14 and 16.</summary>
    Private Function P(codigo As String, quant As String) As String
        ' The 9 in the price field is not what the first test expects on the lines (2.5 and 7),
        ' and quantity is the last field, so the record ends right after it.
        Return "P^^^^" & codigo & "^Artigo " & codigo & "^^^^^^UN^^9^0^^" & quant
    End Function

    ''' <summary>Orders ENC/1/123/2024 (10 of A1 at ARM1, price 2.5) and ENC/1/124/2024 (2 of NOVO, an article not yet in ARTIGOS), and any <paramref name="more"/> rows.</summary>
    Private Function NewCompany(ParamArray more As String()) As String
        Dim folder As String = NewFolder()
        ' Orders 123 and 124 feed the file tests; NOVO has stock 1 in ARM1 while order 124 asks
        ' for 2, which the last test turns into a stock refusal.
        WriteDb(folder, "EMP", {"TIPOSDOC:CODIGO=ENC;TIPOTERCEIRO=2", "TIPOSDOC:CODIGO=GT;TIPOTERCEIRO=2",
                "CLIENTES:CODIGO=BASE;NUMERO=1;NOME=Base;DESCCOMP=0", "CLIENTES:CODIGO=C1;NUMERO=2;NOME=Cliente Um;NCONTRIB=500000001;DESCCOMP=0;REGIVA=1",
                "ARTIGOS:CODIGO=BASE;NUMERO=1;NOME=Base;UNIDADEV=UN;TAXAIVA=23", "ARTIGOS:CODIGO=A1;NUMERO=2;NOME=Camisa;UNIDADEV=UN;TAXAIVA=23",
                "STOCK:ARTIGO=A1;ARMAZEM=ARM1;STOCK=50", "STOCK:ARTIGO=NOVO;ARMAZEM=ARM1;STOCK=1", "CALTAVOLOCALIZACOES:LOCAL=",
                "DOCGCCAB:TPDOC=ENC;SERIE=1;NNUMDOC=123;ANO=2024;DATA=10-01-2024;TERCEIRO=C1;PROCESSO=P123;MORADADESCARGA=Rua 123",
                "DOCGCLIN:TPDOCUM=ENC;SERIE=1;NNUMDOC=123;ANO=2024;NUMLINHA=1;ARTIGO=A1;QUANT=10;QTDORIG=10;ARMAZEM=ARM1;PRUNIT=2.5",
                "DOCGCCAB:TPDOC=ENC;SERIE=1;NNUMDOC=124;ANO=2024;DATA=11-01-2024;TERCEIRO=C1;PROCESSO=P124;MORADADESCARGA=Rua 124",
                "DOCGCLIN:TPDOCUM=ENC;SERIE=1;NNUMDOC=124;ANO=2024;NUMLINHA=1;ARTIGO=NOVO;QUANT=2;QTDORIG=2;ARMAZEM=ARM1;PRUNIT=7"}.Concat(more).ToArray())
        Return folder
    End Function

    <Fact>
    Public Sub TwoOrderFilesBecomeDocumentsAgainstTheirOrders()
        Dim folder As String = NewCompany()
        ' One file quoted and comma-separated with CRLF, the other caret-separated.
        File.WriteAllText(Path.Combine(folder, "VENC010001232024.TXT"), Cliente & vbCrLf & """T"",""ENC""" & vbCrLf & """" & P("A1", "4").Replace("^", """,""") & """" & vbCrLf)
        ' The same customer record with carets, no quotes and bare LF line ends, followed by two
        ' separate lines of one NOVO each.
        File.WriteAllText(Path.Combine(folder, "VENC010001242024.TXT"), Cliente.Replace(""",""", "^").Replace("""", "") & vbLf & "T^ENC" & vbLf & P("NOVO", "1") & vbLf & P("NOVO", "1"))

        Dim out As String = Run(folder)

        Assert.Contains("Documento: GT/1/1", out)
        Assert.Contains("Documento: GT/1/2", out)
        ' Both files are accepted, so both end with the _BAK suffix.
        Assert.Equal({"VENC010001232024.TXT_BAK", "VENC010001242024.TXT_BAK"},
                     Directory.GetFiles(folder, "*.TXT*").Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f))
        Dim db As DataSet = ReadDb(folder, "EMP")
        ' Each line takes the warehouse and price of its order line and points back at its order.
        Assert.Equal({"A1/4/ARM1/2,5/123", "NOVO/1/ARM1/7/124", "NOVO/1/ARM1/7/124"},
                     db.Tables("DOCGCLIN").Select("TPDOCUM='GT'").Select(Function(r) r("ARTIGO") & "/" & r("QUANT") & "/" & r("ARMAZEM") & "/" & r("PRUNIT") & "/" & r("ORNUM")).OrderBy(Function(x) x))
        ' NOVO was only in STOCK and the order, so the article is created with the description
        ' from its P record.
        Assert.Equal("Artigo NOVO", db.Tables("ARTIGOS").Select("CODIGO='NOVO'")(0)("NOME"))
        ' Each document carries its own order's header.
        Assert.All(db.Tables("DOCGCCAB").Select("TPDOC='GT'"), Sub(c)
                                                                     Dim ornum = db.Tables("DOCGCLIN").Select("TPDOCUM='GT' AND NNUMDOC=" & c("NNUMDOC"))(0)("ORNUM")
                                                                     Assert.Equal("P" & ornum & "/Rua " & ornum, c("PROCESSO") & "/" & c("MORADADESCARGA"))
                                                                 End Sub)
        ' The order is reduced by what was sold, and marked converted once nothing is left.
        Assert.Equal({"6", "0"}, db.Tables("DOCGCLIN").Select("TPDOCUM='ENC'", "NNUMDOC").Select(Function(r) CStr(r("QUANT"))))
        ' Order 123 had 10 and sold 4, leaving 6 and CONVERTIDO 0; order 124 had 2 and sold 1 + 1,
        ' leaving 0 and CONVERTIDO -1. Two lines of 1 pass here, where one line of 2 is refused in
        ' the last test with stock 1.
        Assert.Equal({"0", "-1"}, db.Tables("DOCGCCAB").Select("TPDOC='ENC'", "NNUMDOC").Select(Function(r) r("CONVERTIDO").ToString))
    End Sub

    ''' <summary>Writes <paramref name="text"/> under the first letter before <paramref name="name"/> that the provider's own listing returns after the files already there.</summary>
    Private Sub WriteListedLast(folder As String, name As String, text As String)
        ' Each letter is tried as a prefix: the file is written, kept if
        ' FileIO.FileSystem.GetFiles now lists it last, and otherwise deleted before the next
        ' letter. If no letter qualifies, nothing is left behind.
        For Each letter As Char In "ABCDEFGHIJKLMNOPQRSTUVWXYZ"
            Dim txt As String = Path.Combine(folder, letter & name)
            File.WriteAllText(txt, text)
            ' Comparing with Last() of the whole listing, not with a name sort, keeps the test
            ' independent of how that listing orders names.
            If FileIO.FileSystem.GetFiles(folder, FileIO.SearchOption.SearchTopLevelOnly, "*.TXT").Last() = txt Then Return
            File.Delete(txt)
        Next
    End Sub

    <Fact>
    Public Sub RefusedFileAfterAGoodOneNamesWhatItsOrderHeldAndLeavesItUnconverted()
        ' Order 700 holds 10 SKU1 and 4 SKU2, exactly what the first file asks; order 701 holds 3
        ' NOVA9 and 2 SKU1.
        Dim folder As String = NewCompany("STOCK:ARTIGO=SKU1;ARMAZEM=ARM1;STOCK=50", "STOCK:ARTIGO=SKU2;ARMAZEM=ARM1;STOCK=50", "STOCK:ARTIGO=NOVA9;ARMAZEM=ARM1;STOCK=50",
                                          "DOCGCCAB:TPDOC=ENC;SERIE=1;NNUMDOC=700;ANO=2025;DATA=10-01-2025;TERCEIRO=C1",
                                          "DOCGCLIN:TPDOCUM=ENC;SERIE=1;NNUMDOC=700;ANO=2025;NUMLINHA=1;ARTIGO=SKU1;QUANT=10;QTDORIG=10;ARMAZEM=ARM1;PRUNIT=5",
                                          "DOCGCLIN:TPDOCUM=ENC;SERIE=1;NNUMDOC=700;ANO=2025;NUMLINHA=2;ARTIGO=SKU2;QUANT=4;QTDORIG=4;ARMAZEM=ARM1;PRUNIT=5",
                                          "DOCGCCAB:TPDOC=ENC;SERIE=1;NNUMDOC=701;ANO=2025;DATA=11-01-2025;TERCEIRO=C1",
                                          "DOCGCLIN:TPDOCUM=ENC;SERIE=1;NNUMDOC=701;ANO=2025;NUMLINHA=1;ARTIGO=NOVA9;QUANT=3;QTDORIG=3;ARMAZEM=ARM1;PRUNIT=5",
                                          "DOCGCLIN:TPDOCUM=ENC;SERIE=1;NNUMDOC=701;ANO=2025;NUMLINHA=2;ARTIGO=SKU1;QUANT=2;QTDORIG=2;ARMAZEM=ARM1;PRUNIT=5")
        ' The first file uses ENC/1/700 up; the second asks 5 of SKU1 where ENC/1/701 holds 2.
        File.WriteAllText(Path.Combine(folder, "QENC010007002025.TXT"), Cliente & vbLf & "T^ENC" & vbLf & P("SKU1", "10") & vbLf & P("SKU2", "4"))
        WriteListedLast(folder, "ENC010007012025.TXT", Cliente & vbLf & "T^ENC" & vbLf & P("NOVA9", "3") & vbLf & P("SKU1", "5"))

        Dim out As String = Run(folder)

        Assert.Contains("Documento: GT/1/1", out)
        Assert.Contains("A quantidade 5 importada do artigo SKU1, é superior á quantidade 2 existente", out)
        Dim db As DataSet = ReadDb(folder, "EMP")
        ' The refused file leaves order 701 as it was, with both lines at their original 3 and 2.
        Assert.Equal({"3", "2"}, db.Tables("DOCGCLIN").Select("TPDOCUM='ENC' AND NNUMDOC=701", "NUMLINHA").Select(Function(r) CStr(r("QUANT"))))
        ' Order 700 is used up and converted (-1), while 701 keeps 0.
        Assert.Equal({"-1", "0"}, db.Tables("DOCGCCAB").Select("TPDOC='ENC' AND NNUMDOC>=700", "NNUMDOC").Select(Function(r) r("CONVERTIDO").ToString))
    End Sub

    <Fact>
    Public Sub UnknownCustomerIsCreatedFromTheBaseOneAndAKnownCodeWithAnotherTaxNumberIsRefused()
        Dim folder As String = NewCompany()
        ' The first file carries an unknown code C9 with a new tax number; the second keeps code
        ' C1 but with a tax number other than 500000001.
        File.WriteAllText(Path.Combine(folder, "VENC010001232024.TXT"), Cliente.Replace("C1", "C9").Replace("500000001", "500000009") & vbLf & "T^ENC" & vbLf & P("A1", "4"))
        File.WriteAllText(Path.Combine(folder, "VENC010001242024.TXT"), Cliente.Replace("500000001", "599999999") & vbLf & "T^ENC" & vbLf & P("NOVO", "1"))

        Dim out As String = Run(folder)

        Assert.Contains("Documento: GT/1/1", out)
        Assert.Contains("O par (Codigo,NºContribuinte) do ficheiro (C1,599999999) não coincidem com os da base dados (C1,500000001)", out)
        Dim clientes = ReadDb(folder, "EMP").Tables("CLIENTES").Rows.Cast(Of DataRow)()
        ' C9 is added next to BASE and C1, and takes the tax number from its file.
        Assert.Equal({"BASE", "C1", "C9"}, clientes.Select(Function(r) CStr(r("CODIGO"))).OrderBy(Function(c) c))
        Assert.Equal("500000009", clientes.Single(Function(r) CStr(r("CODIGO")) = "C9")("NCONTRIB"))
    End Sub

    <Fact>
    Public Sub FileWithoutLinesGoesBack()
        Dim folder As String = NewCompany()
        Dim txt As String = Path.Combine(folder, "VENC010001232024.TXT")
        ' Customer and T records but no P records.
        File.WriteAllText(txt, Cliente & vbLf & """T"",""ENC""")

        Dim out As String = Run(folder)

        Assert.Contains("Ficheiro de leituras < " & txt & " > sem linhas válidas.", out)
        Assert.Contains("Cancelamento: ok", out)
        ' The refused file keeps its name, without _BAK.
        Assert.True(File.Exists(txt))
    End Sub

    <Fact>
    Public Sub MoreThanTheOrderOrTheStockIsRefused()
        Dim folder As String = NewCompany()
        ' Order 123 holds 10 of A1, so 12 exceeds the order; order 124 holds 2 of NOVO, matching
        ' the request, but ARM1 stocks only 1.
        File.WriteAllText(Path.Combine(folder, "VENC010001232024.TXT"), Cliente & vbLf & "T^ENC" & vbLf & P("A1", "12"))
        File.WriteAllText(Path.Combine(folder, "VENC010001242024.TXT"), Cliente & vbLf & "T^ENC" & vbLf & P("NOVO", "2"))

        Dim out As String = Run(folder)

        Assert.Contains("A quantidade 12 importada do artigo A1, é superior á quantidade", out)
        Assert.Contains("Artigo < NOVO > indicado na linha 0, sem existência suficiente ARM1.", out)
        ' Both files are refused, so no GT document exists, order quantities stay at 10 and 2, and
        ' two files still match *.TXT.
        Assert.DoesNotContain("Documento: ", out)
        Dim db As DataSet = ReadDb(folder, "EMP")
        Assert.Empty(db.Tables("DOCGCCAB").Select("TPDOC='GT'"))
        Assert.Equal({"10", "2"}, db.Tables("DOCGCLIN").Select("TPDOCUM='ENC'", "NNUMDOC").Select(Function(r) CStr(r("QUANT"))))
        Assert.Equal(2, Directory.GetFiles(folder, "*.TXT").Length)
    End Sub
End Class

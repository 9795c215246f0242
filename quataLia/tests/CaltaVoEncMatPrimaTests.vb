Imports quataLia

''' <summary>
''' Each test builds a company folder, writes pick files named after order ENC/1/123/2024, and
''' checks the run's text and the stored tables.
''' </summary>
Public Class CaltaVoEncMatPrimaTests

    Private Const Cabecalho As String = "CodBarras|NossoLote|VossoLote|Rolo|Local|Quantidade"

    Private Function Run(folder As String) As String
        ' DataSource and BDServer both point at the folder, InitialCatalog matches the pick files'
        ' extension, and the returned text is what the asserts search.
        Return RunExample(Importer.CustumerProviders.CaltaVoEncMatPrima, folder, "DataSource=" & folder, "InitialCatalog=*.TXT",
                          "BDServer=" & folder, "BDDataBase=EMP", "XGCOEmpresa=EMP", "XGCOLogin=admin",
                          "ExtraParam01=F1", "ExtraParam02=TRF,1,A,N,N")
    End Function

    ''' <summary>Order ENC/1/123/2024: 10 of MP1 and 3 of MP2 at warehouse A1.</summary>
    Private Function NewCompany() As String
        ' MP1's seeded location stock, lot L2401 at A01, is 20, which is the base of the location
        ' asserts below.
        Dim folder As String = NewFolder()
        WriteDb(folder, "EMP", "TIPOSDOC:CODIGO=ENC;TIPOTERCEIRO=1", "TIPOSDOC:CODIGO=TRF;TIPOTERCEIRO=1", "FORNECEDORES:CODIGO=F1;NOME=Fornecedor;DESCCOM=0",
                "ARTIGOS:CODIGO=MP1;NOME=Fio;UNIDADEV=KG;CODBARRAS=5601234000017;ACTIVO=true;TAXAIVA=23",
                "ARTIGOS:CODIGO=MP2;NOME=Tinta;UNIDADEV=KG;CODBARRAS=5601234000024;ACTIVO=true;TAXAIVA=23",
                "STOCK:ARTIGO=MP1;ARMAZEM=A1;STOCK=50", "STOCK:ARTIGO=MP2;ARMAZEM=A1;STOCK=50",
                "CALTAVOLOCALIZACOES:LOCAL=A01", "CALTAVOLOCALIZACOES:LOCAL=A02",
                "CALTAVOLOCALEXIST:ARTIGO=MP1;NOSSOLOTE=L2401;VOSSOLOTE=FL77;LOCAL=A01;ROLO=R01;ARMAZEM=A1;QUANT=20",
                "DOCGCCAB:TPDOC=ENC;SERIE=1;NNUMDOC=123;ANO=2024;DATA=10-01-2024;TERCEIRO=F1",
                "DOCGCLIN:TPDOCUM=ENC;SERIE=1;NNUMDOC=123;ANO=2024;NUMLINHA=1;ARTIGO=MP1;QUANT=10;QTDORIG=10;ARMAZEM=A1;PRUNIT=2.5",
                "DOCGCLIN:TPDOCUM=ENC;SERIE=1;NNUMDOC=123;ANO=2024;NUMLINHA=2;ARTIGO=MP2;QUANT=3;QTDORIG=3;ARMAZEM=A1;PRUNIT=4")
        Return folder
    End Function

    ''' <summary>Two pick files for the order, <paramref name="first"/> listed first (the first character of a name is not read).</summary>
    Private Sub WriteListedInOrder(folder As String, first As String, second As String)
        ' Both names are created empty first so that the listing sees both; contents then go by
        ' listed position, so the test does not rely on which name comes first.
        File.WriteAllText(Path.Combine(folder, "LENC010001232024.TXT"), "")
        File.WriteAllText(Path.Combine(folder, "MENC010001232024.TXT"), "")
        Dim listed = FileIO.FileSystem.GetFiles(folder, FileIO.SearchOption.SearchTopLevelOnly, "*.TXT")
        File.WriteAllText(listed(0), Cabecalho & vbLf & first)
        File.WriteAllText(listed(1), Cabecalho & vbLf & second)
    End Sub

    <Fact>
    Public Sub TwoPickFilesBecomeTransfersAgainstTheOrder()
        Dim folder As String = NewCompany()
        ' CRLF with a blank line inside; the first character of the name is not read.
        File.WriteAllText(Path.Combine(folder, "LENC010001232024.TXT"),
                          Cabecalho & vbCrLf & "5601234000017|L2401|FL77|R01|A01|4" & vbCrLf & vbCrLf & "5601234000024|L2402|FL78|R02|A02|3" & vbCrLf)
        File.WriteAllText(Path.Combine(folder, "MENC010001232024.TXT"), Cabecalho & vbLf & "5601234000017|L2401|FL77|R01|A01|6")

        ' Both files succeed as TRF 1 and 2, and each processed file gets a _BAK suffix; the
        ' database file EMP.xml is left out of the check.
        Dim out As String = Run(folder)

        Assert.Contains("Documento: TRF/1/1", out)
        Assert.Contains("Documento: TRF/1/2", out)
        Assert.Equal({"LENC010001232024.TXT_BAK", "MENC010001232024.TXT_BAK", "settings.txt"},
                     Directory.GetFiles(folder).Select(Function(f) Path.GetFileName(f)).Where(Function(f) f <> "EMP.xml").OrderBy(Function(f) f))
        Dim db As DataSet = ReadDb(folder, "EMP")
        Dim lin = db.Tables("DOCGCLIN").Rows.Cast(Of DataRow)()
        ' The files are listed in no set order: each line as document/line/article/quantity, with warehouse and price.
        Dim trf = lin.Where(Function(r) CStr(r("TPDOCUM")) = "TRF").Select(Function(r) r("NNUMDOC") & "/" & r("NUMLINHA") & "/" & r("ARTIGO") & "/" & r("QUANT")).OrderBy(Function(x) x).ToList()
        ' Price 2.5 shows as 2,5 because & turns the number into text by the current culture, so
        ' this assert expects a comma decimal separator.
        Assert.Equal({"MP1/4/A1/2,5", "MP1/6/A1/2,5", "MP2/3/A1/4"},
                     lin.Where(Function(r) CStr(r("TPDOCUM")) = "TRF").Select(Function(r) r("ARTIGO") & "/" & r("QUANT") & "/" & r("ARMAZEM") & "/" & r("PRUNIT")).OrderBy(Function(x) x))
        ' Each transfer header carries the order's supplier F1.
        Assert.All(db.Tables("DOCGCCAB").Select("TPDOC='TRF'"), Sub(r) Assert.Equal("F1", r("TERCEIRO")))
        ' Both order lines are used up, so the order is marked converted.
        Assert.All(lin.Where(Function(r) CStr(r("TPDOCUM")) = "ENC"), Sub(r) Assert.Equal(0.0, CDbl(r("QUANT"))))
        Assert.Equal("-1", db.Tables("DOCGCCAB").Select("TPDOC='ENC'")(0)("CONVERTIDO").ToString)
        ' Location stock: 20 - 4 - 6 for the known lot, -3 for a lot not seen before; one movement per line of the documents.
        Assert.Equal({"10", "-3"}, db.Tables("CALTAVOLOCALEXIST").Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("QUANT"))))
        ' Each movement quantity is stored with the opposite sign of its transfer line, hence the
        ' minus.
        Assert.Equal(trf, db.Tables("CALTAVOLOCALMOVIM").Rows.Cast(Of DataRow)().Select(Function(r) r("NNUMDOC") & "/" & r("NUMLINHA") & "/" & r("ARTIGO") & "/" & -CDbl(r("QUANT"))).OrderBy(Function(x) x))
    End Sub

    <Fact>
    Public Sub PartialPickLeavesTheRestOnTheOrderAndMoreThanTheRestIsRefused()
        Dim folder As String = NewCompany()
        ' After 4 of MP1's 10 are taken, 6 remain, so the second file's 7 is more than what is
        ' left.
        WriteListedInOrder(folder, "5601234000017|L2401|FL77|R01|A01|4", "5601234000017|L2401|FL77|R01|A01|7")

        Dim out As String = Run(folder)

        Assert.Contains("Documento: TRF/1/1", out)
        Assert.Contains("A quantidade 7 importada do artigo MP1, é superior á quantidade 6 existente", out)
        Dim db As DataSet = ReadDb(folder, "EMP")
        ' The refused file changes nothing: MP1 keeps 6 and MP2 keeps 3, and the order is not
        ' marked converted.
        Assert.Equal({"6", "3"}, db.Tables("DOCGCLIN").Select("TPDOCUM='ENC'", "NUMLINHA").Select(Function(r) CStr(r("QUANT"))))
        Assert.NotEqual("-1", db.Tables("DOCGCCAB").Select("TPDOC='ENC'")(0)("CONVERTIDO").ToString)
    End Sub

    <Fact>
    Public Sub UnknownBarcodeIsRefusedAndTheFileGoesBack()
        Dim folder As String = NewCompany()
        Dim txt As String = Path.Combine(folder, "LENC010001232024.TXT")
        File.WriteAllText(txt, Cabecalho & vbLf & "5601234000017|L2401|FL77|R01|A01|5" & vbLf & "999|L1|F1|R1|A01|1")

        Dim out As String = Run(folder)

        Assert.Contains("Código de Barras < 999 > sem artigo associado. Na linha 3 do ficheiro de Contagens", out)
        ' The cancel runs, the file keeps its name without _BAK, and no transfer is stored, not
        ' even for the valid first line.
        Assert.Contains("Cancelamento: ok", out)
        Assert.True(File.Exists(txt))
        Assert.Empty(ReadDb(folder, "EMP").Tables("DOCGCCAB").Select("TPDOC='TRF'"))
    End Sub

    <Fact>
    Public Sub RefusedFileLeavesTheOrderAsAnEarlierFileLeftIt()
        Dim folder As String = NewCompany()
        ' The first file takes the whole order, 10 and 3; the second is refused at 999.
        WriteListedInOrder(folder, "5601234000017|L2401|FL77|R01|A01|10" & vbLf & "5601234000024|L2402|FL78|R02|A02|3",
                           "5601234000017|L2401|FL77|R01|A01|2" & vbLf & "999|L1|F1|R1|A01|1")

        Dim out As String = Run(folder)

        Assert.Contains("Documento: TRF/1/1", out)
        Assert.Contains("Código de Barras < 999 > sem artigo associado.", out)
        Dim db As DataSet = ReadDb(folder, "EMP")
        ' The refusal does not undo the first file: both order lines stay at 0 and the order stays
        ' converted.
        Assert.Equal({"0", "0"}, db.Tables("DOCGCLIN").Select("TPDOCUM='ENC'", "NUMLINHA").Select(Function(r) CStr(r("QUANT"))))
        Assert.Equal("-1", db.Tables("DOCGCCAB").Select("TPDOC='ENC'")(0)("CONVERTIDO").ToString)
    End Sub

    <Fact>
    Public Sub FileNameMustNameTheOrder()
        Dim folder As String = NewCompany()
        ' Read as ENC/1/124/2024, which does not exist.
        Dim txt As String = Path.Combine(folder, "LENC010001242024.TXT")
        File.WriteAllText(txt, Cabecalho & vbLf & "5601234000017|L2401|FL77|R01|A01|5")

        Dim out As String = Run(folder)

        ' A file naming a missing order is refused, the file stays, and the real order keeps 10
        ' and 3.
        Assert.Contains("Documento ENC/1/124/2024 não existe.", out)
        Assert.Contains("Cancelamento: ok", out)
        Assert.True(File.Exists(txt))
        Assert.Equal({"10", "3"}, ReadDb(folder, "EMP").Tables("DOCGCLIN").Select("", "NUMLINHA").Select(Function(r) CStr(r("QUANT"))))
    End Sub
End Class

Imports quataLia

Public Class TellelioTests

    ''' <summary>
    ''' ORIGEM is the source company, seeded with the caller's rows; NEXT is the target, with type
    ''' FT, customer C1 and article A1.
    ''' </summary>
    Private Function NewCompanies(ParamArray origem As String()) As String
        Dim folder As String = NewFolder()
        WriteDb(folder, "ORIGEM", origem)
        WriteDb(folder, "NEXT", "TIPOSDOC:CODIGO=FT;TIPOTERCEIRO=2", "CLIENTES:CODIGO=C1;NUMERO=1;NOME=Cliente", "ARTIGOS:CODIGO=A1;NUMERO=1;NOME=Parafuso")
        Return folder
    End Function

    ''' <summary>
    ''' Both companies sit in the same folder, which is used as DataSource and BDServer; every rule
    ''' given becomes its own Equivalencia line, after the fixed settings.
    ''' </summary>
    Private Function Settings(folder As String, ParamArray regras As String()) As String()
        ' ExtraParam01 lists the sales types (note the space after the comma), ExtraParam02 the
        ' purchase type, ExtraParam09 the initial date and ExtraParam10 the sales sector, as the
        ' test's expectations show.
        Return {"DataSource=" & folder, "Book=ORIGEM", "BDServer=" & folder, "BDDataBase=NEXT", "XGCOEmpresa=NEXT", "XGCOLogin=admin",
                "ExtraParam01=FAC, NCR", "ExtraParam02=VFC", "ExtraParam03=A1", "ExtraParam04=A2", "ExtraParam09=01-01-2024", "ExtraParam10=VD"}.
                Concat(regras.Select(Function(r) "Equivalencia=" & r)).ToArray()
    End Function

    <Fact>
    Public Sub ListsUnconvertedDocumentsOfTheListedTypesFromTheInitialDateAndSalesSectors()
        ' Excluded: document 2 is dated before 01-01-2024, document 3 is in sector OUT, document 4
        ' already has CONVERTIDO=-1, and document 6's type GT is listed nowhere; document 5 is
        ' kept although its sector is OUT.
        Dim folder As String = NewCompanies(
            "DOCGCCAB:TPDOC=FAC;SERIE=1;NNUMDOC=1;ANO=2024;DATA=02-01-2024;TERCEIRO=C1;SECTOR=VD",
            "DOCGCCAB:TPDOC=FAC;SERIE=1;NNUMDOC=2;ANO=2023;DATA=31-12-2023;TERCEIRO=C1;SECTOR=VD",
            "DOCGCCAB:TPDOC=NCR;SERIE=1;NNUMDOC=3;ANO=2024;DATA=02-01-2024;TERCEIRO=C1;SECTOR=OUT",
            "DOCGCCAB:TPDOC=FAC;SERIE=1;NNUMDOC=4;ANO=2024;DATA=02-01-2024;TERCEIRO=C1;SECTOR=VD;CONVERTIDO=-1",
            "DOCGCCAB:TPDOC=VFC;SERIE=1;NNUMDOC=5;ANO=2024;DATA=03-01-2024;TERCEIRO=F1;SECTOR=OUT",
            "DOCGCCAB:TPDOC=GT;SERIE=1;NNUMDOC=6;ANO=2024;DATA=03-01-2024;TERCEIRO=C1;SECTOR=VD")

        Dim out As String = RunExample(Importer.CustumerProviders.Tellelio, folder, Settings(folder))

        ' Only FAC 1 (sales, in sector VD, from the initial date) and VFC 5 (purchases, any sector).
        Assert.Contains("Importação de 2 documentos.", out)
        ' ORIGEM has no DOCGCLIN rows here, so each listed document is reported as having no valid
        ' lines instead of being converted.
        Assert.Contains("Documento origem < FAC/1/1/2024 > sem linhas válidas.", out)
        Assert.Contains("Documento origem < VFC/1/5/2024 > sem linhas válidas.", out)
    End Sub

    <Fact>
    Public Sub RuleMatchesTypeSeriesSectorAndDirection()
        ' Two FAC documents share number 1 and differ only in series, each with one line of A1.
        Dim folder As String = NewCompanies(
            "DOCGCCAB:TPDOC=FAC;SERIE=1;NNUMDOC=1;ANO=2024;DATA=02-01-2024;TERCEIRO=C1;SECTOR=VD",
            "DOCGCLIN:TPDOCUM=FAC;SERIE=1;NNUMDOC=1;ANO=2024;NUMLINHA=1;ARTIGO=A1;QUANT=2;PRUNIT=3",
            "DOCGCCAB:TPDOC=FAC;SERIE=2;NNUMDOC=1;ANO=2024;DATA=02-01-2024;TERCEIRO=C1;SECTOR=VD",
            "DOCGCLIN:TPDOCUM=FAC;SERIE=2;NNUMDOC=1;ANO=2024;NUMLINHA=1;ARTIGO=A1;QUANT=2;PRUNIT=3")

        ' Neither rule names series 2, so the series-2 document (ID 2) finds no equivalence; the
        ' two rules differ in letter case and in their fourth field, and the series-1 document is
        ' expected to become FT/1/1.
        Dim out As String = RunExample(Importer.CustumerProviders.Tellelio, folder, Settings(folder, "FAC,1,VD,E;FT,1,VD,S", "fac,1,vd,s;FT,1,VD,S"))

        Assert.Contains("Documento: FT/1/1", out)
        Assert.Contains("Documento com ID 2 não tem documento de equivalência. Não foi processado.", out)
        Dim cab As DataTable = ReadDb(folder, "ORIGEM").Tables("DOCGCCAB")
        ' CONVERTIDO is read back from ORIGEM, -1 for the converted document and 0 for the other;
        ' the series-2 row had no such column in the seed, and CInt would throw on DBNull, so 0
        ' must have been written.
        Assert.Equal({-1, 0}, cab.Rows.Cast(Of DataRow)().Select(Function(r) CInt(r("CONVERTIDO"))))
    End Sub
End Class

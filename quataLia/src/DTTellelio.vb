Imports velvovoKernel2022
Imports velvovoGcoConnector2022
''' <summary>
''' Import provider that copies the sales and purchase documents of an origin company (the
''' DataSource/Book connection) into the Next company (the BD* connection). The caller lists the
''' origin documents not yet converted, reads one into a document, pre-processes, imports and
''' post-processes it. It then marks the origin converted, or cancels, which deletes the created
''' document so the origin is listed again.
''' </summary>
Public Class DTTellelio
    Implements IDataProvider

#Region "Constantes"
    ''' <summary>
    ''' Returned for an Id that is not found in the latest listing.
    ''' </summary>
    Private Const errDocIdInvalido As String = "Não existe documento com o Identificador < {0} >."
    ''' <summary>
    ''' Filled with the origin key as type/series/number/year, for example FAC/1/123/2024.
    ''' </summary>
    Private Const errNoValidLines As String = "Documento origem < {0} > sem linhas válidas."
    ''' <summary>
    ''' Filled with the listing Id, which is kept in Header.ExternalId.
    ''' </summary>
    Private Const errNoEqvParaDoc As String = "Documento com ID {0} não tem documento de equivalência. Não foi processado."
    ''' <summary>
    ''' Filled with the base code from ExtraParam05 or 06; errArtigoBase below is filled the same
    ''' way from 07 or 08.
    ''' </summary>
    Private Const errTerceiroBase As String = "Terceiro base < {0} > não existe."
    Private Const errArtigoBase As String = "Artigo base < {0} > não existe."
#End Region

#Region "Variaveis Membro"
    'Objectos do sistema
    Private mApiXGCO As BaseXGCOApi
    ''' <summary>
    ''' Rebuilt on each read of DocumentosParaImportar and searched by every method that takes an
    ''' Id, so an Id only has meaning against the latest listing. That property must be read first;
    ''' before it, this field is Nothing and the lookup throws.
    ''' </summary>
    Private mDocToImport As DataTable
    ''' <summary>
    ''' Holds the parsed pairs in the order they were given; DocumentoImportar takes the first
    ''' match, and ConnectionsClose empties the list.
    ''' </summary>
    Private mDocsEquival As New List(Of VelvovoDocComKeyPar)
    ''' <summary>
    ''' Replaced by DocumentoPreProcessar for each document; DocumentoImportar inserts through it
    ''' and DocumentoCancelarProcessamento deletes through it, so pre-processing comes first.
    ''' </summary>
    Private mDocCom As DocumentoComercial = Nothing
    ''' <summary>
    ''' Set by ConnectionsOpen; SysLog writes through it.
    ''' </summary>
    Private mSysLog As Logger = Nothing
#End Region

#Region "IDataProvider Properties"
    ''' <summary>
    ''' ExtraParam01/02 list the origin's sales / purchase document types, 03/04 the warehouse of
    ''' sales / purchase lines, 05/06 the base customer / supplier, 07/08 the base article for sales
    ''' / purchases, 09 the initial date, 10 the sales sectors taken and 11 the module.
    ''' </summary>
    Public Property ExtraParam01 As String Implements IDataProvider.ExtraParam01
    Public Property ExtraParam02 As String Implements IDataProvider.ExtraParam02
    Public Property ExtraParam03 As String Implements IDataProvider.ExtraParam03
    Public Property ExtraParam04 As String Implements IDataProvider.ExtraParam04
    Public Property ExtraParam05 As String Implements IDataProvider.ExtraParam05
    Public Property ExtraParam06 As String Implements IDataProvider.ExtraParam06
    Public Property ExtraParam07 As String Implements IDataProvider.ExtraParam07
    Public Property ExtraParam08 As String Implements IDataProvider.ExtraParam08
    Public Property ExtraParam09 As String Implements IDataProvider.ExtraParam09
    Public Property ExtraParam10 As String Implements IDataProvider.ExtraParam10
    Public Property ExtraParam11 As String Implements IDataProvider.ExtraParam11
    ''' <summary>
    ''' Book, DataSource, User and Password address the origin and go into GcHlpDb's source fields
    ''' in ConnectionsOpen; the BD* properties address Next.
    ''' </summary>
    Public Property Book As String Implements IDataProvider.Book
    Public Property DataSource As String Implements IDataProvider.DataSource
    Public Property InitialCatalog As String Implements IDataProvider.InitialCatalog
    Public Property User As String Implements IDataProvider.User
    Public Property Password As String Implements IDataProvider.Password
    Public Property XGCOPercWin As String Implements IDataProvider.XGCOPercWin
    Public Property XGCOPercLog As String Implements IDataProvider.XGCOPercLog
    Public Property XGCOEmpresa As String Implements IDataProvider.XGCOEmpresa
    Public Property XGCOLogin As String Implements IDataProvider.XGCOLogin
    Public Property XGCOPassword As String Implements IDataProvider.XGCOPassword
    Public Property XGCOLoginAlt As String Implements IDataProvider.XGCOLoginAlt
    Public Property XGCOPasswordAlt As String Implements IDataProvider.XGCOPasswordAlt
    Public Property BDServer As String Implements IDataProvider.BDServer
    Public Property BDDataBase As String Implements IDataProvider.BDDataBase
    Public Property BDUser As String Implements IDataProvider.BDUser
    Public Property BDPassword As String Implements IDataProvider.BDPassword

    ''' <summary>
    ''' Each element from index 1 is "origin;destination" with four comma fields each: origin type,
    ''' series, sector and direction (S sales, E purchases); destination type, series, sector and a
    ''' finalise flag. For example "FAC,1,VD,S;FT,1,VD,S".
    ''' </summary>
    Public Property DocumentosEquivalencias As String() Implements IDataProvider.DocumentosEquivalencias
        Get
            ' The setter keeps only the parsed pairs, not the strings, so reading the property
            ' gives Nothing.
            Return Nothing
        End Get
        Set(value As String())
            ' Clearing first makes each assignment replace the pairs, but a throw further down
            ' leaves in place the pairs parsed before the bad element.
            mDocsEquival.Clear()
            ' Element 0 is never read and empty elements are skipped, so {"x", "",
            ' "FAC,1,VD,S;FT,1,VD,S"} yields exactly one pair.
            For i As Integer = 1 To value.Length - 1
                If value(i) = "" Then
                    Continue For
                End If
                Dim Tmp1() As String = value(i).Split(";")
                ' Exactly one semicolon is allowed: "A;B;C" splits into three parts and throws,
                ' naming index i.
                If Tmp1.Length <> 2 Then
                    Throw New Exception("Conjunto " & i.ToString & " de equivalência de documentos está mal definido.")
                End If
                Dim dcOrig() As String = Tmp1(0).Split(",")
                Dim dcDest() As String = Tmp1(1).Split(",")
                ' Each half needs exactly four comma fields; "FAC,1,VD" has three and throws.
                If dcOrig.Length <> 4 OrElse dcDest.Length <> 4 Then
                    Throw New Exception("Documento origem ou destino do Conjunto " & i.ToString & " de equivalência de documentos está mal definido.")
                End If
                Dim Par As New VelvovoDocComKeyPar
                ' Origin fields are upper-cased because DocumentoImportar compares them with
                ' upper-cased values read from the origin; destination fields are kept as written.
                Par.Origem.TipoDocumento = dcOrig(0).Trim.ToUpper
                ' A blank series becomes 0, otherwise the trimmed text; IIf evaluates both
                ' branches and returns Object, which converts to Serie's type.
                Par.Origem.Serie = IIf(dcOrig(1).Trim = "", 0, dcOrig(1).Trim)
                Par.Origem.Sector = dcOrig(2).Trim.ToUpper
                Par.Origem.DirecaoMovimento = dcOrig(3).Trim.ToUpper
                Par.Destino.TipoDocumento = dcDest(0).Trim
                Par.Destino.Serie = IIf(dcDest(1).Trim = "", 0, dcDest(1).Trim)
                Par.Destino.Sector = dcDest(2).Trim
                ' Only S in either case finalises: "s" gives True, while "N" or "" gives False.
                Par.Destino.Finaliza = (dcDest(3).Trim.ToUpper = "S")
                mDocsEquival.Add(Par)
            Next
        End Set
    End Property

    ''' <summary>
    ''' The origin documents not yet converted, dated on or after ExtraParam09, whose type is in the
    ''' sales list (and sector in ExtraParam10) or in the purchase list. Id runs from 1.
    ''' </summary>
    Public ReadOnly Property DocumentosParaImportar As DataTable Implements IDataProvider.DocumentosParaImportar
        Get
            ' A new table on every read, so Ids are renumbered from 1 each time and the same
            ' document can get a different Id once others are converted.
            mDocToImport = New DataTable
            For Each col As String In {"ID", "DocOrTipo", "DocOrSerie", "DocOrNumero", "DocOrAno", "Terceiro"}
                mDocToImport.Columns.Add(col, GetType(String))
            Next
            Dim vendas As List(Of String) = Lista(ExtraParam01)
            Dim compras As List(Of String) = Lista(ExtraParam02)
            Dim sectores As List(Of String) = Lista(ExtraParam10)
            ' Only headers still at CONVERTIDO=0 are read, ordered by year, type, series and
            ' number, which fixes the order of the Ids.
            For Each r As DataRow In GcHlpDb.DocGcCabSourceGenericQuery("CONVERTIDO=0", "ANO, TPDOC, SERIE, NNUMDOC").Rows
                Dim tipo As String = r("TPDOC").ToString.ToUpper
                ' A sales type counts only when its sector is also in ExtraParam10, so an empty
                ' ExtraParam10 lets no sales document through; a purchase type passes whatever its
                ' sector. For example, with ExtraParam01 FAC and ExtraParam10 VD, a FAC in sector
                ' LJ is skipped unless FAC is also a purchase type.
                Dim venda As Boolean = vendas.Contains(tipo) AndAlso sectores.Contains(r("SECTOR").ToString.ToUpper)
                If Not venda AndAlso Not compras.Contains(tipo) Then
                    Continue For
                End If
                ' An empty ExtraParam09 turns the filter off; otherwise both sides go through
                ' CDate and only dates strictly before it are dropped.
                If ExtraParam09 <> "" AndAlso CDate(r("DATA")) < CDate(ExtraParam09) Then
                    Continue For
                End If
                ' Id is the row count plus one, so the kept documents get 1, 2, 3 in query order.
                mDocToImport.Rows.Add((mDocToImport.Rows.Count + 1).ToString, r("TPDOC"), r("SERIE"), r("NNUMDOC"), r("ANO"), r("TERCEIRO"))
            Next
            Return mDocToImport
        End Get
    End Property

    Public ReadOnly Property DocumentosTodos As DataTable Implements IDataProvider.DocumentosTodos
        Get
            Return Nothing
        End Get
    End Property
#End Region

#Region "IDataProvider Methods"
    ''' <summary>The origin has no processing state; only the id is checked.</summary>
    Public Function DocumentoEmProcessamento(id As String) As Result Implements IDataProvider.DocumentoEmProcessamento
        Dim Lres As New Result(Result.EnumResultType.Ok, "")
        If IsNothing(DocToImportFindById(id)) Then
            Lres.Tipo = Result.EnumResultType.Error
            Lres.Mensagem = String.Format(errDocIdInvalido, id)
        End If
        Return Lres
    End Function

    ''' <summary>
    ''' Reads the origin document: its third party (a customer for sales, a supplier for purchases),
    ''' its lines at the warehouse of ExtraParam03 / 04, and itself as DocsOriginais(0) with its
    ''' sector and direction.
    ''' </summary>
    Public Function DocumentoParaImportar(id As String) As VelvovoDocComercial Implements IDataProvider.DocumentoParaImportar
        ' The document is always returned; failures travel in Idoc.Res instead of being thrown.
        Dim Idoc As New VelvovoDocComercial
        Dim lRes As New Result(Result.EnumResultType.Ok, "")
        Try
            ' Set before the lookup so that even a failed read carries its listing Id, which
            ' DocumentoImportar puts into its no-equivalence message.
            Idoc.Header.ExternalId = id
            Dim Drw As DataRow = DocToImportFindById(id)
            If IsNothing(Drw) Then
                lRes.Tipo = Result.EnumResultType.Error
                lRes.Mensagem = String.Format(errDocIdInvalido, id)
            Else
                Dim Orig As New VelvovoDocComKey
                Orig.TipoDocumento = Drw("DocOrTipo")
                Orig.Serie = Drw("DocOrSerie")
                Orig.Numero = Drw("DocOrNumero")
                Orig.Ano = Drw("DocOrAno")
                ' The header is read again by its full key, with the type's quotes doubled; if no
                ' row matches, Rows(0) throws and the Catch turns that into an error result.
                Dim Cab As DataRow = GcHlpDb.DocGcCabSourceGenericQuery("TPDOC='" & Replace(Orig.TipoDocumento, "'", "''") & "' AND NNUMDOC=" & Orig.Numero & " AND SERIE=" & Orig.Serie & " AND ANO=" & Orig.Ano, "").Rows(0)
                ' Direction depends only on whether the type is in ExtraParam01; any other type is
                ' read as a purchase, E, and its sector is not checked here.
                Dim Venda As Boolean = Lista(ExtraParam01).Contains(Orig.TipoDocumento.ToUpper)
                Orig.Sector = Cab("SECTOR").ToString.ToUpper
                Orig.DirecaoMovimento = IIf(Venda, "S", "E")
                Orig.Data = Cab("DATA")
                Idoc.DocsOriginais.Add(Orig)
                With Idoc.Header
                    .TipoMovimento = Orig.DirecaoMovimento
                    ' 2 marks a customer and 1 a supplier; both validators and DocumentoImportar
                    ' read 2 as a sale.
                    .TipoTerceiro = IIf(Venda, 2, 1)
                    .Terceiro = Cab("TERCEIRO")
                    .NumeroContribuinte = Cab("NUMEROCONTRIBUINTE")
                    .Data = Cab("DATA")
                    ' Origin type and number joined by a hyphen, for example FAC-123.
                    .VossoNoDocumento = Orig.TipoDocumento & "-" & Orig.Numero
                End With
                For Each Ldr As DataRow In GcHlpDb.DocGcLinSourceGenericGet(Orig.TipoDocumento, Orig.Numero, Orig.Serie, Orig.Ano).Rows
                    Dim Linha As New VelvovoDocComLine
                    With Linha
                        .Artigo = Ldr("ARTIGO")
                        .Descricao = Ldr("DESCRICAO")
                        .Armazem = IIf(Venda, ExtraParam03, ExtraParam04)
                        .Quantidade = Ldr("QUANT")
                        .PrecoUnitario = Ldr("PRUNIT")
                        .TaxaIva = Ldr("TAXAIVA")
                        .TaxaDesconto = Ldr("TAXADESCONTO")
                        .Unidade = Ldr("UNIDADE")
                        ' A line type of 0 becomes 1; any other value is kept, so 3 stays 3.
                        .TipoDeLinha = IIf(Ldr("TIPOLINHA") = 0, 1, Ldr("TIPOLINHA"))
                        .Estado = 1
                        ' The origin line number is kept, while LinhaDeContagem counts the lines
                        ' in the order read: 1, 2, 3.
                        .NumeroOriginal = Ldr("NUMLINHA")
                        .LinhaDeContagem = Idoc.Lines.Count + 1
                    End With
                    Idoc.Lines.Add(Linha)
                Next
                ' A document with no lines is reported as an error.
                If Idoc.Lines.Count = 0 Then
                    lRes.Tipo = Result.EnumResultType.Error
                    lRes.Mensagem = String.Format(errNoValidLines, Orig.TipoDocumento & "/" & Orig.Serie & "/" & Orig.Numero & "/" & Orig.Ano)
                End If
            End If
        Catch ex As Exception
            ' Any exception becomes the result message; the partly filled document is still
            ' returned.
            lRes.Tipo = Result.EnumResultType.Error
            lRes.Mensagem = ex.Message
        End Try
        Idoc.Res.Tipo = lRes.Tipo
        Idoc.Res.Mensagem = lRes.Mensagem
        Return Idoc
    End Function

    ''' <summary>Marks the origin document converted, so it is not listed again.</summary>
    Public Function DocumentoProcessado(id As String) As Result Implements IDataProvider.DocumentoProcessado
        Dim Lres As New Result(Result.EnumResultType.Ok, "")
        Dim Drw As DataRow = DocToImportFindById(id)
        If IsNothing(Drw) Then
            Lres.Tipo = Result.EnumResultType.Error
            Lres.Mensagem = String.Format(errDocIdInvalido, id)
        Else
            ' Sets the origin's flag to -1; the listing only takes CONVERTIDO=0, so the document
            ' is not offered again. Arguments go as type, number, series, year.
            GcHlpDb.DocGcCabSourceConvertidoUpd(Drw("DocOrTipo"), Drw("DocOrNumero"), Drw("DocOrSerie"), Drw("DocOrAno"), -1)
        End If
        Return Lres
    End Function

    Public Sub DocumentoPreProcessar(doc As VelvovoDocComercial) Implements IDataProvider.DocumentoPreProcessar
        ' Built on the API from ConnectionsOpen, so this must run after that call and before
        ' DocumentoImportar.
        mDocCom = New DocumentoComercial(mApiXGCO)
    End Sub

    ''' <summary>
    ''' Maps the origin to the destination type, series and sector, creates in Next a missing third
    ''' party or article as a copy of the base one, and inserts the document.
    ''' </summary>
    Public Sub DocumentoImportar(velvovoDoc As VelvovoDocComercial) Implements IDataProvider.DocumentoImportar
        Dim Lres As New Result(Result.EnumResultType.Ok, "")
        Try
            ' Only the first origin key is mapped; DocumentoParaImportar adds exactly one.
            Dim Orig As VelvovoDocComKey = velvovoDoc.DocsOriginais(0)
            ' Takes the first pair in setter order whose type, series, sector and direction all
            ' match, so an earlier duplicate wins. With FAC,1,VD,S;FT,1,VD,S, a sales FAC of
            ' series 1 and sector VD becomes an FT of series 1 and sector VD.
            Dim lPar As VelvovoDocComKeyPar = mDocsEquival.Find(Function(x) x.Origem.TipoDocumento = Orig.TipoDocumento.ToUpper AndAlso x.Origem.Serie = Orig.Serie AndAlso x.Origem.Sector = Orig.Sector AndAlso x.Origem.DirecaoMovimento = Orig.DirecaoMovimento)
            ' Without a pair, nothing is checked or created and the insert is skipped, because the
            ' result is already an error.
            If IsNothing(lPar) Then
                Lres.Tipo = Result.EnumResultType.Error
                Lres.Mensagem = String.Format(errNoEqvParaDoc, velvovoDoc.Header.ExternalId)
            Else
                With velvovoDoc.Header
                    .TipoDocumento = lPar.Destino.TipoDocumento
                    .Serie = lPar.Destino.Serie
                    .Sector = lPar.Destino.Sector
                    .Finaliza = lPar.Destino.Finaliza
                    .Origem = BaseXGCOApi.NextOrigemDocumento.Importacao
                    ' DocumentoCancelarProcessamento deletes nothing while this stays 0.
                    .NossoNoDocumento = 0
                End With
                ' The third party is handled first, and each article is checked only while the
                ' result is still Ok, so the first failure skips the rest. Records created here
                ' stay in Next even if a later step fails.
                Lres = CustFile_ValidarTerceiro(velvovoDoc)
                For Each l As VelvovoDocComLine In velvovoDoc.Lines
                    If Lres.Tipo = Result.EnumResultType.Ok Then
                        Lres = CustFile_ValidarArtigo(l, velvovoDoc.Header.TipoTerceiro = 2)
                    End If
                Next
            End If
            If Lres.Tipo = Result.EnumResultType.Ok Then
                Lres = mDocCom.InsertFromVelvovoDoc(velvovoDoc, Nothing)
            End If
        Catch ex As Exception
            Lres.Tipo = Result.EnumResultType.Error
            Lres.Mensagem = "DocumentoImportar Erro: " & ex.Message
        End Try
        ' The outcome goes back only through velvovoDoc.Res.
        velvovoDoc.Res.Tipo = Lres.Tipo
        velvovoDoc.Res.Mensagem = Lres.Mensagem
    End Sub

    ''' <summary>
    ''' There is no post-processing; DocumentoProcessado marks the origin converted.
    ''' </summary>
    Public Sub DocumentoPosProcessar(velvovoDoc As VelvovoDocComercial) Implements IDataProvider.DocumentoPosProcessar
    End Sub

    ''' <summary>Deletes the document created in Next; the origin stays unconverted.</summary>
    Public Function DocumentoCancelarProcessamento(velvovoDoc As VelvovoDocComercial) As Result Implements IDataProvider.DocumentoCancelarProcessamento
        Dim Lres As New Result(Result.EnumResultType.Ok, "")
        Try
            ' A header number of 0 means there is nothing to delete, and the result is Ok. The
            ' origin's flag is not touched here, so it stays at CONVERTIDO=0 and is listed again.
            If velvovoDoc.Header.NossoNoDocumento <> 0 Then
                With velvovoDoc.Header
                    ' The delete key is the destination type, number, series and year from the
                    ' header.
                    Lres = mDocCom.Delete(.TipoDocumento, .NossoNoDocumento, .Serie, .Ano)
                End With
            End If
        Catch ex As Exception
            Lres.Tipo = Result.EnumResultType.Error
            Lres.Mensagem = ex.Message
        End Try
        Return Lres
    End Function

    Public Function ConnectionsOpen() As Result Implements IDataProvider.ConnectionsOpen
        ' These members are reached through the GcHlpDb type, so they are shared by the whole
        ' process, and opening another provider overwrites them.
        GcHlpDb.mDbServer = BDServer
        GcHlpDb.mDbDataBase = BDDataBase
        GcHlpDb.mDbUserId = BDUser
        GcHlpDb.mDbPassword = BDPassword
        GcHlpDb.mDbServerSource = DataSource
        GcHlpDb.mDbDataBaseSource = Book
        GcHlpDb.mDbUserIdSource = User
        GcHlpDb.mDbPasswordSource = Password
        GcHlpDb.mModulo = ExtraParam11
        ' The log source is "Tellelio " followed by the module from ExtraParam11.
        mSysLog = New Logger(GcHlpDb.DbSysBuildConnectionString(), "Tellelio " & GcHlpDb.mModulo, "Sistema")
        ' The API object is created once and reused; every open calls Inicializar again and
        ' returns its result.
        If IsNothing(mApiXGCO) Then
            mApiXGCO = New BaseXGCOApi()
        End If
        Return mApiXGCO.Inicializar(XGCOPercWin, XGCOPercLog, XGCOEmpresa, XGCOLogin, XGCOPassword, XGCOLoginAlt, XGCOPasswordAlt)
    End Function

    Public Function ConnectionsClose() As Result Implements IDataProvider.ConnectionsClose
        ' The pairs are dropped, so DocumentosEquivalencias must be set again after a reopen.
        ' Closing before any open finds mApiXGCO Nothing and throws.
        mDocsEquival.Clear()
        mApiXGCO.Terminar()
        Return New Result(Result.EnumResultType.Ok, "")
    End Function

    Public Sub SysLog(texto As String, tipo As Logger.LogEntryType) Implements IDataProvider.SysLog
        mSysLog.WriteEntry(texto, tipo, True)
    End Sub
#End Region

#Region "Private Members"
    Private Shared Function Lista(valor As String) As List(Of String)
        ' Nothing becomes "" through &, and blank entries are dropped: " fac, ,nc " gives FAC and
        ' NC.
        Return (From s In (valor & "").Split(",") Where s.Trim <> "" Select s.Trim.ToUpper).ToList
    End Function

    Private Function DocToImportFindById(id As String) As DataRow
        ' Returns the first row whose ID matches, with quotes doubled, or Nothing; Ids are unique
        ' because each is the row count plus one.
        Dim Drws() As DataRow = mDocToImport.Select("ID ='" & Replace(id, "'", "''") & "'")
        Return If(Drws.Length > 0, Drws(0), Nothing)
    End Function

    ''' <summary>A customer (sales) or supplier (purchases) missing in Next is created from the base one, under the origin's code and name.</summary>
    Private Function CustFile_ValidarTerceiro(velvovoDoc As VelvovoDocComercial) As Result
        Dim Lres As New Result(Result.EnumResultType.Ok, "")
        Dim Cliente As Boolean = (velvovoDoc.Header.TipoTerceiro = 2)
        Dim Codigo As String = velvovoDoc.Header.Terceiro
        Dim Query As Func(Of String, DataTable) = Function(f) If(Cliente, GcHlpDb.ClientesGenericQuery(f, ""), GcHlpDb.FornecedoresGenericQuery(f, "", GcHlpDb.Atributos.Nenhum))
        ' A third party already in Next under the origin code is used as it is.
        If Query("CODIGO='" & Replace(Codigo, "'", "''") & "'").Rows.Count > 0 Then
            Return Lres
        End If
        Dim Base As String = IIf(Cliente, ExtraParam05, ExtraParam06)
        Dim Terc As DataTable = Query("CODIGO='" & Replace(Base, "'", "''") & "'")
        If Terc.Rows.Count = 0 Then
            Lres.Tipo = Result.EnumResultType.Error
            Lres.Mensagem = String.Format(errTerceiroBase, Base)
            Return Lres
        End If
        ' The origin record supplies only the name.
        Dim Origem As DataTable = GcHlpDb.TerceirosSourceGenericQuery("CODIGO='" & Replace(Codigo, "'", "''") & "'", "", Cliente)
        ' The base row itself is reused, so every field not set below is copied from the base into
        ' the new record.
        Dim Novo As DataRow = Terc.Rows(0)
        ' The number is the current highest plus one: 41 gives 42.
        Novo("NUMERO") = CInt(GcHlpDb.TerceirosUltimoNumero(Cliente).Rows(0)("MAXIMO")) + 1
        Novo("CODIGO") = Codigo
        ' If the origin has no such third party, the code is used as the name.
        Novo("NOME") = IIf(Origem.Rows.Count > 0, Origem.Rows(0)("NOME"), Codigo)
        GcHlpDb.TerceirosInsereNovo(Novo, Cliente)
        Return Lres
    End Function

    ''' <summary>An article missing in Next is created from the base article for sales or purchases, under the origin's code and description.</summary>
    Private Function CustFile_ValidarArtigo(l As VelvovoDocComLine, Venda As Boolean) As Result
        Dim Lres As New Result(Result.EnumResultType.Ok, "")
        ' Lines without an article code pass, as do articles already in Next.
        If l.Artigo = "" OrElse GcHlpDb.ArtigosGenericQuery("CODIGO='" & Replace(l.Artigo, "'", "''") & "'", "").Rows.Count > 0 Then
            Return Lres
        End If
        Dim Base As String = IIf(Venda, ExtraParam07, ExtraParam08)
        Dim Art As DataTable = GcHlpDb.ArtigosGenericQuery("CODIGO='" & Replace(Base, "'", "''") & "'", "")
        If Art.Rows.Count = 0 Then
            Lres.Tipo = Result.EnumResultType.Error
            Lres.Mensagem = String.Format(errArtigoBase, Base)
            Return Lres
        End If
        ' As with third parties, the base row is reused, so all other fields come from the base
        ' article.
        Dim Novo As DataRow = Art.Rows(0)
        Novo("NUMERO") = CInt(GcHlpDb.ArtigosUltimoNumero().Rows(0)("MAXIMO")) + 1
        Novo("CODIGO") = l.Artigo
        ' The origin line's description becomes the article name.
        Novo("NOME") = l.Descricao
        GcHlpDb.ArtigosInsereNovo(Novo)
        Return Lres
    End Function
#End Region

End Class

' Imports sales readings stored in the database into the GCO engine as commercial documents,
' serving them through the IDataProvider members. ConnectionsOpen copies the database settings
' into the shared GcHlpDb fields and starts the API. DocumentosParaImportar must be read next,
' because every lookup by id searches the table it fills. Per document, DocumentoParaImportar
' builds lines and header data from the readings, DocumentoPreProcessar loads the original
' document, DocumentoImportar picks the target key from the equivalence pairs and inserts the
' document, and DocumentoPosProcessar copies the original's free header fields. The original
' document, its lines and its free fields stay in fields between these calls and are released
' afterwards.
Imports velvovoKernel2022
Imports velvovoGcoConnector2022
Public Class DTGenericVendasBusiness
    Implements IDataProvider

#Region "Private Constants"

    Private Const errCodBarrasSemArtigo As String = "Código de Barras < {0] > sem artigo associado. Na linha {1} do ficheiro de Contagens"
    Private Const errLocalNaoExiste As String = "O Local < {0} > indicado na linha {1} do ficheiro de Contagens, não existe."
    Private Const errLocalDestinoNaoExiste As String = "O Local Destino < {0} > indicado na linha {1} do ficheiro de Contagens, não existe."
    Private Const errNaoComposto As String = "O artigo < {0} > indicado na linha {1} do ficheiro de Contagens, não é um composto."
    ''' <summary>
    ''' Used by every lookup that finds no pending row for the given id.
    ''' </summary>
    Private Const errDocIdInvalido As String = "Não existe documento com o Identificador < {0} >."
    Private Const errDocOrigId As String = "Surgiram problemas ao extrair identificação do documento original."
    Private Const errNoValidLines As String = "Ficheiro de leituras < {0} > sem linhas válidas."
    Private Const errNoStock As String = "Artigo < {0} > indicado na linha {1}, sem existência suficiente {2}."
    Private Const errNoQntSuficiente As String = "A quantidade {0} importada do artigo {1}, é superior á quantidade {2} existente no documento {3}-{4}-{5}-{6}."
    ''' <summary>
    ''' Heads the shortage message; DocumentoParaImportar appends one errNoStkNoArtigo line for each
    ''' short article below it.
    ''' </summary>
    Private Const errNoStkNoArmazem As String = "Não existe quantidade suficiente no armazém para os artigos:"
    Private Const errNoStkNoArtigo As String = "{0} necessita de {1} existem {2} no armazem {3}. "
    ''' <summary>
    ''' Returned by DocComercialBuildHeader when no equivalence pair matches the document's original
    ''' key and movement direction.
    ''' </summary>
    Private Const errNoEqvParaDoc As String = "Documento com ID {0} não tem documento de equivalência. Não foi processado."

    Private Const ParametrosArmazemOrigem As String = "001"
    Private Const ParametrosArmazemDestino As String = "002"
    Private Const ParametrosTransTipoDoc As String = "TRF"
    Private Const ParametrosTransSerie As Integer = 1
    Private Const ParametrosTransSector As String = "ANS"

#End Region

#Region "Private Variables"
    ''' <summary>
    ''' Código que especifica o tipo de instalação e as respetivas parametrizações de documentos de stock
    ''' </summary>
    Private mBook As String
    Private mDataSource As String
    Private mInitialCatalog As String
    Private mUser As String
    Private mPassword As String
    Private mBDServer As String
    Private mBDDataBase As String
    Private mBDUser As String
    Private mBDPassword As String
    Private mXGCOPercWin As String
    Private mXGCOPercLog As String
    Private mXGCOEmpresa As String
    Private mXGCOLogin As String
    Private mXGCOPassword As String
    Private mXGCOLoginAlt As String
    Private mXGCOPasswordAlt As String
    Private mExtraParam01 As String
    Private mExtraParam02 As String
    Private mExtraParam03 As String
    Private mExtraParam04 As String
    Private mExtraParam05 As String
    Private mExtraParam06 As String
    Private mExtraParam07 As String
    Private mExtraParam08 As String
    Private mExtraParam09 As String
    Private mExtraParam10 As String
    Private mExtraParam11 As String
    ''' <summary>
    ''' Created once by ApiInicializar and reused if it already exists; every DocumentoComercial is
    ''' built on it, and ApiFinalizar ends it.
    ''' </summary>
    Private mApiXGCO As BaseXGCOApi
    ''' <summary>
    ''' Filled only by the DocumentosParaImportar getter; DocToImportFindById searches it, so it
    ''' must have been read before any per-id call.
    ''' </summary>
    Private mDocToImport As DataTable
    ''' <summary>
    ''' Replaced as a whole by the DocumentosEquivalencias setter, searched by
    ''' DocComercialBuildHeader and emptied by ConnectionsClose.
    ''' </summary>
    Private mDocsEquival As New List(Of VelvovoDocComKeyPar)
    ''' <summary>
    ''' Recreated for each document in DocumentoPreProcessar; DocumentoImportar,
    ''' DocumentoCancelarProcessamento and LibertarEstruturasEntreDocumentos use it, so
    ''' pre-processing must come first.
    ''' </summary>
    Private mDocCom As DocumentoComercial = Nothing
    ''' <summary>
    ''' Declared As Object, so members such as Cab and Cliente are resolved at run time in
    ''' DocComercialBuildHeader.
    ''' </summary>
    Private mDocOriginal As Object
    ''' <summary>
    ''' Lines of the original document, passed to InsertFromVelvovoDoc alongside the new document.
    ''' </summary>
    Private mDocOriginalLines As DataTable
    ''' <summary>
    ''' Free header fields of the original; a row here is copied to the new document after import
    ''' and deleted again on cancel.
    ''' </summary>
    Private mDocOriginalCpLiv As DataTable
    Private mAlterouLinhasOriginal As Boolean = False
    ''' <summary>
    ''' Created in ConnectionsOpen, so SysLog can only be called after the connections are open.
    ''' </summary>
    Private mSysLog As Logger = Nothing
#End Region

#Region "Public Properties"

    ''' <summary>
    ''' None of the eleven extra parameters is read by any other member of this class; they are only
    ''' stored.
    ''' </summary>
    Public Property ExtraParam01 As String Implements IDataProvider.ExtraParam01
        Get
            Return mExtraParam01
        End Get
        Set(value As String)
            mExtraParam01 = value
        End Set
    End Property

    Public Property ExtraParam02 As String Implements IDataProvider.ExtraParam02
        Get
            Return mExtraParam02
        End Get
        Set(value As String)
            mExtraParam02 = value
        End Set
    End Property

    Public Property ExtraParam03 As String Implements IDataProvider.ExtraParam03
        Get
            Return mExtraParam03
        End Get
        Set(value As String)
            mExtraParam03 = value
        End Set
    End Property

    Public Property ExtraParam04 As String Implements IDataProvider.ExtraParam04
        Get
            Return mExtraParam04
        End Get
        Set(value As String)
            mExtraParam04 = value
        End Set
    End Property

    Public Property ExtraParam05 As String Implements IDataProvider.ExtraParam05
        Get
            Return mExtraParam05
        End Get
        Set(value As String)
            mExtraParam05 = value
        End Set
    End Property

    Public Property ExtraParam06 As String Implements IDataProvider.ExtraParam06
        Get
            Return mExtraParam06
        End Get
        Set(value As String)
            mExtraParam06 = value
        End Set
    End Property

    Public Property ExtraParam07 As String Implements IDataProvider.ExtraParam07
        Get
            Return mExtraParam07
        End Get
        Set(value As String)
            mExtraParam07 = value
        End Set
    End Property

    Public Property ExtraParam08 As String Implements IDataProvider.ExtraParam08
        Get
            Return mExtraParam08
        End Get
        Set(value As String)
            mExtraParam08 = value
        End Set
    End Property

    Public Property ExtraParam09 As String Implements IDataProvider.ExtraParam09
        Get
            Return mExtraParam09
        End Get
        Set(value As String)
            mExtraParam09 = value
        End Set
    End Property

    Public Property ExtraParam10 As String Implements IDataProvider.ExtraParam10
        Get
            Return mExtraParam10
        End Get
        Set(value As String)
            mExtraParam10 = value
        End Set
    End Property

    Public Property ExtraParam11 As String Implements IDataProvider.ExtraParam11
        Get
            Return mExtraParam11
        End Get
        Set(value As String)
            mExtraParam11 = value
        End Set
    End Property

    Public Property Book As String Implements IDataProvider.Book
        Get
            Return mBook
        End Get
        Set(value As String)
            mBook = value
        End Set
    End Property

    ''' <summary>
    ''' DataSource, InitialCatalog, User and Password are only stored; ConnectionsOpen connects with
    ''' the BD properties instead.
    ''' </summary>
    Public Property DataSource As String Implements IDataProvider.DataSource
        Get
            Return mDataSource
        End Get
        Set(value As String)
            mDataSource = value
        End Set
    End Property

    ''' <summary>
    ''' Always returns Nothing; only the pending list from DocumentosParaImportar is offered.
    ''' </summary>
    Public ReadOnly Property DocumentosTodos As DataTable Implements IDataProvider.DocumentosTodos
        Get
            Return Nothing
        End Get
    End Property

    Public Property InitialCatalog As String Implements IDataProvider.InitialCatalog
        Get
            Return mInitialCatalog
        End Get
        Set(value As String)
            mInitialCatalog = value
        End Set
    End Property

    Public Property Password As String Implements IDataProvider.Password
        Get
            Return mPassword
        End Get
        Set(value As String)
            mPassword = value
        End Set
    End Property

    Public Property User As String Implements IDataProvider.User
        Get
            Return mUser
        End Get
        Set(value As String)
            mUser = value
        End Set
    End Property

    ''' <summary>
    ''' The XGCO values are handed unchanged to mApiXGCO.Inicializar when the connections open.
    ''' </summary>
    Public Property XGCOPercWin As String Implements IDataProvider.XGCOPercWin
        Get
            Return mXGCOPercWin
        End Get
        Set(value As String)
            mXGCOPercWin = value
        End Set
    End Property

    Public Property XGCOPercLog As String Implements IDataProvider.XGCOPercLog
        Get
            Return mXGCOPercLog
        End Get
        Set(value As String)
            mXGCOPercLog = value
        End Set
    End Property

    Public Property XGCOEmpresa As String Implements IDataProvider.XGCOEmpresa
        Get
            Return mXGCOEmpresa
        End Get
        Set(value As String)
            mXGCOEmpresa = value
        End Set
    End Property

    Public Property XGCOLogin As String Implements IDataProvider.XGCOLogin
        Get
            Return mXGCOLogin
        End Get
        Set(value As String)
            mXGCOLogin = value
        End Set
    End Property

    Public Property XGCOPassword As String Implements IDataProvider.XGCOPassword
        Get
            Return mXGCOPassword
        End Get
        Set(value As String)
            mXGCOPassword = value
        End Set
    End Property

    Public Property XGCOLoginAlt As String Implements IDataProvider.XGCOLoginAlt
        Get
            Return mXGCOLoginAlt
        End Get
        Set(value As String)
            mXGCOLoginAlt = value
        End Set
    End Property

    Public Property XGCOPasswordAlt As String Implements IDataProvider.XGCOPasswordAlt
        Get
            Return mXGCOPasswordAlt
        End Get
        Set(value As String)
            mXGCOPasswordAlt = value
        End Set
    End Property

    ''' <summary>
    ''' Nome da instância do Motor SQL que está instalado no Servidor de base de dados
    ''' </summary>
    Public Property BDServer As String Implements IDataProvider.BDServer
        Get
            Return mBDServer
        End Get
        Set(value As String)
            mBDServer = value
        End Set
    End Property

    ''' <summary>
    ''' Nome da data base
    ''' </summary>
    Public Property BDDataBase As String Implements IDataProvider.BDDataBase
        Get
            Return mBDDataBase
        End Get
        Set(value As String)
            mBDDataBase = value
        End Set
    End Property

    ''' <summary>
    ''' Nome do utilizador de acesso à base de dados
    ''' </summary>
    Public Property BDUser As String Implements IDataProvider.BDUser
        Get
            Return mBDUser
        End Get
        Set(value As String)
            mBDUser = value
        End Set
    End Property

    ''' <summary>
    ''' Senha do utilizador de acesso à base de dados
    ''' </summary>
    Public Property BDPassword As String Implements IDataProvider.BDPassword
        Get
            Return mBDPassword
        End Get
        Set(value As String)
            mBDPassword = value
        End Set
    End Property

    ''' <summary>
    ''' The getter always returns Nothing. The setter parses each element as "origin;destination",
    ''' where both sides are four comma-separated parts: document type, series, sector and a flag.
    ''' For "A,1,X,s;B,,Y,S" the origin becomes type "A", series 1, sector "X", direction "S", and
    ''' the destination becomes type "B", series 0, sector "Y", with Finaliza set.
    ''' </summary>
    Public Property DocumentosEquivalencias As String() Implements IDataProvider.DocumentosEquivalencias
        Get
            Return Nothing
        End Get
        Set(value As String())
            Dim ConjuntoDeEquivalencias() As String
            Dim lParSplit() As String
            Dim i As Integer = 0
            Dim Par As VelvovoDocComKeyPar = Nothing

            ' Clearing first means each assignment replaces the whole set rather than adding to
            ' it. A Nothing array throws at ConjuntoDeEquivalencias.Length below.
            mDocsEquival.Clear()
            ConjuntoDeEquivalencias = value
            Dim dcOrig() As String
            Dim dcDest() As String
            ' Index 0 is never read, so a single-element array yields no pairs; empty elements are
            ' skipped, and the index in error messages is the zero-based array index.
            For i = 1 To ConjuntoDeEquivalencias.Length - 1
                If ConjuntoDeEquivalencias(i) = "" Then
                    Continue For
                End If
                ' Anything other than exactly one ";" or exactly three "," per side throws, and
                ' the pairs parsed before it remain in the list.
                lParSplit = ConjuntoDeEquivalencias(i).Split(";")
                If lParSplit.Length <> 2 Then
                    Throw New Exception("Conjunto " & i.ToString & " de equivalência de documentos está mal definido.")
                End If
                dcOrig = lParSplit(0).Split(",")
                dcDest = lParSplit(1).Split(",")
                If dcOrig.Length <> 4 Then
                    Throw New Exception("Documento origem do Conjunto " & i.ToString & " de equivalência de documentos está mal definido.")
                End If
                If dcDest.Length <> 4 Then
                    Throw New Exception("Documento destino do Conjunto " & i.ToString & " de equivalência de documentos está mal definido.")
                End If
                Par = New VelvovoDocComKeyPar
                Par.Origem.TipoDocumento = dcOrig(0).Trim
                ' An empty series becomes 0, which is the series DocComercialBuildHeader searches
                ' for when a reading has no original document.
                Par.Origem.Serie = IIf(dcOrig(1).Trim = "", 0, dcOrig(1).Trim)
                Par.Origem.Sector = dcOrig(2).Trim
                ' Uppercased to match the uppercased TipoMovimento compared in
                ' DocComercialBuildHeader; type and sector are only trimmed, so their match is
                ' exact.
                Par.Origem.DirecaoMovimento = dcOrig(3).ToUpper.Trim
                Par.Destino.TipoDocumento = dcDest(0).Trim
                Par.Destino.Serie = IIf(dcDest(1).Trim = "", 0, dcDest(1).Trim)
                Par.Destino.Sector = dcDest(2).Trim
                ' Only "S", in either case, sets Finaliza; any other value leaves the default.
                If dcDest(3).Trim.ToUpper = "S" Then
                    Par.Destino.Finaliza = True
                End If
                mDocsEquival.Add(Par)
            Next
        End Set
    End Property

#End Region

#Region "IDataProvider Properties"

    ''' <summary>
    ''' Retorna a tabela com documentoes comerciais para processar
    ''' </summary>
    ''' <remarks>
    ''' A tabela tem como colunas mínimas:
    ''' ID como String,
    ''' Terminal como String,
    ''' DataSync como String,
    ''' Terceiro como String,
    ''' TerceiroNome como String,
    ''' Estado como Int32
    ''' <list type="bullet">
    ''' <item>ID string que identifica unicamente o documento</item>
    ''' <item>FileName string. É o nome do ficheiro lido. Se for necessário</item>
    ''' <item>Terminal. Se for o caso. </item>
    ''' <item>DataSync. Se for o caso.</item>
    ''' <item>Terceiro</item>
    ''' <item>TerceiroNome</item>
    ''' <item>DocOrTipo</item>
    ''' <item>DocOrSerie</item>
    ''' <item>DocOrNumero</item>
    ''' <item>DocOrAno</item>
    ''' <item>Estado Inteiro</item>
    ''' </list>
    ''' </remarks>
    Public ReadOnly Property DocumentosParaImportar As DataTable Implements IDataProvider.DocumentosParaImportar
        Get
            Try
                ' Any failure leaves an empty table with the expected columns, so later lookups by
                ' id find no row instead of meeting a Nothing table.
                mDocToImport = GcHlpDb.GenericBusinessLeiturasNotImportedGet("'S','E'", 0)
            Catch ex As Exception
                mDocToImport = BuildDocumentsList()
            End Try
            Return mDocToImport
        End Get
    End Property

    ''' <summary>
    ''' Indica que o documento com a identificação <c>id</c> está prestes a ser importado
    ''' </summary>
    ''' <remarks>Nesta altura devem ser marcado o ficheiros/documentos correspondentes com o estado de "Em Processamento"</remarks>
    Public Function DocumentoEmProcessamento(id As String) As Result Implements IDataProvider.DocumentoEmProcessamento
        Dim Lres As New Result(Result.EnumResultType.Ok, "")
        Dim Drw As DataRow = Nothing

        Try
            ' The state is keyed by the row's Terminal and Datasync values, not by the id itself.
            Drw = DocToImportFindById(id)
            If Not IsNothing(Drw) Then
                Lres = GcHlpDb.GenericBusinessLeiturasEstadoSet(Drw("Terminal"), Drw("Datasync"), GcHlpDb.EstadoLeitura.EmProcessamento)
            Else
                Lres.Tipo = Result.EnumResultType.Error
                Lres.Mensagem = String.Format(errDocIdInvalido, id)
            End If
        Catch ex As Exception
            Lres.Tipo = Result.EnumResultType.Error
            Lres.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then
                Lres.Mensagem = Lres.Mensagem & vbCrLf & ex.InnerException.Message
            End If
        End Try
        Return Lres
    End Function

    ''' <summary>
    ''' Prepara o documento em memória para ser importado
    ''' </summary>
    ''' <param name="id">Identificação única do documento</param>
    Public Function DocumentoParaImportar(id As String) As VelvovoDocComercial Implements IDataProvider.DocumentoParaImportar
        Dim Idoc As New VelvovoDocComercial
        Dim lRes As New Result(Result.EnumResultType.Ok, "")
        Dim Drw As DataRow = Nothing

        Try
            Drw = DocToImportFindById(id)
            ' An unknown id still returns a document carrying the id, with the error recorded in
            ' its Res.
            If IsNothing(Drw) Then
                lRes.Tipo = Result.EnumResultType.Error
                lRes.Mensagem = String.Format(errDocIdInvalido, id)
            End If
            Idoc.Header.ExternalId = id

            ' Carregar resumos de linhas e cria objectos VelvovoDocComLine
            If lRes.Tipo = Result.EnumResultType.Ok Then
                ' Also fills the header's movement type, third party and original document from
                ' the first reading row.
                lRes = CustFile_GetLines(Drw("Terminal"), Drw("Datasync"), Idoc)
            End If
            If lRes.Tipo = Result.EnumResultType.Ok Then
                If Idoc.Lines.Count = 0 Then
                    lRes.Tipo = Result.EnumResultType.Error
                    ' The message names the reading by "Terminal / DataSync".
                    lRes.Mensagem = String.Format(errNoValidLines, Drw("Terminal") & " / " & Drw("DataSync"))
                End If
            End If

            ' Uppercased, as DocComercialBuildHeader does, so a lowercase "s" is checked too.
            If UCase(Idoc.Header.TipoMovimento) = "S" Then 'Só controlamos quando é saída de stock
                Dim Mensagem As String = String.Empty
                ' This check runs whatever lRes already holds, and any shortage found replaces an
                ' earlier message.
                For Each l As VelvovoDocComLine In Idoc.Lines
                    ' Controlo de existencias
                    If l.StkCtrlStock = -1 Then 'Não é -1 no caso de serviços, condutores ou equipamentos    
                        ' Stock equal to the quantity passes. With Quantidade 5 and StkArm 3 the
                        ' line reads "art necessita de 5 existem 3 no armazem ...", added only
                        ' when StkCtrlStock is -1.
                        If l.Quantidade > l.StkArm Then
                            Mensagem &= String.Format(errNoStkNoArtigo, l.Artigo, l.Quantidade, l.StkArm, l.Armazem) & vbCrLf
                        End If
                    End If
                Next
                If Mensagem <> String.Empty Then
                    Mensagem = errNoStkNoArmazem & vbCrLf & Mensagem
                    lRes.Tipo = Result.EnumResultType.Error
                    lRes.Mensagem = Mensagem
                End If
            End If
        Catch ex As Exception
            lRes.Tipo = Result.EnumResultType.Error
            lRes.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then
                lRes.Mensagem = lRes.Mensagem & vbCrLf & ex.InnerException.Message
            End If
        End Try

        ' The outcome travels back only in Idoc.Res; the function itself never throws.
        Idoc.Res.Tipo = lRes.Tipo
        Idoc.Res.Mensagem = lRes.Mensagem
        Idoc.Res.Erro = lRes.Erro
        Return Idoc
    End Function

    Public Function DocumentoProcessado(id As String) As Result Implements IDataProvider.DocumentoProcessado
        Dim Drw As DataRow = Nothing
        Dim Lres As New Result(Result.EnumResultType.Ok, "")

        ' No Try here, so a failure in the lookup or the state update reaches the caller as an
        ' exception.
        Drw = DocToImportFindById(id)
        If Not IsNothing(Drw) Then
            Lres = GcHlpDb.GenericBusinessLeiturasEstadoSet(Drw("Terminal"), Drw("Datasync"), GcHlpDb.EstadoLeitura.Processado)
        Else
            Lres.Tipo = Result.EnumResultType.Error
            Lres.Mensagem = String.Format(errDocIdInvalido, id)
        End If
        Return Lres
    End Function

    ''' <summary>
    ''' Antes de iniciar a importação dos dados para o motor
    ''' </summary>
    ''' <remarks>Deve incluir a extração de alguns pontos do documento original</remarks>
    Public Sub DocumentoPreProcessar(doc As VelvovoDocComercial) Implements IDataProvider.DocumentoPreProcessar
        Dim Res As New Result(Result.EnumResultType.Ok, "")

        Try
            ' A fresh DocumentoComercial for every document, built on the shared API object.
            mDocCom = New DocumentoComercial(mApiXGCO)
            If Not IsNothing(doc) Then
                If doc.DocsOriginais.Count > 0 Then

                    ' Only the first original document is loaded; its lines are read only when the
                    ' load succeeds.
                    mDocOriginal = mDocCom.Load(doc.DocsOriginais(0).TipoDocumento, doc.DocsOriginais(0).Numero, doc.DocsOriginais(0).Serie, doc.DocsOriginais(0).Ano, Res)

                    If Res.Tipo = Result.EnumResultType.Ok Then
                        mDocOriginalLines = GcHlpDb.DocGcLinGenericGet(doc.DocsOriginais(0).TipoDocumento, doc.DocsOriginais(0).Numero, doc.DocsOriginais(0).Serie, doc.DocsOriginais(0).Ano)
                    Else
                        doc.Res.Tipo = Result.EnumResultType.Error
                        doc.Res.Mensagem = Res.Mensagem
                    End If
                    ' The free header fields are read even when loading the original failed.
                    mDocOriginalCpLiv = GcHlpDb.DocGcCabCpLivresGet(doc.DocsOriginais(0).TipoDocumento, doc.DocsOriginais(0).Numero, doc.DocsOriginais(0).Serie, doc.DocsOriginais(0).Ano)
                Else

                End If
            End If
        Catch ex As Exception
            doc.Res.Tipo = Result.EnumResultType.Error
            doc.Res.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then
                doc.Res.Mensagem = doc.Res.Mensagem & vbCrLf & ex.InnerException.Message
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Efetua a importação dos dados do ficheiro para o motor GCO.
    ''' </summary>
    ''' <param name="velvovoDoc">Objeto com os dados a importar</param>
    Public Sub DocumentoImportar(velvovoDoc As VelvovoDocComercial) Implements IDataProvider.DocumentoImportar
        Dim Lres As New Result(Result.EnumResultType.Ok, "")

        Try
            ' Construir o Header a partir do Original
            Lres = DocComercialBuildHeader(velvovoDoc)
            ' Ajustar o tipo de preço e o regime de IVA

            For Each l As VelvovoDocComLine In velvovoDoc.Lines
                ' With an original document, discount and unit price are not defaulted; the
                ' original's lines are passed to the insert below.
                l.UseDefaultDesconto = (velvovoDoc.DocsOriginais.Count = 0)
                l.UseDefaultDescricao = True
                l.UseDefaultPrecoUnitario = (velvovoDoc.DocsOriginais.Count = 0)
                l.UseDefaultTaxaIva = True
                l.UseDefaultUnidade = False
            Next

            ' Importar o documento
            If Lres.Tipo = Result.EnumResultType.Ok Then
                Lres = mDocCom.InsertFromVelvovoDoc(velvovoDoc, mDocOriginalLines)
            End If
        Catch ex As Exception
            Lres.Tipo = Result.EnumResultType.Error
            Lres.Mensagem = "DocumentoImportar Erro: " & ex.Message
            If Not IsNothing(ex.InnerException) Then
                Lres.Mensagem = Lres.Mensagem & vbCrLf & ex.InnerException.Message
            End If
        End Try
        velvovoDoc.Res.Tipo = Lres.Tipo
        velvovoDoc.Res.Mensagem = Lres.Mensagem
    End Sub

    ''' <summary>
    ''' Após importar para o GCO (pode necessitar atualizar informações no documento original)
    ''' </summary>
    Public Sub DocumentoPosProcessar(velvovoDoc As VelvovoDocComercial) Implements IDataProvider.DocumentoPosProcessar
        Dim Res As New Result(Result.EnumResultType.Ok, "")
        Dim aT As DataTable = Nothing
        Dim Id As DataTable = Nothing
        Dim Drw As DataRow = Nothing

        ' Copiar Campos Livres de Cabeçalho
        Try
            If Not IsNothing(mDocOriginalCpLiv) Then
                If mDocOriginalCpLiv.Rows.Count > 0 Then
                    ' The destination table supplies only the column layout; each of its columns
                    ' must also exist in the original's table, or Item throws and the error goes
                    ' to Res.
                    Dim dtCpLivDestino As DataTable = GcHlpDb.DocGcCabCpLivresGet(velvovoDoc.Header.TipoDocumento, velvovoDoc.Header.NossoNoDocumento, velvovoDoc.Header.Serie, velvovoDoc.Header.Ano)
                    Dim drCpLivDestino As DataRow = dtCpLivDestino.NewRow()
                    For Each Col As DataColumn In dtCpLivDestino.Columns
                        drCpLivDestino.Item(Col.ColumnName) = mDocOriginalCpLiv.Rows(0).Item(Col.ColumnName)
                    Next
                    ' The key columns are overwritten so the copied row belongs to the new
                    ' document rather than the original.
                    drCpLivDestino.Item("TIPODOC") = velvovoDoc.Header.TipoDocumento
                    drCpLivDestino.Item("SERIE") = velvovoDoc.Header.Serie
                    drCpLivDestino.Item("NDOC") = velvovoDoc.Header.NossoNoDocumento
                    drCpLivDestino.Item("ANO") = velvovoDoc.Header.Ano

                    ' velvovoDoc.Res is only changed when there was a row to copy; otherwise it
                    ' keeps the import result.
                    Res = GcHlpDb.DocGcCabCpLivresAdd(drCpLivDestino)
                    velvovoDoc.Res.Tipo = Res.Tipo
                    velvovoDoc.Res.Mensagem = Res.Mensagem
                End If
            End If
            LibertarEstruturasEntreDocumentos()

        Catch ex As Exception
            velvovoDoc.Res.Tipo = Result.EnumResultType.Error
            velvovoDoc.Res.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then
                velvovoDoc.Res.Mensagem = velvovoDoc.Res.Mensagem & vbCrLf & ex.InnerException.Message
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Interrompe o processamento do documento indicado e apaga o documento se existir referência no motor a este
    ''' </summary>
    ''' <param name="velvovoDoc">Documento em processamento</param>
    Public Function DocumentoCancelarProcessamento(velvovoDoc As VelvovoDocComercial) As Result Implements IDataProvider.DocumentoCancelarProcessamento
        Dim Lres As New Result(Result.EnumResultType.Ok, "")
        Dim Drw As DataRow = Nothing

        Try
            ' A zero document number means nothing was created in the engine, so there is nothing
            ' to delete.
            If velvovoDoc.Header.NossoNoDocumento <> 0 Then
                With velvovoDoc.Header
                    Lres = mDocCom.Delete(.TipoDocumento, .NossoNoDocumento, .Serie, .Ano)
                End With
            End If
            ' A failed delete is returned as it is, and the reading stays EmProcessamento, so the
            ' document left behind is not imported a second time.
            If Lres.Tipo = Result.EnumResultType.Ok Then
                If Not IsNothing(mDocOriginalCpLiv) Then
                    If mDocOriginalCpLiv.Rows.Count > 0 Then
                        ' Removes the free-field row that DocumentoPosProcessar may have added for
                        ' the new document.
                        Lres = GcHlpDb.DocGcCabCpLivresDel(velvovoDoc.Header.TipoDocumento, velvovoDoc.Header.NossoNoDocumento, velvovoDoc.Header.Serie, velvovoDoc.Header.Ano)
                    End If
                End If
                ' This result replaces the one from the free-field delete, so only the state
                ' update is returned.
                Drw = DocToImportFindById(velvovoDoc.Header.ExternalId)
                If Not IsNothing(Drw) Then
                    ' Setting the reading back to AguardaImportacao makes it pending again for the
                    ' next run.
                    Lres = GcHlpDb.GenericBusinessLeiturasEstadoSet(Drw("Terminal"), Drw("Datasync"), GcHlpDb.EstadoLeitura.AguardaImportacao)
                Else
                    Lres.Tipo = Result.EnumResultType.Error
                    Lres.Mensagem = String.Format(errDocIdInvalido, velvovoDoc.Header.ExternalId)
                End If
            End If
            ' Runs whether or not the delete succeeded, but an exception above skips it.
            LibertarEstruturasEntreDocumentos()
        Catch ex As Exception
            Lres.Tipo = Result.EnumResultType.Error
            Lres.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then
                Lres.Mensagem = Lres.Mensagem & vbCrLf & ex.InnerException.Message
            End If
        End Try
        Return Lres
    End Function

    Public Function ConnectionsOpen() As Result Implements IDataProvider.ConnectionsOpen
        ' These shared fields must be set before the Logger below builds its connection string
        ' from them.
        GcHlpDb.mDbServer = mBDServer
        GcHlpDb.mDbDataBase = mBDDataBase
        GcHlpDb.mDbUserId = mBDUser
        GcHlpDb.mDbPassword = mBDPassword
        ' Because this is fixed, ApiInicializar always takes the VelvovoGestao branch when called
        ' from here.
        GcHlpDb.mModulo = "M122"
        mSysLog = New Logger(GcHlpDb.DbSysBuildConnectionString(), "Vendas Business", "Sistema")

        ' The API result is returned; a failure here leaves the log in place but the API not
        ' started.
        Return ApiInicializar()
    End Function

    Public Function ConnectionsClose() As Result Implements IDataProvider.ConnectionsClose
        ' Emptying the equivalences means DocumentosEquivalencias must be set again before
        ' documents are imported after a reopen.
        If Not IsNothing(mDocsEquival) Then
            mDocsEquival.Clear()
        End If
        ' ApiFinalizar reports Ok unless Terminar throws, in which case the exception reaches the
        ' caller.
        Return ApiFinalizar()
    End Function

    Public Sub SysLog(texto As String, tipo As Logger.LogEntryType) Implements IDataProvider.SysLog
        mSysLog.WriteEntry(texto, tipo, True)
    End Sub

#End Region

#Region "Private Members"

    ''' <summary>
    ''' Builds an empty table with the columns the DocumentosParaImportar remarks list, used when
    ''' the pending list cannot be read.
    ''' </summary>
    Private Function BuildDocumentsList() As DataTable
        Dim dt As New DataTable

        dt.Columns.Add("ID", GetType(String))
        dt.Columns.Add("FileName", GetType(String))
        dt.Columns.Add("Terminal", GetType(String))
        dt.Columns.Add("DataSync", GetType(String))
        dt.Columns.Add("Terceiro", GetType(String))
        dt.Columns.Add("TerceiroNome", GetType(String))
        dt.Columns.Add("DocOrTipo", GetType(String))
        dt.Columns.Add("DocOrSerie", GetType(String))
        dt.Columns.Add("DocOrNumero", GetType(String))
        dt.Columns.Add("DocOrAno", GetType(String))
        dt.Columns.Add("Estado", GetType(Integer))
        Return dt
    End Function

    ''' <summary>
    ''' Fills the header with the destination key from the matching equivalence pair and with values
    ''' from the original document or, when there is none, from the third party's record.
    ''' </summary>
    Private Function DocComercialBuildHeader(velvovoDoc As VelvovoDocComercial) As Result
        Dim Lres As New Result(Result.EnumResultType.Ok, "")
        Dim lPar As VelvovoDocComKeyPar = Nothing
        Dim Origem As String = String.Empty
        Dim Serie As Integer = 0
        Dim Sector As String = String.Empty
        Dim MovimentoOriginal As String = String.Empty
        Dim Tb_Terc As DataTable = Nothing
        Dim drEntidade As DataRow = Nothing

        Try
            ' Seleccionar a Eqquivalencia de documentos
            If velvovoDoc.DocsOriginais.Count > 0 Then
                Origem = velvovoDoc.DocsOriginais(0).TipoDocumento
                Serie = velvovoDoc.DocsOriginais(0).Serie
                Sector = velvovoDoc.DocsOriginais(0).Sector
            End If
            MovimentoOriginal = velvovoDoc.Header.TipoMovimento.ToUpper
            ' The first matching pair wins; later duplicates of the same origin key are never
            ' used.
            lPar = mDocsEquival.Find(Function(x) x.Origem.TipoDocumento = Origem AndAlso x.Origem.Serie = Serie AndAlso x.Origem.Sector = Sector AndAlso x.Origem.DirecaoMovimento = MovimentoOriginal)
            If IsNothing(lPar) Then
                Lres.Tipo = Result.EnumResultType.Error
                Lres.Mensagem = String.Format(errNoEqvParaDoc, velvovoDoc.Header.ExternalId)
            Else
                With velvovoDoc.Header
                    .TipoDocumento = lPar.Destino.TipoDocumento
                    .Serie = lPar.Destino.Serie
                    .Sector = lPar.Destino.Sector
                    .Finaliza = lPar.Destino.Finaliza
                    ' The document date is always today, whatever the original says.
                    .Data = DateTime.Now.ToString("dd-MM-yyyy")
                    .Origem = BaseXGCOApi.NextOrigemDocumento.Lancamento
                    ' Reset so each import starts without a document number;
                    ' DocumentoCancelarProcessamento relies on this being non-zero only after a
                    ' successful insert.
                    .NossoNoDocumento = 0

                    'Se existir um documento original retornava o seguinte:
                    If velvovoDoc.DocsOriginais.Count > 0 Then
                        'Se a variavel mDocOriginal estiver vaiza, então os dados vão vir da base de dados, se não vêm do original
                        If Not IsNothing(mDocOriginal) Then
                            .CodigoPostalDescarga = mDocOriginal.Cab.CodigoPostalDescarga
                            .MoradaDescarga = mDocOriginal.Cab.MoradaDescarga
                            .LocalDescarga = mDocOriginal.Cab.LocalDescarga
                            .PaisDescarga = mDocOriginal.Cab.PaisDescarga
                            .Observacoes = mDocOriginal.Cab.Observacoes
                            .OndeCobrar = mDocOriginal.Cab.OndeCobrar
                            .OndeEntregarDoc = mDocOriginal.Cab.OndeEntregarDoc
                            .OndeEnviarDoc = mDocOriginal.Cab.OndeEnviarDoc
                            .TipoTerceiro = mDocOriginal.Cab.TipoTerceiro
                            .Moeda = mDocOriginal.Cab.Moeda
                            ' The VAT regime comes from the original's customer record, not from
                            ' its header.
                            .RegimeIva = mDocOriginal.Cliente.REGIVA
                            .VossoNoDocumento = mDocOriginal.Cab.VossoNoDocumento
                            .DescontoCabecalho = mDocOriginal.Cab.DescontoCabecalho
                            .Vendedor = mDocOriginal.Cab.Vendedor
                            .NumeroContribuinte = mDocOriginal.Cab.NumeroContribuinte
                            ' An empty load date is replaced by now plus 30 minutes. At 23:45 the
                            ' time becomes 00:15 and the date the next day.
                            If mDocOriginal.Cab.DataCarga = "" Then
                                .DataCarga = DateAdd("n", 30, Now).ToString("dd-MM-yyyy")
                                .HoraCarga = Format(DateAdd("n", 30, Now), "HH:mm")
                            Else
                                .DataCarga = mDocOriginal.Cab.DataCarga
                                .HoraCarga = mDocOriginal.Cab.HoraCarga
                            End If
                            .IVAIncluido = mDocOriginal.Cab.IvaIncluido
                            .Matricula = mDocOriginal.Cab.Matricula
                            .MatriculaReboque = mDocOriginal.Cab.MatriculaReboque
                            .MeioDeTransporte = mDocOriginal.Cab.MeioDeTransporte
                            .ModoExpedicao = mDocOriginal.Cab.ModoExpedicao
                            .TipoPreco = mDocOriginal.Cab.TipoPreco
                            .Processo = mDocOriginal.Cab.Processo

                            .DOCREFNUMBERCODE_ORIGINAL = mDocOriginal.cab.DocRefNumberCodeOriginal
                            .DOCREFNUMBER_ORIGINAL = mDocOriginal.cab.DocRefNumberOriginal
                            .FEGLNEMPRESA = mDocOriginal.cab.FEGLNEmpresa
                            .FEIDDEPTERCEIRO = mDocOriginal.cab.FEIdDepTerceiro
                            .FETPDOCOUTRO = mDocOriginal.cab.FETpDocOutro
                            .DTPRESTACAO = mDocOriginal.cab.DtPrestacao
                        End If
                    Else
                        Tb_Terc = Nothing
                        drEntidade = Nothing
                        ' Only third-party types 1 and 2 are looked up; any other value leaves
                        ' discount, seller and tax number as they were.
                        If .TipoTerceiro = 1 Then 'Fornecedor
                            ' Single quotes are doubled so the code can be embedded in the filter
                            ' string.
                            Tb_Terc = GcHlpDb.FornecedoresGenericQuery("CODIGO='" & Replace(.Terceiro, "'", "''") & "'", "", GcHlpDb.Atributos.Nenhum)
                            If Tb_Terc.Rows.Count > 0 Then
                                drEntidade = Tb_Terc.Rows(0)
                                ' A discount that does not parse as Double becomes 0.
                                If Double.TryParse(drEntidade("DESCCOM"), .DescontoCabecalho) = False Then
                                    .DescontoCabecalho = 0
                                End If
                                .NumeroContribuinte = drEntidade("NCONTRIB")
                            End If
                        ElseIf .TipoTerceiro = 2 Then 'Cliente
                            Tb_Terc = GcHlpDb.ClientesGenericQuery("CODIGO='" & Replace(.Terceiro, "'", "''") & "'", "", GcHlpDb.Atributos.Nenhum)
                            If Tb_Terc.Rows.Count > 0 Then
                                drEntidade = Tb_Terc.Rows(0)
                                If Double.TryParse(drEntidade("DESCCOMP"), .DescontoCabecalho) = False Then
                                    .DescontoCabecalho = 0
                                End If
                                .Vendedor = drEntidade("VENDEDOR")
                                .NumeroContribuinte = drEntidade("NCONTRIB")
                            End If
                        End If
                        ' Unlike the branch above, the date here is today even when the time, 30
                        ' minutes ahead, crosses midnight: at 23:45 this gives today's date with
                        ' 00:15.
                        .DataCarga = DateTime.Now.ToString("dd-MM-yyyy")
                        .HoraCarga = Format(DateAdd("n", 30, Now), "HH:mm")
                        ' Fixed values used whenever there is no original document.
                        .TipoPreco = 6
                        .Moeda = "EUR"
                        .IVAIncluido = 0

                        ' Cleared so values from the original-document branch never apply here.
                        .DOCREFNUMBERCODE_ORIGINAL = ""
                        .DOCREFNUMBER_ORIGINAL = ""
                        .FEGLNEMPRESA = ""
                        .FEIDDEPTERCEIRO = ""
                        .FETPDOCOUTRO = ""
                        .DTPRESTACAO = ""
                    End If
                End With
            End If
        Catch ex As Exception
            Lres.Tipo = Result.EnumResultType.Error
            Lres.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then
                Lres.Mensagem = Lres.Mensagem & vbCrLf & ex.InnerException.Message
            End If
        Finally

        End Try
        Return Lres
    End Function

    ''' <summary>
    ''' Turns each reading row for the terminal and sync into one document line, leaving price,
    ''' discount and VAT to defaults, and takes the header data from the first row only.
    ''' </summary>
    Public Function CustFile_GetLines(sTerminal As String, sDataSync As String, velvovoDoc As VelvovoDocComercial) As Result
        Dim Lres As New Result(Result.EnumResultType.Ok, "")
        Dim Linha As VelvovoDocComLine = Nothing
        Dim Ldt As DataTable = Nothing
        Dim auxDocori As New VelvovoDocComKey
        Dim iLin As Integer = 0

        Try
            ' If reading fails partway, the lines added so far stay in velvovoDoc.Lines and the
            ' error is returned in Lres.
            Ldt = GcHlpDb.GenericBusinessLeiturasGet(sTerminal, sDataSync)
            For Each Ldr As DataRow In Ldt.Rows
                iLin += 1
                Linha = New VelvovoDocComLine
                With Linha
                    .Armazem = GcHlpDb.NotNull(Ldr("Armazem"), "")
                    .Artigo = GcHlpDb.NotNull(Ldr("Artigo"), "")
                    .Desconto = ""
                    .DescontoValor = 0
                    .Descricao = ""
                    ' GcHlpDb.NotNull supplies the second argument when the column holds no value,
                    ' so for example a missing stock becomes 0 and a missing factor 1.
                    .Estado = GcHlpDb.NotNull(Ldr("Estado"), 1)
                    .UseDefaultDescricao = True
                    .Factor = 1
                    .LinhaOriginal = 0
                    .LinhaRelacionada = 0
                    .NumeroDaLinha = GcHlpDb.NotNull(Ldr("NumeroLinha"), 0)
                    .NumeroOriginal = GcHlpDb.NotNull(Ldr("Ordenaca"), 0)
                    .OrDoc = GcHlpDb.NotNull(Ldr("DocOrigTipo"), 0)
                    .OrAno = GcHlpDb.NotNull(Ldr("DocOrigAno"), 0)
                    .OrNum = GcHlpDb.NotNull(Ldr("DocOrigNumero"), 0)
                    .OrSerie = GcHlpDb.NotNull(Ldr("DocOrigSerie"), 0)
                    .PrecoUnitario = 0
                    .UseDefaultPrecoUnitario = True
                    .Quantidade = GcHlpDb.NotNull(Ldr("Quantidade"), 0)
                    .TaxaDesconto = 0
                    .UseDefaultDesconto = True
                    .TaxaIva = 0
                    .UseDefaultTaxaIva = True
                    .TipoDeLinha = GcHlpDb.NotNull(Ldr("TpLinha"), 1)
                    .Unidade = GcHlpDb.NotNull(Ldr("Unidade"), "")
                    .UseDefaultUnidade = False
                    .ValorDescontoLinha = 0
                    .Vendedor = ""
                    .NossoLote = GcHlpDb.NotNull(Ldr("NossoLote"), "")
                    .VossoLote = GcHlpDb.NotNull(Ldr("VossoLote"), "")
                    .DataValidadeLote = GcHlpDb.NotNull(Ldr("DataValidade"), "")
                    .NumeroSerie = GcHlpDb.NotNull(Ldr("NumeroSerie"), "")
                    .MotivoIsencao = ""
                    ' One-based count of the rows read, independent of the NumeroLinha column.
                    .LinhaDeContagem = iLin
                    .EcotaxaProcessada = True
                    .CaltaVoRolo = ""
                    .CaltaVoLocal = ""
                    .CaltaVoLocalDest = ""

                    .StkUnEmbalagem = GcHlpDb.NotNull(Ldr("UnEmbalagem"), "")
                    .StkUnTransporte = GcHlpDb.NotNull(Ldr("UnTransporte"), "")
                    .StkFactorEmb = GcHlpDb.NotNull(Ldr("FactorEmb"), 1)
                    .StkFactorTrp = GcHlpDb.NotNull(Ldr("FactorTrp"), 1)
                    ' Stock in the line's warehouse, compared against Quantidade by
                    ' DocumentoParaImportar when this is an outgoing movement.
                    .StkArm = GcHlpDb.NotNull(Ldr("StockArm"), 0)
                    .StkCtrlStock = GcHlpDb.NotNull(Ldr("CtrlStock"), 0)
                    .StkArtOuDesc = GcHlpDb.NotNull(Ldr("ArtOuDesc"), -1)

                    ' Header data comes from the first row only; later rows with other values do
                    ' not change it.
                    If iLin = 1 Then
                        velvovoDoc.Header.TipoMovimento = Ldr("TipoMov")
                        velvovoDoc.Header.TipoTerceiro = Ldr("Tpterc")
                        velvovoDoc.Header.Terceiro = Ldr("Terceiro")
                        'Documento do documento
                        If .OrAno <> 0 And .OrNum <> 0 And .OrSerie <> 0 And .OrDoc <> "" Then
                            auxDocori.Ano = .OrAno
                            auxDocori.Numero = .OrNum
                            auxDocori.TipoDocumento = .OrDoc
                            auxDocori.Serie = .OrSerie
                            velvovoDoc.DocsOriginais.Add(auxDocori)
                        End If
                    End If
                End With
                velvovoDoc.Lines.Add(Linha)
            Next
        Catch ex As Exception
            Lres.Tipo = Result.EnumResultType.Error
            Lres.Mensagem = "CustFile_GetLines :: " & ex.Message
            If Not IsNothing(ex.InnerException) Then
                Lres.Mensagem = Lres.Mensagem & vbCrLf & ex.InnerException.Message
            End If
        End Try
        Return Lres
    End Function

    Private Function DocToImportFindById(id As String) As DataRow
        Dim Drw As DataRow = Nothing
        ' Single quotes in the id are doubled so it can sit inside the Select filter.
        Dim Filtro As String = "Id ='" & Replace(id, "'", "''") & "'"
        Dim Drws() As DataRow = mDocToImport.Select(Filtro)
        Dim i As Integer = 0

        ' Returns the first matching row; with no match the array is empty, the loop never runs
        ' and Nothing is returned.
        For i = 0 To Drws.GetUpperBound(0)
            Drw = Drws(i)
            Exit For
        Next
        Return Drw
    End Function

    Private Function ApiInicializar() As Result
        ' The API object is kept across reopenings and only created on first use.
        If IsNothing(mApiXGCO) Then
            mApiXGCO = New BaseXGCOApi
        End If
        ' Se está a ser utilizado o F.Simples então ...
        If GcHlpDb.mModulo = "M1" Then
            mApiXGCO.VersaoGestaoEmpresarial = BaseXGCOApi.VersoesGestaoEmpresarial.FuncionalidadesSimples
        ElseIf GcHlpDb.mModulo = "M122" Then
            mApiXGCO.VersaoGestaoEmpresarial = BaseXGCOApi.VersoesGestaoEmpresarial.VelvovoGestao
        End If
        Return mApiXGCO.Inicializar(mXGCOPercWin, mXGCOPercLog, mXGCOEmpresa, mXGCOLogin, mXGCOPassword, mXGCOLoginAlt, mXGCOPasswordAlt)
    End Function

    Private Function ApiFinalizar() As Result
        Dim Lres As New Result(Result.EnumResultType.Ok, "")

        ' Ends the API session; the result is Ok whatever Terminar does, unless it throws.
        mApiXGCO.Terminar()
        Return Lres
    End Function

    ''' <summary>
    ''' Called after each document, both after post-processing and on cancel.
    ''' </summary>
    Private Function LibertarEstruturasEntreDocumentos() As Result
        Dim Lres As New Result(Result.EnumResultType.Ok, "")
        If Not IsNothing(mDocOriginal) Then
            ' The original is released through the same DocumentoComercial that loaded it.
            mDocCom.Release(mDocOriginal)
        End If
        If Not IsNothing(mDocOriginalCpLiv) Then
            ' The fields keep their references after Dispose, but Clear leaves zero rows, so the
            ' Rows.Count checks in post-processing and cancel skip them for the next document.
            mDocOriginalCpLiv.Clear()
            mDocOriginalCpLiv.Dispose()
        End If
        If Not IsNothing(mDocOriginalLines) Then
            mDocOriginalLines.Clear()
            mDocOriginalLines.Dispose()
        End If

        Return Lres
    End Function

    Private Function LibertarEstruturasEntreExecucoes() As Result
        ' Returns Ok without touching any state.
        Return New Result(Result.EnumResultType.Ok, "")
    End Function

#End Region

End Class

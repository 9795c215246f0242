' Implements IDataProvider to turn batches of mobile readings into commercial documents. The
' batches are rows that GcHlpDb reads by terminal and sync time, and the documents are created
' through BaseXGCOApi and DocumentoComercial. ConnectionsOpen copies the database settings and
' module name into GcHlpDb, creates the logger and starts the API. Reading DocumentosParaImportar
' then loads the pending batch list into mDocToImport, which is the table DocToImportFindById
' searches. For one batch, DocumentoParaImportar builds the lines and header and checks stock, and
' DocumentoPreProcessar loads the first source document into shared fields. DocumentoImportar then
' completes the header and inserts the document, and DocumentoPosProcessar or
' DocumentoCancelarProcessamento copies or removes the source free fields and releases those
' shared fields.
Imports velvovoGcoConnector2022
Imports velvovoKernel2022

Public Class DTVelvovoMobileBusiness
    Implements IDataProvider

#Region "Definições"
    'Constantes em definições locais
    Private Const errCodBarrasSemArtigo = "Código de Barras < {0] > sem artigo associado. Na linha {1} do ficheiro de Contagens"
    Private Const errLocalNaoExiste = "O Local < {0} > indicado na linha {1} do ficheiro de Contagens, não existe."
    Private Const errLocalDestinoNaoExiste = "O Local Destino < {0} > indicado na linha {1} do ficheiro de Contagens, não existe."
    Private Const errNaoComposto = "O artigo < {0} > indicado na linha {1} do ficheiro de Contagens, não é um composto."
    ''' <summary>
    ''' Used by every method that looks a batch up by id; {0} receives the id that
    ''' DocToImportFindById did not find in mDocToImport.
    ''' </summary>
    Private Const errDocIdInvalido = "Não existe documento com o Identificador < {0} >."
    Private Const errDocOrigId = "Surgiram problemas ao extrair identificação do documento original."
    ''' <summary>
    ''' {0} receives the terminal and sync time joined by " / ", as DocumentoParaImportar builds it
    ''' when a batch yields no lines.
    ''' </summary>
    Private Const errNoValidLines = "Ficheiro de leituras < {0} > sem linhas válidas."
    Private Const errNoStock = "Artigo < {0} > indicado na linha {1}, sem existência suficiente {2}."
    Private Const errNoQntSuficiente = "A quantidade {0} importada do artigo {1}, é superior á quantidade {2} existente no documento {3}-{4}-{5}-{6}."
    ''' <summary>
    ''' Heading placed above the per-article lines built from errNoStkNoArtigo when
    ''' DocumentoParaImportar's stock check finds shortages.
    ''' </summary>
    Private Const errNoStkNoArmazem = "Não existe quantidade suficiente no armazém para os artigos:"
    ''' <summary>
    ''' Takes the article, the requested quantity, the warehouse stock and the warehouse in that
    ''' order; quantity 10 against stock 4 in warehouse A1 reads "X necessita de 10 existem 4 no
    ''' armazem A1." and one such line is added per short article.
    ''' </summary>
    Private Const errNoStkNoArtigo = "{0} necessita de {1} existem {2} no armazem {3}. "
    Private Const errNoEqvParaDoc = "Documento com ID {0} não tem documento de equivalência. Não foi processado."

    Private Const ParametrosArmazemOrigem = "001"
    Private Const ParametrosArmazemDestino = "002"             'Alterar caso seja usado ArmazemZonas: e usar sempre Zona "a""
    Private Const ParametrosTransTipoDoc = "TRF"
    Private Const ParametrosTransSerie = 1
    Private Const ParametrosTransSector = "ANS"
#End Region

#Region "Propriedades Provider"
    'Propriedades Directas do Provider

    Private mBook As String
    Private mDataSource As String
    Private mInitialCatalog As String
    Private mUser As String
    Private mPassword As String

    ''' <summary>
    ''' Database settings that ConnectionsOpen copies into GcHlpDb's shared fields before the logger
    ''' and the API are created.
    ''' </summary>
    Private mBDServer As String
    Private mBDDataBase As String
    Private mBDUser As String
    Private mBDPassword As String

    ''' <summary>
    ''' Passed unchanged and in this order to BaseXGCOApi.Inicializar by ApiInicializar on every
    ''' ConnectionsOpen.
    ''' </summary>
    Private mXGCOPercWin As String
    Private mXGCOPercLog As String
    Private mXGCOEmpresa As String
    Private mXGCOLogin As String
    Private mXGCOPassword As String
    Private mXGCOLoginAlt As String
    Private mXGCOPasswordAlt As String

    ''' <summary>
    ''' Only three of these are read in this class: ExtraParam03 fills lines without a warehouse in
    ''' DocumentoImportar, ExtraParam05 selects the module in ConnectionsOpen, and ExtraParam06 set
    ''' to "S" turns on associated-article lines in CustFile_GetLines.
    ''' </summary>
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
#End Region

    'Objectos e Variáveis
    Private mApiXGCO As BaseXGCOApi

    'Conjunto estruturas em memória
    Private mDocToImport As DataTable
    ''' <summary>
    ''' Holds the source-to-destination document pairs parsed by the DocumentosEquivalencias setter;
    ''' both that setter and ConnectionsClose empty it.
    ''' </summary>
    Private mDocsEquival As New List(Of VelvovoDocComKeyPar)

    ''' <summary>
    ''' Created anew by DocumentoPreProcessar and used afterwards by DocumentoImportar,
    ''' DocumentoCancelarProcessamento and LibertarEstruturasEntreDocumentos, so those need
    ''' DocumentoPreProcessar to have run for the current document.
    ''' </summary>
    Private mDocCom As DocumentoComercial = Nothing
    ''' <summary>
    ''' Declared without a type, so it holds Object and members such as Cab and Cliente are bound at
    ''' run time; a member that does not exist raises an exception, which DocComercialBuildHeader
    ''' catches into its Result.
    ''' </summary>
    Private mDocOriginal
    ''' <summary>
    ''' Lines of the first source document, read in DocumentoPreProcessar only when that document
    ''' loads, and handed to InsertFromVelvovoDoc.
    ''' </summary>
    Private mDocOriginalLines As DataTable
    ''' <summary>
    ''' Free-field row of the source document; DocumentoPosProcessar copies it to the new document
    ''' and DocumentoCancelarProcessamento deletes that copy, both only when this table has rows.
    ''' </summary>
    Private mDocOriginalCpLiv As DataTable

    'Propriedades provider
    Private mAlterouLinhasOriginal As Boolean = False

    'Variavel de log do sistema
    Private mSysLog As Logger = Nothing

#Region "Propriedades Provider"
    Public Property ExtraParam01() As String Implements IDataProvider.ExtraParam01
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mExtraParam01 = value
        End Set
    End Property

    Public Property ExtraParam02() As String Implements IDataProvider.ExtraParam02
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mExtraParam02 = value
        End Set
    End Property

    Public Property ExtraParam03() As String Implements IDataProvider.ExtraParam03
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mExtraParam03 = value
        End Set
    End Property

    Public Property ExtraParam04() As String Implements IDataProvider.ExtraParam04
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mExtraParam04 = value
        End Set
    End Property

    Public Property ExtraParam05() As String Implements IDataProvider.ExtraParam05
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mExtraParam05 = value
        End Set
    End Property

    Public Property ExtraParam06() As String Implements IDataProvider.ExtraParam06
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mExtraParam06 = value
        End Set
    End Property

    Public Property ExtraParam07() As String Implements IDataProvider.ExtraParam07
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mExtraParam07 = value
        End Set
    End Property

    Public Property ExtraParam08() As String Implements IDataProvider.ExtraParam08
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mExtraParam08 = value
        End Set
    End Property

    Public Property ExtraParam09() As String Implements IDataProvider.ExtraParam09
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mExtraParam09 = value
        End Set
    End Property

    Public Property ExtraParam10() As String Implements IDataProvider.ExtraParam10
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mExtraParam10 = value
        End Set
    End Property

    Public Property ExtraParam11() As String Implements IDataProvider.ExtraParam11
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mExtraParam11 = value
        End Set
    End Property

    Public Property Book() As String Implements IDataProvider.Book
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mBook = value
        End Set
    End Property

    Public Property DataSource() As String Implements IDataProvider.DataSource
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mDataSource = value
        End Set
    End Property

    Public ReadOnly Property DocumentosTodos() As DataTable Implements IDataProvider.DocumentosTodos
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    Public Property InitialCatalog() As String Implements IDataProvider.InitialCatalog
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mInitialCatalog = value
        End Set
    End Property

    Public Property Password() As String Implements IDataProvider.Password
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mPassword = value
        End Set
    End Property

    Public Property User() As String Implements IDataProvider.User
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mUser = value
        End Set
    End Property

    Public Property XGCOPercWin() As String Implements IDataProvider.XGCOPercWin
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mXGCOPercWin = value
        End Set
    End Property

    Public Property XGCOPercLog() As String Implements IDataProvider.XGCOPercLog
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mXGCOPercLog = value
        End Set
    End Property

    Public Property XGCOEmpresa() As String Implements IDataProvider.XGCOEmpresa
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mXGCOEmpresa = value
        End Set
    End Property

    Public Property XGCOLogin() As String Implements IDataProvider.XGCOLogin
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mXGCOLogin = value
        End Set
    End Property

    Public Property XGCOPassword() As String Implements IDataProvider.XGCOPassword
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mXGCOPassword = value
        End Set
    End Property

    Public Property XGCOLoginAlt As String Implements IDataProvider.XGCOLoginAlt
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mXGCOLoginAlt = value
        End Set
    End Property

    Public Property XGCOPasswordAlt As String Implements IDataProvider.XGCOPasswordAlt
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mXGCOPasswordAlt = value
        End Set
    End Property

    Public Property BDServer() As String Implements IDataProvider.BDServer
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mBDServer = value
        End Set
    End Property

    Public Property BDDataBase() As String Implements IDataProvider.BDDataBase
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mBDDataBase = value
        End Set
    End Property

    Public Property BDUser() As String Implements IDataProvider.BDUser
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mBDUser = value
        End Set
    End Property

    Public Property BDPassword() As String Implements IDataProvider.BDPassword
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mBDPassword = value
        End Set
    End Property

    Public Property DocumentosEquivalencias() As String() Implements IDataProvider.DocumentosEquivalencias
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String())
            Dim ConjuntoDeEquivalencias As String()
            Dim lParSplit As String()
            Dim indice As Integer = 0
            Dim lEquiv As VelvovoDocComKeyPar = Nothing

            ' Each assignment replaces the whole list; if an entry throws, the pairs parsed before
            ' it stay in mDocsEquival.
            mDocsEquival.Clear()

            ConjuntoDeEquivalencias = value
            Dim lDocSplit As String()
            Dim lDocDestSplit As String()

            'Saltar a primeira posição - simbolica - signature
            For indice = 1 To ConjuntoDeEquivalencias.Length - 1
                ' Starting at index 1 means a one-element array yields no pairs; blank entries are
                ' skipped as well.
                If Not ConjuntoDeEquivalencias(indice) = "" Then

                    'Conjunto de equivalência
                    lParSplit = ConjuntoDeEquivalencias(indice).Split(";")
                    ' Each entry must be exactly origin;destination. For example
                    ' "A,1,S1,E;B,,S2,S,N" gives origin type A, series 1, sector S1 and direction
                    ' E, and destination type B, series 0, sector S2, Finaliza True and Imprime
                    ' False.
                    If lParSplit.Length <> 2 Then
                        Throw New Exception("Conjunto " & indice.ToString & " de equivalência de documentos está mal definido.")
                    End If

                    'Documento Origem e Documento Destino
                    lDocSplit = lParSplit(0).Split(",")
                    lDocDestSplit = lParSplit(1).Split(",")

                    ' The origin needs exactly four comma fields and the destination five; an
                    ' extra or missing comma throws before anything is added for this entry.
                    If lDocSplit.Length <> 4 Then
                        Throw New Exception("Documento origem do Conjunto " & indice.ToString & " de equivalência de documentos está mal definido.")
                    End If

                    If lDocDestSplit.Length <> 5 Then
                        Throw New Exception("Documento destino do Conjunto " & indice.ToString & " de equivalência de documentos está mal definido.")
                    End If

                    'Processar conjunto equivalencia
                    lEquiv = New VelvovoDocComKeyPar

                    lEquiv.Origem.TipoDocumento = lDocSplit(0).Trim
                    ' A blank series becomes 0; otherwise the trimmed text is assigned to Serie as
                    ' it stands.
                    lEquiv.Origem.Serie = IIf(lDocSplit(1).Trim = "", 0, lDocSplit(1).Trim)
                    lEquiv.Origem.Sector = lDocSplit(2).Trim
                    lEquiv.Origem.DirecaoMovimento = lDocSplit(3).ToUpper().Trim

                    lEquiv.Destino.TipoDocumento = lDocDestSplit(0).Trim
                    lEquiv.Destino.Serie = IIf(lDocDestSplit(1).Trim = "", 0, lDocDestSplit(1).Trim)
                    lEquiv.Destino.Sector = lDocDestSplit(2).Trim
                    ' Only an exact S, after trimming and uppercasing, sets Finaliza or Imprime;
                    ' any other value leaves the new pair's default.
                    If (lDocDestSplit(3).Trim.ToUpper = "S") Then lEquiv.Destino.Finaliza = True
                    If (lDocDestSplit(4).Trim.ToUpper = "S") Then lEquiv.Destino.Imprime = True

                    mDocsEquival.Add(lEquiv)
                End If
            Next
        End Set
    End Property

    Public ReadOnly Property DocumentosParaImportar() As DataTable Implements IDataProvider.DocumentosParaImportar
        Get
            ' Each read refreshes mDocToImport, the table DocToImportFindById searches, so this
            ' property has to be read before any method that takes a batch id.
            Try
                mDocToImport = GcHlpDb.GenericBusinessLeiturasNotImportedGet("'S','E'", 0)

            Catch ex As Exception
                ' On any failure the list becomes an empty table with the expected columns, so the
                ' caller sees no batches and later id lookups return Nothing.
                mDocToImport = BuildDocumentsList()
            End Try

            Return mDocToImport
        End Get
    End Property

    Public Function DocumentoEmProcessamento(id As String) As Result Implements IDataProvider.DocumentoEmProcessamento
        Dim result As Result = New Result(Result.enumResultType.Sucess, "")
        Dim dRow As DataRow = Nothing

        Try
            ' The batch is marked as being processed using the terminal and sync time from its
            ' list row; an unknown id returns an error without changing any state.
            dRow = DocToImportFindById(id)
            If Not IsNothing(dRow) Then
                result = GcHlpDb.GenericBusinessLeiturasEstadoSet(dRow("Terminal"), dRow("Datasync"), GcHlpDb.EstadoLeitura.Processamento)

            Else
                result.Tipo = Result.enumResultType.Erro
                result.Mensagem = String.Format(errDocIdInvalido, id)
            End If
        Catch ex As Exception
            result.Tipo = Result.enumResultType.Erro
            result.Mensagem = ex.Message
            ' The inner exception's text is appended on a new line so the wrapped cause reaches
            ' the caller too; the other methods build their messages the same way.
            If Not IsNothing(ex.InnerException) Then result.Mensagem = result.Mensagem & vbNewLine & ex.InnerException.Message
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Builds and pre-validates the document for one batch. Errors are caught and copied into the
    ''' returned document's Res, and each step after the first error is skipped by its Sucess check.
    ''' </summary>
    Public Function DocumentoParaImportar(id As String) As VelvovoDocComercial Implements IDataProvider.DocumentoParaImportar
        'Iniciar
        Dim lVelvovoDoc As New VelvovoDocComercial
        Dim result As Result = New Result(Result.enumResultType.Sucess, "")
        Dim dRow As DataRow = Nothing

        Try
            'Verificar se o documento existe
            dRow = DocToImportFindById(id)

            'Gravar ID no documento
            If IsNothing(dRow) Then
                result.Tipo = Result.enumResultType.Erro
                result.Mensagem = String.Format(errDocIdInvalido, id)
            End If
            ' The external id is set even for an unknown id, so DocumentoCancelarProcessamento can
            ' later find the batch again from the returned header.
            lVelvovoDoc.Header.ExternalId = id

            'Proceder com a pre validação da conversão
            If result.Tipo = Result.enumResultType.Sucess Then
                ' Fills the header, the single source-document key and the lines from the batch
                ' rows; lines added before a failure stay on the document.
                result = CustFile_GetLines(dRow("Terminal"), dRow("Datasync"), lVelvovoDoc)
            End If

            If result.Tipo = Result.enumResultType.Sucess Then
                ' A batch with no rows gives zero lines and is rejected here with its terminal and
                ' sync time in the message.
                If lVelvovoDoc.Lines.Count = 0 Then
                    result.Tipo = Result.enumResultType.Erro
                    result.Mensagem = String.Format(errNoValidLines, dRow("Terminal") & " / " & dRow("DataSync"))
                End If
            End If

            'Ajustar Modelo de Impressão
            If result.Tipo = Result.enumResultType.Sucess Then
                ' Defaults to no stock exit. It becomes True only when the destination document
                ' type is found and its TPFSTC is 2; values 0, 1 or any other, or no matching
                ' type, keep False.
                lVelvovoDoc.Header.SaidaDeStock = False

                ' Quotes in the type code are doubled so the code stays one string literal inside
                ' the filter.
                Dim lTiposDoc As DataTable = GcHlpDb.TiposDocumentoGet("CODIGO='" & Replace(lVelvovoDoc.Header.TipoDocumento, "'", "''") & "' ", "")
                If lTiposDoc.Rows.Count > 0 Then
                    Dim tpDoc As DataRow = lTiposDoc.Rows(0)
                    ' The print model comes from the type's Emissao1, with a null read as empty.
                    lVelvovoDoc.Header.ModeloImpressao = GcHlpDb.NotNull(tpDoc("Emissao1"), "")

                    Select Case GcHlpDb.NotNull(tpDoc("TPFSTC"), 0)
                        Case 0 : lVelvovoDoc.Header.SaidaDeStock = False
                        Case 1 : lVelvovoDoc.Header.SaidaDeStock = False
                        Case 2 : lVelvovoDoc.Header.SaidaDeStock = True
                    End Select
                End If
            End If

            'Validar o Stock existente - Se documento de saída
            If result.Tipo = Result.enumResultType.Sucess Then
                ' Only lines with StkCtrlStock equal to -1 are checked. For example, quantity 10
                ' against StkArm 4 adds one message line, while quantity 4 against 4 passes.
                If lVelvovoDoc.Header.SaidaDeStock Then
                    Dim mensagem As String = String.Empty
                    For Each lin In lVelvovoDoc.Lines
                        If lin.StkCtrlStock = -1 Then
                            If lin.Quantidade > lin.StkArm Then
                                mensagem = mensagem & String.Format(errNoStkNoArtigo, New Object() {lin.Artigo, lin.Quantidade, lin.StkArm, lin.Armazem}) & vbNewLine
                            End If
                        End If
                    Next

                    ' All shortages are gathered before the result is set to an error, so the
                    ' message lists every short article under the heading.
                    If Not (mensagem = String.Empty) Then
                        mensagem = errNoStkNoArmazem & vbNewLine & mensagem
                        result.Tipo = Result.enumResultType.Erro
                        result.Mensagem = mensagem
                    End If
                End If
            End If

        Catch ex As Exception
            result.Tipo = Result.enumResultType.Erro
            result.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then result.Mensagem = result.Mensagem & vbNewLine & ex.InnerException.Message

        End Try

        'Devolver um objecto/estrutura de documento velvovoGCO
        lVelvovoDoc.Res.Tipo = result.Tipo
        lVelvovoDoc.Res.Mensagem = result.Mensagem
        lVelvovoDoc.Res.Erro = result.Erro
        Return lVelvovoDoc
    End Function

    Public Function DocumentoProcessado(id As String) As Result Implements IDataProvider.DocumentoProcessado
        Dim dRow As DataRow = Nothing
        Dim result As Result = New Result(Result.enumResultType.Sucess, "")

        ' Marks the batch as imported. With no Try here, an exception from the lookup or the state
        ' update reaches the caller instead of becoming a Result.
        dRow = DocToImportFindById(id)
        If Not IsNothing(dRow) Then
            result = GcHlpDb.GenericBusinessLeiturasEstadoSet(dRow("Terminal"), dRow("Datasync"), GcHlpDb.EstadoLeitura.Importado)
        Else
            result.Tipo = Result.enumResultType.Erro
            result.Mensagem = String.Format(errDocIdInvalido, id)
        End If

        Return result
    End Function

    Public Sub DocumentoPreProcessar(doc As VelvovoDocComercial) Implements IDataProvider.DocumentoPreProcessar
        Dim result As Result = New Result(Result.enumResultType.Sucess, "")

        Try
            'Conectar ao documento comercial
            mDocCom = New DocumentoComercial(mApiXGCO)

            ' Only DocsOriginais(0) is loaded, which matches CustFile_GetLines adding at most one
            ' key; without a key, nothing is loaded here.
            If Not IsNothing(doc) Then
                If doc.DocsOriginais.Count > 0 Then
                    ' Load reports failure through the result passed in. On failure the error goes
                    ' to doc.Res and the lines are not read, but the free fields below are still
                    ' fetched.
                    mDocOriginal = mDocCom.Load(doc.DocsOriginais(0).TipoDocumento, doc.DocsOriginais(0).Numero, doc.DocsOriginais(0).Serie,
                                                doc.DocsOriginais(0).Ano, result)
                    If result.Tipo = Result.enumResultType.Sucess Then
                        'Recolher as linhas do documento de origem
                        mDocOriginalLines = GcHlpDb.DocGcLinGenericGet(doc.DocsOriginais(0).TipoDocumento, doc.DocsOriginais(0).Numero, doc.DocsOriginais(0).Serie, doc.DocsOriginais(0).Ano)
                    Else
                        doc.Res.Tipo = Result.enumResultType.Erro
                        doc.Res.Mensagem = result.Mensagem
                    End If

                    'Recolher o campo livre do documento de origem
                    mDocOriginalCpLiv = GcHlpDb.DocGcCabCpLivresGet(doc.DocsOriginais(0).TipoDocumento, doc.DocsOriginais(0).Numero, doc.DocsOriginais(0).Serie, doc.DocsOriginais(0).Ano)
                End If

            End If

        Catch ex As Exception
            'Preencher a mensagem e a seguir
            doc.Res.Tipo = Result.enumResultType.Erro
            doc.Res.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then doc.Res.Mensagem = doc.Res.Mensagem & vbNewLine & ex.InnerException.Message
        End Try
    End Sub

    ''' <summary>
    ''' Completes the header, fills blank warehouses and inserts the whole document in one call; the
    ''' outcome goes to velvovoDoc.Res.
    ''' </summary>
    Public Sub DocumentoImportar(velvovoDoc As VelvovoDocComercial) Implements IDataProvider.DocumentoImportar
        Dim result As Result = New Result(Result.enumResultType.Sucess, "")

        Try

            'Conjunto introduzir linhas!
            result = DocComercialBuildHeader(velvovoDoc)
            'Adicionar armazem caso o extraparam3 estiver preenchido nas linhas nao preenchidas no ficheiro
            For Each lLin In velvovoDoc.Lines
                ' Blank warehouses get ExtraParam03 even when the header step failed; lines that
                ' came with a warehouse keep it.
                If lLin.Armazem = "" Then lLin.Armazem = mExtraParam03

            Next

            ' Insertion runs only after a successful header step. mDocOriginalLines is passed as
            ' it stands, and mDocCom must have been created by DocumentoPreProcessar.
            If result.Tipo = Result.enumResultType.Sucess Then
                'Experiencia inserir de uma só vez
                result = mDocCom.InsertFromVelvovoDoc(velvovoDoc, mDocOriginalLines)
            End If

        Catch ex As Exception
            result.Tipo = Result.enumResultType.Erro
            result.Mensagem = "DocumentoImportar Erro: " & ex.Message
            If Not IsNothing(ex.InnerException) Then result.Mensagem = result.Mensagem & vbNewLine & ex.InnerException.Message
        End Try

        'Guardar resultados para comunicação com o exterior
        velvovoDoc.Res.Tipo = result.Tipo
        velvovoDoc.Res.Mensagem = result.Mensagem
    End Sub

    Public Sub DocumentoPosProcessar(velvovoDoc As VelvovoDocComercial) Implements IDataProvider.DocumentoPosProcessar
        Dim result As Result = New Result(Result.enumResultType.Sucess, "")
        Dim dExpedicao As DataTable = Nothing
        Dim dVelvovoFat As DataTable = Nothing
        Dim dRow As DataRow = Nothing

        Try
            ' Free fields are copied only when the source document had a free-field row; otherwise
            ' velvovoDoc.Res keeps what DocumentoImportar set.
            If Not IsNothing(mDocOriginalCpLiv) Then
                If mDocOriginalCpLiv.Rows.Count > 0 Then
                    ' This query is used for its columns, so NewRow gives a row shaped like the
                    ' free-field table of the new document.
                    Dim dt As DataTable = GcHlpDb.DocGcCabCpLivresGet(velvovoDoc.Header.TipoDocumento, velvovoDoc.Header.NossoNoDocumento, velvovoDoc.Header.Serie, velvovoDoc.Header.Ano)
                    Dim dr As DataRow = dt.NewRow

                    'Copiar os campos livres do documento original
                    For Each col As DataColumn In dt.Columns
                        ' Every column of the new row is filled by name from the source row, so a
                        ' column missing from the source table throws and lands in the catch.
                        dr(col.ColumnName) = mDocOriginalCpLiv.Rows(0)(col.ColumnName)
                    Next
                    ' The key columns are then overwritten so the copied row belongs to the new
                    ' document and not to the source.
                    dr("TIPODOC") = velvovoDoc.Header.TipoDocumento
                    dr("SERIE") = velvovoDoc.Header.Serie
                    dr("NDOC") = velvovoDoc.Header.NossoNoDocumento
                    dr("ANO") = velvovoDoc.Header.Ano
                    ' The result of the add becomes velvovoDoc.Res, replacing the outcome that
                    ' DocumentoImportar stored.
                    result = GcHlpDb.DocGcCabCpLivresAdd(dr)
                    velvovoDoc.Res.Tipo = result.Tipo
                    velvovoDoc.Res.Mensagem = result.Mensagem

                End If
            End If

            ' Runs only when nothing above threw; an exception skips the release.
            LibertarEstruturasEntreDocumentos()
        Catch ex As Exception
            velvovoDoc.Res.Tipo = Result.enumResultType.Erro
            velvovoDoc.Res.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then velvovoDoc.Res.Mensagem = velvovoDoc.Res.Mensagem & vbNewLine & ex.InnerException.Message
        End Try
    End Sub

    ''' <summary>
    ''' Undoes one import: it deletes the created document and its copied free fields, sets the
    ''' batch back to the file state, then releases the source structures.
    ''' </summary>
    Public Function DocumentoCancelarProcessamento(velvovoDoc As VelvovoDocComercial) As Result Implements IDataProvider.DocumentoCancelarProcessamento
        'Variaveis a utilizar
        Dim result As Result = New Result(Result.enumResultType.Sucess, "")
        Dim dRow As DataRow = Nothing

        Try
            'Apagar o documento produzido
            If Not (velvovoDoc.Header.NossoNoDocumento = 0) Then
                ' A number of 0, which DocComercialBuildHeader sets before insertion, means there
                ' is no document to delete, and the steps below still run.
                With velvovoDoc.Header
                    ' The delete uses the header's type, number, series and year, the same key
                    ' DocumentoPosProcessar used for the copied free fields.
                    result = mDocCom.Delete(.TipoDocumento, .NossoNoDocumento, .Serie, .Ano)
                End With
            End If

            ' A failed delete is returned as it is, and the batch is not set back, so the
            ' document left behind is not produced a second time.
            If result.Tipo = Result.enumResultType.Sucess Then
                'Apagar o campo livre, caso esteja sido gravado!
                If Not IsNothing(mDocOriginalCpLiv) Then
                    If mDocOriginalCpLiv.Rows.Count > 0 Then
                        ' Each later step overwrites result, so the returned value reflects only
                        ' the last step that ran.
                        result = GcHlpDb.DocGcCabCpLivresDel(velvovoDoc.Header.TipoDocumento, velvovoDoc.Header.NossoNoDocumento, velvovoDoc.Header.Serie, velvovoDoc.Header.Ano)
                    End If
                End If

                'Repor o estado do ficheiro
                dRow = DocToImportFindById(velvovoDoc.Header.ExternalId)
                If Not IsNothing(dRow) Then
                    result = GcHlpDb.GenericBusinessLeiturasEstadoSet(dRow("Terminal"), dRow("Datasync"), GcHlpDb.EstadoLeitura.Ficheiro)
                Else
                    ' An unknown ExternalId turns the result into an error even when the deletes
                    ' succeeded.
                    result.Tipo = Result.enumResultType.Erro
                    result.Mensagem = String.Format(errDocIdInvalido, velvovoDoc.Header.ExternalId)
                End If
            End If

            'Libertar as estrutrura entre documentos
            LibertarEstruturasEntreDocumentos()
        Catch ex As Exception
            result.Tipo = Result.enumResultType.Erro
            result.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then result.Mensagem = result.Mensagem & vbNewLine & ex.InnerException.Message
        End Try

        Return result
    End Function

    Public Function ConnectionsOpen() As Result Implements IDataProvider.ConnectionsOpen
        'Configurar hardcoding da connecção da base de dados

        GcHlpDb.mDbServer = mBDServer
        ' These shared GcHlpDb fields are set first because the logger and ApiInicializar below
        ' both read from GcHlpDb.
        GcHlpDb.mDbDataBase = mBDDataBase
        GcHlpDb.mDbUserId = mBDUser
        GcHlpDb.mDbPassword = mBDPassword
        ' The module name is matched without regard to case against four values; any other value
        ' leaves GcHlpDb.mModulo as it was, and ApiInicializar then chooses no version.
        If mExtraParam05.ToUpper = "M5" Then
            GcHlpDb.mModulo = "M5"
        ElseIf mExtraParam05.ToUpper = "M522" Then
            GcHlpDb.mModulo = "M522"
        ElseIf mExtraParam05.ToUpper = "M6" Then
            GcHlpDb.mModulo = "M6"
        ElseIf mExtraParam05.ToUpper = "M622" Then
            GcHlpDb.mModulo = "M622"
        End If

        ' The logger's source name includes the module chosen just above.
        mSysLog = New Logger(GcHlpDb.DbSysBuildConnectionString, "velvovoMobile " & GcHlpDb.mModulo, "Sistema")

        ' Returns whatever BaseXGCOApi.Inicializar reports, so a failed start reaches the caller
        ' as a Result.
        Return ApiInicializar()
    End Function

    Public Function ConnectionsClose() As Result Implements IDataProvider.ConnectionsClose
        ' The equivalence pairs are dropped before the API is ended.
        If Not IsNothing(mDocsEquival) Then mDocsEquival.Clear()
        Return ApiFinalizar()
    End Function

    Public Sub SysLog(texto As String, tipo As Logger.LogEntryType) Implements IDataProvider.SysLog
        ' mSysLog is created only by ConnectionsOpen, so logging needs ConnectionsOpen to have run
        ' first.
        mSysLog.WriteEntry(texto, tipo, True)
    End Sub

#End Region

#Region "Funções Privadas"
    ''' <summary>
    ''' Returns an empty table with the columns of the batch list; it stands in as the list when
    ''' loading fails, and Estado is its only integer column.
    ''' </summary>
    Private Function BuildDocumentsList() As DataTable
        Dim Result As New DataTable

        Result.Columns.Add("ID", GetType(String))
        Result.Columns.Add("FileName", GetType(String))
        Result.Columns.Add("Terminal", GetType(String))
        Result.Columns.Add("DataSync", GetType(String))
        Result.Columns.Add("Terceiro", GetType(String))
        Result.Columns.Add("TerceiroNome", GetType(String))
        Result.Columns.Add("DocOrTipo", GetType(String))
        Result.Columns.Add("DocOrSerie", GetType(String))
        Result.Columns.Add("DocOrNumero", GetType(String))
        Result.Columns.Add("DocOrAno", GetType(String))
        Result.Columns.Add("Estado", GetType(Integer))

        Return Result
    End Function

    ''' <summary>
    ''' Fills the header fields that the batch does not supply, either from the loaded source
    ''' document or from defaults and the third party's record. Exceptions, including failed
    ''' run-time member lookups on mDocOriginal, come back as an error Result.
    ''' </summary>
    Private Function DocComercialBuildHeader(velvovoDoc As VelvovoDocComercial) As Result
        Dim Result As New Result
        Dim lPar As VelvovoDocComKeyPar = Nothing
        Dim dt As DataTable = Nothing
        Dim dr As DataRow = Nothing

        Try

            With velvovoDoc.Header
                ' The document date is today's date as dd-MM-yyyy text, and the number is set to 0
                ' before insertion.
                .Data = Date.Now.ToString("dd-MM-yyyy")
                .Origem = BaseXGCOApi.NextOrigemDocumento.Manual
                .NossoNoDocumento = 0
                'Caso existam documentos originais, gravar os campos "originais" do cabeçalho
                If velvovoDoc.DocsOriginais.Count > 0 Then
                    ' The branch follows the batch's source key, but copying also needs a loaded
                    ' mDocOriginal; with a key and no loaded document, only the three fields above
                    ' are set.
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
                        ' The VAT regime comes from the customer of the source document, not from
                        ' its header.
                        .RegimeIva = mDocOriginal.Cliente.REGIVA
                        .VossoNoDocumento = mDocOriginal.Cab.VossoNoDocumento
                        .DescontoCabecalho = mDocOriginal.Cab.DescontoCabecalho
                        .Vendedor = mDocOriginal.Cab.Vendedor
                        .NumeroContribuinte = mDocOriginal.Cab.NumeroContribuinte
                        If mDocOriginal.Cab.DataCarga = "" Then
                            ' An empty load date becomes now plus 30 minutes, date and time. For
                            ' example, 14:45 gives 15:15, and 23:50 gives 00:20 of the next day.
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
                        ' These run-time reads use lower-case cab, which resolves the same as Cab
                        ' because Visual Basic names are not case-sensitive.
                        .DOCREFNUMBERCODE_ORIGINAL = mDocOriginal.cab.DocRefNumberCodeOriginal
                        .DOCREFNUMBER_ORIGINAL = mDocOriginal.cab.DocRefNumberOriginal
                        .FEGLNEMPRESA = mDocOriginal.cab.FEGLNEmpresa
                        .FEIDDEPTERCEIRO = mDocOriginal.cab.FEIdDepTerceiro
                        .FETPDOCOUTRO = mDocOriginal.cab.FETpDocOutro
                        .DTPRESTACAO = mDocOriginal.cab.DtPrestacao
                    End If

                Else
                    ' Without a source document, type 1 reads the supplier's record and type 2 the
                    ' customer's; for any other type the tax number and seller stay as they were.
                    If .TipoTerceiro = 1 Then
                        ' Quotes in the code are doubled to keep the filter one string literal; no
                        ' matching row leaves the fields unchanged.
                        dt = GcHlpDb.FornecedoresGenericQuery("CODIGO='" & Replace(.Terceiro, "'", "''") & "'", "", GcHlpDb.Atributos.Nenhum)
                        If dt.Rows.Count > 0 Then
                            dr = dt.Rows(0)
                            .NumeroContribuinte = dr("NCONTRIB")
                        End If
                    ElseIf .TipoTerceiro = 2 Then
                        dt = GcHlpDb.ClientesGenericQuery("CODIGO='" & Replace(.Terceiro, "'", "''") & "'", "", GcHlpDb.Atributos.Nenhum)
                        If dt.Rows.Count > 0 Then
                            dr = dt.Rows(0)
                            .Vendedor = dr("VENDEDOR")
                            .NumeroContribuinte = dr("NCONTRIB")
                        End If

                    End If

                    'Valores dos documentos originais!

                    .DataCarga = Date.Now.ToString("dd-MM-yyyy")
                    ' Here the load date is today's date with no shift, while the load hour is now
                    ' plus 30 minutes.
                    .HoraCarga = Format(DateAdd("n", 30, Now), "HH:mm")
                    ' Fixed defaults for documents with no source: price type 6, EUR, VAT not
                    ' included, and empty reference fields.
                    .TipoPreco = 6
                    .Moeda = "EUR"
                    .IVAIncluido = 0
                    .DOCREFNUMBERCODE_ORIGINAL = ""
                    .DOCREFNUMBER_ORIGINAL = ""
                    .FEGLNEMPRESA = ""
                    .FEIDDEPTERCEIRO = ""
                    .FETPDOCOUTRO = ""
                    .DTPRESTACAO = ""
                End If

            End With

        Catch ex As Exception
            Result.Tipo = Result.enumResultType.Erro
            Result.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then Result.Mensagem = Result.Mensagem & vbNewLine & ex.InnerException.Message

        Finally

        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Builds the lines of one batch. The first row read also fills the header and the single
    ''' source-document key. Every later row only adds lines. Any exception is caught into the
    ''' returned Result, and lines added before it stay in velvovoDoc.Lines.
    ''' </summary>
    Public Function CustFile_GetLines(ByVal sTerminal As String, ByVal sDataSync As String, ByVal velvovoDoc As VelvovoDocComercial) As Result
        Dim lResult As New Result
        Dim lLin1 As VelvovoDocComLine = Nothing
        Dim lLin2 As VelvovoDocComLine = Nothing
        Dim dt As DataTable = Nothing
        Dim lDoc As New VelvovoDocComKey
        Dim indice As Integer = 0
        Dim artcomposto As String

        Try

            'Ler ficheiro temporario
            dt = GcHlpDb.GenericBusinessLeiturasGet(sTerminal, sDataSync)

            'Converter para Classe Generica que Alimente o Documento Comercial
            For Each lRow As DataRow In dt.Rows
                ' indice counts lines, not rows, because it also advances for each associated
                ' line; rows A, with an associated article, and B get LinhaDeContagem 1, 2 and 3.
                indice += 1

                'Linhas do ficheiro
                lLin1 = New VelvovoDocComLine

                With lLin1
                    ' Null columns fall back through GcHlpDb.NotNull to the defaults shown, for
                    ' example Estado 1, TipoDeLinha 1, FactorEmb 1 and ArtOuDesc -1.
                    .Armazem = GcHlpDb.NotNull(lRow("Armazem"), "")
                    .Artigo = GcHlpDb.NotNull(lRow("Artigo"), "")
                    .Desconto = GcHlpDb.NotNull(lRow("DescLinTxt"), "")
                    .DescontoValor = 0
                    .Descricao = GcHlpDb.NotNull(lRow("Descricao"), "")
                    .Estado = GcHlpDb.NotNull(lRow("Estado"), 1)
                    .UseDefaultDescricao = False
                    .Factor = 1
                    .LinhaOriginal = 0
                    .LinhaRelacionada = 0
                    .NumeroDaLinha = GcHlpDb.NotNull(lRow("NumeroLinha"), 0)
                    .NumeroOriginal = GcHlpDb.NotNull(lRow("Ordenaca"), 0)
                    ' The source key is kept on every line, but only the first row's values decide
                    ' DocsOriginais below.
                    .OrDoc = GcHlpDb.NotNull(lRow("DocOrigTipo"), 0)
                    .OrAno = GcHlpDb.NotNull(lRow("DocOrigAno"), 0)
                    .OrNum = GcHlpDb.NotNull(lRow("DocOrigNumero"), 0)
                    .OrSerie = GcHlpDb.NotNull(lRow("DocOrigSerie"), 0)
                    .PrecoUnitario = GcHlpDb.NotNull(lRow("PrecoUnitario"), 0)
                    .UseDefaultPrecoUnitario = False
                    .Quantidade = GcHlpDb.NotNull(lRow("Quantidade"), 0)
                    .TaxaDesconto = GcHlpDb.NotNull(lRow("DescLin"), 0)
                    .UseDefaultDesconto = False
                    .TaxaIva = 0
                    .UseDefaultTaxaIva = True
                    .TipoDeLinha = GcHlpDb.NotNull(lRow("TpLinha"), 1)
                    .Unidade = GcHlpDb.NotNull(lRow("Unidade"), "")
                    .UseDefaultUnidade = False
                    .ValorDescontoLinha = 0
                    .Vendedor = ""
                    .NossoLote = GcHlpDb.NotNull(lRow("NossoLote"), "")
                    .VossoLote = GcHlpDb.NotNull(lRow("VossoLote"), "")
                    .DataValidadeLote = GcHlpDb.NotNull(lRow("DataValidade"), "")
                    .NumeroSerie = GcHlpDb.NotNull(lRow("NumeroSerie"), "")
                    .MotivoIsencao = ""
                    .LinhaDeContagem = indice
                    .EcotaxaProcessada = True
                    .CaltaVoRolo = ""
                    .CaltaVoLocal = ""
                    .CaltaVoLocalDest = ""
                    .StkUnEmbalagem = GcHlpDb.NotNull(lRow("UnEmbalagem"), "")
                    .StkUnTransporte = GcHlpDb.NotNull(lRow("UnTransporte"), "")
                    .StkFactorEmb = GcHlpDb.NotNull(lRow("FactorEmb"), 1)
                    .StkFactorTrp = GcHlpDb.NotNull(lRow("FactorTrp"), 1)
                    .StkArm = GcHlpDb.NotNull(lRow("StockArm"), 0)
                    ' CtrlStock -1 is the value DocumentoParaImportar's stock check looks for; a
                    ' null reads as 0, so that line is not checked.
                    .StkCtrlStock = GcHlpDb.NotNull(lRow("CtrlStock"), 0)
                    .StkArtOuDesc = GcHlpDb.NotNull(lRow("ArtOuDesc"), -1)

                    ' indice is 1 only on the first pass, so the header comes from the first row
                    ' alone; TipoMov, Tpterc and Terceiro are read without NotNull.
                    If indice = 1 Then
                        'Cabeçalho
                        velvovoDoc.Header.TipoMovimento = lRow("TipoMov")
                        velvovoDoc.Header.TipoTerceiro = lRow("Tpterc")
                        velvovoDoc.Header.Terceiro = lRow("Terceiro")
                        velvovoDoc.Header.DescontoCabecalho = GcHlpDb.NotNull(lRow("DescCab"), 0)
                        velvovoDoc.Header.TipoDocumento = GcHlpDb.NotNull(lRow("Dest_TpDoc"), "")
                        velvovoDoc.Header.Serie = GcHlpDb.NotNull(lRow("Dest_Serie"), 0)
                        velvovoDoc.Header.Sector = GcHlpDb.NotNull(lRow("Dest_Sector"), "")
                        ' Only S sets Finaliza, GeraMovContabilistico or Imprime, and a null
                        ' counts as N.
                        velvovoDoc.Header.Finaliza = IIf(GcHlpDb.NotNull(lRow("Dest_Finaliza"), "N") = "S", True, False)
                        velvovoDoc.Header.GeraMovContabilistico = IIf(GcHlpDb.NotNull(lRow("Dest_GeraCtb"), "N") = "S", True, False)
                        velvovoDoc.Header.Imprime = IIf(GcHlpDb.NotNull(lRow("Dest_Imprime"), "N") = "S", True, False)

                        ' The source key is added only when all four parts are set; a zero year,
                        ' number or series, or an empty type, means no source document.
                        If ((.OrAno <> 0) And (.OrNum <> 0) And (.OrSerie <> 0) And (.OrDoc <> "")) Then
                            lDoc.Ano = .OrAno
                            lDoc.Numero = .OrNum
                            lDoc.TipoDocumento = .OrDoc
                            lDoc.Serie = .OrSerie
                            ' lDoc is one object created before the loop and this branch runs
                            ' once, so at most one key is added.
                            velvovoDoc.DocsOriginais.Add(lDoc)
                        End If
                    End If

                End With

                'Adicionar a colecção
                velvovoDoc.Lines.Add(lLin1)

                'Adicionar mais uma linha?
                'Quando existe artigo associado
                artcomposto = GcHlpDb.NotNull(lRow("ArtAssoc"), "")
                ' Associated lines are added only when ExtraParam06 is S, in either case, and the
                ' row names an article in ArtAssoc.
                If (mExtraParam06.ToUpper = "S") And (Not (artcomposto = "")) Then
                    indice += 1

                    'Preencher dados das restantes propriedades das linhas subsequentes
                    lLin2 = New VelvovoDocComLine

                    With lLin2
                        ' The extra line copies the warehouse, line numbers, quantity and seller
                        ' from the read line, but takes its description, price and unit from the
                        ' defaults for the associated article.
                        .Armazem = lLin1.Armazem
                        .Artigo = artcomposto
                        .Desconto = ""
                        .DescontoValor = 0
                        .UseDefaultDescricao = True
                        .Factor = 1
                        .LinhaOriginal = 0
                        .LinhaRelacionada = 0
                        .NumeroDaLinha = lLin1.NumeroDaLinha
                        .NumeroOriginal = lLin1.NumeroOriginal
                        .LinhaDeContagem = indice
                        .UseDefaultPrecoUnitario = True
                        .Quantidade = lLin1.Quantidade
                        .TaxaDesconto = 0
                        .UseDefaultDesconto = False
                        .TaxaIva = 0
                        .UseDefaultTaxaIva = True
                        .TipoDeLinha = 1
                        .UseDefaultUnidade = True
                        .ValorDescontoLinha = 0
                        .Vendedor = lLin1.Vendedor
                    End With

                    'Adicionar a colecção
                    velvovoDoc.Lines.Add(lLin2)

                End If

            Next

        Catch ex As Exception
            'Nível Local
            lResult.Tipo = Result.enumResultType.Erro
            ' The prefix marks which step failed once the message reaches the document's Res.
            lResult.Mensagem = "CustFile_GetLines :: " & ex.Message
            If Not IsNothing(ex.InnerException) Then lResult.Mensagem = lResult.Mensagem & vbNewLine & ex.InnerException.Message

        End Try

        Return lResult
    End Function

    Private Function DocToImportFindById(id As String) As DataRow
        Dim lRow As DataRow = Nothing
        Dim lRows() As DataRow
        Dim Filtro As String
        Dim Contador As Integer

        ' Single quotes in the id are doubled so it stays one literal in the Select filter; for
        ' example O'B becomes 'O''B'.
        Filtro = "Id ='" & Replace(id, "'", "''") & "'"
        lRows = mDocToImport.Select(Filtro)

        ' Returns the first match or Nothing; with no match GetUpperBound(0) is -1 and the loop
        ' does not run.
        For Contador = 0 To lRows.GetUpperBound(0)
            lRow = lRows(Contador)
            Exit For
        Next

        Return lRow
    End Function

    Private Function ApiInicializar() As Result
        ' The API object is created and its version chosen only once, so later calls keep the
        ' first version even if the module changes, but Inicializar still runs on every call.
        If IsNothing(mApiXGCO) Then
            mApiXGCO = New BaseXGCOApi

            ' M5 and any unmatched module leave the API's default version; M622 and M522 both
            ' select PRM2022.
            If GcHlpDb.mModulo = "M6" Then
                mApiXGCO.VersaoGestaoEmpresarial = BaseXGCOApi.VersoesGestaoEmpresarial.PRMV10
            ElseIf GcHlpDb.mModulo = "M622" Then
                mApiXGCO.VersaoGestaoEmpresarial = BaseXGCOApi.VersoesGestaoEmpresarial.PRM2022
            ElseIf GcHlpDb.mModulo = "M522" Then
                mApiXGCO.VersaoGestaoEmpresarial = BaseXGCOApi.VersoesGestaoEmpresarial.PRM2022
            End If

        End If

        'Iniciar API
        Return mApiXGCO.Inicializar(mXGCOPercWin, mXGCOPercLog, mXGCOEmpresa, mXGCOLogin, mXGCOPassword, mXGCOLoginAlt, mXGCOPasswordAlt)
    End Function

    Private Function ApiFinalizar() As Result
        Dim lresult As New Result

        ' A new default Result is returned, so whatever Terminar does is not reported to the
        ' caller.
        mApiXGCO.Terminar()

        Return lresult
    End Function

    ''' <summary>
    ''' Releases the per-document structures once an import is finished or cancelled.
    ''' </summary>
    Private Function LibertarEstruturasEntreDocumentos() As Result
        Dim lresult As New Result
        'Libertar o documento origem - Component Gcp
        If Not IsNothing(mDocOriginal) Then mDocCom.Release(mDocOriginal)

        'Libertar o Campo Livre do documento original
        If Not IsNothing(mDocOriginalCpLiv) Then
            ' The fields keep their references to the cleared tables, and because this table is
            ' emptied, the later Rows.Count checks skip it when the next document has no source.
            mDocOriginalCpLiv.Clear()
            mDocOriginalCpLiv.Dispose()
        End If

        'Libertar as linhas do documento original
        If Not IsNothing(mDocOriginalLines) Then
            mDocOriginalLines.Clear()
            mDocOriginalLines.Dispose()
        End If

        Return lresult
    End Function

    Private Function LibertarEstruturasEntreExecucoes() As Result
        Return New Result
    End Function

#End Region

End Class

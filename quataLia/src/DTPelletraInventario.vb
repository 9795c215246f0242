' Implements IDataProvider to turn one spreadsheet of counted items into a single commercial
' document inserted through the xGCO API. ConnectionsOpen must run first: it configures GcHlpDb,
' creates the logger and initialises the shared BaseXGCOApi. DocumentosParaImportar builds the
' one-row job list that the id lookups in DocumentoEmProcessamento, DocumentoParaImportar and
' DocumentoProcessado search. DocumentoParaImportar then reads the file's lines,
' DocumentoPreProcessar creates the DocumentoComercial that DocumentoImportar inserts through, and
' DocumentoPosProcessar or DocumentoCancelarProcessamento finishes the job. Most failures are
' caught and returned in a Result or in the document's Res instead of being thrown.
Imports System.Data.SqlClient
Imports velvovoKernel2022
Imports velvovoGcoConnector2022

Public Class DTPelletraInventario
    Implements IDataProvider

    ''' <summary>
    ''' Message templates for String.Format; in the per-line ones, {1} is the counting-file line,
    ''' which CustFile_ValidaLinhas fills from LinhaDeContagem.
    ''' </summary>
    Private Const errCodBarrasSemArtigo As String = "Código de Barras < {0] > sem artigo associado. Na linha {1} do ficheiro de Contagens"
    Private Const errLocalNaoExiste As String = "O Local < {0} > indicado na linha {1} do ficheiro de Contagens, não existe."
    Private Const errLocalDestinoNaoExiste As String = "O Local Destino < {0} > indicado na linha {1} do ficheiro de Contagens, não existe."
    Private Const errNaoComposto As String = "O artigo < {0} > indicado na linha {1} do ficheiro de Contagens, é um composto."
    Private Const errDocIdInvalido As String = "Não existe documento com o Identificador < {0} >."
    Private Const errDocOrigId As String = "Surgiram problemas ao extrair identificação do documento original."
    Private Const errNoValidLines As String = "Ficheiro de leituras < {0} > sem linhas válidas."
    Private Const errNoStock As String = "Artigo < {0} > indicado na linha {1}, sem existência suficiente {2}."
    Private Const errNoQntSuficiente As String = "A quantidade {0} importada do artigo {1}, é superior á quantidade {2} existente no documento {3}-{4}-{5}-{6}."
    Private Const errNoArtigo As String = "Artigo < {0} > indicado na linha {1}, não existe no documento origem."
    Private Const errNoEqvParaDoc As String = "Documento com ID {0} não tem documento de equivalência. Não foi processado."

    ''' <summary>
    ''' Worksheet or book name handed to XclDataReader.ReadDataFile when the counting file is read.
    ''' </summary>
    Private mBook As String
    ''' <summary>
    ''' Path of the counting file; DocumentosParaImportar copies it into the FileName column of the
    ''' only job row.
    ''' </summary>
    Private mDataSource As String
    Private mInitialCatalog As String
    Private mUser As String
    Private mPassword As String
    ' Parâmetros da app em uso
    Private mBDServer As String
    Private mBDDataBase As String
    Private mBDUser As String
    Private mBDPassword As String
    ''' <summary>
    ''' The seven XGCO values are passed, in declaration order, to BaseXGCOApi.Inicializar by
    ''' ApiInicializar.
    ''' </summary>
    Private mXGCOPercWin As String
    Private mXGCOPercLog As String
    Private mXGCOEmpresa As String
    Private mXGCOLogin As String
    Private mXGCOPassword As String
    Private mXGCOLoginAlt As String
    Private mXGCOPasswordAlt As String
    ''' <summary>
    ''' ExtraParam01 to 07 are column names in the counting file (code, quantity, price, warehouse,
    ''' our lot, their lot, lot expiry). ExtraParam08 to 11 are header values (type, series, third
    ''' party and sector, date), and CustFile_DocACriar reads 06 to 08 as the destination document.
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

    ''' <summary>
    ''' Created once by ApiInicializar and reused by every DocumentoComercial built in
    ''' DocumentoPreProcessar; Nothing until ConnectionsOpen runs.
    ''' </summary>
    Private mApiXGCO As BaseXGCOApi
    ''' <summary>
    ''' Rebuilt on every read of DocumentosParaImportar; DocToImportFindById searches it, so it must
    ''' have been read at least once before any lookup by id.
    ''' </summary>
    Private mDocToImport As DataTable
    ''' <summary>
    ''' Never Nothing; the DocumentosEquivalencias setter clears and refills it, and
    ''' CustFile_Equivalencia searches it in insertion order.
    ''' </summary>
    Private mDocsEquival As New List(Of VelvovoDocComKeyPar)
    ''' <summary>
    ''' Replaced by a new instance for each document in DocumentoPreProcessar; DocumentoImportar,
    ''' DocumentoPosProcessar and DocumentoCancelarProcessamento all call through it.
    ''' </summary>
    Private mDocCom As DocumentoComercial = Nothing
    Private mDocOriginal As Object
    Private mDocOriginalLines As DataTable
    Private mDocOriginalCpLiv As DataTable
    Private mAlterouLinhasOriginal As Boolean = False

    ''' <summary>
    ''' Nothing until ConnectionsOpen; SysLog throws NullReferenceException if called earlier.
    ''' </summary>
    Private mSysLog As Logger = Nothing

    ''' <summary>
    ''' Holds the column name of the item code, which CustFile_GetLines uses both to find the
    ''' distinct codes and to filter rows per code.
    ''' </summary>
    Public Property ExtraParam01 As String Implements IDataProvider.ExtraParam01
        Get
            Return mExtraParam01
        End Get
        Set(ByVal Value As String)
            mExtraParam01 = Value
        End Set
    End Property

    Public Property ExtraParam02 As String Implements IDataProvider.ExtraParam02
        Get
            Return mExtraParam02
        End Get
        Set(ByVal Value As String)
            mExtraParam02 = Value
        End Set
    End Property
    Public Property ExtraParam03 As String Implements IDataProvider.ExtraParam03
        Get
            Return mExtraParam03
        End Get
        Set(ByVal Value As String)
            mExtraParam03 = Value
        End Set
    End Property
    Public Property ExtraParam04 As String Implements IDataProvider.ExtraParam04
        Get
            Return mExtraParam04
        End Get
        Set(ByVal Value As String)
            mExtraParam04 = Value
        End Set
    End Property
    Public Property ExtraParam05 As String Implements IDataProvider.ExtraParam05
        Get
            Return mExtraParam05
        End Get
        Set(ByVal Value As String)
            mExtraParam05 = Value
        End Set
    End Property
    Public Property ExtraParam06 As String Implements IDataProvider.ExtraParam06
        Get
            Return mExtraParam06
        End Get
        Set(ByVal Value As String)
            mExtraParam06 = Value
        End Set
    End Property
    Public Property ExtraParam07 As String Implements IDataProvider.ExtraParam07
        Get
            Return mExtraParam07
        End Get
        Set(ByVal Value As String)
            mExtraParam07 = Value
        End Set
    End Property
    Public Property ExtraParam08 As String Implements IDataProvider.ExtraParam08
        Get
            Return mExtraParam08
        End Get
        Set(ByVal Value As String)
            mExtraParam08 = Value
        End Set
    End Property
    Public Property ExtraParam09 As String Implements IDataProvider.ExtraParam09
        Get
            Return mExtraParam09
        End Get
        Set(ByVal Value As String)
            mExtraParam09 = Value
        End Set
    End Property
    Public Property ExtraParam10 As String Implements IDataProvider.ExtraParam10
        Get
            Return mExtraParam10
        End Get
        Set(ByVal Value As String)
            mExtraParam10 = Value
        End Set
    End Property
    Public Property ExtraParam11 As String Implements IDataProvider.ExtraParam11
        Get
            Return mExtraParam11
        End Get
        Set(ByVal Value As String)
            mExtraParam11 = Value
        End Set
    End Property
    Public Property Book As String Implements IDataProvider.Book
        Get
            Return mBook
        End Get
        Set(ByVal Value As String)
            mBook = Value
        End Set
    End Property

    Public Property DataSource As String Implements IDataProvider.DataSource
        Get
            Return mDataSource
        End Get
        Set(ByVal value As String)
            mDataSource = value
        End Set
    End Property
    ''' <summary>
    ''' Each read discards the previous list and builds a fresh one-row table with ID "1" and
    ''' FileName set to DataSource; the other columns of that row are left without values.
    ''' </summary>
    Public ReadOnly Property DocumentosParaImportar As DataTable Implements IDataProvider.DocumentosParaImportar
        Get
            ' Retorna a lista dos documentos a processar no final do ciclo de importação.
            Dim Id As Integer = 1
            mDocToImport = BuildDocumentsList()
            mDocToImport.Rows.Add(New Object() {Id.ToString, mDataSource})
            Return mDocToImport
        End Get
    End Property
    ''' <summary>
    ''' Returns Nothing; this provider exposes no full document list.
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
        Set(ByVal Value As String)
            mInitialCatalog = Value
        End Set
    End Property
    Public Property Password As String Implements IDataProvider.Password
        Get
            Return mPassword
        End Get
        Set(ByVal Value As String)
            mPassword = Value
        End Set
    End Property
    Public Property User As String Implements IDataProvider.User
        Get
            Return mUser
        End Get
        Set(ByVal Value As String)
            mUser = Value
        End Set
    End Property

    Public Property XGCOPercWin As String Implements IDataProvider.XGCOPercWin
        Get
            Return mXGCOPercWin
        End Get
        Set(ByVal Value As String)
            mXGCOPercWin = Value
        End Set
    End Property

    Public Property XGCOPercLog As String Implements IDataProvider.XGCOPercLog
        Get
            Return mXGCOPercLog
        End Get
        Set(ByVal Value As String)
            mXGCOPercLog = Value
        End Set
    End Property

    Public Property XGCOEmpresa As String Implements IDataProvider.XGCOEmpresa
        Get
            Return mXGCOEmpresa
        End Get
        Set(ByVal Value As String)
            mXGCOEmpresa = Value
        End Set
    End Property

    Public Property XGCOLogin As String Implements IDataProvider.XGCOLogin
        Get
            Return mXGCOLogin
        End Get
        Set(ByVal Value As String)
            mXGCOLogin = Value
        End Set
    End Property

    Public Property XGCOPassword As String Implements IDataProvider.XGCOPassword
        Get
            Return mXGCOPassword
        End Get
        Set(ByVal Value As String)
            mXGCOPassword = Value
        End Set
    End Property

    Public Property XGCOLoginAlt As String Implements IDataProvider.XGCOLoginAlt
        Get
            Return mXGCOLoginAlt
        End Get
        Set(ByVal Value As String)
            mXGCOLoginAlt = Value
        End Set
    End Property

    Public Property XGCOPasswordAlt As String Implements IDataProvider.XGCOPasswordAlt
        Get
            Return mXGCOPasswordAlt
        End Get
        Set(ByVal Value As String)
            mXGCOPasswordAlt = Value
        End Set
    End Property

    Public Property BDServer As String Implements IDataProvider.BDServer
        Get
            Return mBDServer
        End Get
        Set(ByVal Value As String)
            mBDServer = Value
        End Set
    End Property

    Public Property BDDataBase As String Implements IDataProvider.BDDataBase
        Get
            Return mBDDataBase
        End Get
        Set(ByVal Value As String)
            mBDDataBase = Value
        End Set
    End Property

    Public Property BDUser As String Implements IDataProvider.BDUser
        Get
            Return mBDUser
        End Get
        Set(ByVal Value As String)
            mBDUser = Value
        End Set
    End Property

    Public Property BDPassword As String Implements IDataProvider.BDPassword
        Get
            Return mBDPassword
        End Get
        Set(ByVal Value As String)
            mBDPassword = Value
        End Set
    End Property

    ''' <summary>
    ''' Reading returns Nothing; only the setter does work, turning the configuration strings into
    ''' VelvovoDocComKeyPar entries in mDocsEquival.
    ''' </summary>
    Public Property DocumentosEquivalencias As String() Implements IDataProvider.DocumentosEquivalencias
        Get
            Return Nothing
        End Get
        Set(value As String())
            Dim Conjuntos() As String
            Dim Partes() As String
            Dim i As Integer = 0
            Dim Param As VelvovoDocComKeyPar = Nothing
            Dim DocOrigem() As String
            Dim DocDestino() As String

            ' Elimina a lista que existir
            mDocsEquival.Clear()
            ' deconstrói cada parâmetro de equivalência
            Conjuntos = value

            ' The loop starts at index 1, so element 0 of the array is never parsed, and empty
            ' entries are skipped. A Nothing array throws on Length.
            For i = 1 To Conjuntos.Length - 1
                If Conjuntos(i) <> "" Then
                    ' Each set must be "origin;destination", for example "GTR,1,A,s;FAC,,B,S,x"
                    ' gives origin GTR/1/A/S and destination FAC, series 0, sector B, Finaliza
                    ' True.
                    Partes = Conjuntos(i).Split(CChar(";"))
                    If Partes.Length <> 2 Then
                        ' The list was already cleared, so a malformed set leaves mDocsEquival
                        ' holding only the sets parsed before it.
                        Throw New Exception("Conjunto " & i.ToString & " de equivalência de documentos está mal definido.")
                    End If
                    ' Separa os documentos origem e destino
                    DocOrigem = Partes(0).Split(CChar(","))
                    DocDestino = Partes(1).Split(CChar(","))
                    ' Valida a quantidade de campos que tem o documento de origem
                    If DocOrigem.Length <> 4 Then
                        Throw New Exception("Documento origem do Conjunto " & i.ToString & " de equivalência de documentos está mal definido.")
                    End If
                    ' Valida a quantidade de campos que tem o documento de destino
                    If DocDestino.Length <> 5 Then
                        Throw New Exception("Documento destino do Conjunto " & i.ToString & " de equivalência de documentos está mal definido.")
                    End If
                    Param = New VelvovoDocComKeyPar()
                    Param.Origem.TipoDocumento = DocOrigem(0).Trim
                    ' An empty series becomes 0, which CustFile_Equivalencia treats as matching
                    ' any series; a non-numeric series makes CInt throw out of the setter.
                    Param.Origem.Serie = CInt(IIf(DocOrigem(1).Trim = "", 0, DocOrigem(1).Trim))
                    Param.Origem.Sector = DocOrigem(2).Trim
                    ' Only the direction is upper-cased here, while CustFile_Equivalencia
                    ' upper-cases the document's type, sector and direction before comparing, so
                    ' configured origin types and sectors match only when written in upper case.
                    Param.Origem.DirecaoMovimento = DocOrigem(3).ToUpper.Trim
                    Param.Destino.TipoDocumento = DocDestino(0).Trim
                    Param.Destino.Serie = CInt(IIf(DocDestino(1).Trim = "", 0, DocDestino(1).Trim))
                    Param.Destino.Sector = DocDestino(2).Trim
                    ' Any value other than "S" (case-insensitive) leaves Finaliza at the default
                    ' from the VelvovoDocComKeyPar constructor.
                    If DocDestino(3).Trim.ToUpper = "S" Then
                        Param.Destino.Finaliza = True
                    End If
                    mDocsEquival.Add(Param)
                End If
            Next
        End Set
    End Property

    ' -------------------------------------------------------------------------------
    Public Function DocumentoEmProcessamento(ByVal id As String) As Result Implements IDataProvider.DocumentoEmProcessamento
        ' Success with an empty message when the id is in the job list; otherwise
        ' errDocIdInvalido, and any exception, such as the list not having been built yet, becomes
        ' an error result too.
        Dim Res As New Result(Result.EnumResultType.Sucesso, "")
        Dim DocRow As DataRow = Nothing

        Try
            DocRow = DocToImportFindById(id)
            If Not IsNothing(DocRow) Then
            Else
                Res.Tipo = Result.EnumResultType.Erro
                Res.Mensagem = String.Format(errDocIdInvalido, id)
            End If
        Catch ex As Exception
            Res.Tipo = Result.EnumResultType.Erro
            Res.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then
                Res.Mensagem &= vbNewLine & ex.InnerException.Message
            End If
        End Try

        Return Res
    End Function

    ''' <summary>
    ''' Builds a VelvovoDocComercial holding only the file's lines and ExternalId; the header type,
    ''' series and so on are filled later by DocumentoImportar.
    ''' </summary>
    Public Function DocumentoParaImportar(ByVal id As String) As VelvovoDocComercial Implements IDataProvider.DocumentoParaImportar
        Dim doc As New VelvovoDocComercial
        Dim Res As New Result(Result.EnumResultType.Sucesso, "")
        Dim DocRow As DataRow = Nothing

        ' Processa o ficheiro baseado nos parâmetros recebidos da configuração
        Try
            DocRow = DocToImportFindById(id)
            ' An unknown id is not returned at once: ExternalId is still set and the line reading
            ' is skipped because Res is already an error.
            If IsNothing(DocRow) Then
                Res.Tipo = Result.EnumResultType.Erro
                Res.Mensagem = String.Format(errDocIdInvalido, id)
            End If
            doc.Header.ExternalId = id
            ' Ler cada linha do ficheiro
            '   pode gerar um documento cada linha lida.
            '   os parâmetros dessa informação são retirados da configuração do IMP.
            ' Carrega as linhas a movimentar
            If Res.Tipo = Result.EnumResultType.Sucesso Then
                ' DataTable column lookup by name falls back to a case-insensitive match, so
                ' "Filename" here and "FileName" below both reach the same column.
                Res = CustFile_GetLines(CStr(DocRow("Filename")), doc.Lines)
            End If
            If Res.Tipo = Result.EnumResultType.Sucesso Then
                ' A file that reads without error but yields no lines is still an error, since
                ' there would be nothing to insert.
                If doc.Lines.Count = 0 Then
                    Res.Tipo = Result.EnumResultType.Erro
                    Res.Mensagem = String.Format(errNoValidLines, DocRow("FileName"))
                End If
            End If
        Catch ex As Exception
            Res.Tipo = Result.EnumResultType.Erro
            Res.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then
                Res.Mensagem &= vbNewLine & ex.InnerException.Message
            End If
        End Try

        ' Valida a situação em que os documentos possam estar no destino.
        doc.Res.Tipo = Res.Tipo
        ' The outcome travels to the caller only through doc.Res; this method never throws.
        doc.Res.Mensagem = Res.Mensagem
        doc.Res.Erro = Res.Erro

        Return doc
    End Function

    ''' <summary>
    ''' Returns success whatever the lookup finds; there is no handler here, so a lookup made before
    ''' DocumentosParaImportar has been read throws to the caller.
    ''' </summary>
    Public Function DocumentoProcessado(ByVal id As String) As Result Implements IDataProvider.DocumentoProcessado
        Dim Res As New Result(Result.EnumResultType.Sucesso, "")
        Dim DocRow As DataRow = Nothing

        DocRow = DocToImportFindById(id)

        If Not IsNothing(DocRow) Then
        End If

        Return Res
    End Function

    Public Sub DocumentoPreProcessar(ByVal doc As VelvovoDocComercial) Implements IDataProvider.DocumentoPreProcessar
        ' Efectua todos os procedimentos necessários antes da inserção de documento.
        Dim Res As New Result(Result.EnumResultType.Sucesso, "")
        Try
            ' A new DocumentoComercial is made for each document on the shared API object, so
            ' ConnectionsOpen must have run first. A Nothing doc creates nothing, and
            ' DocumentoImportar would then fail on mDocCom.
            If Not IsNothing(doc) Then
                mDocCom = New DocumentoComercial(mApiXGCO)
            End If
        Catch ex As Exception
            doc.Res.Tipo = Result.EnumResultType.Erro
            doc.Res.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then
                doc.Res.Mensagem &= vbNewLine & ex.InnerException.Message
            End If
        End Try
    End Sub
    Public Sub DocumentoImportar(ByVal velvovoDoc As VelvovoDocComercial) Implements IDataProvider.DocumentoImportar
        ' Importa um documento a partir de uma dataview
        Dim res As New Result(Result.EnumResultType.Sucesso, "")
        Dim param As VelvovoDocComKeyPar = Nothing

        Try
            ' The header is filled from settings only; nothing in it comes from the spreadsheet
            ' rows.
            With velvovoDoc.Header
                .TipoMovimento = "C"
                ' Terceiro and Sector both take ExtraParam10. A non-numeric ExtraParam09 makes
                ' the Serie conversion throw, and that error is returned in velvovoDoc.Res.
                .Terceiro = mExtraParam10
                ' Tipo de Documento
                .TipoDocumento = mExtraParam08
                ' Serie do Documento 
                .Serie = CInt(mExtraParam09)
                ' Setor de atividade
                .Sector = mExtraParam10
                ' DocumentoCancelarProcessamento deletes only when this field is nonzero, so a
                ' document whose number is still 0 after the insert is never deleted there.
                .NossoNoDocumento = 0
                ' Data do documento
                .Data = mExtraParam11
                .TipoPreco = 0
                .IVAIncluido = 0
                ' Origem de documento
                .Origem = BaseXGCOApi.NextOrigemDocumento.OutraAplicacao
            End With
            ' The insert result, success or failure, is copied to velvovoDoc.Res below; no
            ' exception leaves this method.
            res = mDocCom.InsertFromVelvovoDoc(velvovoDoc, mDocOriginalLines)
        Catch ex As Exception
            res.Tipo = Result.EnumResultType.Erro
            ' The fixed prefix is added only to exceptions caught here, not to error results
            ' returned by InsertFromVelvovoDoc.
            res.Mensagem = "DTCaltavoEncMatPrima::DocumentoImportar Erro: " & ex.Message
            If Not IsNothing(ex.InnerException) Then
                res.Mensagem &= vbNewLine & ex.InnerException.Message
            End If
        End Try

        velvovoDoc.Res.Tipo = res.Tipo
        velvovoDoc.Res.Mensagem = res.Mensagem
    End Sub

    Public Sub DocumentoPosProcessar(ByVal velvovoDoc As VelvovoDocComercial) Implements IDataProvider.DocumentoPosProcessar
        Dim Res As New Result(Result.EnumResultType.Sucesso, "")
        Dim DTLines As DataTable = Nothing
        Dim DTCpLiv As DataTable = Nothing
        Dim DocRow As DataRow = Nothing

        Try
            ' Errors from the release go to velvovoDoc.Res; nothing is thrown to the caller.
            If Not IsNothing(mDocOriginal) Then
                mDocCom.Release(mDocOriginal)
            End If
        Catch ex As Exception
            velvovoDoc.Res.Tipo = Result.EnumResultType.Erro
            velvovoDoc.Res.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then
                velvovoDoc.Res.Mensagem &= vbNewLine & ex.InnerException.Message
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Undoes an import: deletes the inserted document when it has a number, then releases any held
    ''' original, returning the combined outcome.
    ''' </summary>
    Public Function DocumentoCancelarProcessamento(ByVal velvovoDoc As VelvovoDocComercial) As Result Implements IDataProvider.DocumentoCancelarProcessamento
        Dim Res As New Result(Result.EnumResultType.Sucesso, "")
        Dim DocRow As DataRow = Nothing
        Dim DTLines As DataTable = Nothing
        Dim DTCpLiv As DataTable = Nothing
        Dim DocLinesPv As DataRow = Nothing

        Try
            ' anula o documento
            If velvovoDoc.Header.NossoNoDocumento <> 0 Then
                With velvovoDoc.Header
                    ' The delete's Result is kept, but if the Release below throws, the handler
                    ' overwrites it with that exception's message.
                    Res = mDocCom.Delete(.TipoDocumento, .NossoNoDocumento, .Serie, .Ano)
                End With
            End If
            If Not IsNothing(mDocOriginal) Then
                mDocCom.Release(mDocOriginal)
            End If
        Catch ex As Exception
            Res.Tipo = Result.EnumResultType.Erro
            Res.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then
                Res.Mensagem &= vbNewLine & ex.InnerException.Message
            End If
        End Try

        Return Res
    End Function

    ' Estabelece as ligações na API xGCO.
    Public Function ConnectionsOpen() As Result Implements IDataProvider.ConnectionsOpen
        ' GcHlpDb settings are written first because the logger's connection string is then built
        ' by GcHlpDb from them.
        GcHlpDb.mDbServer = mBDServer
        GcHlpDb.mDbDataBase = mBDDataBase
        GcHlpDb.mDbUserId = mBDUser
        GcHlpDb.mDbPassword = mBDPassword

        mSysLog = New Logger(GcHlpDb.DbSysBuildConnectionString(), "Pelletra Inventário", "Sistema")

        ' The caller receives the API initialisation Result directly; a failure there does not
        ' undo the logger or the GcHlpDb settings.
        Return ApiInicializar()
    End Function
    ' Liberta a ligação 
    Public Function ConnectionsClose() As Result Implements IDataProvider.ConnectionsClose
        ' Calling this before ConnectionsOpen throws from ApiFinalizar, because mApiXGCO is still
        ' Nothing.
        Return ApiFinalizar()
    End Function

    Sub SysLog(ByVal texto As String, ByVal tipo As Logger.LogEntryType) Implements IDataProvider.SysLog
        mSysLog.WriteEntry(texto, tipo, True)
    End Sub

    ''' <summary>
    ''' Schema of the job list; only ID and FileName are filled by DocumentosParaImportar, and ID is
    ''' a string so lookups compare it as text.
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

    ' Procedimento para determinar o documento origem incluido no ficheiro.
    Private Function CustFile_GetDocOriginal(ByVal sFilename As String) As VelvovoDocComKey
        Dim info As New VelvovoDocComKey

        Try
            ' Only the part after the last backslash is parsed, so folder names never affect the
            ' positions.
            Dim splt() As String = sFilename.Split(CChar("\"))
            Dim filename As String = splt(UBound(splt))

            With info
                ' Example: "xENC020000151234.csv" gives type "ENC", series 2, number 15, year
                ' 1234; a shorter name or non-digits throw and become an error on info.
                .TipoDocumento = filename.Substring(1, 3).ToUpper
                .Serie = CInt(filename.Substring(4, 2))
                .Numero = CInt(filename.Substring(6, 6))
                .Ano = CInt(filename.Substring(12, 4))
                .DirecaoMovimento = CStr(IIf(.TipoDocumento = "EMP", "T", "T"))
            End With
        Catch ex As Exception
            info.Tipo = Result.EnumResultType.Erro
            info.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then
                info.Mensagem &= vbNewLine & ex.InnerException.Message
            End If
        End Try

        Return info
    End Function
    ' Processamento para ler o ficheiro plano
    Public Function CustFile_GetLines(ByVal sFileName As String, ByVal Lns As List(Of VelvovoDocComLine)) As Result
        Dim Res As New Result(Result.EnumResultType.Sucesso, "")
        Dim lin As VelvovoDocComLine = Nothing
        Dim dtlines As DataTable = Nothing
        Dim dr As DataRow = Nothing
        Dim qtd As Double = 0

        Dim barcodes As String = String.Empty
        Dim codigo As String = String.Empty
        Dim pr As Double = 0

        Try
            ' Lê todas as linhas
            Dim flReader As New XclDataReader()
            flReader.FileName = sFileName
            ' Carrega o ficheiro de dados
            Dim dtfile As DataTable = flReader.ReadDataFile(mBook)
            ' Cria a DataTable com as linhas
            Dim dtlns As DataTable = dtfile.DefaultView.ToTable(True, mExtraParam01)

            ' Para cada uma das linhas
            '   Vê se existe mais de um preço de venda.
            For Each rwl As DataRow In dtlns.Rows
                ' Vê se existe mais do que um preço por código de artigo - Existe mais do que uma LM
                Dim foundRows() As DataRow
                ' The filter names the code column that ExtraParam01 names. Apostrophes are
                ' doubled so a code containing one keeps the filter expression valid.
                foundRows = dtfile.Select("[" & mExtraParam01 & "]='" & rwl(mExtraParam01).ToString.Replace("'", "''") & "' ")
                ' When an item has several rows, the first row supplies the price. Every row
                ' becomes a line at that first price, with its own warehouse, quantity and lots.
                ' Example: three rows priced 5, 6 and 7 give three lines, all at 5.
                If foundRows.Length > 1 Then
                    Dim rw As DataRow
                    ' A lista tem mais que um registo, parte do princípio que todos tem o mesmo preço de venda, menos um
                    For ii As Integer = 0 To foundRows.Length - 1
                        ' Entramos com o primeiro PV de todos, porque o c1 pode não estar preenchido.
                        rw = foundRows(ii)
                        If ii = 0 Then
                            ' cria o preço de venda
                            Double.TryParse(rw(mExtraParam03).ToString, pr)
                        End If
                        ' Adiciona uma nova inha de artigo com o mesmo código e diferente preço de venda
                        lin = New VelvovoDocComLine()
                        With lin
                            .Artigo = rw(mExtraParam01).ToString
                            .Armazem = rw(mExtraParam04).ToString
                            .Estado = 1
                            .UseDefaultDescricao = True
                            .PrecoUnitario = pr
                            .UseDefaultPrecoUnitario = False
                            .UseDefaultTaxaIva = True
                            .UseDefaultUnidade = True
                            .TipoDeLinha = EnumHlpVelvovoGco.TipoLinha.Artigo
                            ' A quantity that does not parse becomes 0 rather than raising an
                            ' error.
                            Double.TryParse(rw(mExtraParam02).ToString, .Quantidade)
                            .UseDefaultDesconto = False
                            .TaxaDesconto = 0
                            .NossoLote = rw(mExtraParam05).ToString
                            .VossoLote = rw(mExtraParam06).ToString
                            ' In this branch the expiry is formatted as year-month-day, while the
                            ' single-row branch below keeps the cell's own text.
                            .DataValidadeLote = Format(rw(mExtraParam07), "yyyy-MM-dd")
                        End With
                        Lns.Add(lin)
                    Next
                ElseIf foundRows.Length = 1 Then
                    dr = foundRows(0)
                    lin = New VelvovoDocComLine
                    With lin
                        .Artigo = dr(mExtraParam01).ToString
                        .Armazem = dr(mExtraParam04).ToString
                        .Estado = 1
                        .UseDefaultDescricao = True
                        Double.TryParse(dr(mExtraParam03).ToString, .PrecoUnitario)
                        .UseDefaultPrecoUnitario = False
                        .UseDefaultTaxaIva = True
                        .UseDefaultUnidade = True
                        .TipoDeLinha = EnumHlpVelvovoGco.TipoLinha.Artigo
                        Double.TryParse(dr(mExtraParam02).ToString, .Quantidade)
                        .UseDefaultDesconto = False
                        .TaxaDesconto = 0
                        .NossoLote = dr(mExtraParam05).ToString
                        .VossoLote = dr(mExtraParam06).ToString
                        .DataValidadeLote = dr(mExtraParam07).ToString
                    End With
                    Lns.Add(lin)
                Else
                End If
            Next
        Catch ex As Exception
            Res.Tipo = Result.EnumResultType.Erro
            Res.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then
                Res.Mensagem &= vbNewLine & ex.InnerException.Message
            End If
        End Try

        Return Res
    End Function

    ''' <summary>
    ''' Checks every line against locations, composition, the origin document's lines and stock,
    ''' gathering all failures into one newline-separated message instead of stopping at the first.
    ''' </summary>
    Private Function CustFile_ValidaLinhas(ByVal docimp As VelvovoDocComercial) As Result
        Dim Res As New Result(Result.EnumResultType.Sucesso, "")
        Dim dt As DataTable = Nothing
        Dim foundRows() As DataRow

        Try
            ' Empty filters load the full locations table once, so each line is checked against it
            ' in memory.
            dt = GcHlpDb.CaltavoLocalizacoesGet("", "")

            For Each lin As VelvovoDocComLine In docimp.Lines
                foundRows = dt.Select("LOCAL='" & lin.CaltaVoLocal & "' ")
                If foundRows.Count = 0 Then
                    Res.Tipo = Result.EnumResultType.Erro
                    Res.Mensagem &= IIf(Res.Mensagem.Length = 0, String.Format(errLocalNaoExiste, lin.CaltaVoLocal, lin.LinhaDeContagem), vbNewLine & String.Format(errLocalNaoExiste, lin.CaltaVoLocal, lin.LinhaDeContagem))
                End If
                ' The destination location is checked only when it is set; an unset one is not an
                ' error.
                If Not IsNothing(lin.CaltaVoLocalDest) Then
                    foundRows = dt.Select("LOCAL='" & lin.CaltaVoLocalDest & "' ")
                    If foundRows.Count = 0 Then
                        Res.Tipo = Result.EnumResultType.Erro
                        Res.Mensagem &= IIf(Res.Mensagem.Length = 0, String.Format(errLocalDestinoNaoExiste, lin.CaltaVoLocalDest, lin.LinhaDeContagem), vbNewLine & String.Format(errLocalDestinoNaoExiste, lin.CaltaVoLocalDest, lin.LinhaDeContagem))
                    End If
                End If
                If GcHlpDb.ArtigoTemComposicao(lin.Artigo) Then
                    Res.Tipo = Result.EnumResultType.Erro
                    Res.Mensagem &= IIf(Res.Mensagem.Length = 0, String.Format(errNaoComposto, lin.Artigo, lin.LinhaDeContagem), vbNewLine & String.Format(errNaoComposto, lin.Artigo, lin.LinhaDeContagem))
                End If
                ' Vê se existe o artigo na linha de origem e vai buscar o PU e o Armazém
                foundRows = mDocOriginalLines.Select("ARTIGO='" & lin.Artigo & "'")
                If foundRows.Count = 0 Then
                    Res.Tipo = Result.EnumResultType.Erro
                    Res.Mensagem &= IIf(Res.Mensagem.Length = 0, String.Format(errNoArtigo, lin.Artigo, lin.LinhaDeContagem), vbNewLine & String.Format(errNoArtigo, lin.Artigo, lin.LinhaDeContagem))
                Else
                    lin.Armazem = CStr(foundRows(0)("ARMAZEM"))
                    lin.PrecoUnitario = CDbl(foundRows(0)("PRUNIT"))
                    If Not GcHlpDb.ArtigoTemExistenciaSuficiente(lin.Artigo, lin.Quantidade, lin.Armazem) Then
                        Res.Tipo = Result.EnumResultType.Erro
                        Res.Mensagem &= IIf(Res.Mensagem.Length = 0, String.Format(errNoStock, lin.Artigo, lin.LinhaDeContagem, docimp.Header.Terceiro), vbNewLine & String.Format(errNoStock, lin.Artigo, lin.LinhaDeContagem, lin.Armazem))
                    End If
                End If
            Next
        Catch ex As Exception
            Res.Tipo = Result.EnumResultType.Erro
            ' An exception replaces, rather than appends to, any messages collected before it.
            Res.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then
                Res.Mensagem &= vbNewLine & ex.InnerException.Message
            End If
        End Try

        Return Res
    End Function

    ''' <summary>
    ''' Finds the equivalence set for the first original document: first by exact type, series,
    ''' sector and direction, then with series 0 as a wildcard.
    ''' </summary>
    Private Function CustFile_Equivalencia(ByVal velvovoDoc As VelvovoDocComercial) As VelvovoDocComKeyPar
        Dim newParam As VelvovoDocComKeyPar = Nothing
        Dim templateParam As VelvovoDocComKeyPar = Nothing
        Dim doctipo As String = String.Empty
        Dim docserie As Integer = 0
        Dim docsector As String = String.Empty
        Dim docdirmov As String = String.Empty

        If velvovoDoc.DocsOriginais.Count > 0 Then
            doctipo = velvovoDoc.DocsOriginais(0).TipoDocumento.ToUpper
            docserie = velvovoDoc.DocsOriginais(0).Serie
            docsector = velvovoDoc.DocsOriginais(0).Sector.ToUpper
            docdirmov = velvovoDoc.DocsOriginais(0).DirecaoMovimento.ToUpper
            ' Find returns the first match in list order. Example: origin GTR series 3 with sets
            ' GTR/0 and GTR/3 picks GTR/3; with only GTR/0 it falls back to that.
            templateParam = mDocsEquival.Find(Function(x As VelvovoDocComKeyPar) x.Origem.TipoDocumento = doctipo AndAlso
                                                                              x.Origem.Serie = docserie AndAlso
                                                                              x.Origem.Sector = docsector AndAlso
                                                                              x.Origem.DirecaoMovimento = docdirmov)
            If IsNothing(templateParam) Then
                templateParam = mDocsEquival.Find(Function(x As VelvovoDocComKeyPar) x.Origem.TipoDocumento = doctipo AndAlso
                                                                            x.Origem.Serie = 0 AndAlso
                                                                            x.Origem.Sector = docsector AndAlso
                                                                            x.Origem.DirecaoMovimento = docdirmov)
            End If
        End If

        ' Nothing when the document has no originals or no set matches.
        Return templateParam
    End Function

    ''' <summary>
    ''' Builds a pair whose destination comes from settings ExtraParam06, 07 and 08; Origem keeps
    ''' whatever the VelvovoDocComKeyPar constructor gives it.
    ''' </summary>
    Private Function CustFile_DocACriar(ByVal param As String) As VelvovoDocComKeyPar
        Dim ret As VelvovoDocComKeyPar = Nothing

        ' Apenas devolve os dados relativos ao documento a criar.
        ret = New VelvovoDocComKeyPar()
        ret.Destino.TipoDocumento = mExtraParam06
        ' A non-numeric ExtraParam07 makes CInt throw to the caller, since there is no handler
        ' here.
        ret.Destino.Serie = CInt(mExtraParam07)
        ret.Destino.Sector = mExtraParam08
        ret.Destino.Finaliza = False
        ret.Destino.Imprime = False

        Return ret
    End Function

    ' Permite obter o documento em processamento para extraír o ID externo
    '    O parâmetro ID deve ser o Id definido no Documento a Importar.
    Private Function DocToImportFindById(ByVal id As String) As DataRow
        Dim DocRow As DataRow = Nothing
        ' Apostrophes in the id are doubled so the Select expression stays valid.
        Dim Filter As String = "Id ='" & Replace(id, "'", "''") & "'"
        Dim DtRows() As DataRow = mDocToImport.Select(Filter)

        ' Returns the first matching row; with no match GetUpperBound is -1, the loop never runs,
        ' and Nothing is returned.
        For i As Integer = 0 To DtRows.GetUpperBound(0)
            DocRow = DtRows(i)
            Exit For
        Next

        Return DocRow
    End Function

    Private Function ApiInicializar() As Result
        ' The API object is created only once, but Inicializar is called again on each
        ' ConnectionsOpen with the current settings.
        If IsNothing(mApiXGCO) Then
            mApiXGCO = New BaseXGCOApi
            mApiXGCO.VersaoGestaoEmpresarial = BaseXGCOApi.VersoesGestaoEmpresarial.VSG2012R2
        End If

        Return mApiXGCO.Inicializar(mXGCOPercWin,
                                    mXGCOPercLog,
                                    mXGCOEmpresa,
                                    mXGCOLogin,
                                    mXGCOPassword,
                                    mXGCOLoginAlt,
                                    mXGCOPasswordAlt)
    End Function

    Private Function ApiFinalizar() As Result
        Dim Res As New Result(Result.EnumResultType.Sucesso, "")

        ' Always reports success; any failure inside Terminar surfaces as an exception rather than
        ' in the Result.
        mApiXGCO.Terminar()

        Return Res
    End Function

End Class

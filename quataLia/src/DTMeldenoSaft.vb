Imports System.Data.SqlClient
Imports System.Data.DataTableExtensions
Imports System.Linq
Imports System.Xml
Imports velvovoGcoConnector2022
Imports velvovoKernel2022

''' <summary>
''' Imports SAF-T sales invoices as commercial documents. State is shared between calls:
''' mxmlProcFile is loaded by DocumentosParaImportar and read by DocumentoParaImportar, and mDocCom
''' is created by DocumentoPreProcessar and used by DocumentoImportar and DocumentoPosProcessar.
''' </summary>
Public Class DTMeldenoSaft
    Implements IDataProvider

    Private Const errCodBarrasSemArtigo = "Código de Barras < {0] > sem artigo associado. Na linha {1} do ficheiro de Contagens"
    Private Const errLocalNaoExiste = "O Local < {0} > indicado na linha {1} do ficheiro de Contagens, não existe."
    Private Const errLocalDestinoNaoExiste = "O Local Destino < {0} > indicado na linha {1} do ficheiro de Contagens, não existe."
    Private Const errNaoComposto = "O artigo < {0} > indicado na linha {1} do ficheiro de Contagens, não é um composto."
    Private Const errDocIdInvalido = "Não existe documento com o Identificador < {0} >."
    Private Const errDocOrigId = "Surgiram problemas ao extrair identificação do documento original."
    Private Const errNoValidLines = "Ficheiro de leituras < {0} > sem linhas válidas."
    Private Const errNoStock = "Artigo < {0} > indicado na linha {1}, sem existência suficiente {2}."
    Private Const errNoQntSuficiente = "A quantidade {0} importada do artigo {1}, é superior á quantidade {2} existente no documento {3}-{4}-{5}-{6}."
    Private Const errNoStkNoArmazem = "Não existe quantidade suficiente no armazém para os artigos:"
    Private Const errNoStkNoArtigo = "{0} necessita de {1} existem {2} no armazem {3}. "
    Private Const errNoEqvParaDoc = "Documento com ID {0} não tem documento de equivalência. Não foi processado."

    'Campos fixos cfg foxpro
    Const ParametrosArmazemOrigem As String = "001"
    Const ParametrosArmazemDestino As String = "002"
    Const ParametrosTransTipoDoc As String = "TRF"
    Const ParametrosTransSerie As Integer = 1
    Const ParametrosTransSector As String = "ANS"


#Region "Variaveis"

    'Provider
    Private mBook As String
    Private mDataSource As String
    Private mInitialCatalog As String
    Private mUser As String
    Private mPassword As String

    'Gestao Comercial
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

    'Parametros adicionais
    Private mExtraParam01 As String     'Artigo ajustes ao total
    Private mExtraParam02 As String     'código do Cliente Final
    Private mExtraParam03 As String     'codigo do armazem onde vão existir os artigos "Transportadora MeldenoSaft"
    Private mExtraParam04 As String     'codigo do artigo do Código "Retalho Céu Aberto"
    Private mExtraParam05 As String     'Codigo Base de Artigo de Gasóleo (conteudo viria a ser copiado para coluna 2)
    Private mExtraParam06 As String     'Codigo de Armazém de Destino em Transferências Internas de Stocks (o armazém destino é o de processamento)
    Private mExtraParam07 As String     'Para agrupar Gasóleo das facturas de serviços aos clientes
    Private mExtraParam08 As String     'Windows Directory
    Private mExtraParam09 As String
    Private mExtraParam10 As String
    Private mExtraParam11 As String

    'Connector
    Private mApiXGCO As BaseXGCOApi

    'Estrutura de importação
    Private mDocToImport As DataTable

    'Regras de equivalencia de documentos a produzir
    Private mDocsEquival As New List(Of VelvovoDocComKeyPar)

    'Documento comercial (classe generica do Connector)
    'Este documento e comum a todos os processos de importação que criem este documento
    'Por isso, pode ser um objecto global
    Private mDocCom As DocumentoComercial = Nothing

    'Documento original a partir do qual este documento foi gerado
    Private mDocOriginal As Object
    Private mDocOriginalLines As DataTable
    Private mDocOriginalCpLiv As DataTable
    Private mAlterouLinhasOriginal As Boolean = False

    'Logs
    Private mSysLog As Logger = Nothing


    'falta no foxpro

    Private mxmlProcFile As XmlDocument = New XmlDocument()

#End Region

#Region "Propriedades"

    ''' <summary>
    ''' Parametro adicional 01
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Property ExtraParam01() As String Implements IDataProvider.ExtraParam01
        Get
        End Get
        Set(ByVal value As String)
            mExtraParam01 = value
        End Set
    End Property

    ''' <summary>
    ''' Parametro adicional 02
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Property ExtraParam02() As String Implements IDataProvider.ExtraParam02
        Get
        End Get
        Set(ByVal value As String)
            mExtraParam02 = value
        End Set
    End Property

    ''' <summary>
    ''' Parametro adicional 03
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Property ExtraParam03() As String Implements IDataProvider.ExtraParam03
        Get
        End Get
        Set(ByVal value As String)
            mExtraParam03 = value
        End Set
    End Property

    ''' <summary>
    ''' Parametro adicional 04
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Property ExtraParam04() As String Implements IDataProvider.ExtraParam04
        Get
        End Get
        Set(ByVal value As String)
            mExtraParam04 = value
        End Set
    End Property

    ''' <summary>
    ''' Parametro adicional 05
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Property ExtraParam05() As String Implements IDataProvider.ExtraParam05
        Get
        End Get
        Set(ByVal value As String)
            mExtraParam05 = value
        End Set
    End Property

    ''' <summary>
    ''' Parametro adicional 06
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Property ExtraParam06() As String Implements IDataProvider.ExtraParam06
        Get
        End Get
        Set(ByVal value As String)
            mExtraParam06 = value
        End Set
    End Property

    ''' <summary>
    ''' Parametro adicional 07
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Property ExtraParam07() As String Implements IDataProvider.ExtraParam07
        Get
        End Get
        Set(ByVal value As String)
            mExtraParam07 = value
        End Set
    End Property

    ''' <summary>
    ''' Parametro adicional 08
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Property ExtraParam08() As String Implements IDataProvider.ExtraParam08
        Get
        End Get
        Set(ByVal value As String)
            mExtraParam08 = value
        End Set
    End Property

    ''' <summary>
    ''' Parametro adicional 09
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Property ExtraParam09() As String Implements IDataProvider.ExtraParam09
        Get
        End Get
        Set(ByVal value As String)
            mExtraParam09 = value
        End Set
    End Property

    ''' <summary>
    ''' Parametro adicional 10
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Property ExtraParam10() As String Implements IDataProvider.ExtraParam10
        Get
        End Get
        Set(ByVal value As String)
            mExtraParam10 = value
        End Set
    End Property

    ''' <summary>
    ''' Parametro adicional 11
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Property ExtraParam11() As String Implements IDataProvider.ExtraParam11
        Get
        End Get
        Set(ByVal value As String)
            mExtraParam11 = value
        End Set
    End Property

    ''' <summary>
    ''' Provider read-write property. Specifies the source (file or other) of data to be processed. Here is named 'Book' not to be mistaken with DataSource.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Book() As String Implements IDataProvider.Book
        Get
        End Get
        Set(ByVal value As String)
            mBook = value
        End Set
    End Property

    ''' <summary>
    ''' Provider read-write property. Specifies the source server of data to be processed.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property DataSource() As String Implements IDataProvider.DataSource
        Get
        End Get
        Set(ByVal value As String)
            mDataSource = value
        End Set
    End Property

    ''' <summary>
    ''' Provider read-only property. Returns a list of the documents to process.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property DocumentosTodos() As DataTable Implements IDataProvider.DocumentosTodos
        Get
        End Get
    End Property

    ''' <summary>
    ''' Provider read-write property. Specifies the catalog on the source server to use for the data.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property InitialCatalog() As String Implements IDataProvider.InitialCatalog
        Get
        End Get
        Set(ByVal value As String)
            mInitialCatalog = value
        End Set
    End Property

    ''' <summary>
    ''' Provider read-write property. The password of the user running the provider.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Password() As String Implements IDataProvider.Password
        Get
        End Get
        Set(ByVal value As String)
            mPassword = value
        End Set
    End Property

    ''' <summary>
    ''' Provider read-write property. The user name of the user running the provider.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property User() As String Implements IDataProvider.User
        Get
        End Get
        Set(ByVal value As String)
            mUser = value
        End Set
    End Property

    ''' <summary>
    ''' Processing read-write property. Specifies the Windows directory for the vbGesComWin ACTION.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property XGCOPercWin() As String Implements IDataProvider.XGCOPercWin
        Get
        End Get
        Set(ByVal value As String)
            mXGCOPercWin = value
        End Set
    End Property

    ''' <summary>
    ''' Processing read-write property. Specifies the Log directory for the vbGesComWin ACTION.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property XGCOPercLog() As String Implements IDataProvider.XGCOPercLog
        Get
        End Get
        Set(ByVal value As String)
            mXGCOPercLog = value
        End Set
    End Property

    ''' <summary>
    ''' Processing read-write property. Specifies the Codigo of Company for the vbGesComWin ACTION.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property XGCOEmpresa() As String Implements IDataProvider.XGCOEmpresa
        Get
        End Get
        Set(ByVal value As String)
            mXGCOEmpresa = value
        End Set
    End Property

    ''' <summary>
    ''' Processing read-write property. Specifies the Login for the vbGesComWin ACTION.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property XGCOLogin() As String Implements IDataProvider.XGCOLogin
        Get
        End Get
        Set(ByVal value As String)
            mXGCOLogin = value
        End Set
    End Property

    ''' <summary>
    ''' Processing read-write property. Specifies the Password for the vbGesComWin ACTION.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property XGCOPassword() As String Implements IDataProvider.XGCOPassword
        Get
        End Get
        Set(ByVal value As String)
            mXGCOPassword = value
        End Set
    End Property

    ''' <summary>
    ''' Processing read-write property. Specifies the Alternative Login for the vbGesComWin ACTION.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property XGCOLoginAlt() As String Implements IDataProvider.XGCOLoginAlt
        Get
        End Get
        Set(ByVal value As String)
            mXGCOLoginAlt = value
        End Set
    End Property

    ''' <summary>
    ''' Processing read-write property. Specifies the Alternative Password for the vbGesComWin ACTION.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property XGCOPasswordAlt() As String Implements IDataProvider.XGCOPasswordAlt
        Get
        End Get
        Set(ByVal value As String)
            mXGCOPasswordAlt = value
        End Set
    End Property

    ''' <summary>
    ''' Processing read-write property. Specifies the SQL Server of Gestao Comercial database connection.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property BDServer() As String Implements IDataProvider.BDServer
        Get
        End Get
        Set(ByVal value As String)
            mBDServer = value
        End Set
    End Property

    ''' <summary>
    ''' Processing read-write property. Specifies the DataBase Name of Gestao Comercial database connection.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property BDDataBase() As String Implements IDataProvider.BDDataBase
        Get
        End Get
        Set(ByVal value As String)
            mBDDataBase = value
        End Set
    End Property

    ''' <summary>
    ''' Processing read-write property. Specifies the UserId of Gestao Comercial database connection.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property BDUser() As String Implements IDataProvider.BDUser
        Get
        End Get
        Set(ByVal value As String)
            mBDUser = value
        End Set
    End Property

    ''' <summary>
    ''' Processing read-write property. Specifies the password of Gestao Comercial database connection.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property BDPassword() As String Implements IDataProvider.BDPassword
        Get
        End Get
        Set(ByVal value As String)
            mBDPassword = value
        End Set
    End Property


    ''' <summary>
    ''' Processing read-write property. Specifies a list of Lines, each one as a PAIR of Strings in the format:
    ''' [tipo doc orig,serie orig,sector orig,mov.entrada/saida orig];[tipo doc dest,serie dest,sector dest,mov.entrada/saida dest]
    ''' exemplo: "FA,15,DEF,S;DV,10,KLK,N". Where the origin document is of type FA and series 15 in sector DEF and it
    ''' was of exit of stock, and the destination document is of type DV series 10 in sector KLK and it if of entrada of stock.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property DocumentosEquivalencias() As String() Implements IDataProvider.DocumentosEquivalencias
        Get
        End Get

        Set(ByVal value As String())
            Dim strPairArray As String()
            Dim strPairCount As Integer = 0
            Dim strPairOrgDest As String()
            Dim strPairOrg As String()
            Dim strPairDest As String()

            'Limpa estrutura de docs a processar
            mDocsEquival.Clear()

            'Desdobra em documentos origem e destino, separados pelo caracter ';' no source array
            strPairArray = value
            ' Each entry has the form "origin;destination". The origin is
            ' type,series,sector,direction, and the destination is
            ' type,series,sector,finalise,print,accounting. "FT,1,DEF,S;FA,10,KLK,S,N,S" yields
            ' type FA, series 10, sector KLK, finalised, not printed, with accounting entries.
            For strPairCount = 0 To strPairArray.Length - 1
                ' Empty entries are skipped without error.
                If strPairArray(strPairCount) <> "" Then
                    'Desdobra em pair
                    strPairOrgDest = strPairArray(strPairCount).Split(CChar(";"))
                    If strPairOrgDest.Length <> 2 Then
                        ' The number in the message is the entry's zero-based position in the
                        ' array.
                        Throw New Exception("Conjunto " & strPairCount.ToString & " de equivalência de documentos está mal definido.")
                    End If

                    'Desdobra parte origem
                    strPairOrg = strPairOrgDest(0).Split(CChar(","))

                    'Desdobra parte destino
                    strPairDest = strPairOrgDest(1).Split(CChar(","))

                    If strPairOrg.Length <> 4 Then
                        Throw New Exception("Documento origem do Conjunto " & strPairCount.ToString & " de equivalência de documentos está mal definido.")
                    End If

                    ' The destination needs exactly six fields, because the last three are the
                    ' finalise, print and accounting flags.
                    If strPairDest.Length <> 6 Then
                        Throw New Exception("Documento destino do Conjunto " & strPairCount.ToString & " de equivalência de documentos está mal definido.")
                    End If

                    'Cria linha de docs a processar
                    Dim pDocEquival As New VelvovoDocComKeyPar
                    pDocEquival.Origem.TipoDocumento = strPairOrg(0).Trim.ToUpper
                    ' A blank series becomes 0.
                    pDocEquival.Origem.Serie = IIf(strPairOrg(1).Trim = "", 0, strPairOrg(1).Trim)
                    pDocEquival.Origem.Sector = strPairOrg(2).Trim.ToUpper
                    pDocEquival.Origem.DirecaoMovimento = strPairOrg(3).ToUpper.Trim

                    pDocEquival.Destino.TipoDocumento = strPairDest(0).Trim.ToUpper
                    pDocEquival.Destino.Serie = IIf(strPairDest(1).Trim = "", 0, strPairDest(1).Trim)
                    pDocEquival.Destino.Sector = strPairDest(2).Trim.ToUpper

                    ' Only "S", in any case, sets a flag; any other value leaves it at its
                    ' default.
                    If strPairDest(3).Trim.ToUpper = "S" Then pDocEquival.Destino.Finaliza = True
                    If strPairDest(4).Trim.ToUpper = "S" Then pDocEquival.Destino.Imprime = True
                    If strPairDest(5).Trim.ToUpper = "S" Then pDocEquival.Destino.GeraMovContabilisticos = True

                    mDocsEquival.Add(pDocEquival)
                End If
            Next
        End Set
    End Property

    ''' <summary>
    ''' Provider read-only property. Returns a list of the documents to process.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property DocumentosParaImportar() As DataTable Implements IDataProvider.DocumentosParaImportar
        Get
            ' Every read rebuilds the list. IDs are renumbered from 1, and the DocDt columns
            ' filled in by DocumentoImportar are lost.
            Try
                'Constrói estrutura vazia
                mDocToImport = BuildDocumentsList()

                'Carrega list de XML, caso tenha sido especificado o ficheiro de XML
                If IO.File.Exists(mDataSource) Then
                    ' The loaded XML stays in mxmlProcFile and is queried later by
                    ' DocumentoParaImportar. This property must therefore be read before any
                    ' single document is requested. A missing file gives an empty list.
                    mxmlProcFile.Load(mDataSource)
                    Dim pResult As Result
                    'Popoulates list of documents.
                    pResult = CustFile_SalesInvoiceToImport(mDocToImport)
                End If

            Catch ex As Exception
                ' Any failure, including XML that will not load, yields an empty list, and the
                ' error text goes to the system log.
                SysLog(ex.Message, Logger.LogEntryType.Error)
                mDocToImport = BuildDocumentsList()
            End Try

            Return mDocToImport
        End Get
    End Property

    ''' <summary>
    ''' Está a ser importado, no actual body de DocComercial... como ?????????
    ''' </summary>
    ''' <param name="id"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function DocumentoEmProcessamento(ByVal id As String) As Result Implements IDataProvider.DocumentoEmProcessamento
        Dim pResult As New Result(Result.EnumResultType.Ok, "")
        Dim pListaDoc As DataRow = Nothing

        Try
            'Procura documento na lista
            pListaDoc = DocToImportFindById(id)
            ' Only checks that the id is in the list; nothing else is changed.
            If IsNothing(pListaDoc) Then
                pResult.Tipo = Result.EnumResultType.Error
                pResult.Mensagem = String.Format(errDocIdInvalido, id)
            Else
            End If

        Catch ex As Exception
            pResult.Tipo = Result.EnumResultType.Error
            pResult.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then
                pResult.Mensagem = pResult.Mensagem & vbNewLine & ex.InnerException.Message
            End If
        End Try

        Return pResult
    End Function

    ''' <summary>
    ''' Processing function. Returns a specific document to be processed, by filling a valid instance 
    ''' of an velvovoDocComercial class.
    ''' </summary>
    ''' <param name="id">The specific id of the document to be processed, this is the Primary Key, and it abides
    ''' in the column Id of the table in property DocumentosParaImportar</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function DocumentoParaImportar(ByVal id As String) As VelvovoDocComercial Implements IDataProvider.DocumentoParaImportar
        'Initializa objecto DocumentoComercial
        Dim pDocComercial As New VelvovoDocComercial
        Dim pResult As New Result(Result.EnumResultType.Ok, "")
        Dim pListaDoc As DataRow = Nothing

        Try
            'Procura documento na lista
            pListaDoc = DocToImportFindById(id)
            If IsNothing(pListaDoc) Then
                pResult.Tipo = Result.EnumResultType.Error
                pResult.Mensagem = String.Format(errDocIdInvalido, id)
            End If

            'Carrega info de Header
            pDocComercial.Header.ExternalId = id
            Dim xNodes, xNodesCust As XmlNodeList
            ' The prefix "ab" is bound to the SAF-T PT 1.04_01 namespace. A file that declares
            ' another namespace URI selects no invoices or customers.
            Dim nameSpaceManager As New XmlNamespaceManager(mxmlProcFile.NameTable)
            nameSpaceManager.AddNamespace("ab", "urn:OECD:StandardAuditFile-Tax:PT_1.04_01")

            ' Selects the Invoice whose InvoiceNo is the listed number (an exact match, so "FT A/1"
            ' does not also select "FT A/10").
            xNodes = mxmlProcFile.SelectNodes("descendant::ab:Invoice[ab:InvoiceNo='" & pListaDoc.Item("Filename").ToString & "']", nameSpaceManager)

            ' The header is read first: it sets Terceiro from CustomerID, which the customer query
            ' needs, and it picks the destination document from the equivalence rules. Each later
            ' step runs only while the result is still Ok.
            If pResult.Tipo = Result.EnumResultType.Ok Then
                pResult = CustFile_SalesInvoiceGetHeader(xNodes, pDocComercial.Header)
            End If
            If pResult.Tipo = Result.EnumResultType.Ok Then
                ' The customer check can replace Terceiro with an existing client's CODIGO or with
                ' the base client code mExtraParam02.
                xNodesCust = mxmlProcFile.SelectNodes("descendant::ab:Customer[ab:CustomerID" & " ='" & pDocComercial.Header.Terceiro & "'] ", nameSpaceManager)
                pResult = CustFile_ValidarTerceiro(xNodesCust, pDocComercial.Header)
            End If
            If pResult.Tipo = Result.EnumResultType.Ok Then
                pResult = CustFile_SalesInvoiceGetLines(xNodes, pDocComercial)
            End If
            'Carrega linhas de detalhe
            If pResult.Tipo = Result.EnumResultType.Ok Then
                ' A document that ends up with no lines is rejected with errNoValidLines.
                If pDocComercial.Lines.Count = 0 Then
                    pResult.Tipo = Result.EnumResultType.Error
                    pResult.Mensagem = String.Format(errNoValidLines, pListaDoc.Item("FileName").ToString)
                End If
            End If

        Catch ex As Exception
            pResult.Tipo = Result.EnumResultType.Error
            pResult.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then
                pResult.Mensagem = pResult.Mensagem & vbNewLine & ex.InnerException.Message
            End If
        End Try

        ' Errors travel back in the document's Res instead of being thrown, so the caller always
        ' receives a document.
        pDocComercial.Res.Tipo = pResult.Tipo
        pDocComercial.Res.Mensagem = pResult.Mensagem
        pDocComercial.Res.Erro = pResult.Erro

        Return pDocComercial
    End Function

    ''' <summary>
    ''' Procura documento na tabela de documentos a importar
    ''' Caso nao exista, devolve erro
    ''' Ajusta estado de REQ_IMP, para indicar que foi processado
    ''' </summary>
    ''' <param name="id"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function DocumentoProcessado(ByVal id As String) As Result Implements IDataProvider.DocumentoProcessado
        Dim pListaDoc As DataRow = Nothing
        Dim pResult As New Result(Result.EnumResultType.Ok, "")

        'Procura documento na lista
        pListaDoc = DocToImportFindById(id)
        ' Only checks that the id is in the list.
        If IsNothing(pListaDoc) Then
            pResult.Tipo = Result.EnumResultType.Error
            pResult.Mensagem = String.Format(errDocIdInvalido, id)
        Else
        End If

        Return pResult
    End Function

    ''' <summary>
    ''' DocComercial comercial importado, mas que ainda nao foi confirmado efectivamente.
    ''' </summary>
    ''' <param name="doc">The recently document to be imported and prior to being commited to disk by this process.
    ''' It is the active document in the Connector</param>
    ''' <remarks></remarks>
    Public Sub DocumentoPreProcessar(ByVal doc As VelvovoDocComercial) Implements IDataProvider.DocumentoPreProcessar
        Dim pResult As New Result(Result.EnumResultType.Ok, "")
        Try
            'Inicializa a classe que valida o documento através do Connector XGCO
            mDocCom = New DocumentoComercial(mApiXGCO)
            ' The adjustment article comes from mExtraParam05.
            mDocCom.CodArtAjustes = mExtraParam05

            If Not IsNothing(doc) Then

            End If

        Catch ex As Exception
            doc.Res.Tipo = Result.EnumResultType.Error
            doc.Res.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then
                doc.Res.Mensagem = doc.Res.Mensagem & vbNewLine & ex.InnerException.Message
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Document successfully processed.
    ''' </summary>
    ''' <param name="velvovoDoc"></param>
    ''' <remarks></remarks>
    Public Sub DocumentoImportar(ByVal velvovoDoc As VelvovoDocComercial) Implements IDataProvider.DocumentoImportar
        ' mDocCom must already exist, created by DocumentoPreProcessar for this document.
        Dim pResult As New Result(Result.EnumResultType.Ok, "")

        Try
            'Se os artigos já existiam e manda a configuração não substituir preços e descrições
            'coloca opção de usar defaults da aplicação a True, por artigo
            For Each docLine As VelvovoDocComLine In velvovoDoc.Lines
                ' Not True is False, so every line keeps the discount, description and unit price
                ' from the file instead of the article defaults.
                docLine.UseDefaultDesconto = Not True
                docLine.UseDefaultDescricao = Not True
                docLine.UseDefaultPrecoUnitario = Not True
            Next

            'Importação do documento
            If pResult.Tipo = Result.EnumResultType.Ok Then
                pResult = mDocCom.InsertFromVelvovoDoc(velvovoDoc, mDocOriginalLines)
            End If

            'Coloca informação acerca do documento criado na lista de documentos disponíveis
            'para importar. Isto funciona como um "input information"
            If pResult.Tipo = Result.EnumResultType.Ok Then
                ' The list row found by ExternalId receives the key of the created document,
                ' stored as text. These values last until the list is rebuilt.
                Dim xRow As DataRow = DocToImportFindById(velvovoDoc.Header.ExternalId)
                xRow.Item("DocDtTipo") = velvovoDoc.Header.TipoDocumento
                xRow.Item("DocDtSerie") = velvovoDoc.Header.Serie.ToString
                xRow.Item("DocDtNumero") = velvovoDoc.Header.NossoNoDocumento.ToString
                xRow.Item("DocDtAno") = velvovoDoc.Header.Ano.ToString
            End If

        Catch ex As Exception
            pResult.Tipo = Result.EnumResultType.Error
            pResult.Mensagem = "DocumentoImportar Erro: " & ex.Message
            If Not IsNothing(ex.InnerException) Then
                pResult.Mensagem = pResult.Mensagem & vbNewLine & ex.InnerException.Message
            End If
        End Try

        velvovoDoc.Res.Tipo = pResult.Tipo
        velvovoDoc.Res.Mensagem = pResult.Mensagem
    End Sub

    ''' <summary>
    ''' Totals ajustment and other tasks
    ''' </summary>
    ''' <param name="velvovoDoc"></param>
    ''' <remarks></remarks>
    Public Sub DocumentoPosProcessar(ByVal velvovoDoc As VelvovoDocComercial) Implements IDataProvider.DocumentoPosProcessar
        Dim pResult As New Result(Result.EnumResultType.Ok, "")
        Dim pDocDimDCab As DataTable = Nothing
        Dim pDocDimDLin As DataTable = Nothing
        Dim pListaDoc As DataRow = Nothing
        Try
            ' Only invoices with status "A" are undone; any other status gets only the cleanup
            ' below.
            If velvovoDoc.Header.SaftInvoiceStatus.ToUpper = "A" Then
                ' The delete runs only when a number was assigned and this run created the
                ' document.
                If velvovoDoc.Header.NossoNoDocumento <> 0 Then
                    If velvovoDoc.Header.CriouDocumento Then
                        With velvovoDoc.Header
                            pResult = mDocCom.Delete(.TipoDocumento, .NossoNoDocumento, .Serie, .Ano)
                        End With
                        If pResult.Tipo = Result.EnumResultType.Ok Then
                            'Coloca informação acerca do que foi apagado na estrutura velvovoDoc.DocsCriados
                            'para possibilitar um retrocesso
                            Dim xDocKey As New VelvovoDocComKey With {.Ano = velvovoDoc.Header.Ano, .Data = velvovoDoc.Header.Data,
                            .DirecaoMovimento = "D", .Numero = velvovoDoc.Header.NossoNoDocumento, .TipoDocumento = velvovoDoc.Header.TipoDocumento,
                            .Serie = velvovoDoc.Header.Serie, .Sector = velvovoDoc.Header.Sector}
                            velvovoDoc.DocsCriados.Add(xDocKey)
                        End If
                    End If
                End If

                '... Clean up all eventual traces in the tables directly managed by this provider ...
                '... Or call the following function (recommended on FOXPRO) ...
                '... But, be carefull in DELETING to much ... 
                If Not IsNothing(mDocOriginalCpLiv) Then
                    ' Free fields are removed only when rows for them were loaded.
                    If mDocOriginalCpLiv.Rows.Count > 0 Then
                        pResult = GcHlpDb.DocGcCabCpLivresDel(velvovoDoc.Header.TipoDocumento, velvovoDoc.Header.NossoNoDocumento,
                                                       velvovoDoc.Header.Serie, velvovoDoc.Header.Ano)
                    End If
                End If

            End If

            'CleanUp...
            LibertarEstruturasEntreDocumentos()

        Catch ex As Exception
            velvovoDoc.Res.Tipo = Result.EnumResultType.Error
            velvovoDoc.Res.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then
                velvovoDoc.Res.Mensagem = velvovoDoc.Res.Mensagem & vbNewLine & ex.InnerException.Message
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Rollback to previous steady state.
    ''' </summary>
    ''' <param name="velvovoDoc">The recently document after importation, and which caused a failure</param>
    ''' <returns>A result of cancelation processing</returns>
    ''' <remarks>It as the responsability of the application layer that calls this function to signal the user with
    ''' the information inserted in result of this function.</remarks>
    Public Function DocumentoCancelarProcessamento(ByVal velvovoDoc As VelvovoDocComercial) As Result Implements IDataProvider.DocumentoCancelarProcessamento
        Dim pResult As New Result(Result.EnumResultType.Ok, "")
        Dim pListaDoc As DataRow = Nothing

        Try

        Catch ex As Exception
            pResult.Tipo = Result.EnumResultType.Error
            pResult.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then
                pResult.Mensagem = pResult.Mensagem & vbNewLine & ex.InnerException.Message
            End If
        End Try

        Return pResult
    End Function

    ''' <summary>
    ''' Creates the necessary connections for the provider.
    ''' </summary>
    ''' <returns>True if successful, false if a problem occured. Communication of errors is handled inside <see>ConnectionsOpen</see></returns>
    ''' <remarks>It as the responsability of the implementation of this interface to communicate the error to the source code...</remarks>
    Function ConnectionsOpen() As Result Implements IDataProvider.ConnectionsOpen
        'Bases de dados da aplicação Gestao Comercial
        GcHlpDb.mDbServer = mBDServer              ' Servidor de sql-server
        GcHlpDb.mDbDataBase = mBDDataBase           ' Base de dados do GestaoComercial 
        GcHlpDb.mDbUserId = mBDUser                 ' Utilizador de acesso à Base de dados 
        GcHlpDb.mDbPassword = mBDPassword

        'Bases de dados a importar (alteração por provider)
        GcHlpDb.mDbServerSource = mDataSource
        GcHlpDb.mDbDataBaseSource = mBook
        GcHlpDb.mDbUserIdSource = mUser
        GcHlpDb.mDbPasswordSource = mPassword

        ' A trailing backslash is added when missing, so "Logs" gives
        ' "Logs\velvovoBatchImporter.TXT". An empty setting gives "\velvovoBatchImporter.TXT".
        GcHlpDb.mLogFile = IIf(Right(mXGCOPercLog, 1) = "\", mXGCOPercLog, mXGCOPercLog & "\") & "velvovoBatchImporter.TXT"

        mSysLog = New velvovoKernel2022.Logger(GcHlpDb.DbSysBuildConnectionString, "MeldenoSaft", "Sistema")

        ' The API is opened last, after the database settings and the logger.
        Return ApiInicializar()
    End Function

    ''' <summary>
    ''' Closes the connections for the provider.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function ConnectionsClose() As Result Implements IDataProvider.ConnectionsClose
        'Clean-Up de memória para classes com estrutura de Conexão
        If Not IsNothing(mDocsEquival) Then
            ' The rules are cleared, so DocumentosEquivalencias must be set again before another
            ' run.
            mDocsEquival.Clear()
        End If

        ' ApiFinalizar calls Terminar on mApiXGCO, so ConnectionsOpen must have run first.
        Return ApiFinalizar()
    End Function

    ''' <summary>
    ''' Write to system's log Logger Class of debug level
    ''' </summary>
    ''' <param name="texto">The text to write</param>
    ''' <param name="tipo">The Type of Log Entry</param>
    ''' <remarks></remarks>
    Sub SysLog(ByVal texto As String, ByVal tipo As Logger.LogEntryType) Implements IDataProvider.SysLog
        ' mSysLog exists only after ConnectionsOpen.
        mSysLog.WriteEntry(texto, tipo, True)
    End Sub

#End Region

#Region "Pre Processamento"

    ''' <summary>
    ''' Monta
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function BuildDocumentsList() As DataTable
        'Define estrutura de ficheiro
        Dim pDoc As New DataTable

        'Colunas obrigatórias
        pDoc.Columns.Add("ID", GetType(String))             ' Chave primária do dataprovider
        pDoc.Columns.Add("FileName", GetType(String))       ' Codigo pelo qual as linhas sao identificadas.

        'Codigos originais do documento para mapear em codigos a importar
        pDoc.Columns.Add("Terminal", GetType(String))       ' Terminal (opcional no processo de importação)
        pDoc.Columns.Add("DataSync", GetType(String))       ' Data e Hora original da sincronização

        'Terceiro que deve aparecer no documento de venda
        pDoc.Columns.Add("Terceiro", GetType(String))
        pDoc.Columns.Add("TerceiroNome", GetType(String))

        'Identificação do documento original
        pDoc.Columns.Add("DocOrTipo", GetType(String))
        pDoc.Columns.Add("DocOrSerie", GetType(String))
        pDoc.Columns.Add("DocOrNumero", GetType(String))
        pDoc.Columns.Add("DocOrAno", GetType(String))

        'Identificação do documento de destino
        pDoc.Columns.Add("DocDtTipo", GetType(String))
        pDoc.Columns.Add("DocDtSerie", GetType(String))
        pDoc.Columns.Add("DocDtNumero", GetType(String))
        pDoc.Columns.Add("DocDtAno", GetType(String))

        'Estado da importação do documento com valores de:
        ' 0 - Documento não processado
        ' 1 - Documento processado com sucesso
        ' 2 - Documento processado com erro
        pDoc.Columns.Add("Estado", GetType(Integer))

        'Retorna nova estrutura
        Return pDoc
    End Function

#End Region

#Region "Processamento"

    ''' <summary>
    ''' Constroi Header de documento comercial a importar
    ''' </summary>
    ''' <param name="velvovoDoc"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function DocComercialBuildHeader(ByVal velvovoDoc As VelvovoDocComercial) As Result
        Dim pResult As New Result(Result.EnumResultType.Ok, "")
        Dim pPar As VelvovoDocComKeyPar = Nothing
        '/////////////////////////////////////////////////////////////////////////////////////////////////////
        'Trocar diferentes tipos de documentos que podem ser criados para ter "adaptados" documentos gerados
        '/////////////////////////////////////////////////////////////////////////////////////////////////////

        'Coloca-se à parte aqui, por que que não tem utilidade ficar dentro do ciclo para cada número de documento
        Dim pNumeracaoDocumento As String = String.Empty
        Dim pNumSequencial As Integer = 0
        Dim pAno As String = String.Empty
        Dim pCampoDraw As String = String.Empty

        Dim pVendedor As String
        Dim pTerminal As String
        Dim pDocName As String

        Dim pTableClientes As DataTable = Nothing
        Dim pRowCliente As DataRow = Nothing

        Try

        Catch ex As Exception
            pResult.Tipo = Result.EnumResultType.Error
            pResult.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then
                pResult.Mensagem = pResult.Mensagem & vbNewLine & ex.InnerException.Message
            End If
        Finally
        End Try

        Return pResult
    End Function

    ''' <summary>
    ''' Maps the invoice customer to a client. An existing client with the same NIF keeps its own
    ''' code. Otherwise the header gets the base client mExtraParam02 together with the customer's
    ''' NIF from the file.
    ''' </summary>
    Public Function CustFile_ValidarTerceiro(nodes As XmlNodeList, docheader As VelvovoDocComHeader) As Result
        Dim pResult As New Result(Result.EnumResultType.Ok, "")
        Dim pResultQ As Result = Nothing

        Try
            Dim pRowClienteActual As DataRow
            Dim pTbClienteBase As DataTable = Nothing
            Dim pTerCodigo As String = docheader.Terceiro
            Dim pTbClienteActual As DataTable = Nothing

            pResultQ = CustFile_CustomerGet(nodes, pTbClienteActual)
            pRowClienteActual = pTbClienteActual.AsEnumerable.ElementAtOrDefault(0)

            'Validar se cliente já existe (pela chave primária NIF)
            pTbClienteBase = GcHlpDb.ClientesGenericQuery("NCONTRIB='" & pRowClienteActual.Item("NIF").ToString.Replace("'", "''") & "'", "", GcHlpDb.Atributos.Nenhum)
            If pTbClienteBase.Rows.Count = 0 Then
                'Se não existir => Procura por cliente Base (parametro 02)

                pTbClienteBase = GcHlpDb.ClientesGenericQuery("CODIGO='" & Replace(mExtraParam02, "'", "''") & "'", "", GcHlpDb.Atributos.Nenhum)
                If pTbClienteBase.Rows.Count = 0 Then
                    'Se não existir Cliente Base, Erro Irrecuperável
                    pResult.Tipo = Result.EnumResultType.Error
                    pResult.Mensagem = "CustFile_ValidarTerceiro Erro:  Não existe o Cliente Base <" & mExtraParam02 & ">."
                Else
                    ' Deve criar Cliente a Partir do Customer Context e Cliente Base
                    Dim pRowClienteBase As DataRow = pTbClienteBase.Rows(0)

                    'Carrega informação do Cliente actual
                    pResultQ = CustFile_CustomerGet(nodes, pTbClienteActual)
                    If pTbClienteActual.Rows.Count > 0 Then
                        pRowClienteActual = pTbClienteActual.AsEnumerable.ElementAtOrDefault(0)

                        'Duplica do Cliente Base e sobreescreve alguns critérios...
                        pRowClienteBase.Item("NOME") = pRowClienteActual.Item("Nome")
                        pRowClienteBase.Item("TELEF") = pRowClienteActual.Item("Telefone")
                        pRowClienteBase.Item("MORADA") = pRowClienteActual.Item("Morada")
                        pRowClienteBase.Item("NCONTRIB") = pRowClienteActual.Item("NIF")
                        pRowClienteBase.Item("LOCAL") = pRowClienteActual.Item("Localidade")
                        pRowClienteBase.Item("CDPOSTAL") = pRowClienteActual.Item("CodPostal")
                        pRowClienteBase.Item("PAIS") = pRowClienteActual.Item("Pais")
                        pRowClienteBase.Item("CONTACTO") = pRowClienteActual.Item("Contacto")

                    Else
                        pResult.Tipo = Result.EnumResultType.Error
                        pResult.Mensagem = "CustFile_ValidarTerceiro Erro: Não existem dados do Cliente no ficheiro de importação."
                    End If

                    'Valida campos mínimos do documento


                    'Caso contrário, copia cliente para um actual e duplica a sua informação todaficam alguns critérios por personalziar no ficheiro.

                    If pResult.Tipo = Result.EnumResultType.Ok Then
                        ' A customer not yet known needs both a name and a NIF in the file.
                        If pRowClienteBase.Item("NOME").ToString.Length = 0 Then
                            pResult.Tipo = Result.EnumResultType.Error
                            pResult.Mensagem = "CustFile_ValidarTerceiro Erro: Nome do cliente não está definido no ficheiro de importação." & _
                                "Não foi possivel criar o Cliente <" & pTerCodigo & ">."
                        End If
                    End If

                    If pResult.Tipo = Result.EnumResultType.Ok Then
                        If pRowClienteBase.Item("NCONTRIB").ToString.Length = 0 Then
                            pResult.Tipo = Result.EnumResultType.Error
                            pResult.Mensagem = "CustFile_ValidarTerceiro Erro: Nº Contribuinte do cliente não está definido no ficheiro de importação." & _
                                "Não foi possivel criar o Cliente <" & pTerCodigo & ">."
                        End If
                    End If

                    'Coloca info do nº de contribuinte no docHeader, já que, contrariamente aos outros processos, este efectua um reset ao terceiro
                    If pResult.Tipo = Result.EnumResultType.Ok Then
                        ' The document is issued to the base client code but keeps the customer's
                        ' own NIF.
                        docheader.Terceiro = mExtraParam02
                        docheader.NumeroContribuinte = pRowClienteBase.Item("NCONTRIB").ToString
                    End If
                End If

            Else
                'Cliente já existente
                'Reset de informação relativa ao terceiro para informação do cliente que já existe
                ' The existing client's CODIGO replaces the CustomerID that came from the file.
                docheader.Terceiro = pTbClienteBase.Rows(0).Item("CODIGO").ToString
            End If

        Catch ex As Exception
            pResult.Tipo = Result.EnumResultType.Error
            pResult.Mensagem = "CustFile_ValidarTerceiro Erro: " & ex.Message
            If Not IsNothing(ex.InnerException) Then
                pResult.Mensagem = pResult.Mensagem & vbNewLine & ex.InnerException.Message
            End If
        End Try

        Return pResult
    End Function

    ''' <summary>
    ''' Creates article by copying the base article.
    ''' </summary>
    ''' <param name="sCodArt">The code of the new article</param>
    ''' <param name="sDesignacao">The description of the new article</param>
    ''' <returns>Result.Ok if successful, or Result.Error if something goes wrong</returns>
    ''' <remarks>The default behaviour consists on copying the recipe of the base article. Other functions can be built
    ''' which don't.</remarks>
    Public Function CustFile_ValidarArtigos(sCodArt As String, sDesignacao As String) As Result
        Dim pResult As New Result(Result.EnumResultType.Ok, "")
        Dim pTableArtigos As DataTable
        Dim pRowArtigoBase As DataRow
        Dim intUltimoNumero As Integer
        Dim pTableUltimoNumero As DataTable

        Try
            'Seleccciona informação do artigo no ficheiro de importação
            'Procura, na tabela de artigos, artigo com código da leitura.
            'Caso não exista, deve-se verificar se existe artigo base (parametro 01).
            'Se não existir, Aviso.
            'Caso contrário, cria artigo tendo como referência (copiando) o artigo de código base do parametro 01.
            pTableArtigos = GcHlpDb.ArtigosGenericQuery("CODIGO='" & sCodArt.Trim.Replace("'", "''") & "'", "", GcHlpDb.Atributos.Nenhum)
            If pTableArtigos.Rows.Count = 0 Then
                'Não existe o artigo

                'Cria novo artigo na tabela de receitas...
                pTableArtigos = GcHlpDb.ArtigosGenericQuery("CODIGO='" & mExtraParam01.Trim.Replace("'", "''") & "'", "", GcHlpDb.Atributos.Nenhum)
                If pTableArtigos.Rows.Count = 0 Then
                    'Artigo Base não existe
                    pResult.Tipo = Result.EnumResultType.Error
                    pResult.Mensagem = "CustFile_ValidarArtigos Erro: O artigo base <" & mExtraParam01 & ">. Não existe."
                Else
                    'Copia receita...
                    pRowArtigoBase = pTableArtigos.Rows(0)

                    'Determina o próximo depois do maior número de artigo
                    pTableUltimoNumero = GcHlpDb.ArtigosUltimoNumero()
                    intUltimoNumero = 0
                    If pTableUltimoNumero.Rows.Count > 0 Then
                        ' The new NUMERO is the current maximum plus 1. With no rows, or a MAXIMO
                        ' that cannot be parsed, it starts at 1.
                        Integer.TryParse(pTableUltimoNumero.Rows(0).Item("MAXIMO").ToString, intUltimoNumero)
                    End If
                    intUltimoNumero = intUltimoNumero + 1

                    'Substitui o código do Artigo Base pelo código e designação da leitura...
                    pRowArtigoBase.Item("NUMERO") = intUltimoNumero      'obrigatório pela PK que é (1) composta (2) de numero e não código !!!
                    pRowArtigoBase.Item("CODIGO") = sCodArt.Trim
                    ' Names longer than 80 characters are cut to 80.
                    If sDesignacao.Trim.Length > 80 Then
                        pRowArtigoBase.Item("NOME") = sDesignacao.Substring(0, 80)
                    Else
                        pRowArtigoBase.Item("NOME") = sDesignacao.Trim
                    End If

                    'Inserir copia com novo código
                    GcHlpDb.ArtigosInsereNovo(pRowArtigoBase)
                End If
            End If

        Catch ex As Exception
            pResult.Tipo = Result.EnumResultType.Error
            pResult.Mensagem = "CustFile_ValidarArtigos Erro: " & ex.Message
            If Not IsNothing(ex.InnerException) Then
                pResult.Mensagem = pResult.Mensagem & vbNewLine & ex.InnerException.Message
            End If
        End Try

        Return pResult
    End Function

    ''' <summary>
    ''' Reads a single customer from the unqualified AddressInvoice path. Only the first match of
    ''' each element counts, and elements that are not found leave DBNull.
    ''' </summary>
    Public Function CustFile_GetTerceiro(xmlProcFile As XmlDocument, ByRef table As DataTable) As Result
        Dim pResult As New Result(Result.EnumResultType.Ok, "")
        Try
            'loadCustomerHeader
            table = New DataTable
            table.Columns.Add("Contacto", GetType(String))
            table.Columns.Add("Telefone", GetType(String))
            table.Columns.Add("Morada", GetType(String))
            table.Columns.Add("Localidade", GetType(String))
            table.Columns.Add("CodPostal", GetType(String))
            table.Columns.Add("Pais", GetType(String))
            table.Columns.Add("Nome", GetType(String))

            Dim row As DataRow
            Dim node As XmlNode

            row = table.NewRow
            node = xmlProcFile.SelectSingleNode("//Invoice/AddressInvoice/Address/FirstName")
            If Not IsNothing(node) Then
                row.Item("Contacto") = node.InnerText
            End If
            node = xmlProcFile.SelectSingleNode("//Invoice/AddressInvoice/Address/FamilyName")
            If Not IsNothing(node) Then
                ' Contacto becomes FirstName, a space, then FamilyName.
                row.Item("Contacto") = row.Item("Contacto") & " " & node.InnerText
            End If
            node = xmlProcFile.SelectSingleNode("//Invoice/AddressInvoice/Address/PhoneNumber")
            If Not IsNothing(node) Then
                row.Item("Telefone") = row.Item("Telefone") & " " & node.InnerText
            End If
            node = xmlProcFile.SelectSingleNode("//Invoice/AddressInvoice/Address/PhoneNumberPrefix")
            If Not IsNothing(node) Then
                ' The prefix is placed in front of the number already stored, separated by a
                ' space.
                row.Item("Telefone") = node.InnerText & " " & row.Item("Telefone")
            End If
            node = xmlProcFile.SelectSingleNode("//Invoice/AddressInvoice/Address/Street")
            If Not IsNothing(node) Then
                row.Item("Morada") = node.InnerText
            End If
            node = xmlProcFile.SelectSingleNode("//Invoice/AddressInvoice/Address/HouseNumber")
            If Not IsNothing(node) Then
                row.Item("Morada") = row.Item("Morada") & " " & node.InnerText
            End If
            node = xmlProcFile.SelectSingleNode("//Invoice/AddressInvoice/Address/City")
            If Not IsNothing(node) Then
                row.Item("Localidade") = node.InnerText
            End If
            node = xmlProcFile.SelectSingleNode("//Invoice/AddressInvoice/Address/PostCode")
            If Not IsNothing(node) Then
                row.Item("CodPostal") = node.InnerText
            End If
            node = xmlProcFile.SelectSingleNode("//Invoice/AddressInvoice/Address/Country")
            If Not IsNothing(node) Then
                row.Item("Pais") = node.InnerText
            End If
            node = xmlProcFile.SelectSingleNode("//Invoice/AddressInvoice/Address/CompanyName")
            If Not IsNothing(node) Then
                row.Item("Nome") = node.InnerText
            End If
            table.Rows.Add(row)


        Catch ex As Exception
            pResult.Tipo = Result.EnumResultType.Error
            pResult.Mensagem = "CustFile_GetTerceiro Erro: " & ex.Message
            If Not IsNothing(ex.InnerException) Then
                pResult.Mensagem = pResult.Mensagem & vbNewLine & ex.InnerException.Message
            End If
        End Try
        Return pResult
    End Function

    ''' <summary>
    ''' Builds lines from the item table of CustFile_ProcessaXml in this order: each product with
    ''' its linked services, its property text and a blank line; then the services not linked to a
    ''' product and a blank line; then cancellation texts; then discounts. A failed article sets an
    ''' error, but the loop carries on, and a later success does not clear the error.
    ''' </summary>
    Public Function CustFile_GetLines(ByVal xmlProcFile As XmlDocument, ByVal d As VelvovoDocComercial) As Result
        Dim pResult As New Result(Result.EnumResultType.Ok, "")

        Dim table As New DataTable

        Dim ln As Integer = 0
        Dim pLin As VelvovoDocComLine = Nothing
        Dim pxResLocal As New Result(Result.EnumResultType.Ok, "")

        Try
            pResult = CustFile_ProcessaXml(xmlProcFile, table)
            If pResult.Tipo = Result.EnumResultType.Ok Then
                For Each rowProduct As DataRow In table.Select("type='product'")
                    'Inserir produto...
                    pxResLocal = CustFile_ValidarArtigos(rowProduct.Item("DisplayNumber"), rowProduct.Item("ItemKind"))
                    If pxResLocal.Tipo = Result.EnumResultType.Ok Then
                        ln = ln + 1
                        pLin = New VelvovoDocComLine
                        pLin.Armazem = mExtraParam03
                        pLin.Artigo = rowProduct.Item("DisplayNumber")
                        pLin.Descricao = rowProduct.Item("ItemKind")
                        pLin.UseDefaultDescricao = False
                        pLin.Estado = 1
                        pLin.NumeroDaLinha = ln
                        pLin.NumeroOriginal = ln
                        ' The net unit price is gross minus tax, both taken in absolute value.
                        ' Gross 123 and tax 23 give 100, and -123 and -23 give 100 as well.
                        pLin.PrecoUnitario = Math.Abs(rowProduct.Item("PrGross")) - Math.Abs(rowProduct.Item("PrTaxVal"))

                        pLin.UseDefaultPrecoUnitario = False
                        pLin.Quantidade = 1
                        pLin.UseDefaultDesconto = False

                        ' TaxRate is a fraction, so 0.23 becomes 23. A missing rate gives 0.
                        pLin.TaxaIva = GcHlpDb.NotNull(rowProduct.Item("PrTaxRate"), 0) * 100
                        pLin.UseDefaultTaxaIva = False

                        pLin.TipoDeLinha = 1
                        pLin.UseDefaultUnidade = True

                        pLin.LinhaDeContagem = ln
                        d.Lines.Add(pLin)

                        ' Services belong to this product when their idSource equals the product's
                        ' id attribute.
                        For Each rowService As DataRow In table.Select("type='service' AND idSource='" & rowProduct.Item("id") & "'")
                            'inserir serviço do produto
                            'Inserir produto...
                            ln = ln + 1
                            pLin = New VelvovoDocComLine
                            ' Service lines use article mExtraParam04 and no warehouse.
                            pLin.Armazem = ""
                            pLin.Artigo = mExtraParam04
                            pLin.Descricao = rowService.Item("ItemKind")
                            pLin.UseDefaultDescricao = False
                            pLin.Estado = 1
                            pLin.NumeroDaLinha = ln
                            pLin.NumeroOriginal = ln
                            pLin.PrecoUnitario = Math.Abs(rowService.Item("PrGross")) - Math.Abs(rowService.Item("PrTaxVal"))

                            pLin.UseDefaultPrecoUnitario = False
                            pLin.Quantidade = 1
                            pLin.UseDefaultDesconto = False

                            pLin.TaxaIva = GcHlpDb.NotNull(rowService.Item("PrTaxRate"), 0) * 100
                            pLin.UseDefaultTaxaIva = False

                            pLin.TipoDeLinha = 1
                            pLin.UseDefaultUnidade = True

                            pLin.LinhaDeContagem = ln
                            d.Lines.Add(pLin)
                        Next

                        CustFile_PlainText(ln, d, rowProduct.Item("PlainText"))
                    Else
                        'Aviso: não foi possível criar o artigo... talvez dar alerta
                        pResult.Tipo = Result.EnumResultType.Error
                        pResult.Mensagem = "CustFile_GetLines Erro: Artigos inválidos."
                    End If
                    CustFile_LinhaEmBranco(ln, d)
                Next
                'inserir serviçoes de produto vazios
                Dim sCodArtVazio As String = String.Empty
                For Each rowService As DataRow In table.Select("type='service' AND idSource= ''")


                    sCodArtVazio = GcHlpDb.NotNull(rowService.Item("DisplayNumber"), "")
                    ' Unlinked services without a DisplayNumber all go to mExtraParam04 and skip
                    ' article validation.
                    If sCodArtVazio = "" Then
                        'se não existir um codigo de artigo, coloca ao serviço o codigo do serviço configurado de "Retalho Céu Aberto"
                        'todos para o mesmo artigo...
                        sCodArtVazio = mExtraParam04
                    Else
                        'Não se tratando de um serviço para as facturas aos clientes, mas sim de artigos com um nome determinado...
                        'vai criar e/ou validar os artigos

                        'Validar se NODE de DisplayNumer > Criar ARTIGO MESMO SE NÂO EXISTIR NAS TABLES
                        'criar Document.Lines, com o número real

                        pxResLocal = CustFile_ValidarArtigos(sCodArtVazio, rowService.Item("ItemKind"))

                    End If

                    If pxResLocal.Tipo = Result.EnumResultType.Ok Then
                        ln = ln + 1
                        pLin = New VelvovoDocComLine
                        pLin.Armazem = mExtraParam03
                        pLin.Artigo = sCodArtVazio
                        pLin.Descricao = rowService.Item("ItemKind")
                        pLin.UseDefaultDescricao = False
                        pLin.Estado = 1
                        pLin.PrecoUnitario = Math.Abs(rowService.Item("PrGross")) - Math.Abs(rowService.Item("PrTaxVal"))
                        pLin.UseDefaultPrecoUnitario = False
                        pLin.Quantidade = 1
                        pLin.TaxaIva = GcHlpDb.NotNull(rowService.Item("PrTaxRate"), 0) * 100
                        pLin.UseDefaultTaxaIva = False
                        ' A negative gross amount turns the line into type 3 instead of type 1.
                        If rowService.Item("PrGross") >= 0 Then
                            pLin.TipoDeLinha = 1
                        Else
                            'Se o preço for negativo, deve importar uma Nota de Crédito ???? NÃO ????...
                            'coloca um desconto discriminado...
                            pLin.TipoDeLinha = 3            'Nota de credito é tipo de linha 2
                        End If
                        pLin.UseDefaultUnidade = True
                        pLin.NumeroDaLinha = ln
                        pLin.NumeroOriginal = ln
                        pLin.LinhaDeContagem = ln

                        d.Lines.Add(pLin)
                    Else
                        'Aviso: não foi possível criar o artigo... talvez dar alerta
                        pResult.Tipo = Result.EnumResultType.Error
                        pResult.Mensagem = "CustFile_GetLines Erro: Artigos inválidos."
                    End If
                Next
                CustFile_LinhaEmBranco(ln, d)

                'inserir Cancelamento de textos
                For Each rowTextCancelation As DataRow In table.Select("type='TextCancelation' AND idSource= ''")

                    sCodArtVazio = ""

                    ln = ln + 1
                    pLin = New VelvovoDocComLine
                    pLin.Armazem = ""
                    pLin.Artigo = sCodArtVazio
                    pLin.Descricao = rowTextCancelation.Item("PlainText")
                    pLin.UseDefaultDescricao = False
                    pLin.Estado = 1
                    pLin.UseDefaultPrecoUnitario = False
                    pLin.Quantidade = 0
                    pLin.UseDefaultTaxaIva = False
                    pLin.TipoDeLinha = 1
                    pLin.UseDefaultUnidade = True
                    pLin.NumeroDaLinha = ln
                    pLin.NumeroOriginal = ln
                    pLin.LinhaDeContagem = ln

                    d.Lines.Add(pLin)
                Next

                'inserir descontos 
                For Each rowDiscount As DataRow In table.Select("type='discount'")
                    'Inserir desconto...
                    ln = ln + 1

                    pLin = New VelvovoDocComLine
                    pLin.Armazem = ""
                    pLin.Artigo = ""
                    ' The description shows the net discount, while Abatimentos adds the gross
                    ' amount. ItemKind X with gross -12 and tax -2 gives "X ( -10 )" and adds 12
                    ' to Abatimentos.
                    pLin.Descricao = rowDiscount.Item("ItemKind") & " ( -" & Math.Abs(rowDiscount.Item("PrGross")) - Math.Abs(rowDiscount.Item("PrTaxVal")) & " )"
                    pLin.UseDefaultDescricao = False
                    pLin.Estado = 1
                    ' Discount lines carry price and VAT 0. Their value is recorded only in the
                    ' header's Abatimentos.
                    pLin.PrecoUnitario = 0
                    pLin.UseDefaultPrecoUnitario = False
                    pLin.Quantidade = 1
                    pLin.TaxaIva = 0
                    pLin.UseDefaultTaxaIva = False

                    pLin.TipoDeLinha = 1
                    pLin.UseDefaultUnidade = True
                    pLin.NumeroDaLinha = ln
                    pLin.NumeroOriginal = ln

                    pLin.LinhaDeContagem = ln
                    d.Lines.Add(pLin)


                    d.Header.Abatimentos += Math.Abs(rowDiscount.Item("PrGross"))

                Next
            End If

        Catch ex As Exception
            pResult.Tipo = Result.EnumResultType.Error
            pResult.Mensagem = "CustFile_GetLines :: " & ex.Message
            If Not IsNothing(ex.InnerException) Then
                pResult.Mensagem = pResult.Mensagem & vbNewLine & ex.InnerException.Message
            End If
        End Try

        Return pResult

    End Function

    ''' <summary>
    ''' Adds an empty line and advances the shared counter through ByRef, so the numbering stays
    ''' continuous across helpers.
    ''' </summary>
    Private Sub CustFile_LinhaEmBranco(ByRef lnContagem As Integer, ByVal d As VelvovoDocComercial)
        Dim pLin As VelvovoDocComLine = Nothing
        lnContagem = lnContagem + 1

        'Inserir Linha em branco
        pLin = New VelvovoDocComLine
        pLin.NumeroDaLinha = lnContagem
        pLin.NumeroOriginal = lnContagem
        pLin.LinhaDeContagem = lnContagem
        d.Lines.Add(pLin)

    End Sub

    ''' <summary>
    ''' Splits the property text on "|" and drops empty pieces. Any exception here is swallowed, so
    ''' the caller never sees it.
    ''' </summary>
    Private Sub CustFile_PlainText(ByRef lnContagem As Integer, ByVal d As VelvovoDocComercial, text As String)
        Dim pLin As VelvovoDocComLine = Nothing
        Try
            Dim sep(0) As String
            sep(0) = "|"
            Dim arrline As String() = text.Split(sep, StringSplitOptions.RemoveEmptyEntries)
            ' Only text with two or more pieces is written, framed by blank lines. "A: 1|B: 2|"
            ' gives a blank line, "A: 1", "B: 2" and a blank line, while "A: 1|" gives only the
            ' trailing blank line.
            If arrline.Length > 1 Then
                'Inserir Linha em branco
                CustFile_LinhaEmBranco(lnContagem, d)

                'Inserir linhas do texto que aparece no plain...
                For i As Integer = 0 To arrline.Length - 1
                    lnContagem = lnContagem + 1
                    pLin = New VelvovoDocComLine
                    pLin.Descricao = arrline(i)
                    pLin.NumeroDaLinha = lnContagem
                    pLin.NumeroOriginal = lnContagem
                    pLin.LinhaDeContagem = lnContagem
                    d.Lines.Add(pLin)
                Next
            End If
            'Inserir Linha em branco
            CustFile_LinhaEmBranco(lnContagem, d)
        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Builds one list row per Invoice that has an InvoiceNo child. ID is a running count starting
    ''' at 1, FileName holds the invoice number, and Estado starts at 0. Invoices without InvoiceNo
    ''' are not listed.
    ''' </summary>
    Private Function CustFile_SalesInvoiceToImport(ByRef table As DataTable) As Result
        Dim pResult As New Result(Result.EnumResultType.Ok, "")
        Dim xMasterNodes As XmlNodeList
        Dim row As DataRow
        Dim id As Integer = 0
        Dim nameSpaceManager As XmlNamespaceManager

        Try
            nameSpaceManager = New XmlNamespaceManager(mxmlProcFile.NameTable)
            nameSpaceManager.AddNamespace("ab", "urn:OECD:StandardAuditFile-Tax:PT_1.04_01")

            'Obter critério de número
            '/AuditFile/SourceDocuments/SalesInvoices/Invoice/InvoiceNo -> Nº do Documento
            xMasterNodes = mxmlProcFile.SelectNodes("//ab:Invoice", nameSpaceManager)
            For Each xRootNode As XmlNode In xMasterNodes
                For Each xChild As XmlNode In xRootNode.ChildNodes
                    ' Name includes any namespace prefix, so only unprefixed InvoiceNo elements
                    ' match, as in a SAF-T file with a default namespace.
                    If xChild.Name = "InvoiceNo" Then
                        row = table.NewRow
                        id = id + 1
                        row.Item("ID") = id.ToString
                        row.Item("FileName") = xChild.InnerText
                        row.Item("Estado") = 0
                        table.Rows.Add(row)
                        ' Only the first InvoiceNo of each invoice is used.
                        Exit For
                    End If
                Next
            Next
        Catch ex As Exception
            pResult.Tipo = Result.EnumResultType.Error
            pResult.Mensagem = "CustFile_SalesInvoiceToImport Erro: " & ex.Message
            If Not IsNothing(ex.InnerException) Then
                pResult.Mensagem = pResult.Mensagem & vbNewLine & ex.InnerException.Message
            End If
        End Try
        Return pResult
    End Function

    ''' <summary>
    ''' Fills the header from the selected Invoice nodes. When there are several, later nodes
    ''' overwrite the values of earlier ones.
    ''' </summary>
    Public Function CustFile_SalesInvoiceGetHeader(ByVal nodes As XmlNodeList, dh As VelvovoDocComHeader) As Result
        Dim pResult As New Result(Result.EnumResultType.Ok, "")
        Dim abTipo As String = String.Empty
        Dim pDataEmissao As DateTime
        Dim pValue As Double = 0

        Try
            dh.Origem = BaseXGCOApi.NextOrigemDocumento.Importacao

            For Each node As XmlNode In nodes
                For Each child As XmlNode In node.ChildNodes
                    Select Case child.Name
                        'Criar terceiro
                        Case "CustomerID"
                            dh.Terceiro = child.InnerText
                        Case "InvoiceDate"
                            ' The date is parsed with CDate and stored as text in dd-MM-yyyy form.
                            ' The loading and unloading dates start equal to the invoice date.
                            pDataEmissao = CDate(child.InnerText)
                            dh.Data = Format(pDataEmissao, "dd-MM-yyyy")
                            dh.DataCarga = dh.Data
                            dh.DataDescarga = dh.Data
                        Case "InvoiceNo"
                            dh.Processo = child.InnerText
                        Case "ShipTo"
                            For Each child0 As XmlNode In child.ChildNodes
                                Select Case child0.Name
                                    'carrega se não estiver vazio
                                    'Temos que estar com máscara de data correcta caso contrário dá erro de conversão...
                                    'E vamos usar a horaCarregamento como hora para saber se é horaDescarga ????
                                    Case "DeliveryDate"
                                        ' A DeliveryDate inside ShipTo replaces only the unloading
                                        ' date.
                                        pDataEmissao = CDate(child0.InnerText)
                                        dh.DataDescarga = Format(pDataEmissao, "dd-MM-yyyy")
                                    Case "Address"
                                        For Each child1 As XmlNode In child0.ChildNodes
                                            Select Case child1.Name
                                                ' "descarga"
                                                Case "AddressDetail"
                                                    dh.MoradaDescarga = child1.InnerText
                                                Case "City"
                                                    dh.LocalDescarga = child1.InnerText
                                                Case "PostalCode"
                                                    dh.CodigoPostalDescarga = child1.InnerText
                                                Case "Country"
                                                    dh.PaisDescarga = child1.InnerText
                                            End Select
                                        Next
                                End Select
                            Next
                        Case "ShipFrom"
                            'Ignora a informação para efeitos de centros de custo (por enquanto)
                        Case "InvoiceType"
                            abTipo = child.InnerText
                        Case "DocumentStatus"
                            For Each child0 As XmlNode In child.ChildNodes
                                Select Case child0.Name
                                    'Se Estado "A" - cancelar docs ja criados?
                                    Case "InvoiceStatus"
                                        ' Status "A" is what makes DocumentoPosProcessar delete
                                        ' the document created from this invoice.
                                        dh.SaftInvoiceStatus = child0.InnerText
                                End Select
                            Next
                        Case "DocumentTotals"
                            For Each child0 As XmlNode In child.ChildNodes
                                Select Case child0.Name
                                    Case "TaxPayable"
                                        pValue = 0
                                        ' Replacing "." with "," before parsing assumes the
                                        ' current culture uses a comma as the decimal separator,
                                        ' so "12.50" is read as 12,5. A value that cannot be
                                        ' parsed leaves 0.
                                        Double.TryParse(child0.InnerText.Replace(".", ","), pValue)
                                        dh.SaftDocTotTaxPayable = pValue
                                    Case "NetTotal"
                                        pValue = 0
                                        Double.TryParse(child0.InnerText.Replace(".", ","), pValue)
                                        dh.SaftDocTotNetTotal = pValue
                                    Case "GrossTotal"
                                        pValue = 0
                                        Double.TryParse(child0.InnerText.Replace(".", ","), pValue)
                                        dh.SaftDocTotGrossTotal = pValue
                                End Select
                            Next
                    End Select
                Next
            Next

            'Escolher, a partir das regras de equivalência de documentos, qual o documento destino, consoante
            'o valor existente no documento de origem, no parâmetro do valor booleano para saber se é devolução.
            dh.DataCarga = dh.Data
            ' The loading time is now plus 30 minutes, on the 24-hour clock: at 13:45 this
            ' yields "14:15".
            dh.HoraCarga = Format(DateAdd("n", 30, Now), "HH:mm")
            dh.TipoPreco = 6                'LIVRE (não é obrigatório preencher por hora é obrigatório preencher...
            dh.Moeda = "EUR"                'poderá vir valor para tratar
            dh.IVAIncluido = 0              '
            dh.SaidaDeStock = True
            dh.TipoMovimento = "S"

            Dim pDocEquival As VelvovoDocComKeyPar = Nothing
            ' The first rule whose origin type equals InvoiceType, ignoring case, wins. The origin
            ' series and sector are not compared. If no rule matches, the document is rejected
            ' with errNoEqvParaDoc.
            pDocEquival = mDocsEquival.Find(Function(x) x.Origem.TipoDocumento.ToUpper = abTipo.ToUpper)
            If IsNothing(pDocEquival) Then
                pResult.Tipo = Result.EnumResultType.Error
                pResult.Mensagem = String.Format(errNoEqvParaDoc, dh.Processo)
            Else
                dh.NumeracaoExterna = True
                dh.TipoDocumento = pDocEquival.Destino.TipoDocumento
                dh.Serie = pDocEquival.Destino.Serie
                dh.Sector = pDocEquival.Destino.Sector
                dh.Finaliza = pDocEquival.Destino.Finaliza

                ' The movement direction comes from the origin part of the rule and replaces the
                ' "S" set above.
                dh.TipoMovimento = pDocEquival.Origem.DirecaoMovimento
                dh.GeraMovContabilistico = pDocEquival.Destino.GeraMovContabilisticos
                'Usar último valor separado por "/" para processo
                Dim arrProcesso As String() = dh.Processo.Split("/")
                ' The document number is the last "/" segment of InvoiceNo, so "FT A/15" gives 15.
                ' A non-numeric last segment fails on assignment and ends in the catch below, and
                ' the document is not imported.
                dh.NossoNoDocumento = arrProcesso(arrProcesso.Length - 1)
            End If

            ' This is set again outside the rule branch, so it is True even when no rule matched.
            dh.NumeracaoExterna = True          'Para conseguir fazer conclusão de documentos depois
            dh.SaftAjustaTotais = True

        Catch ex As Exception
            pResult.Tipo = Result.EnumResultType.Error
            pResult.Mensagem = "CustFile_SalesInvoiceGetHeader Erro: " & ex.Message
            If Not IsNothing(ex.InnerException) Then
                pResult.Mensagem = pResult.Mensagem & vbNewLine & ex.InnerException.Message
            End If
        End Try

        Return pResult
    End Function

    Public Function CustFile_SalesInvoiceGetLines(ByVal nodes As XmlNodeList, ByVal d As VelvovoDocComercial) As Result
        'Response do method
        Dim pResult As New Result(Result.EnumResultType.Ok, "")

        'Table para processamento de dados temporário
        Dim table As New DataTable

        'Line counter
        Dim ln As Integer = 0

        'Line object
        Dim pLin As VelvovoDocComLine = Nothing

        Dim pResultLin As New Result(Result.EnumResultType.Ok, "")

        Dim pSeq As Integer = 0

        'Vars
        Dim pCodArtigo As String = String.Empty

        Dim pTextoLinha As String = String.Empty
        Dim pTextoExtra As String = String.Empty

        Dim pQuantidade As Double = 0
        'dim as decimal due to double loosing 0.01 cent
        Dim pValorPrecoPositivo As Decimal = 0
        Dim pTaxaIva As Double = 0
        'dim as decimal due to double loosing 0.01 cent
        Dim pValorPrecoNegativo As Decimal = 0

        ' The grouping list is split before the Try, so mExtraParam07 must not be Nothing, or the
        ' exception reaches the caller's handler. An empty string gives a single empty entry, and
        ' nothing is grouped. Entries have the form "@CODE,TARGET" and are separated by ";".
        Dim arrAgrupaArts As String() = mExtraParam07.Split(";")

        Try
            ' nodes holds the one Invoice that DocumentoParaImportar selected by its InvoiceNo.
            For Each node As Object In nodes

                For Each child As XmlNode In node.ChildNodes
                    Select Case child.Name

                        Case "Line"
                            ' All per-line values are reset here, so a Line missing an element
                            ' never inherits the previous line's value.
                            pSeq = 0
                            pCodArtigo = String.Empty
                            pTextoLinha = String.Empty
                            pTextoExtra = String.Empty

                            pQuantidade = 0
                            pValorPrecoPositivo = 0
                            pTaxaIva = 0

                            For Each child0 As XmlNode In child.ChildNodes
                                Select Case child0.Name
                                    Case "LineNumber"

                                        pSeq = 0
                                        Integer.TryParse(child0.InnerText, pSeq)

                                    Case "ProductCode"
                                        pCodArtigo = child0.InnerText
                                    Case "ProductDescription"

                                        pTextoLinha = child0.InnerText
                                    Case "Quantity"
                                        'valor unitário em que se decide se é positivo ou negativo
                                        Double.TryParse(child0.InnerText.Replace(".", ","), pQuantidade)
                                    Case "UnitOfMeasure"

                                    Case "UnitPrice"

                                    Case "TaxPointDate"

                                    Case "Description"
                                        pTextoExtra = child0.InnerText
                                    Case "CreditAmount"
                                        'total
                                        Decimal.TryParse(child0.InnerText.Replace(".", ","), pValorPrecoPositivo)
                                    Case "Tax"
                                        For Each TaxChild As XmlNode In child0.ChildNodes
                                            Select Case TaxChild.Name
                                                Case "TaxType"

                                                Case "TaxCountryRegion"

                                                Case "TaxCode"

                                                Case "TaxPercentage"
                                                    ' TaxPercentage is already a percentage, for example
                                                    ' 23.00, and is stored as it is, unlike the rate * 100
                                                    ' in CustFile_GetLines. It stays 0 when it cannot be
                                                    ' parsed.
                                                    Double.TryParse(TaxChild.InnerText.Replace(".", ","), pTaxaIva)
                                            End Select
                                        Next
                                    Case "SettlementAmount"

                                End Select
                            Next
                            'se o artigo tem o prefixo configurado como agrupável (exemplo "@"), então verifica se o artigo
                            'deve ser agrupado no artigo de "GASOLEO"
                            If Left(pCodArtigo, 1) = "@" Then

                                ' Takes the first grouping entry that starts with the line's code
                                ' and a comma, then removes "code," from it to leave the target
                                ' article. With mExtraParam07 "@G1,GASOLEO;@G2,GASOLEO" and code
                                ' "@G1", the line gets article "GASOLEO". Without such an entry the
                                ' code is kept.
                                Dim agrupa As String = Array.Find(arrAgrupaArts, Function(x) x.StartsWith(pCodArtigo & ","))
                                If Not IsNothing(agrupa) Then
                                    If agrupa.Length > 0 Then
                                        agrupa = agrupa.Replace(pCodArtigo & ",", "")
                                    End If
                                    If agrupa.Length > 0 Then
                                        pCodArtigo = agrupa
                                    End If
                                End If

                            End If

                            'Caso exista import de linha, insere If 
                            If pCodArtigo <> "" Then
                                ' An empty ProductCode adds no line at all. Code "0" becomes a
                                ' line without an article, followed by the Description text in
                                ' lines of at most 80 characters. Every other code becomes an
                                ' article line.
                                If pCodArtigo <> "0" Then
                                    'Insere a linha no documento
                                    ln = ln + 1
                                    pLin = New VelvovoDocComLine
                                    pLin.TipoDeLinha = 1
                                    pLin.LinhaDeContagem = ln
                                    pLin.Estado = 1
                                    pLin.Armazem = mExtraParam03
                                    pLin.UseDefaultDescricao = False            'Copia descrição do artigo
                                    pLin.UseDefaultPrecoUnitario = False        'Copia preço do artigo
                                    pLin.UseDefaultUnidade = True
                                    pLin.UseDefaultTaxaIva = False              'Copia a taxa de iva do artigo
                                    pLin.UseDefaultDesconto = False             'Copia a Percentagem de desconto

                                    'quando o código de atrigo não existe (ou seja, é 0, já existe criação automática
                                    pLin.NumeroDaLinha = pSeq
                                    pLin.NumeroOriginal = pLin.NumeroDaLinha

                                    'Atribui valores processador do header sobre o artigo/linha
                                    pLin.Artigo = pCodArtigo
                                    pLin.Descricao = pTextoLinha
                                    pLin.Quantidade = 1
                                    'se pDouValor for negativo, debita preço ao valor da linha, senão credita o valor da linha
                                    pLin.PrecoUnitario = CDbl(pValorPrecoPositivo)
                                    pLin.TaxaIva = pTaxaIva
                                    d.Lines.Add(pLin)
                                Else
                                    'o caso em que o código de artico é zero
                                    'usa uma linha de observações
                                    'a primeira linha inclui o código, depois não.. (analisar depois o serviço)
                                    'existe limite de 80 caracteres, logo... poderar ser preciso efectuar copias

                                    'Insere a linha no documento
                                    '1ª linha... com o codigo do artigo
                                    '2ª linha...
                                    'reduzir as instruçoes...
                                    'escrever apenas uma linha
                                    ln = ln + 1
                                    pLin = New VelvovoDocComLine
                                    pLin.TipoDeLinha = 1
                                    pLin.LinhaDeContagem = ln
                                    pLin.Estado = 1
                                    pLin.Armazem = mExtraParam03
                                    pLin.UseDefaultDescricao = False            'Copia descrição do artigo
                                    pLin.UseDefaultPrecoUnitario = False        'Copia preço do artigo
                                    pLin.UseDefaultUnidade = False
                                    pLin.UseDefaultTaxaIva = False              'Copia a taxa de iva do artigo
                                    pLin.UseDefaultDesconto = False             'Copia a Percentagem de desconto

                                    'quando o código de atrigo não existe (ou seja, é 0, já existe criação automática
                                    pLin.NumeroDaLinha = pSeq
                                    pLin.NumeroOriginal = pLin.NumeroDaLinha

                                    'Atribui valores processador do header sobre o artigo/linha
                                    pLin.Artigo = ""
                                    pLin.Descricao = pTextoLinha
                                    pLin.Quantidade = 1
                                    'se pDouValor for negativo, debita preço ao valor da linha, senão credita o valor da linha
                                    pLin.PrecoUnitario = CDbl(pValorPrecoPositivo)
                                    pLin.TaxaIva = pTaxaIva
                                    d.Lines.Add(pLin)

                                    ' Splits Description into lines of at most 80 characters, each
                                    ' with quantity, price and VAT at 0. A 170-character text
                                    ' gives lines of 80, 80 and 10 characters. All the pieces
                                    ' share the XML LineNumber in NumeroDaLinha, while
                                    ' LinhaDeContagem keeps counting.
                                    While pTextoExtra.Length > 0
                                        'Insere a linha no documento
                                        ln = ln + 1
                                        pLin = New VelvovoDocComLine
                                        pLin.TipoDeLinha = 1
                                        pLin.LinhaDeContagem = ln
                                        pLin.Estado = 1
                                        pLin.Armazem = mExtraParam03
                                        pLin.UseDefaultDescricao = False            'Copia descrição do artigo
                                        pLin.UseDefaultPrecoUnitario = False        'Copia preço do artigo
                                        pLin.UseDefaultUnidade = False
                                        pLin.UseDefaultTaxaIva = False              'Copia a taxa de iva do artigo
                                        pLin.UseDefaultDesconto = False             'Copia a Percentagem de desconto

                                        'quando o código de atrigo não existe (ou seja, é 0, já existe criação automática
                                        pLin.NumeroDaLinha = pSeq
                                        pLin.NumeroOriginal = pLin.NumeroDaLinha

                                        'Atribui valores processador do header sobre o artigo/linha
                                        pLin.Artigo = ""
                                        pLin.Descricao = Left(pTextoExtra, 80)
                                        pLin.Quantidade = 0
                                        pLin.PrecoUnitario = 0
                                        pLin.TaxaIva = 0
                                        d.Lines.Add(pLin)
                                        If pTextoExtra.Length > 80 Then
                                            pTextoExtra = Mid(pTextoExtra, 81)
                                        Else
                                            pTextoExtra = ""
                                        End If
                                    End While
                                End If
                            End If

                    End Select
                Next

            Next

        Catch ex As Exception
            pResult.Tipo = Result.EnumResultType.Error
            pResult.Mensagem = "CustFile_SalesInvoiceGetLines :: " & ex.Message
            If Not IsNothing(ex.InnerException) Then
                pResult.Mensagem = pResult.Mensagem & vbNewLine & ex.InnerException.Message
            End If
        End Try

        Return pResult
    End Function


    ''' <summary>
    ''' Merges all the given Customer nodes into one row; when an element repeats, the last value
    ''' wins. The table always gets exactly one row, with DBNull in every column whose element is
    ''' missing.
    ''' </summary>
    Public Function CustFile_CustomerGet(ByVal nodes As XmlNodeList, ByRef table As DataTable) As Result
        Dim pResult As New Result(Result.EnumResultType.Ok, "")

        Try
            table = New DataTable
            table.Columns.Add("Contacto", GetType(String))
            table.Columns.Add("Telefone", GetType(String))
            table.Columns.Add("Morada", GetType(String))
            table.Columns.Add("Localidade", GetType(String))
            table.Columns.Add("CodPostal", GetType(String))
            table.Columns.Add("Pais", GetType(String))
            table.Columns.Add("Nome", GetType(String))
            table.Columns.Add("NIF", GetType(String))


            Dim row As DataRow
            row = table.NewRow


            For Each node As XmlNode In nodes
                For Each child As XmlNode In node.ChildNodes
                    Select Case child.Name
                        Case "CustomerID"
                        Case "AccountID"
                        Case "CustomerTaxID"
                            ' NIF comes from CustomerTaxID and is the key CustFile_ValidarTerceiro
                            ' uses to find an existing client.
                            row.Item("NIF") = child.InnerText
                        Case "CompanyName"
                            row.Item("Nome") = child.InnerText
                        Case "BillingAddress"
                            For Each child0 As XmlNode In child.ChildNodes
                                Select Case child0.Name
                                    Case "AddressDetail"
                                        row.Item("Morada") = child0.InnerText
                                    Case "City"
                                        row.Item("Localidade") = child0.InnerText
                                    Case "PostalCode"
                                        row.Item("CodPostal") = child0.InnerText
                                    Case "Country"
                                        row.Item("Pais") = child0.InnerText
                                End Select
                            Next
                        Case "ShipToAddress"
                            For Each child0 As XmlNode In child.ChildNodes
                                Select Case child0.Name
                                    Case "AddressDetail"
                                    Case "City"
                                    Case "PostalCode"
                                    Case "Country"
                                End Select
                            Next

                        Case "SelfBillingIndicator"
                    End Select
                Next
            Next

            table.Rows.Add(row)

        Catch ex As Exception
            pResult.Tipo = Result.EnumResultType.Error
            pResult.Mensagem = "CustFile_CustomerGet Erro: " & ex.Message
            If Not IsNothing(ex.InnerException) Then
                pResult.Mensagem = pResult.Mensagem & vbNewLine & ex.InnerException.Message
            End If
        End Try

        Return pResult
    End Function


    ''' <summary>
    ''' Expects a table without columns, since it adds them itself; a reused table would fail on
    ''' duplicate column names. The paths are unqualified, so Item and TextCancelation elements in a
    ''' namespace are not selected.
    ''' </summary>
    Private Function CustFile_ProcessaXml(ByVal xmlProcFile As XmlDocument, ByRef table As DataTable) As Result
        Dim pResult As New Result(Result.EnumResultType.Ok, "")
        Try
            Dim nodes As XmlNodeList
            Dim node As XmlNode
            Dim child1 As XmlNode
            Dim child2 As XmlNode
            Dim attr As XmlAttribute
            Dim child As XmlNode
            Dim seq As Integer = 0
            'Cria estrutura de processamento carregada com detał
            'Criação de cursor de processamento Documento
            'Accao BAK

            table.Columns.Add("Seq", GetType(Integer))
            table.Columns.Add("type", GetType(String))
            table.Columns.Add("id", GetType(String))
            table.Columns.Add("idSource", GetType(String))
            table.Columns.Add("ItemKind", GetType(String))
            table.Columns.Add("ItemName", GetType(String))
            table.Columns.Add("Name", GetType(String))
            table.Columns.Add("Value", GetType(String))
            table.Columns.Add("DisplayNumber", GetType(String))
            table.Columns.Add("PrNet", GetType(Double))
            table.Columns.Add("PrGross", GetType(Double))
            table.Columns.Add("PrTaxVal", GetType(Double))
            table.Columns.Add("PrTaxRate", GetType(Double))
            table.Columns.Add("PlainText", GetType(String))
            Dim row As DataRow

            ' BasketItems
            nodes = xmlProcFile.SelectNodes("//Invoice/Item")
            For Each node In nodes
                row = table.NewRow
                row.Item("id") = ""
                row.Item("idSource") = ""
                row.Item("PlainText") = ""
                'Inserir linha
                For Each child In node.ChildNodes
                    '//Invoice/BasketItems/BasketItem/BasketItemData
                    If child.Name = "ItemData" Then
                        'id, idSource and type
                        For Each attr In child.Attributes
                            ' Reads the id, idSource and type attributes. An item without ItemData
                            ' keeps a DBNull type and is never selected by CustFile_GetLines.
                            Select Case attr.Name
                                Case "idSource"
                                    row.Item("idSource") = child.Attributes("idSource").Value
                                Case "id"
                                    row.Item("id") = child.Attributes("id").Value
                                Case "type"
                                    row.Item("type") = child.Attributes("type").Value
                            End Select
                        Next
                        'BasketItemKind, BasketItemName, Pricing, Discounts (SEQ)
                        For Each child1 In child.ChildNodes
                            Select Case child1.Name
                                Case "ItemKind"
                                    row.Item("ItemKind") = child1.InnerText
                                Case "ItemName"
                                    row.Item("ItemName") = child1.InnerText
                                Case "Pricing"
                                    For Each child2 In child1.ChildNodes
                                        Select Case child2.Name
                                            Case "PriceNet"
                                                ' Double.Parse throws on any price that cannot be
                                                ' read, which fails the whole item table. The "." to
                                                ' "," swap assumes a comma decimal separator.
                                                row.Item("PrNet") = Double.Parse(child2.InnerText.Replace(".", ","))
                                            Case "PriceGross"
                                                row.Item("PrGross") = Double.Parse(child2.InnerText.Replace(".", ","))
                                            Case "TaxValue"
                                                row.Item("PrTaxVal") = Double.Parse(child2.InnerText.Replace(".", ","))
                                            Case "TaxRate"
                                                row.Item("PrTaxRate") = Double.Parse(child2.InnerText.Replace(".", ","))
                                        End Select
                                    Next
                                Case "DisplayNumber"
                                    row.Item("DisplayNumber") = child1.InnerText
                                Case "Property"
                                    For Each child2 In child1.ChildNodes
                                        Select Case child2.Name
                                            Case "Name"
                                                ' Each Name/Value pair appends "Name: Value|", for
                                                ' example "Cor: Azul|". CustFile_PlainText later
                                                ' splits the text on "|".
                                                row.Item("PlainText") = row.Item("PlainText") & child2.InnerText
                                            Case "Value"
                                                row.Item("PlainText") = row.Item("PlainText") & ": " & child2.InnerText & "|"
                                        End Select
                                    Next
                            End Select
                        Next
                    End If
                Next
                seq = seq + 1
                row.Item("Seq") = seq
                table.Rows.Add(row)
            Next

            nodes = xmlProcFile.SelectNodes("//Invoice/TextCancelation")
            For Each node In nodes
                row = table.NewRow
                row.Item("id") = ""
                row.Item("idSource") = ""
                row.Item("PlainText") = ""
                row.Item("type") = "TextCancelation"
                'Inserir linha
                For Each child In node.ChildNodes
                    Select Case child.Name
                        Case "Plain"
                            row.Item("PlainText") = child.InnerText
                        Case Else
                    End Select
                Next
                ' Cancellation entries with an empty Plain are dropped and take no Seq number.
                If row.Item("PlainText") <> "" Then
                    seq = seq + 1
                    row.Item("Seq") = seq
                    table.Rows.Add(row)
                End If
            Next


        Catch ex As Exception
            pResult.Tipo = Result.EnumResultType.Error
            pResult.Mensagem = "CustFile_ProcessaXml Erro: " & ex.Message
            If Not IsNothing(ex.InnerException) Then
                pResult.Mensagem = pResult.Mensagem & vbNewLine & ex.InnerException.Message
            End If
        End Try

        Return pResult
    End Function

    ''' <summary>
    ''' Fills a header from another, unqualified Invoice layout. Unlike the SAF-T header,
    ''' NumeracaoExterna is False here.
    ''' </summary>
    Public Function CustFile_GetHeader(ByVal xmlProcFile As XmlDocument, ByVal dh As VelvovoDocComHeader) As Result
        Dim pResult As New Result(Result.EnumResultType.Ok, "")

        Try


            dh.Origem = BaseXGCOApi.NextOrigemDocumento.Importacao
            'Processo de leitura do XML.
            Dim node As XmlNode
            'Preencher dados do Cliente... ()
            node = xmlProcFile.SelectSingleNode("//Invoice/TaxNumberCustomer/TaxNumber")
            If Not IsNothing(node) Then
                dh.NumeroContribuinte = node.InnerText
                ' Removes every ": ", so ": 123456789" becomes "123456789".
                dh.NumeroContribuinte = dh.NumeroContribuinte.Replace(": ", "")
            End If
            node = xmlProcFile.SelectSingleNode("//Invoice/CustomerNumber/CustomerNumberValue")
            If Not IsNothing(node) Then
                dh.Terceiro = node.InnerText
            End If
            node = xmlProcFile.SelectSingleNode("//Invoice/PaymentMethod/PaymentMethodId")
            If Not IsNothing(node) Then
                dh.ModoDePagamento = node.InnerText
            End If

            '//Invoice/DateInvoice/Date
            'transformar com cdate para outra máscara
            node = xmlProcFile.SelectSingleNode("//Invoice/DateInvoice/Date")
            If Not IsNothing(node) Then
                dh.Data = Format(CDate(node.InnerText), "dd-MM-yyyy")
                dh.DataCarga = dh.Data
                dh.DataDescarga = dh.Data
            End If
            node = xmlProcFile.SelectSingleNode("//Invoice/InvoiceNumber/InvoiceNumberValue")
            If Not IsNothing(node) Then
                dh.Processo = node.InnerText
            End If
            '//Invoice/InvoiceNumberSource/InvoiceNumberSourceValue
            'Ir buscar ao ficheiro o nº de documento origem
            node = xmlProcFile.SelectSingleNode("//Invoice/InvoiceNumberSource/InvoiceNumberSourceValue")
            If Not IsNothing(node) Then
                dh.DocReference = node.InnerText
            End If

            dh.Reason = "  "

            'Preenche com dados de Descarga
            '//Invoice/DeliveryAddress/
            node = xmlProcFile.SelectSingleNode("//Invoice/AddressInvoice/Address/Country")
            If Not IsNothing(node) Then
                dh.PaisDescarga = node.InnerText
            End If
            Dim moraDescarga1 As String = String.Empty
            node = xmlProcFile.SelectSingleNode("//Invoice/AddressInvoice/Address/Street")
            If Not IsNothing(node) Then
                moraDescarga1 = node.InnerText
            End If
            Dim moraDescarga2 As String = String.Empty
            node = xmlProcFile.SelectSingleNode("//Invoice/AddressInvoice/Address/HouseNumber")
            If Not IsNothing(node) Then
                moraDescarga2 = node.InnerText
            End If
            ' Street and house number are joined with a space, leaving a single space when both
            ' are missing.
            dh.MoradaDescarga = moraDescarga1 & " " & moraDescarga2


            node = xmlProcFile.SelectSingleNode("//Invoice/AddressInvoice/Address/PostCode")
            If Not IsNothing(node) Then
                dh.CodigoPostalDescarga = node.InnerText
            End If
            node = xmlProcFile.SelectSingleNode("//Invoice/AddressInvoice/Address/City")
            If Not IsNothing(node) Then
                dh.LocalDescarga = node.InnerText
            End If

            Dim ab_type As String = String.Empty
            node = xmlProcFile.SelectSingleNode("//Invoice/Meta/DocumentType")
            If Not IsNothing(node) Then
                ab_type = node.InnerText
            End If

            dh.DataCarga = dh.Data
            dh.HoraCarga = Format(DateAdd("n", 30, Now), "hh:mm")
            dh.TipoPreco = 6                'LIVRE (não é obrigatório preencher por hora é obrigatório preencher...
            dh.Moeda = "EUR"                'poderá vir valor para tratar
            dh.IVAIncluido = 0              '
            dh.SaidaDeStock = True
            dh.TipoMovimento = "S"

            Dim pDocEquival As VelvovoDocComKeyPar = Nothing
            ' Uses the same rule lookup as the SAF-T header, keyed by Meta/DocumentType.
            pDocEquival = mDocsEquival.Find(Function(x) x.Origem.TipoDocumento.ToUpper = ab_type.ToUpper)
            If IsNothing(pDocEquival) Then
                pResult.Tipo = Result.EnumResultType.Error
                pResult.Mensagem = String.Format(errNoEqvParaDoc, dh.ExternalId)
            Else
                dh.NumeracaoExterna = False
                dh.TipoDocumento = pDocEquival.Destino.TipoDocumento
                dh.Serie = pDocEquival.Destino.Serie
                dh.Sector = pDocEquival.Destino.Sector
                dh.Finaliza = pDocEquival.Destino.Finaliza

                dh.TipoMovimento = pDocEquival.Origem.DirecaoMovimento
                dh.GeraMovContabilistico = pDocEquival.Destino.GeraMovContabilisticos
            End If

        Catch ex As Exception
            pResult.Tipo = Result.EnumResultType.Error
            pResult.Mensagem = "CustFile_GetHeader Erro: " & ex.Message
            If Not IsNothing(ex.InnerException) Then
                pResult.Mensagem = pResult.Mensagem & vbNewLine & ex.InnerException.Message
            End If
        End Try

        Return pResult
    End Function

#End Region


#Region "Herramientas"

    ''' <summary>
    ''' Procura documento, pelo ID, na tabela de documentos a importar.
    ''' </summary>
    ''' <param name="id">Chave de codificação do processo comercial.</param>
    ''' <returns>Um objecto DataRow se encontrado ou Nothing se não encontrado.</returns>
    ''' <remarks></remarks>
    Private Function DocToImportFindById(ByVal id As String) As DataRow
        Dim pFound As DataRow = Nothing
        Dim ii As Integer
        ' DataTable column names are not case-sensitive, so "Id" finds the ID column.
        Dim pCond As String = "Id ='" & id & "'"
        Dim pFoundArray As DataRow()

        'Procura documento na lista
        pFoundArray = mDocToImport.Select(pCond)
        ' Returns the first match or Nothing. The IDs generated by CustFile_SalesInvoiceToImport
        ' are unique.
        For ii = 0 To pFoundArray.GetUpperBound(0)
            pFound = pFoundArray(ii)
            Exit For    'Só deverá retornar 1
        Next

        Return pFound
    End Function

    ''' <summary>
    ''' Inicializa Gestao Comercial XGCO e API de Stock
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ApiInicializar() As Result
        Dim pResult As Result = Nothing

        ' An API object left from an earlier open is reused.
        If IsNothing(mApiXGCO) Then
            mApiXGCO = New BaseXGCOApi
        End If

        ' The version is fixed before Inicializar is called.
        mApiXGCO.VersaoGestaoEmpresarial = BaseXGCOApi.VersoesGestaoEmpresarial.VERSAO_2016

        'REALMENTE MUITO BIZARRO ESTE PARAMETROS SEGUIDOS da mesma coisa...
        pResult = mApiXGCO.Inicializar(mXGCOPercWin, mXGCOPercLog, mXGCOEmpresa, mXGCOLogin, mXGCOPassword, mXGCOLoginAlt, mXGCOPasswordAlt)

        Return pResult
    End Function

    ''' <summary>
    ''' Termina sessões de Gestao Comercial XGCO e API de Stock
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ApiFinalizar() As Result
        Dim pResult As New Result(Result.EnumResultType.Ok, "")
        mApiXGCO.Terminar()
        Return pResult
    End Function

    ''' <summary>
    ''' Liberta estruturas específicas entre documentos.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function LibertarEstruturasEntreDocumentos() As Result
        Dim pResult As New Result(Result.EnumResultType.Ok, "")

        'Liberta documento original
        If Not IsNothing(mDocOriginal) Then
            ' Releasing the original document goes through mDocCom, so mDocCom must exist whenever
            ' mDocOriginal is set.
            mDocCom.Release(mDocOriginal)
        End If

        'Liberta datatable de CpLivres do doc original
        If Not IsNothing(mDocOriginalCpLiv) Then
            mDocOriginalCpLiv.Clear()
            mDocOriginalCpLiv.Dispose()
        End If

        If Not IsNothing(mDocOriginalLines) Then
            mDocOriginalLines.Clear()
            mDocOriginalLines.Dispose()
        End If

        Return pResult
    End Function

    ''' <summary>
    ''' Liberta estruturas específicas entre execuções do processo de importação.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function LibertarEstruturasEntreExecucoes() As Result
        'Result de retorno
        Dim pResult As New Result(Result.EnumResultType.Ok, "")

        'Clean-Up de memória para classes com estrutura de Conexão

        Return pResult
    End Function

#End Region

End Class

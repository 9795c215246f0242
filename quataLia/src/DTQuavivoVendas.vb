Imports System.IO
Imports velvovoGcoConnector2022
Imports velvovoKernel2022
Imports velvovoKernel2022.Result

Public Class DTQuavivoVendas
    Implements IDataProvider

    ' Constantes de erros tipificados.
    ' ++++++++++++++++++++++++++++++++
    Private Const errCodBarrasSemArtigo As String = "Código de Barras < {0] > sem artigo associado. Na linha {1} do ficheiro de Contagens"
    ''' <summary>
    ''' These texts are format strings: {0} is the offending value and {1}, where present, is the
    ''' line number. CustFile_ValidaLinhas, DocumentoPosProcessar and the id lookups fill them.
    ''' </summary>
    Private Const errLocalNaoExiste As String = "O Local < {0} > indicado na linha {1} do ficheiro de Contagens, não existe."
    Private Const errLocalDestinoNaoExiste As String = "O Local Destino < {0} > indicado na linha {1} do ficheiro de Contagens, não existe."
    Private Const errNaoComposto As String = "O artigo < {0} > indicado na linha {1} do ficheiro de Contagens, é um composto."
    ''' <summary>
    ''' Filled with the id when DocToImportFindById finds no listing row for it.
    ''' </summary>
    Private Const errDocIdInvalido As String = "Não existe documento com o Identificador < {0} >."
    Private Const errDocOrigId As String = "Surgiram problemas ao extrair identificação do documento original."
    Private Const errNoValidLines As String = "Ficheiro de leituras < {0} > sem linhas válidas."
    Private Const errNoStock As String = "Artigo < {0} > indicado na linha {1}, sem existência suficiente {2}."
    ''' <summary>
    ''' DocumentoPosProcessar fills this with the line quantity, the article, the order's remaining
    ''' total for that article, then the order's type, number, series and year.
    ''' </summary>
    Private Const errNoQntSuficiente As String = "A quantidade {0} importada do artigo {1}, é superior á quantidade {2} existente no documento {3}-{4}-{5}-{6}."
    Private Const errNoArtigo As String = "Artigo < {0} > indicado na linha {1}, não existe no documento origem."
    ''' <summary>
    ''' Filled with the document's ExternalId when no equivalence is found for it.
    ''' </summary>
    Private Const errNoEqvParaDoc As String = "Documento com ID {0} não tem documento de equivalência. Não foi processado."

    ' Declaração de local variables com as "Properties" da class
    ' ++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
    Dim mBook As String
    ''' <summary>
    ''' The folder whose top level DocumentosParaImportar scans. mInitialCatalog, set through
    ''' InitialCatalog, is the wildcard pattern passed to that scan.
    ''' </summary>
    Dim mDataSource As String
    Dim mInitialCatalog As String
    Dim mUser As String
    Dim mPassword As String
    Dim mBDServer As String
    Dim mBDDataBase As String
    Dim mBDUser As String
    Dim mBDPassword As String
    Dim mXGCOPercWin As String
    Dim mXGCOPercLog As String
    Dim mXGCOEmpresa As String
    Dim mXGCOLogin As String
    Dim mXGCOPassword As String
    Dim mXGCOLoginAlt As String
    Dim mXGCOPasswordAlt As String
    ''' <summary>
    ''' This code plays three roles: the Terceiro forced onto the header in DocumentoImportar, the
    ''' customer copied as a template by CustFile_CriarCliente, and the article copied by
    ''' CustFile_CriarArtigo. Creations therefore succeed only if it exists both as a customer code
    ''' and as an article code.
    ''' </summary>
    Dim mExtraParam01 As String
    ''' <summary>
    ''' The destination spec read by CustFile_DocACriar as five comma-separated fields: type,
    ''' series, sector, then S/N flags for finalise and print, e.g. "GT,2,A,S,N".
    ''' </summary>
    Dim mExtraParam02 As String
    ''' <summary>
    ''' The warehouse written into every line built from P records. CustFile_ValidaLinhas later
    ''' replaces it with the warehouse of the matching original order line.
    ''' </summary>
    Dim mExtraParam03 As String
    Dim mExtraParam04 As String
    Dim mExtraParam05 As String
    Dim mExtraParam06 As String
    Dim mExtraParam07 As String
    Dim mExtraParam08 As String
    Dim mExtraParam09 As String
    Dim mExtraParam10 As String
    Dim mExtraParam11 As String

    ' Variáveis de uso global
    ' +++++++++++++++++++++++
    Dim mApiXGCO As BaseXGCOApi
    ''' <summary>
    ''' Rebuilt on each read of DocumentosParaImportar. DocToImportFindById resolves every id
    ''' against the latest listing, so the listing must have been read before any per-document
    ''' member runs.
    ''' </summary>
    Dim mDocToImport As DataTable
    ''' <summary>
    ''' Filled by the DocumentosEquivalencias setter. CustFile_LoadToVelvovoDoc takes the
    ''' destination type, series, sector and Finaliza flag from the pair whose origin type matches
    ''' the file's T record.
    ''' </summary>
    Dim mDocsEquival As New List(Of VelvovoDocComKeyPar)
    ''' <summary>
    ''' Bound to mApiXGCO and recreated each time an original is loaded. DocumentoImportar reuses it
    ''' to insert, DocumentoPosProcessar to release and DocumentoCancelarProcessamento to delete.
    ''' </summary>
    Dim mDocCom As DocumentoComercial = Nothing
    ''' <summary>
    ''' The late-bound order returned by mDocCom.Load. Its Cab and Cliente members are read by name,
    ''' so a member mismatch only surfaces at run time.
    ''' </summary>
    Dim mDocOriginal As Object
    ''' <summary>
    ''' The original order's lines, loaded in DocumentoPreProcessar. CustFile_ValidaLinhas needs
    ''' them for its article check, and DocumentoImportar passes them to InsertFromVelvovoDoc.
    ''' </summary>
    Dim mDocOriginalLines As DataTable
    Dim mDocOriginalCpLiv As DataTable
    ''' <summary>
    ''' Cleared at the start of each DocumentoParaImportar and set only after DocumentoPosProcessar
    ''' has written the reduced order quantities. It gates the check that marks the order as
    ''' converted.
    ''' </summary>
    Dim mAlterouLinhasOriginal As Boolean = False
    ''' <summary>
    ''' Created in ConnectionsOpen; SysLog dereferences it, so ConnectionsOpen must run first.
    ''' </summary>
    Dim mSysLog As Logger = Nothing

    ''' <summary>
    ''' Like every property below, only the setter does work, storing the value in the matching m
    ''' field. The Get block is empty, so reading returns Nothing and the values are used only
    ''' through the fields.
    ''' </summary>
    Public Property ExtraParam01 As String Implements IDataProvider.ExtraParam01
        Get
        End Get
        Set(value As String)
            mExtraParam01 = value
        End Set
    End Property

    Public Property ExtraParam02 As String Implements IDataProvider.ExtraParam02
        Get
        End Get
        Set(value As String)
            mExtraParam02 = value
        End Set
    End Property

    Public Property ExtraParam03 As String Implements IDataProvider.ExtraParam03
        Get
        End Get
        Set(value As String)
            mExtraParam03 = value
        End Set
    End Property

    Public Property ExtraParam04 As String Implements IDataProvider.ExtraParam04
        Get
        End Get
        Set(value As String)
            mExtraParam04 = value
        End Set
    End Property

    Public Property ExtraParam05 As String Implements IDataProvider.ExtraParam05
        Get
        End Get
        Set(value As String)
            mExtraParam05 = value
        End Set
    End Property

    Public Property ExtraParam06 As String Implements IDataProvider.ExtraParam06
        Get
        End Get
        Set(value As String)
            mExtraParam06 = value
        End Set
    End Property

    Public Property ExtraParam07 As String Implements IDataProvider.ExtraParam07
        Get
        End Get
        Set(value As String)
            mExtraParam07 = value
        End Set
    End Property

    Public Property ExtraParam08 As String Implements IDataProvider.ExtraParam08
        Get
        End Get
        Set(value As String)
            mExtraParam08 = value
        End Set
    End Property

    Public Property ExtraParam09 As String Implements IDataProvider.ExtraParam09
        Get
        End Get
        Set(value As String)
            mExtraParam09 = value
        End Set
    End Property

    Public Property ExtraParam10 As String Implements IDataProvider.ExtraParam10
        Get
        End Get
        Set(value As String)
            mExtraParam10 = value
        End Set
    End Property

    Public Property ExtraParam11 As String Implements IDataProvider.ExtraParam11
        Get
        End Get
        Set(value As String)
            mExtraParam11 = value
        End Set
    End Property

    Public Property Book As String Implements IDataProvider.Book
        Get
        End Get
        Set(value As String)
            mBook = value
        End Set
    End Property

    Public Property DataSource As String Implements IDataProvider.DataSource
        Get
        End Get
        Set(value As String)
            mDataSource = value
        End Set
    End Property

    ''' <summary>
    ''' Returns a fresh table of the .txt files in the folder, with only ID and FileName filled. The
    ''' same table is kept in mDocToImport for later id lookups.
    ''' </summary>
    Public ReadOnly Property DocumentosParaImportar As DataTable Implements IDataProvider.DocumentosParaImportar
        Get
            Dim ix As Integer = 0

            mDocToImport = BuildDocumentsList()

            ' Only the top level is searched, with mInitialCatalog as the name pattern.
            For Each cFile In My.Computer.FileSystem.GetFiles(mDataSource, FileIO.SearchOption.SearchTopLevelOnly, mInitialCatalog)
                ' The counter rises for every file the pattern returns, not only the ones kept, so
                ' ids can have gaps: if a.csv then b.txt are returned, b.txt gets id "2". Ids
                ' follow the order in which names are returned, so the same file can get another
                ' id on a later listing.
                ix += 1
                ' The extension test is on the last three characters and ignores case, so "x.TXT"
                ' is kept. Files renamed to end in _PROC or _BAK are left out, so files already
                ' taken do not reappear.
                If UCase(Microsoft.VisualBasic.Right(cFile, 3)) = "TXT" Then mDocToImport.Rows.Add(ix.ToString, cFile)

            Next
            Return mDocToImport
        End Get
    End Property

    Public ReadOnly Property DocumentosTodos As DataTable Implements IDataProvider.DocumentosTodos
        Get
        End Get
    End Property

    Public Property InitialCatalog As String Implements IDataProvider.InitialCatalog
        Get
        End Get
        Set(value As String)
            mInitialCatalog = value
        End Set
    End Property

    Public Property Password As String Implements IDataProvider.Password
        Get
        End Get
        Set(value As String)
            mPassword = value
        End Set
    End Property

    Public Property User As String Implements IDataProvider.User
        Get
        End Get
        Set(value As String)
            mUser = value
        End Set
    End Property

    Public Property XGCOPercWin As String Implements IDataProvider.XGCOPercWin
        Get
        End Get
        Set(value As String)
            mXGCOPercWin = value
        End Set
    End Property

    Public Property XGCOPercLog As String Implements IDataProvider.XGCOPercLog
        Get
        End Get
        Set(value As String)
            mXGCOPercLog = value
        End Set
    End Property

    Public Property XGCOEmpresa As String Implements IDataProvider.XGCOEmpresa
        Get
        End Get
        Set(value As String)
            mXGCOEmpresa = value
        End Set
    End Property

    Public Property XGCOLogin As String Implements IDataProvider.XGCOLogin
        Get
        End Get
        Set(value As String)
            mXGCOLogin = value
        End Set
    End Property

    Public Property XGCOPassword As String Implements IDataProvider.XGCOPassword
        Get
        End Get
        Set(value As String)
            mXGCOPassword = value
        End Set
    End Property

    Public Property XGCOLoginAlt As String Implements IDataProvider.XGCOLoginAlt
        Get
        End Get
        Set(value As String)
            mXGCOLoginAlt = value
        End Set
    End Property

    Public Property XGCOPasswordAlt As String Implements IDataProvider.XGCOPasswordAlt
        Get
        End Get
        Set(value As String)
            mXGCOPasswordAlt = value
        End Set
    End Property

    Public Property BDServer As String Implements IDataProvider.BDServer
        Get
        End Get
        Set(value As String)
            mBDServer = value
        End Set
    End Property

    Public Property BDDataBase As String Implements IDataProvider.BDDataBase
        Get
        End Get
        Set(value As String)
            mBDDataBase = value
        End Set
    End Property

    Public Property BDUser As String Implements IDataProvider.BDUser
        Get
        End Get
        Set(value As String)
            mBDUser = value
        End Set
    End Property

    Public Property BDPassword As String Implements IDataProvider.BDPassword
        Get
        End Get
        Set(value As String)
            mBDPassword = value
        End Set
    End Property

    ''' <summary>
    ''' Each entry is parsed as "origin;destination". Origin is type,series,sector,direction and
    ''' destination is type,series,sector,finalise,print,accounting. For example,
    ''' "FT,1,A,S;GT,,B,S,N,S" gives origin FT/1/A/S and destination GT with series 0, with Finaliza
    ''' and GeraMovContabilisticos turned on and Imprime left as it was.
    ''' </summary>
    Public Property DocumentosEquivalencias As String() Implements IDataProvider.DocumentosEquivalencias
        Get
        End Get
        Set(value As String())
            Dim vals() As String
            Dim valsOrig() As String
            Dim valsDest() As String
            Dim ix As Integer = 0
            Dim oItem As velvovoGcoConnector2022.VelvovoDocComKeyPar = Nothing

            ' The list is replaced, not merged. If an entry throws, the entries before it stay
            ' loaded and the rest are not read.
            mDocsEquival.Clear()

            For Each m In value
                ' Empty entries are skipped but still counted by ix, so the number in an error
                ' message is the entry's position in the array, starting at 0.
                If m <> "" Then
                    vals = m.Split(";")
                    If vals.Length <> 2 Then Throw New Exception("Conjunto " & ix.ToString & " de equivalência de documentos está mal definido.")
                    valsOrig = vals(0).Split(",")
                    valsDest = vals(1).Split(",")
                    If valsOrig.Length <> 4 Then Throw New Exception("Documento origem do Conjunto " & ix.ToString & " de equivalência de documentos está mal definido.")
                    If valsDest.Length <> 6 Then Throw New Exception("Documento destino do Conjunto " & ix.ToString & " de equivalência de documentos está mal definido.")
                    oItem = New VelvovoDocComKeyPar
                    oItem.Origem.TipoDocumento = valsOrig(0).Trim.ToUpper
                    ' A blank series becomes 0, which CustFile_Equivalencia uses as its fallback
                    ' match when no entry has the exact series.
                    oItem.Origem.Serie = IIf(valsOrig(1).Trim = "", 0, valsOrig(1).Trim)
                    oItem.Origem.Sector = valsOrig(2).Trim.ToUpper
                    oItem.Origem.DirecaoMovimento = valsOrig(3).ToUpper.Trim
                    oItem.Destino.TipoDocumento = valsDest(0).Trim.ToUpper
                    oItem.Destino.Serie = IIf(valsDest(1).Trim = "", 0, valsDest(1).Trim)
                    oItem.Destino.Sector = valsDest(2).Trim.ToUpper
                    ' Only "S", in any case, turns a flag on; "N", blank or any other text leaves
                    ' it untouched.
                    If valsDest(3).Trim.ToUpper = "S" Then oItem.Destino.Finaliza = True
                    If valsDest(4).Trim.ToUpper = "S" Then oItem.Destino.Imprime = True
                    If valsDest(5).Trim.ToUpper = "S" Then oItem.Destino.GeraMovContabilisticos = True
                    mDocsEquival.Add(oItem)
                End If
                ix += 1
            Next
        End Set
    End Property

    ''' <summary>
    ''' Marks a listed file as taken by renaming it with a _PROC suffix in the same folder.
    ''' CustFile_LoadToVelvovoDoc opens the file under that suffixed name, so this call must come
    ''' before DocumentoParaImportar.
    ''' </summary>
    Public Function DocumentoEmProcessamento(id As String) As Result Implements IDataProvider.DocumentoEmProcessamento
        Dim res As Result = New Result
        Dim row As DataRow = Nothing
        Dim sParts() As String

        Try
            row = DocToImportFindById(id)
            If Not IsNothing(row) Then
                ' RenameFile takes a bare new name, so only the last path segment is kept:
                ' \in\a.txt becomes a.txt_PROC inside \in.
                sParts = Split(row(1), IO.Path.DirectorySeparatorChar)
                My.Computer.FileSystem.RenameFile(row("FileName"), sParts(UBound(sParts)) & "_PROC")
            Else
                res.Tipo = EnumResultType.Falha
                res.Mensagem = String.Format(errDocIdInvalido, id)
            End If
        Catch ex As Exception
            res.Tipo = EnumResultType.Falha
            res.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then res.Mensagem &= vbNewLine & ex.InnerException.Message
        End Try

        Return res
    End Function

    ''' <summary>
    ''' Builds the document for one listed file. It derives the original order key from the file
    ''' name, loads that order into mDocOriginal, then reads the file into header and lines. Every
    ''' failure is carried in res.Res rather than thrown.
    ''' </summary>
    Public Function DocumentoParaImportar(id As String) As VelvovoDocComercial Implements IDataProvider.DocumentoParaImportar
        Dim res As VelvovoDocComercial = New VelvovoDocComercial
        Dim resFile As Result = New Result
        Dim row As DataRow = Nothing
        ' Reset per document so that a flag left by the previous document's post-processing cannot
        ' trigger the converted-order update for this one.
        mAlterouLinhasOriginal = False

        Try
            row = DocToImportFindById(id)
            If IsNothing(row) Then
                resFile.Tipo = EnumResultType.Falha
                resFile.Mensagem = String.Format(errDocIdInvalido, id)
            End If

            ' Set even on failure, so later calls such as DocumentoCancelarProcessamento can still
            ' find the listing row by this id.
            res.Header.ExternalId = id

            ' Every check here tests for Sucesso on a Result that this method only ever sets to
            ' Falha, so the flow relies on New Result starting as Sucesso.
            If resFile.Tipo = EnumResultType.Sucesso Then
                ' The key comes purely from character positions in the file name; see
                ' CustFile_GetDocOriginal.
                Dim ocKey As VelvovoDocComKey = CustFile_GetDocOriginal(row("FileName"))
                If ocKey.Tipo = EnumResultType.Sucesso Then
                    res.DocsOriginais.Add(ocKey)
                    ' This file's own order, whose header CustFile_LoadToVelvovoDoc copies.
                    mDocCom = New DocumentoComercial(mApiXGCO)
                    ' resFile is handed to Load, and whatever state it holds afterwards decides
                    ' whether the file is read at all.
                    mDocOriginal = mDocCom.Load(ocKey.TipoDocumento, ocKey.Numero, ocKey.Serie, ocKey.Ano, resFile)
                Else
                    resFile.Tipo = EnumResultType.Falha
                    resFile.Mensagem = errDocOrigId & vbNewLine & ocKey.Mensagem
                End If
            End If

            ' Reads the _PROC-suffixed file, so DocumentoEmProcessamento must already have renamed
            ' it. The returned Result replaces resFile.
            If resFile.Tipo = EnumResultType.Sucesso Then resFile = CustFile_LoadToVelvovoDoc(row("Filename"), res)

            If resFile.Tipo = EnumResultType.Sucesso Then
                ' Reading can succeed with no P records at all; such a file is reported as having
                ' no valid lines.
                If res.Lines.Count = 0 Then
                    resFile.Tipo = EnumResultType.Falha
                    resFile.Mensagem = String.Format(errNoValidLines, row("FileName"))
                End If
            End If
        Catch ex As Exception
            resFile.Tipo = EnumResultType.Falha
            resFile.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then resFile.Mensagem &= vbNewLine & ex.InnerException.Message
        End Try

        ' The outcome is copied into the document's own Res, which is how the caller sees failures
        ' from this method.
        res.Res.Tipo = resFile.Tipo
        res.Res.Mensagem = resFile.Mensagem
        res.Res.Erro = resFile.Erro

        Return res
    End Function

    ''' <summary>
    ''' Moves a finished file from name_PROC to name_BAK in the same folder, e.g. a.txt_PROC becomes
    ''' a.txt_BAK. There is no error handling, so a failed rename raises to the caller, while an
    ''' unknown id just returns the untouched Result.
    ''' </summary>
    Public Function DocumentoProcessado(id As String) As Result Implements IDataProvider.DocumentoProcessado
        Dim res As Result = New Result
        Dim row As DataRow = Nothing
        Dim sParts() As String

        row = DocToImportFindById(id)
        If Not IsNothing(row) Then
            sParts = Split(row(1), IO.Path.DirectorySeparatorChar)
            My.Computer.FileSystem.RenameFile(row(1) & "_PROC", sParts(UBound(sParts)) & "_BAK")
        End If

        Return res
    End Function

    ''' <summary>
    ''' Reloads the order named in DocsOriginais(0) into mDocCom and mDocOriginal, replacing what
    ''' DocumentoParaImportar loaded, then fills mDocOriginalLines and mDocOriginalCpLiv and
    ''' validates the lines. A Nothing doc is ignored; every other failure goes into doc.Res instead
    ''' of being thrown.
    ''' </summary>
    Public Sub DocumentoPreProcessar(doc As VelvovoDocComercial) Implements IDataProvider.DocumentoPreProcessar
        ' Esta função só é chamada nas importações de Documento com Origem.

        Dim resApi As Result = New Result

        Try
            ' Carrega o documento original
            If Not IsNothing(doc) Then
                If doc.DocsOriginais.Count > 0 Then
                    mDocCom = New DocumentoComercial(mApiXGCO)
                    ' Only the first original is used, even if DocsOriginais holds more.
                    mDocOriginal = mDocCom.Load(doc.DocsOriginais(0).TipoDocumento, doc.DocsOriginais(0).Numero, doc.DocsOriginais(0).Serie, doc.DocsOriginais(0).Ano, resApi)
                    If resApi.Tipo = EnumResultType.Sucesso Then
                        ' Poe no cabecalho do documento a data do documento ORIGINAL
                        doc.DocsOriginais(0).Data = mDocOriginal.cab.data

                        ' Carrega as linhas do documento original
                        mDocOriginalLines = GcHlpDb.DocGcLinGenericGet(doc.DocsOriginais(0).TipoDocumento, doc.DocsOriginais(0).Numero, doc.DocsOriginais(0).Serie, doc.DocsOriginais(0).Ano)
                        ' Valida as linhas da nota de encomenda.
                        If resApi.Tipo = EnumResultType.Sucesso Then
                            ' The validation needs mDocOriginalLines, loaded just above, for its
                            ' article and warehouse checks. Its result overwrites doc.Res
                            ' entirely, success included.
                            resApi = CustFile_ValidaLinhas(doc)
                            doc.Res.Tipo = resApi.Tipo
                            doc.Res.Mensagem = resApi.Mensagem
                        End If
                    Else
                        doc.Res.Tipo = EnumResultType.Falha
                        doc.Res.Mensagem = resApi.Mensagem
                    End If
                    ' Carrega Informação do Cabeçalho Original
                    mDocOriginalCpLiv = GcHlpDb.DocGcCabCpLivresGet(doc.DocsOriginais(0).TipoDocumento, doc.DocsOriginais(0).Numero, doc.DocsOriginais(0).Serie, doc.DocsOriginais(0).Ano)
                Else
                    ' An empty DocsOriginais fails here. DocumentoParaImportar adds the key only
                    ' when the file name could be parsed.
                    doc.Res.Tipo = EnumResultType.Falha
                    doc.Res.Mensagem = "Não existe documento original definido."
                End If
            End If
        Catch ex As Exception
            doc.Res.Tipo = EnumResultType.Falha
            doc.Res.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then doc.Res.Mensagem &= vbNewLine & ex.InnerException.Message
        End Try
    End Sub

    ''' <summary>
    ''' Fixes the header from mExtraParam01 and mExtraParam02, resets the line defaults, and inserts
    ''' the document through mDocCom. mDocCom must hold the helper created when the original was
    ''' loaded. The outcome goes into velvovoDoc.Res.
    ''' </summary>
    Public Sub DocumentoImportar(velvovoDoc As VelvovoDocComercial) Implements IDataProvider.DocumentoImportar
        Dim res As Result = New Result
        Dim lin As velvovoGcoConnector2022.velvovoDocComLine
        Dim doceq As VelvovoDocComKeyPar = Nothing

        Try

            ' Carrega dados de equivalencia
            doceq = CustFile_DocACriar(mExtraParam02)

            ' Se não existir documento de equivalência então produz erro.
            If IsNothing(doceq) Then
                ' Só gera Documento se tivermos definido o Docid e o Tipodoc nas equivalências
                res.Tipo = EnumResultType.Falha
                res.Mensagem = String.Format(errNoEqvParaDoc, velvovoDoc.Header.ExternalId)
            Else
                ' Preenche o cabeçalho do documento com os dados de equivalência.
                With velvovoDoc.Header
                    ' Força campos do cabeçalho com os dados do documento de equivalência
                    .TipoMovimento = "T"
                    ' The header is overwritten here, after CustFile_LoadToVelvovoDoc filled it.
                    ' The third party becomes mExtraParam01 and the type, series and sector come
                    ' from mExtraParam02.
                    .Terceiro = mExtraParam01
                    ' Only type, series and sector come from the spec; its Finaliza and Imprime
                    ' flags are not copied to the header here.
                    .TipoDocumento = doceq.Destino.TipoDocumento
                    .Serie = doceq.Destino.Serie
                    .Sector = doceq.Destino.Sector
                    ' Dates are text in day-month-year form, built from the current local time.
                    .Data = Format(Now, "dd-MM-yyyy")
                    .TipoPreco = 6
                    .Moeda = "EUR"
                    .IVAIncluido = 0
                    .DataCarga = Format(Now, "dd-MM-yyyy")
                    .DataDescarga = Format(Now, "dd-MM-yyyy")
                    .Origem = BaseXGCOApi.NextOrigemDocumento.Compras
                End With
                ' Definição dos defualts das linhas
                For Each lin In velvovoDoc.Lines
                    ' Every line gets the default discount, description, VAT rate and unit. The
                    ' price stays as set on the line, which CustFile_ValidaLinhas took from the
                    ' original order's PRUNIT before the insert below.
                    lin.TipoDeLinha = EnumHlpVelvovoGco.TipoLinha.Artigo
                    lin.UseDefaultDesconto = True
                    lin.UseDefaultDescricao = True
                    lin.UseDefaultPrecoUnitario = False
                    lin.UseDefaultTaxaIva = True
                    lin.UseDefaultUnidade = True
                Next
                ' Inserir no GCO.
                res = mDocCom.InsertFromVelvovoDoc(velvovoDoc, mDocOriginalLines)
            End If
        Catch ex As Exception
            res.Tipo = EnumResultType.Falha
            res.Mensagem = "DTCaltavoEncMatPrima::DocumentoImportar Erro: " & ex.Message
            If Not IsNothing(ex.InnerException) Then res.Mensagem &= vbNewLine & ex.InnerException.Message
        End Try

        velvovoDoc.Res.Tipo = res.Tipo
        velvovoDoc.Res.Mensagem = res.Mensagem
    End Sub

    ''' <summary>
    ''' Settles the inserted quantities against the original order. It re-reads the order's lines,
    ''' reduces QUANT row by row for each article, writes the changed rows back and marks the order
    ''' when nothing remains. It then releases the original and, on success, takes stock out of each
    ''' line's location and logs a movement.
    ''' </summary>
    Public Sub DocumentoPosProcessar(velvovoDoc As VelvovoDocComercial) Implements IDataProvider.DocumentoPosProcessar
        Dim resApi As Result = New Result
        Dim dtLin As DataTable = Nothing
        Dim dtArtRec As DataTable = Nothing
        Dim drLinEnc As DataRow = Nothing
        Dim drLinha As DataRow()
        Dim velvovoLin As velvovoGcoConnector2022.VelvovoDocComLine

        Try
            ' Actualiza Nota de Encomenda

            dtLin = GcHlpDb.DocGcLinGenericGet(velvovoDoc.DocsOriginais(0).TipoDocumento, velvovoDoc.DocsOriginais(0).Numero, velvovoDoc.DocsOriginais(0).Serie, velvovoDoc.DocsOriginais(0).Ano)

            If Not IsNothing(dtLin) Then

                For Each velvovoLin In velvovoDoc.Lines
                    ' QuantidadeOriginal is the quantity read from the file, kept apart from
                    ' Quantidade.
                    Dim qnt As Double = velvovoLin.QuantidadeOriginal

                    ' Returns every order row for the article, in table order. Because the same
                    ' dtLin is used for all lines, earlier imported lines of the same article have
                    ' already reduced these rows.
                    drLinha = dtLin.Select("ARTIGO='" & velvovoLin.Artigo & "' ")
                    ' What the order holds of this article before this line reduces it.
                    Dim isum As Double = 0
                    For Each drLinEnc In drLinha
                        isum += drLinEnc("QUANT")
                    Next

                    ' Consumes qnt row by row. With rows of 3 and 5 and qnt 6, the first row drops
                    ' to 0 leaving 3, then the second drops to 2 and qnt to 0. Rows at zero or
                    ' below are passed over.
                    For Each drLinEnc In drLinha

                        If qnt > 0 Then
                            If drLinEnc("QUANT") > 0 Then
                                If drLinEnc("QUANT") < qnt Then
                                    ' Não satisfaz quantidade.
                                    qnt -= drLinEnc("QUANT")
                                    drLinEnc("QUANT") = 0
                                ElseIf drLinEnc("QUANT") = qnt Then
                                    ' Satisfez
                                    qnt = 0
                                    drLinEnc("QUANT") = 0
                                ElseIf drLinEnc("QUANT") > qnt Then
                                    ' Satisfez
                                    drLinEnc("QUANT") -= qnt
                                    qnt = 0
                                End If
                            End If
                        Else
                            Exit For
                        End If
                    Next

                    ' Anything left means the order lacked enough of this article. The message
                    ' replaces any earlier one, so only the last short article is reported, and no
                    ' row is written back once any line fell short.
                    If qnt > 0 Then
                        resApi.Tipo = EnumResultType.Falha
                        resApi.Mensagem = String.Format(errNoQntSuficiente, velvovoLin.Quantidade, velvovoLin.Artigo, isum, velvovoDoc.DocsOriginais(0).TipoDocumento, velvovoDoc.DocsOriginais(0).Numero, velvovoDoc.DocsOriginais(0).Serie, velvovoDoc.DocsOriginais(0).Ano)
                    End If
                Next

                If resApi.Tipo = EnumResultType.Sucesso Then
                    ' ModifiedOriginal returns only the rows changed by the loop, and each is
                    ' written with its current QUANT; untouched rows cause no database call.
                    drLinha = dtLin.Select("", "", DataViewRowState.ModifiedOriginal)
                    For Each drLinEnc In drLinha
                        GcHlpDb.DocGcLinQuantUpd(drLinEnc("TPDOCUM"), drLinEnc("NNUMDOC"), drLinEnc("SERIE"), drLinEnc("ANO"), drLinEnc("NUMLINHA"), drLinEnc("QUANT"))
                    Next

                    ' Clears the modified state once the rows are written.
                    dtLin.AcceptChanges()
                    mAlterouLinhasOriginal = True
                End If
            End If


            ' True only when the write above happened for this document, because
            ' DocumentoParaImportar reset the flag.
            If mAlterouLinhasOriginal Then
                Dim bTodasAtendidas As Boolean = True
                ' Negative quantities count as served. The scan stops, leaving the order unmarked,
                ' at the first row that still has a positive QUANT.
                For Each drLinEnc In dtLin.Rows
                    If drLinEnc("QUANT") > 0 Then
                        bTodasAtendidas = False
                        Exit For
                    End If
                Next
                ' Runs only when every row is at zero or below: rows left at 0 and 0 mark the
                ' order, rows at 0 and 2 do not.
                If bTodasAtendidas Then GcHlpDb.DocGcCabConvertidoUpd(velvovoDoc.DocsOriginais(0).TipoDocumento, velvovoDoc.DocsOriginais(0).Numero, velvovoDoc.DocsOriginais(0).Serie, velvovoDoc.DocsOriginais(0).Ano, -1)
            End If


            ' Release is called whatever the settling outcome.
            If Not IsNothing(mDocOriginal) Then mDocCom.Release(mDocOriginal)

            If resApi.Tipo = EnumResultType.Sucesso Then
                ' Actualiza Locais se tudo correu bem.
                For Each velvovoLin In velvovoDoc.Lines
                    ' Both calls pass the line's quantity negated, e.g. 4 units as -4, together
                    ' with the line's article, lots, location and roll.
                    GcHlpDb.CaltaVoLocalExistQuantUpd(velvovoLin.Artigo, velvovoLin.NossoLote, velvovoLin.VossoLote, velvovoLin.CaltaVoLocal, velvovoLin.CaltaVoRolo, velvovoLin.Armazem, -velvovoLin.QuantidadeOriginal)
                    ' The movement is keyed on the inserted document's type, number, series and
                    ' year and on NumeroDaLinhaIns, so it relies on the values the insert left in
                    ' the header and lines.
                    GcHlpDb.CaltaVoLocalMovimIns(velvovoDoc.Header.TipoDocumento, velvovoDoc.Header.NossoNoDocumento, velvovoDoc.Header.Serie, velvovoDoc.Header.Ano, velvovoLin.NumeroDaLinhaIns, velvovoLin.Artigo, velvovoLin.NossoLote, velvovoLin.VossoLote, velvovoLin.CaltaVoLocal, velvovoLin.CaltaVoRolo, -velvovoLin.QuantidadeOriginal)
                Next
            Else
                velvovoDoc.Res.Tipo = EnumResultType.Falha
                velvovoDoc.Res.Mensagem = resApi.Mensagem
            End If

        Catch ex As Exception
            velvovoDoc.Res.Tipo = EnumResultType.Falha
            velvovoDoc.Res.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then velvovoDoc.Res.Mensagem &= vbNewLine & ex.InnerException.Message
        End Try
    End Sub

    ''' <summary>
    ''' Undoes a document. It deletes the inserted document when it has a number, releases the
    ''' original, and renames name_PROC back to its listed name so the file appears in the next
    ''' listing.
    ''' </summary>
    Public Function DocumentoCancelarProcessamento(velvovoDoc As VelvovoDocComercial) As Result Implements IDataProvider.DocumentoCancelarProcessamento
        Dim res As Result = New Result
        Dim row As DataRow = Nothing
        Dim sParts() As String
        Dim dtLin As DataTable = Nothing
        Dim dtArtRec As DataTable = Nothing
        Dim drLinEnc As DataRow = Nothing

        Try
            ' Elimina o documento resultante deste processo se já foi criado.
            If velvovoDoc.Header.NossoNoDocumento <> 0 Then
                With velvovoDoc.Header
                    ' The Delete result is returned unless the lookup below fails or something
                    ' throws.
                    res = mDocCom.Delete(.TipoDocumento, .NossoNoDocumento, .Serie, .Ano)
                End With
            End If

            ' Liberta documento original
            If Not IsNothing(mDocOriginal) Then mDocCom.Release(mDocOriginal)

            row = DocToImportFindById(velvovoDoc.Header.ExternalId)
            If Not IsNothing(row) Then
                sParts = Split(row("FileName"), IO.Path.DirectorySeparatorChar)
                ' The new name is the bare last segment, so the file returns to its original name
                ' in the same folder.
                My.Computer.FileSystem.RenameFile(row("FileName") & "_PROC", sParts(UBound(sParts)))
            Else
                res.Tipo = EnumResultType.Falha
                res.Mensagem = String.Format(errDocIdInvalido, velvovoDoc.Header.ExternalId)
            End If

        Catch ex As Exception
            res.Tipo = EnumResultType.Falha
            res.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then res.Mensagem &= vbNewLine & ex.InnerException.Message
        End Try

        Return res
    End Function

    ''' <summary>
    ''' These settings are assigned on GcHlpDb itself rather than on an instance, so they apply to
    ''' every GcHlpDb call made afterwards.
    ''' </summary>
    Public Function ConnectionsOpen() As Result Implements IDataProvider.ConnectionsOpen
        GcHlpDb.mDbServer = mBDServer
        GcHlpDb.mDbDataBase = mBDDataBase
        GcHlpDb.mDbUserId = mBDUser
        GcHlpDb.mDbPassword = mBDPassword
        ' The logger is built from the connection string GcHlpDb derives from the values just set,
        ' so the four assignments must come first.
        mSysLog = New Logger(GcHlpDb.DbSysBuildConnectionString, "Quavivo Vendas", "Sistema")
        ' Starts the API with the credentials stored by the setters; its Result is returned as the
        ' connection result.
        Return ApiInicializar()
    End Function

    Public Function ConnectionsClose() As Result Implements IDataProvider.ConnectionsClose
        ' ApiFinalizar dereferences mApiXGCO, so ConnectionsOpen must have run first.
        Return ApiFinalizar()
    End Function

    Public Sub SysLog(texto As String, tipo As Logger.LogEntryType) Implements IDataProvider.SysLog
        mSysLog.WriteEntry(texto, tipo, True)
    End Sub

    ''' <summary>
    ''' Reads the whole _PROC file and splits it into lines. The first A record gives the customer,
    ''' the first T record gives the origin type for the equivalence lookup, and up to 9999 P
    ''' records give the article lines. Each stage runs only if the one before succeeded.
    ''' </summary>
    Public Function CustFile_LoadToVelvovoDoc(sFileName As String, resdoc As VelvovoDocComercial) As Result
        Dim res As Result = New Result
        Dim vLinhas() As String = {}
        Dim fields() As String = {}

        Try
            ' Opens name_PROC, so the rename done by DocumentoEmProcessamento is a precondition; a
            ' missing file ends here as a reading failure.
            Dim oReader As StreamReader = New StreamReader(sFileName & "_PROC")
            Dim sLinhas As String = oReader.ReadToEnd
            oReader.Close()
            oReader.Dispose()
            ' Carriage returns survive this split on line feed; CustFile_GetLinesTipo strips them
            ' line by line.
            vLinhas = sLinhas.Split(Chr(10))
        Catch ex As Exception
            res.Tipo = EnumResultType.Falha
            res.Mensagem = "Erro na leitura do ficheiro " & sFileName & vbNewLine & ex.Message
            If Not IsNothing(ex.InnerException) Then res.Mensagem &= vbNewLine & ex.InnerException.Message
        End Try

        If res.Tipo = EnumResultType.Sucesso Then
            Try
                Dim cliField() As String = {}
                Dim linhas() As String = {}
                ' Only the first A record is read. If there is none, linhas is empty and linhas(0)
                ' throws, which is reported as a header extraction error.
                linhas = CustFile_GetLinesTipo(vLinhas, "A", 1)
                cliField = linhas(0).Split("^")
                ' Indexes count from 0, the record type sitting at 0: 9 is the customer code and
                ' 14 the tax number.
                res = CustFile_ClienteExists(cliField(9), cliField(14))
                ' An unknown customer leads to a creation attempt. A code/tax-number pair that
                ' differs from the database is a failure, and no customer is created.
                If res.Tipo = EnumResultType.Cliente_Not_Exists Then
                    ' Cliente deve ser criado
                    res = CustFile_CriarCliente(cliField)
                End If
                ' A customer refused or not created ends the reading with its own message.
                If res.Tipo <> EnumResultType.Sucesso Then Return res

                ' Para a leitura de ficheiros internos
                Dim finalfields() As String = {}
                Dim orilines() As String = {}
                Dim linfields() As String = {}
                If res.Tipo = EnumResultType.Sucesso Then
                    ' The first T record supplies, at index 1, the origin document type that is
                    ' matched against mDocsEquival.
                    orilines = CustFile_GetLinesTipo(vLinhas, "T", 1)
                    If orilines.Length > 0 Then
                        finalfields = orilines(0).Split("^")
                    Else
                        ' Não existe cabeçalho de equivalência.
                    End If
                    linfields = CustFile_GetLinesTipo(vLinhas, "L", 1)
                    linfields = CustFile_GetLinesTipo(vLinhas, "F", 1)
                    linfields = CustFile_GetLinesTipo(vLinhas, "E", 1)
                End If

                ' Informação sobre documento de equivalencia do documento original.

                Dim docEqp As VelvovoDocComKeyPar = mDocsEquival.Find(Function(x) x.Origem.TipoDocumento = finalfields(1) AndAlso x.Origem.DirecaoMovimento = "S")
                ' Only the origin type and direction S must match; the entry's series and sector
                ' are not compared. With no T record, finalfields is empty, so Find throws when
                ' any equivalences exist (reported as a header extraction error) and returns
                ' Nothing when the list is empty.
                If IsNothing(docEqp) Then
                    ' Só gera Documento se tivermos definido o Docid e o Tipodoc nas equivalências
                    res.Tipo = EnumResultType.Falha
                    res.Mensagem = String.Format(errNoEqvParaDoc, resdoc.Header.ExternalId)
                Else

                    ' Documento destino.
                    With resdoc.Header
                        ' TipoTerceiro starts at 2 with the customer code from the A record; when
                        ' an original is loaded, TipoTerceiro is overwritten below with the
                        ' original's value.
                        .TipoMovimento = "S"
                        .TipoTerceiro = 2
                        .Terceiro = cliField(9)
                        .TipoDocumento = docEqp.Destino.TipoDocumento
                        .Serie = docEqp.Destino.Serie
                        .Sector = docEqp.Destino.Sector
                        .Finaliza = docEqp.Destino.Finaliza
                        .Data = DateTime.Now.ToString("dd-MM-yyyy")
                        .Origem = BaseXGCOApi.NextOrigemDocumento.Compras
                        .NossoNoDocumento = 0

                        ' DocumentoParaImportar adds the key before loading, so this branch runs
                        ' whenever the file name parsed, and mDocOriginal is whatever Load
                        ' returned.
                        If resdoc.DocsOriginais.Count > 0 Then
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
                                .RegimeIva = mDocOriginal.Cliente.REGIVA
                                .VossoNoDocumento = mDocOriginal.Cab.VossoNoDocumento
                                .DescontoCabecalho = mDocOriginal.Cab.DescontoCabecalho
                                .Vendedor = mDocOriginal.Cab.Vendedor
                                .NumeroContribuinte = mDocOriginal.Cab.NumeroContribuinte
                                ' If the original has no loading date, the date becomes today and
                                ' the time now plus 30 minutes, e.g. 14:45 becomes 15:15.
                                If mDocOriginal.Cab.DataCarga = "" Then
                                    .DataCarga = DateTime.Now.ToString("dd-MM-yyyy")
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
                            ' Without an original, the discount, tax number and, for customers,
                            ' the seller come from the table chosen by TipoTerceiro. A discount
                            ' that does not parse becomes 0, and a missing record leaves these
                            ' fields unchanged.
                            If .TipoTerceiro = 1 Then
                                Dim dt As DataTable = GcHlpDb.FornecedoresGenericQuery("CODIGO='" & Replace(.Terceiro, "'", "''") & "'", "", GcHlpDb.Atributos.Nenhum)
                                If dt.Rows.Count > 0 Then
                                    Dim dr As DataRow = dt.Rows(0)
                                    If Not Double.TryParse(dr("DESCCOM"), .DescontoCabecalho) Then .DescontoCabecalho = 0
                                    .NumeroContribuinte = dr("NCONTRIB")
                                End If
                            ElseIf .TipoTerceiro = 2 Then
                                Dim dt As DataTable = GcHlpDb.ClientesGenericQuery("CODIGO='" & Replace(.Terceiro, "'", "''") & "'", "", GcHlpDb.Atributos.Nenhum)
                                If dt.Rows.Count > 0 Then
                                    Dim dr As DataRow = dt.Rows(0)
                                    If Not Double.TryParse(dr("DESCCOMP"), .DescontoCabecalho) Then .DescontoCabecalho = 0
                                    .Vendedor = dr("VENDEDOR")
                                    .NumeroContribuinte = dr("NCONTRIB")
                                End If
                            End If
                            ' Fixed values are used and the reference fields are cleared, since
                            ' there is no original to copy them from.
                            .DataCarga = DateTime.Now.ToString("dd-MM-yyyy")
                            .HoraCarga = Format(DateAdd("n", 30, Now), "HH:mm")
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
                End If

            Catch ex As Exception
                res.Tipo = EnumResultType.Falha
                res.Mensagem = "Erro na extração de cabeçalho de " & sFileName & vbNewLine & ex.Message
                If Not IsNothing(ex.InnerException) Then res.Mensagem &= vbNewLine & ex.InnerException.Message
            End Try
        End If

        ' Cabecalho de artigos - Leitura
        ' ++++++++++++++++++++++++++++++
        If res.Tipo = EnumResultType.Sucesso Then
            Try
                Dim artField() As String = {}
                Dim linhas() As String = {}
                ' Reads up to 9999 P records, in file order.
                linhas = CustFile_GetLinesTipo(vLinhas, "P", 9999)

                For Each l In linhas
                    artField = l.Split("^")
                    'ajustar codigo

                    Dim codigoArtigo As String = artField(4)

                    ' Codes are cut to 15 characters, so a 17-character code keeps its first 15.
                    ' CustFile_CriarArtigo applies the same cut, so a created article matches this
                    ' code.
                    If codigoArtigo.Length > 15 Then codigoArtigo = codigoArtigo.Substring(0, 15)
                    ' Falha also covers a failed query, which likewise leads to a creation
                    ' attempt.
                    res = CustFile_ArtigoExists(codigoArtigo)
                    If res.Tipo = EnumResultType.Falha Then
                        ' Artigo deve ser criado
                        res = CustFile_CriarArtigo(artField)
                    End If

                    ' The first article that can be neither found nor created stops the loop with
                    ' that failure; lines already added stay in resdoc.Lines.
                    If res.Tipo = EnumResultType.Sucesso Then
                        ' Cria linha de artigos
                        Dim oLinha As velvovoGcoConnector2022.VelvovoDocComLine = New velvovoGcoConnector2022.VelvovoDocComLine
                        oLinha.Armazem = mExtraParam03
                        oLinha.Artigo = codigoArtigo
                        ' The roll keeps the full, uncut field 4, while Artigo holds the truncated
                        ' code.
                        oLinha.CaltaVoRolo = artField(4)
                        oLinha.Descricao = artField(5)
                        oLinha.Estado = 0
                        oLinha.Factor = 1
                        ' TryParse uses the current culture's number format and yields 0 when the
                        ' text does not parse, so a bad price, quantity or discount becomes 0
                        ' without an error.
                        Double.TryParse(artField(13), oLinha.PrecoUnitario)
                        Double.TryParse(artField(16), oLinha.Quantidade)
                        ' QuantidadeOriginal is what DocumentoPosProcessar settles against the
                        ' order and takes out of the location.
                        oLinha.QuantidadeOriginal = oLinha.Quantidade
                        Double.TryParse(artField(14), oLinha.TaxaDesconto)
                        oLinha.TaxaIva = 0
                        oLinha.TipoDeLinha = EnumHlpVelvovoGco.TipoLinha.Artigo
                        oLinha.Unidade = artField(11)

                        oLinha.UseDefaultDesconto = False
                        oLinha.UseDefaultDescricao = False
                        oLinha.UseDefaultPrecoUnitario = False
                        oLinha.UseDefaultTaxaIva = False
                        oLinha.UseDefaultUnidade = True 'False -> Defeitos da contabilidade tem unindade kg

                        resdoc.Lines.Add(oLinha)

                    Else
                        ' Artigo a processar teve um erro
                        Exit For
                    End If
                Next
            Catch ex As Exception
                res.Tipo = EnumResultType.Falha
                res.Mensagem = "Erro na extração de linhas de " & sFileName & vbNewLine & ex.Message
                If Not IsNothing(ex.InnerException) Then res.Mensagem &= vbNewLine & ex.InnerException.Message

            End Try
        End If

        ' Validação de dados de encontro de contas.
        ' +++++++++++++++++++++++++++++++++++++++++
        Try

        Catch ex As Exception
            res.Tipo = EnumResultType.Falha
            res.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then res.Mensagem &= vbNewLine & ex.InnerException.Message
        End Try

        Return res
    End Function

    ''' <summary>
    ''' Returns up to maxocurencias processed lines whose first ^-separated field equals tipo,
    ''' ignoring case and surrounding spaces. The array is empty when nothing matches.
    ''' </summary>
    Private Function CustFile_GetLinesTipo(ByVal linhas() As String, tipo As String, maxocurencias As Integer) As String()
        Dim res() As String = {}
        Dim lin() As String = {}
        Dim ocurencias As Integer = 0
        Dim ix As Integer = -1

        For Each linha In linhas
            ' Removing carriage returns lets CRLF files split on line feed give clean lines; lines
            ' left empty are skipped.
            Dim l As String = linha.Replace(Convert.ToString(Chr(13)), "")
            If l.Length > 0 Then
                ' Ajusta a lina de forma a retirar os separadores que existem entre aspas
                l = l.Replace(""",", """^")
                ' The previous replace turned each quote-comma into quote-caret; now all quotes
                ' go: "P","123","Desc" becomes P^123^Desc. A comma not right after a closing quote
                ' stays in the text.
                l = l.Replace("""", "")
                lin = l.Split("^")
                If lin.Length > 0 Then
                    If lin(0).ToUpper.Trim = tipo.ToUpper.Trim Then
                        ix += 1
                        ReDim Preserve res(ix)
                        ' The stored line is the processed form, with quotes removed and carets in
                        ' place, so callers split it on ^ again.
                        res(ix) = l
                        ocurencias += 1
                        If ocurencias >= maxocurencias Then Exit For
                    End If
                End If
            End If
        Next

        Return res
    End Function

    ''' <summary>
    ''' Looks customers up by code or tax number and accepts only when the first row found carries
    ''' both the file's code and tax number. Any other row is Falha, and no row at all is
    ''' Cliente_Not_Exists.
    ''' </summary>
    Private Function CustFile_ClienteExists(codigo As String, nif As String) As Result
        Dim res As Result = New Result
        Dim dr As DataRow = Nothing

        Try
            Dim dt As DataTable = GcHlpDb.ClientesGenericQuery("CODIGO='" & Replace(codigo, "'", "''") & "' OR NCONTRIB='" & Replace(nif, "'", "''") & "' ", "", GcHlpDb.Atributos.Nenhum)
            If dt.Rows.Count > 0 Then
                dr = dt.Rows(0)
                ' Only the first returned row is compared, and its values are used as stored while
                ' the file values are upper-cased and trimmed. A code matching one customer and a
                ' tax number matching another can therefore fail.
                If dr("CODIGO").ToString = codigo.ToUpper.Trim And dr("NCONTRIB").ToString = nif.ToUpper.Trim Then
                    ' Par código nif Ok
                Else
                    res.Tipo = EnumResultType.Falha
                    res.Mensagem = "O par (Codigo,NºContribuinte) do ficheiro (" & codigo & "," & nif & ") não coincidem com os da base dados (" & dr("CODIGO").ToString & "," & dr("NCONTRIB").ToString & ")" & vbNewLine
                    res.Mensagem &= "Cliente não vai ser criado."
                    ' Deveria sair mais tarde, para depois esperar que seja corrigido.
                End If
            Else
                res.Tipo = EnumResultType.Cliente_Not_Exists
                res.Mensagem = "Cliente <" & codigo & "> não existe."
            End If
        Catch ex As Exception
            res.Tipo = EnumResultType.Falha
            res.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then res.Mensagem &= vbNewLine & ex.InnerException.Message
        End Try

        Return res
    End Function

    ''' <summary>
    ''' Creates the file's customer by copying the row of customer mExtraParam01 and overwriting its
    ''' fields from the A record. It is then inserted with the next number and the file's code; name
    ''' and tax number must not be empty.
    ''' </summary>
    Public Function CustFile_CriarCliente(cli() As String) As Result
        Dim res As Result = New Result
        Dim res2 As Result = Nothing
        Dim dd As DataTable = Nothing

        Try
            ' Verificar se existe o contadro terminado
            dd = GcHlpDb.ClientesGenericQuery("CODIGO='" & Replace(mExtraParam01, "'", "''") & "'", "", GcHlpDb.Atributos.Nenhum)
            If dd.Rows.Count = 0 Then
                res.Tipo = EnumResultType.Falha
                res.Mensagem = "CustFile_CriarCliente Erro: Não foi possivel criar o Cliente <" & cli(9) & ">. Não existe o Cliente Base <" & mExtraParam01 & ">."
            Else
                ' The template row is changed in place and inserted as the new customer. The
                ' indexes used are 1 name, 2 second name, 4 address, 5 postcode, 6 locality, 7
                ' country, 10 phone, 11 fax, 13 email and 14 tax number.
                Dim dr As DataRow = dd.Rows(0)

                dr("NOME") = cli(1)
                dr("NOME2") = cli(2)
                dr("MORADA") = cli(4)
                dr("CDPOSTAL") = cli(5)
                dr("LOCAL") = cli(6)
                dr("PAIS") = cli(7)
                dr("TELEF") = cli(10)
                dr("FAX") = cli(11)
                dr("EMAIL") = cli(13)
                dr("NCONTRIB") = cli(14)

                If res.Tipo = EnumResultType.Sucesso Then
                    If dr("NOME").ToString.Length = 0 Then
                        res.Tipo = EnumResultType.Falha
                        res.Mensagem = "CustFile_CriarCliente Erro: Nome do cliente não está definido no ficheiro de importação.Não foi possivel criar o Cliente <" & cli(9) & ">."
                    End If
                End If

                If res.Tipo = EnumResultType.Sucesso Then
                    If dr("NCONTRIB").ToString.Length = 0 Then
                        res.Tipo = EnumResultType.Falha
                        res.Mensagem = "CustFile_CriarCliente Erro: Nº Contribuinte do cliente não está definido no ficheiro de importação.Não foi possivel criar o Cliente <" & cli(9) & ">."
                    End If
                End If

                If res.Tipo = EnumResultType.Sucesso Then
                    Dim ddid As DataTable = GcHlpDb.TerceirosUltimoNumero(True)
                    Dim idx As Integer = 0
                    If ddid.Rows.Count > 0 Then
                        ' The new number is MAXIMO plus one, e.g. 127 gives 128. No row, or a
                        ' value that does not parse, gives 1.
                        Integer.TryParse(ddid(0)("MAXIMO").ToString, idx)
                    End If

                    idx += 1

                    ' Assume  o próximo número.
                    dr("Numero") = idx
                    ' The code is field 9 of the A record, the same value CustFile_ClienteExists
                    ' found missing.
                    dr("CODIGO") = cli(9)

                    GcHlpDb.TerceirosInsereNovo(dr, True)

                End If
            End If
        Catch ex As Exception
            res.Tipo = EnumResultType.Falha
            res.Mensagem = "CustFile_CriarCliente Erro: " & ex.Message
            If Not IsNothing(ex.InnerException) Then res.Mensagem &= vbNewLine & ex.InnerException.Message
        End Try

        Return res
    End Function

    ''' <summary>
    ''' Succeeds only when a row with exactly this code exists; a missing article and a failed query
    ''' both return Falha.
    ''' </summary>
    Private Function CustFile_ArtigoExists(codigo As String) As Result
        Dim res As Result = New Result

        Try
            Dim dt As DataTable = GcHlpDb.ArtigosGenericQuery("CODIGO='" & Replace(codigo, "'", "''") & "'", "", GcHlpDb.Atributos.Nenhum)
            If dt.Rows.Count > 0 Then
            Else
                res.Tipo = EnumResultType.Falha
                res.Mensagem = "Artigo <" & codigo & "> não existe."
            End If
        Catch ex As Exception
            res.Tipo = EnumResultType.Falha
            res.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then res.Mensagem &= vbNewLine & ex.InnerException.Message
        End Try

        Return res
    End Function

    ''' <summary>
    ''' Creates an article by copying the row of article mExtraParam01. The copy gets the next
    ''' number, the code cut to 15 characters, the name cut to 80, and the sale unit from field 11.
    ''' </summary>
    Public Function CustFile_CriarArtigo(artfield() As String) As Result
        Dim res As Result = New Result
        Dim res2 As Result = Nothing
        Dim dd As DataTable = Nothing

        Try
            ' Verificar se existe o contadro terminado
            dd = GcHlpDb.ArtigosGenericQuery("CODIGO='" & Replace(mExtraParam01.Trim, "'", "''") & "'", "", GcHlpDb.Atributos.Nenhum)
            If dd.Rows.Count = 0 Then
                res.Tipo = EnumResultType.Falha
                res.Mensagem = "CustFile_CriarArtigo Erro: O artigo base <" & mExtraParam01 & ">. Não existe."
            Else
                Dim dr As DataRow = dd(0)
                Dim ddid As DataTable = GcHlpDb.ArtigosUltimoNumero()
                Dim idx As Integer = 0
                If ddid.Rows.Count > 0 Then
                    Integer.TryParse(ddid(0)("MAXIMO").ToString, idx)
                End If

                ' Same rule as for customers: MAXIMO plus one, or 1 when there is no usable
                ' maximum.
                idx += 1

                ' Assume  o próximo número.
                dr("NUMERO") = idx
                If artfield(4).Length > 15 Then
                    dr("CODIGO") = artfield(4).Substring(0, 15)
                Else
                    dr("CODIGO") = artfield(4)
                End If
                If artfield(5).Trim.Length > 80 Then
                    dr("NOME") = artfield(5).Substring(0, 80)
                Else
                    dr("NOME") = artfield(5).Trim
                End If
                dr("UNIDADEV") = artfield(11).Trim
                GcHlpDb.ArtigosInsereNovo(dr)
            End If
        Catch ex As Exception
            res.Tipo = EnumResultType.Falha
            res.Mensagem = "CustFile_CriarArtigo Erro: " & ex.Message
            If Not IsNothing(ex.InnerException) Then res.Mensagem &= vbNewLine & ex.InnerException.Message
        End Try

        Return res
    End Function

    ''' <summary>
    ''' Defines the listing's columns. Order matters, because several methods read the file name as
    ''' row(1), the second column, as well as by name.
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
        dt.Columns.Add("Estado", GetType(Int32))

        Return dt
    End Function

    ''' <summary>
    ''' Derives the original order key from the file name alone. The first character is skipped;
    ''' positions 1–3 give the type, 4–5 the series, 6–11 the number and 12–15 the year. A name
    ''' beginning xENC01000042 gives type ENC, series 01, number 000042.
    ''' </summary>
    Private Function CustFile_GetDocOriginal(sFilename As String) As VelvovoDocComKey
        Dim oDocOri As New VelvovoDocComKey

        Try
            ' Only the last path segment is parsed. A name shorter than 16 characters makes
            ' Substring throw, and the key comes back as Falha with the exception text.
            Dim sParts() As String = sFilename.Split(IO.Path.DirectorySeparatorChar)
            Dim sOriFile As String = sParts(UBound(sParts))

            With oDocOri
                .TipoDocumento = sOriFile.Substring(1, 3).ToUpper
                .Serie = sOriFile.Substring(4, 2)
                .Numero = sOriFile.Substring(6, 6)
                .Ano = sOriFile.Substring(12, 4)
                ' Both IIf branches give T, so the direction is T for every type.
                .DirecaoMovimento = IIf(.TipoDocumento = "EMP", "T", "T")
            End With
        Catch ex As Exception
            oDocOri.Tipo = EnumResultType.Falha
            oDocOri.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then oDocOri.Mensagem &= vbNewLine & ex.InnerException.Message
        End Try

        Return oDocOri
    End Function

    ''' <summary>
    ''' Checks every imported line and gathers all problems into one newline-separated message
    ''' instead of stopping at the first. The checks are: unknown source or destination location,
    ''' composite article, article absent from the original order, and too little stock in that
    ''' order line's warehouse.
    ''' </summary>
    Private Function CustFile_ValidaLinhas(docimp As VelvovoDocComercial) As Result
        Dim res As Result = New Result
        Dim dtLocais As DataTable = Nothing
        Dim filas() As DataRow

        Try
            ' All locations are read once and searched in memory for each line.
            dtLocais = GcHlpDb.CaltavoLocalizacoesGet("", "")

            For Each l In docimp.Lines
                filas = dtLocais.Select("LOCAL='" & l.CaltaVoLocal & "' ")
                If filas.Count = 0 Then
                    res.Tipo = EnumResultType.Falha
                    ' The first message is added without a newline and later ones with one in
                    ' front, so the result never starts with a blank line.
                    res.Mensagem &= IIf(res.Mensagem.Length = 0, String.Format(errLocalNaoExiste, l.CaltaVoLocal, l.LinhaDeContagem), vbNewLine & String.Format(errLocalNaoExiste, l.CaltaVoLocal, l.LinhaDeContagem))
                End If

                ' The destination location is checked only when one is set.
                If Not IsNothing(l.CaltaVoLocalDest) Then
                    filas = dtLocais.Select("LOCAL='" & l.CaltaVoLocalDest & "' ")
                    If filas.Count = 0 Then
                        res.Tipo = EnumResultType.Falha
                        res.Mensagem &= IIf(res.Mensagem.Length = 0, String.Format(errLocalDestinoNaoExiste, l.CaltaVoLocalDest, l.LinhaDeContagem), vbNewLine & String.Format(errLocalDestinoNaoExiste, l.CaltaVoLocalDest, l.LinhaDeContagem))
                    End If
                End If

                If GcHlpDb.ArtigoTemComposicao(l.Artigo) = True Then
                    res.Tipo = EnumResultType.Falha
                    res.Mensagem &= IIf(res.Mensagem.Length = 0, String.Format(errNaoComposto, l.Artigo, l.LinhaDeContagem), vbNewLine & String.Format(errNaoComposto, l.Artigo, l.LinhaDeContagem))
                End If

                ' Needs mDocOriginalLines from DocumentoPreProcessar. When the article appears
                ' more than once, the first matching order row is used.
                filas = mDocOriginalLines.Select("ARTIGO='" & l.Artigo & "'")
                If filas.Count = 0 Then
                    res.Tipo = EnumResultType.Falha
                    res.Mensagem &= IIf(res.Mensagem.Length = 0, String.Format(errNoArtigo, l.Artigo, l.LinhaDeContagem), vbNewLine & String.Format(errNoArtigo, l.Artigo, l.LinhaDeContagem))
                Else
                    ' The warehouse and unit price read from the file are replaced by the order
                    ' row's values, and the stock check below runs against that warehouse.
                    l.Armazem = filas(0)("ARMAZEM")
                    l.PrecoUnitario = filas(0)("PRUNIT")

                    ' Stock is checked against Quantidade one line at a time, so two lines of the
                    ' same article are each tested on their own.
                    If Not GcHlpDb.ArtigoTemExistenciaSuficiente(l.Artigo, l.Quantidade, l.Armazem) Then
                        res.Tipo = EnumResultType.Falha
                        res.Mensagem &= IIf(res.Mensagem.Length = 0, String.Format(errNoStock, l.Artigo, l.LinhaDeContagem, l.Armazem), vbNewLine & String.Format(errNoStock, l.Artigo, l.LinhaDeContagem, l.Armazem))
                    End If
                End If
            Next
        Catch ex As Exception
            res.Tipo = EnumResultType.Falha
            res.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then res.Mensagem &= vbNewLine & ex.InnerException.Message
        End Try

        Return res
    End Function

    ''' <summary>
    ''' Chooses the equivalence for the first original: an entry matching type, series, sector and
    ''' direction exactly, otherwise one with series 0. It returns Nothing when neither exists or
    ''' when there is no original.
    ''' </summary>
    Private Function CustFile_Equivalencia(velvovoDoc As VelvovoDocComercial) As VelvovoDocComKeyPar
        Dim docEqp As VelvovoDocComKeyPar = Nothing
        Dim docOri As VelvovoDocComKeyPar = Nothing
        Dim sTipoDoc As String = String.Empty
        Dim sDirMov As String = String.Empty
        Dim sSector As String = String.Empty
        Dim iSerie As Integer = 0

        If velvovoDoc.DocsOriginais.Count > 0 Then
            ' Identifica documento original.
            sTipoDoc = velvovoDoc.DocsOriginais(0).TipoDocumento.ToUpper
            ' For an original of type FT, series 3, sector A, direction S, it first looks for
            ' FT,3,A,S, then for FT with a blank series, sector A and direction S.
            iSerie = velvovoDoc.DocsOriginais(0).Serie
            sSector = velvovoDoc.DocsOriginais(0).Sector.ToUpper
            sDirMov = velvovoDoc.DocsOriginais(0).DirecaoMovimento.ToUpper

            ' Identifica documento a gerar.
            docEqp = mDocsEquival.Find(Function(x) x.Origem.TipoDocumento = sTipoDoc AndAlso x.Origem.Serie = iSerie AndAlso x.Origem.Sector = sSector AndAlso x.Origem.DirecaoMovimento = sDirMov)
            If IsNothing(docEqp) Then docEqp = mDocsEquival.Find(Function(x) x.Origem.TipoDocumento = sTipoDoc AndAlso x.Origem.Serie = 0 AndAlso x.Origem.Sector = sSector AndAlso x.Origem.DirecaoMovimento = sDirMov)
        End If

        Return docEqp
    End Function

    ''' <summary>
    ''' Builds a destination-only pair from five comma-separated fields: type, series (blank gives
    ''' 0), sector, then the finalise and print flags. Any other field count throws, and
    ''' DocumentoImportar catches that into its Result.
    ''' </summary>
    Private Function CustFile_DocACriar(param As String) As VelvovoDocComKeyPar
        Dim oDocEq As VelvovoDocComKeyPar = Nothing
        Dim valsDest() As String

        valsDest = param.Split(",")
        If valsDest.Length <> 5 Then Throw New Exception("Documento destino para Saída de Consumo, está mal definido.")
        oDocEq = New VelvovoDocComKeyPar

        ' Documento a gerar.
        oDocEq.Destino.TipoDocumento = valsDest(0).Trim
        oDocEq.Destino.Serie = IIf(valsDest(1).Trim = "", 0, valsDest(1).Trim)
        ' Type and sector keep the case written in mExtraParam02, whereas the
        ' DocumentosEquivalencias setter upper-cases them.
        oDocEq.Destino.Sector = valsDest(2).Trim
        If valsDest(3).Trim.ToUpper = "S" Then oDocEq.Destino.Finaliza = True
        If valsDest(4).Trim.ToUpper = "S" Then oDocEq.Destino.Imprime = True

        Return oDocEq
    End Function

#Region "Arrays Utilizadas"

    ''' <summary>
    ''' Returns the first listing row whose ID equals id, or Nothing. mDocToImport must already
    ''' exist, and only a read of DocumentosParaImportar builds it.
    ''' </summary>
    Private Function DocToImportFindById(id As String) As DataRow
        Dim row As DataRow = Nothing
        Dim where As String = "Id ='" & id & "'"
        Dim drs() As DataRow
        Dim ix As Integer

        drs = mDocToImport.Select(where)
        ' With no match the upper bound is -1, the loop body never runs and row stays Nothing;
        ' otherwise only element 0 is taken.
        For ix = 0 To drs.GetUpperBound(0)
            row = drs(ix)
            Exit For
        Next

        Return row
    End Function

#End Region

#Region "API's"

    ''' <summary>
    ''' Creates the API object on first use only, so reopening reuses the same instance. The version
    ''' is set before Inicializar, which receives the stored credentials and their alternates.
    ''' </summary>
    Private Function ApiInicializar() As Result
        If IsNothing(mApiXGCO) Then mApiXGCO = New BaseXGCOApi

        mApiXGCO.VersaoGestaoEmpresarial = BaseXGCOApi.VersoesGestaoEmpresarial.ERPGO

        Return mApiXGCO.Inicializar(mXGCOPercWin, mXGCOPercLog, mXGCOEmpresa, mXGCOLogin, mXGCOPassword, mXGCOLoginAlt, mXGCOPasswordAlt)
    End Function

    ''' <summary>
    ''' Returns a fresh Result whatever Terminar does. mApiXGCO stays assigned, so a later
    ''' ConnectionsOpen reuses it.
    ''' </summary>
    Private Function ApiFinalizar() As Result
        Dim res As Result = New Result

        mApiXGCO.Terminar()

        Return res
    End Function

#End Region

End Class

' Imports article counts from text files as a new transfer document drawn from an existing order
' in the commercial system. The host passes its settings through the property setters and opens
' the connections. It then lists the TXT files of a folder and takes each file through a fixed
' order: rename it to _PROC, parse its lines and the order key held in its file name, load the
' order and check the lines against it, insert the destination document, and reduce the order's
' pending quantities. On success the file is renamed to _BAK. On cancel the created document is
' deleted, the order quantities are restored and the file gets its old name back, so it is listed
' again. The state of the file in progress (loaded order, its lines, whether they were changed)
' lives in instance fields, so only one file can be carried through at a time.
Option Strict Off
Public Class DTCaltavoEncMatPrima
    Implements IDataProvider
    Const errCodBarrasSemArtigo As String = "Código de Barras < {0} > sem artigo associado. Na linha {1} do ficheiro de Contagens"
    Const errLocalNaoExiste As String = "O Local < {0} > indicado na linha {1} do ficheiro de Contagens, não existe."
    Const errLocalDestinoNaoExiste As String = "O Local Destino < {0} > indicado na linha {1} do ficheiro de Contagens, não existe."
    Const errNaoComposto As String = "O artigo < {0} > indicado na linha {1} do ficheiro de Contagens, é um composto."
    ''' <summary>
    ''' Used whenever an id is not in the listing last built by DocumentosParaImportar.
    ''' </summary>
    Const errDocIdInvalido As String = "Não existe documento com o Identificador < {0} >."
    Const errDocOrigId As String = "Surgiram problemas ao extrair identificação do documento original."
    ''' <summary>
    ''' Raised by DocumentoParaImportar only when parsing succeeded but produced no lines, for
    ''' example a file that holds just a header and blank lines.
    ''' </summary>
    Const errNoValidLines As String = "Ficheiro de leituras < {0} > sem linhas válidas."
    ''' <summary>
    ''' Filled with the article, the count line and the warehouse code. That warehouse was copied
    ''' from the matching order line just before the stock check.
    ''' </summary>
    Const errNoStock As String = "Artigo < {0} > indicado na linha {1}, sem existência suficiente {2}."
    ''' <summary>
    ''' Arguments in order: imported quantity, article, the order's total for that article before
    ''' this line, then the order's type, number, series and year.
    ''' </summary>
    Const errNoQntSuficiente As String = "A quantidade {0} importada do artigo {1}, é superior á quantidade {2} existente no documento {3}-{4}-{5}-{6}."
    ''' <summary>
    ''' Raised by CustFile_ValidaLinhas when no line of the order carries the article.
    ''' </summary>
    Const errNoArtigo As String = "Artigo < {0} > indicado na linha {1}, não existe no documento origem."
    Const errNoEqvParaDoc As String = "Documento com ID {0} não tem documento de equivalência. Não foi processado."

#Region "Private Variables"

    Private mBook As String
    ''' <summary>
    ''' Folder whose top-level files DocumentosParaImportar lists.
    ''' </summary>
    Private mDataSource As String
    ''' <summary>
    ''' Used as the GetFiles name pattern when listing the folder, not as a database name.
    ''' </summary>
    Private mInitialCatalog As String
    Private mUser As String
    Private mPassword As String
    ''' <summary>
    ''' The four mBD fields are copied into GcHlpDb by ConnectionsOpen. Every GcHlpDb lookup and
    ''' update in this class then runs against that database.
    ''' </summary>
    Private mBDServer As String
    Private mBDDataBase As String
    Private mBDUser As String
    Private mBDPassword As String
    ''' <summary>
    ''' The seven mXGCO fields are passed, in declaration order, to BaseXGCOApi.Inicializar by
    ''' ApiInicializar.
    ''' </summary>
    Private mXGCOPercWin As String
    Private mXGCOPercLog As String
    Private mXGCOEmpresa As String
    Private mXGCOLogin As String
    Private mXGCOPassword As String
    Private mXGCOLoginAlt As String
    Private mXGCOPasswordAlt As String
    ' General Extra Parameters
    Private mExtraParam01 As String
    ''' <summary>
    ''' Holds the destination definition
    ''' &lt;tipo&gt;,&lt;serie&gt;,&lt;sector&gt;,&lt;finalizado&gt;,&lt;imprime&gt;, which
    ''' CustFile_DocACriar parses on each import.
    ''' </summary>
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
    ''' API session, created once by ApiInicializar and reused after that. mDocCom is built on it,
    ''' so ConnectionsOpen must have run before DocumentoPreProcessar.
    ''' </summary>
    Private mApiXGCO As velvovoGcoConnector2022.BaseXGCOApi
    ''' <summary>
    ''' Rebuilt on every read of DocumentosParaImportar. DocToImportFindById searches it, so each
    ''' id-based method needs that listing first, and an id only holds for the listing that produced
    ''' it.
    ''' </summary>
    Private mDocToImport As DataTable
    ''' <summary>
    ''' Origin-to-destination document pairs parsed by the DocumentosEquivalencias setter.
    ''' CustFile_Equivalencia searches them.
    ''' </summary>
    Private mDocsEquival As New List(Of velvovoGcoConnector2022.VelvovoDocComKeyPar)
    ''' <summary>
    ''' Document service created in DocumentoPreProcessar. DocumentoImportar inserts through it,
    ''' DocumentoCancelarProcessamento deletes through it, and both release mDocOriginal through it.
    ''' </summary>
    Private mDocCom As velvovoGcoConnector2022.DocumentoComercial = Nothing
    ''' <summary>
    ''' Typed Object, so members such as cab.data are resolved late-bound at run time under Option
    ''' Strict Off. It is released through mDocCom by DocumentoPosProcessar and by
    ''' DocumentoCancelarProcessamento.
    ''' </summary>
    Private mDocOriginal As Object
    ''' <summary>
    ''' Lines of the original order. CustFile_ValidaLinhas needs them to check articles and copy
    ''' warehouse and price, and InsertFromVelvovoDoc receives them as well.
    ''' </summary>
    Private mDocOriginalLines As DataTable
    ''' <summary>
    ''' Header free fields of the order. DocumentoPreProcessar loads them even when the order itself
    ''' failed to load.
    ''' </summary>
    Private mDocOriginalCpLiv As DataTable
    ''' <summary>
    ''' Becomes True after the order line quantities are written back, and decides whether a
    ''' cancel restores them. It belongs to one document: DocumentoParaImportar sets it back to False.
    ''' </summary>
    Private mAlterouLinhasOriginal As Boolean = False

    ''' <summary>
    ''' Created by ConnectionsOpen. SysLog calls it directly, so logging before the connections are
    ''' opened throws.
    ''' </summary>
    Private mSysLog As velvovoKernel2022.Logger = Nothing
#End Region

#Region " Properties "


    ' General properties
    Property ExtraParam01() As String Implements IDataProvider.ExtraParam01
        Set(ByVal value As String)
            ' The stored value becomes the Terceiro of every document that DocumentoImportar
            ' builds.
            mExtraParam01 = value
        End Set
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    Property ExtraParam02() As String Implements IDataProvider.ExtraParam02
        Set(ByVal value As String)
            ' Read on each import through CustFile_DocACriar. A value without exactly five
            ' comma-separated parts makes every import throw, and that error comes back in the
            ' document's Res.
            mExtraParam02 = value
        End Set
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    Property ExtraParam03() As String Implements IDataProvider.ExtraParam03
        Set(ByVal value As String)
            mExtraParam03 = value
        End Set
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    Property ExtraParam04() As String Implements IDataProvider.ExtraParam04
        Set(ByVal value As String)
            mExtraParam04 = value
        End Set
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    Property ExtraParam05() As String Implements IDataProvider.ExtraParam05
        Set(ByVal value As String)
            mExtraParam05 = value
        End Set
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    Property ExtraParam06() As String Implements IDataProvider.ExtraParam06
        Set(ByVal value As String)
            mExtraParam06 = value
        End Set
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    Property ExtraParam07() As String Implements IDataProvider.ExtraParam07
        Set(ByVal value As String)
            mExtraParam07 = value
        End Set
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    Property ExtraParam08() As String Implements IDataProvider.ExtraParam08
        Set(ByVal value As String)
            mExtraParam08 = value
        End Set
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    Property ExtraParam09() As String Implements IDataProvider.ExtraParam09
        Set(ByVal value As String)
            mExtraParam09 = value
        End Set
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    Property ExtraParam10() As String Implements IDataProvider.ExtraParam10
        Set(ByVal value As String)
            mExtraParam10 = value
        End Set
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    Property ExtraParam11() As String Implements IDataProvider.ExtraParam11
        Set(ByVal value As String)
            mExtraParam11 = value
        End Set
        Get
            Throw New NotImplementedException()
        End Get
    End Property
    Property Book() As String Implements IDataProvider.Book
        Set(ByVal value As String)
            mBook = value
        End Set
        Get
            Throw New NotImplementedException()
        End Get
    End Property
    Property DataSource() As String Implements IDataProvider.DataSource
        Set(ByVal value As String)
            ' Folder scanned by DocumentosParaImportar. Only its top level is searched.
            mDataSource = value
        End Set
        Get
            Throw New NotImplementedException()
        End Get
    End Property
    Public ReadOnly Property DocumentosParaImportar() As DataTable Implements IDataProvider.DocumentosParaImportar
        Get
            Dim DocCount As Integer = 0
            Dim filename As String
            ' Each read rebuilds the list from scratch, so an id handed out by an earlier read may
            ' point to a different file afterwards.
            mDocToImport = BuildDocumentsList()

            ' InitialCatalog filters names first. The test below then keeps only names ending in
            ' TXT in any letter case, so files already renamed to _PROC or _BAK drop out of the
            ' queue.
            For Each filename In My.Computer.FileSystem.GetFiles(mDataSource, FileIO.SearchOption.SearchTopLevelOnly, mInitialCatalog)
                ' The counter grows for every file that matches the pattern, not just TXT files.
                ' For files a.txt, b.dat and c.txt the ids are 1 and 3.
                DocCount += 1
                If UCase(Microsoft.VisualBasic.Right(filename, 3)) = "TXT" Then
                    mDocToImport.Rows.Add(DocCount.ToString, filename)
                End If
            Next
            Return mDocToImport
        End Get
    End Property
    Public ReadOnly Property DocumentosTodos() As DataTable Implements IDataProvider.DocumentosTodos
        Get
            Throw New NotImplementedException()
        End Get
    End Property
    Property InitialCatalog() As String Implements IDataProvider.InitialCatalog
        Set(ByVal value As String)
            mInitialCatalog = value
        End Set
        Get
            Throw New NotImplementedException()
        End Get
    End Property
    Property Password() As String Implements IDataProvider.Password
        Set(ByVal value As String)
            mPassword = value
        End Set
        Get
            Throw New NotImplementedException()
        End Get
    End Property
    Property User() As String Implements IDataProvider.User
        Set(ByVal value As String)
            mUser = value
        End Set
        Get
            Throw New NotImplementedException()
        End Get
    End Property
    Property XGCOPercWin() As String Implements IDataProvider.XGCOPercWin
        Set(ByVal value As String)
            mXGCOPercWin = value
        End Set
        Get
            Throw New NotImplementedException()
        End Get
    End Property
    Property XGCOPercLog() As String Implements IDataProvider.XGCOPercLog
        Set(ByVal value As String)
            mXGCOPercLog = value
        End Set
        Get
            Throw New NotImplementedException()
        End Get
    End Property
    Property XGCOEmpresa() As String Implements IDataProvider.XGCOEmpresa
        Set(ByVal value As String)
            mXGCOEmpresa = value
        End Set
        Get
            Throw New NotImplementedException()
        End Get
    End Property
    Property XGCOLogin() As String Implements IDataProvider.XGCOLogin
        Set(ByVal value As String)
            mXGCOLogin = value
        End Set
        Get
            Throw New NotImplementedException()
        End Get
    End Property
    Property XGCOPassword() As String Implements IDataProvider.XGCOPassword
        Set(ByVal value As String)
            mXGCOPassword = value
        End Set
        Get
            Throw New NotImplementedException()
        End Get
    End Property
    Property XGCOLoginAlt() As String Implements IDataProvider.XGCOLoginAlt
        Set(ByVal value As String)
            mXGCOLoginAlt = value
        End Set
        Get
            Throw New NotImplementedException()
        End Get
    End Property
    Property XGCOPasswordAlt() As String Implements IDataProvider.XGCOPasswordAlt
        Set(ByVal value As String)
            mXGCOPasswordAlt = value
        End Set
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    Property BDServer() As String Implements IDataProvider.BDServer
        Set(value As String)
            mBDServer = value
        End Set
        Get
            Throw New NotImplementedException
        End Get
    End Property

    Property BDDataBase() As String Implements IDataProvider.BDDataBase
        Set(value As String)
            mBDDataBase = value
        End Set
        Get
            Throw New NotImplementedException
        End Get
    End Property

    Property BDUser() As String Implements IDataProvider.BDUser
        Set(value As String)
            mBDUser = value
        End Set
        Get
            Throw New NotImplementedException
        End Get
    End Property

    Property BDPassword() As String Implements IDataProvider.BDPassword
        Set(value As String)
            mBDPassword = value
        End Set
        Get
            Throw New NotImplementedException
        End Get
    End Property

    Property DocumentosEquivalencias() As String() Implements IDataProvider.DocumentosEquivalencias
        Set(value As String())
            Dim parms() As String
            Dim tparms() As String
            Dim ndx As Integer = 0
            Dim kpEquival As velvovoGcoConnector2022.VelvovoDocComKeyPar = Nothing

            ' Each assignment replaces the whole list.
            mDocsEquival.Clear()
            parms = value

            ' Entries are read from index 1 onward, and empty entries are skipped. Each entry is
            ' origin;destination: the origin as tipo,serie,sector,direcao and the destination as
            ' five comma-separated parts. Any other shape throws, naming the entry's index.
            For ndx = 1 To parms.Length - 1
                ' Preencher o novo documento de equivalência
                If parms(ndx) = "" Then Continue For
                tparms = parms(ndx).Split(";")
                If tparms.Length <> 2 Then Throw New Exception("Conjunto " + ndx.ToString + " de equivalência de documentos está mal definido.")
                Dim tDocOrigem() As String = tparms(0).Split(",")
                Dim tDocDestino() As String = tparms(1).Split(",")
                If tDocOrigem.Length <> 4 Then Throw New Exception("Documento origem do Conjunto " + ndx.ToString + " de equivalência de documentos está mal definido.")
                If tDocDestino.Length <> 5 Then Throw New Exception("Documento destino do Conjunto " + ndx.ToString + " de equivalência de documentos está mal definido.")

                kpEquival = New velvovoGcoConnector2022.VelvovoDocComKeyPar
                kpEquival.Origem.TipoDocumento = tDocOrigem(0).Trim
                ' An empty series becomes 0. CustFile_Equivalencia falls back to such pairs when
                ' no pair with the exact series exists. Any other text is converted implicitly to
                ' the Serie type.
                kpEquival.Origem.Serie = IIf(tDocOrigem(1).Trim = "", 0, tDocOrigem(1).Trim)
                kpEquival.Origem.Sector = tDocOrigem(2).Trim
                kpEquival.Origem.DirecaoMovimento = tDocOrigem(3).ToUpper.Trim
                kpEquival.Destino.TipoDocumento = tDocDestino(0).Trim
                kpEquival.Destino.Serie = IIf(tDocDestino(1).Trim = "", 0, tDocDestino(1).Trim)
                kpEquival.Destino.Sector = tDocDestino(2).Trim
                ' Only S, in any case, sets Finaliza. Any other text leaves it at its default.
                If tDocDestino(3).Trim.ToUpper = "S" Then kpEquival.Destino.Finaliza = True
                mDocsEquival.Add(kpEquival)

            Next
        End Set
        Get
            Throw New NotImplementedException
        End Get
    End Property
    Function DocumentoEmProcessamento(id As String) As velvovoKernel2022.Result Implements IDataProvider.DocumentoEmProcessamento
        DocumentoEmProcessamento = New velvovoKernel2022.Result(velvovoKernel2022.Result.EnumResultType.Ok, "")
        Dim drd As DataRow = Nothing

        Try

            ' Find Document Description
            drd = DocToImportFindById(id)
            If Not IsNothing(drd) Then
                ' RenameFile takes a bare new name, not a path. So the last path segment of the
                ' stored name is taken and _PROC is appended, and the file stays in its folder.
                ' CustFile_GetLines reads that _PROC name, so this rename must happen before
                ' DocumentoParaImportar.
                Dim tstr() As String = Split(drd(1), IO.Path.DirectorySeparatorChar)
                ' Rename file to: {inputfilename}_PROC
                My.Computer.FileSystem.RenameFile(drd("FileName"), tstr(UBound(tstr)) + "_PROC")
            Else
                DocumentoEmProcessamento.Tipo = velvovoKernel2022.Result.EnumResultType.Err
                DocumentoEmProcessamento.Mensagem = String.Format(errDocIdInvalido, id)
            End If
        Catch ex As Exception
            ' Failures such as a missing source file, or a file that already has the _PROC name,
            ' come back in the Result instead of being thrown.
            DocumentoEmProcessamento.Tipo = velvovoKernel2022.Result.EnumResultType.Err
            DocumentoEmProcessamento.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then DocumentoEmProcessamento.Mensagem += vbNewLine + ex.InnerException.Message
        End Try
        Return DocumentoEmProcessamento
    End Function

    Function DocumentoParaImportar(id As String) As velvovoGcoConnector2022.VelvovoDocComercial Implements IDataProvider.DocumentoParaImportar
        ' Carrega ficheiro de linhas
        Dim DocComercial As New velvovoGcoConnector2022.VelvovoDocComercial
        Dim res As New velvovoKernel2022.Result(velvovoKernel2022.Result.EnumResultType.Ok, "")
        Dim dr As DataRow = Nothing
        mAlterouLinhasOriginal = False

        Try
            ' Find Document Description
            dr = DocToImportFindById(id)
            ' An unknown id does not return early. Each later step runs only while res is still
            ' Ok.
            If IsNothing(dr) Then
                res.Tipo = velvovoKernel2022.Result.EnumResultType.Err
                res.Mensagem = String.Format(errDocIdInvalido, id)
            End If
            ' ExternalId is set even when loading fails, so DocumentoCancelarProcessamento can
            ' still find the file by this id.
            DocComercial.Header.ExternalId = id

            ' Get Header related
            If res.Tipo = velvovoKernel2022.Result.EnumResultType.Ok Then
                ' The order key comes only from the file name. CustFile_GetDocOriginal holds the
                ' character positions.
                Dim ocKey As velvovoGcoConnector2022.VelvovoDocComKey = CustFile_GetDocOriginal(dr("FileName"))
                If ocKey.Tipo = velvovoKernel2022.Result.EnumResultType.Ok Then
                    ' Everthing is OK and document is in the list of possible candidates to origin
                    DocComercial.DocsOriginais.Add(ocKey)
                Else
                    ' Update document with proc error and stays in queue
                    res.Tipo = velvovoKernel2022.Result.EnumResultType.Err
                    res.Mensagem = String.Format(errDocOrigId) + vbNewLine + ocKey.Mensagem
                End If
            End If

            ' Get Files related with line info
            If res.Tipo = velvovoKernel2022.Result.EnumResultType.Ok Then
                ' Lines go straight into DocComercial.Lines. A parse that fails partway can
                ' therefore leave the good lines in the list while res reports the error.
                res = CustFile_GetLines(dr("Filename"), DocComercial.Lines)

            End If
            If res.Tipo = velvovoKernel2022.Result.EnumResultType.Ok Then
                ' Checked only after a clean parse. An error from the parse is kept as it is and
                ' not replaced by this message.
                If DocComercial.Lines.Count = 0 Then
                    res.Tipo = velvovoKernel2022.Result.EnumResultType.Err
                    res.Mensagem = String.Format(errNoValidLines, dr("FileName"))
                End If
            End If
        Catch ex As Exception
            res.Tipo = velvovoKernel2022.Result.EnumResultType.Err
            res.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then res.Mensagem += vbNewLine + ex.InnerException.Message
        End Try

        ' Failures are reported through Res and not thrown, so callers must test Res.Tipo before
        ' going on.
        DocComercial.Res.Tipo = res.Tipo
        DocComercial.Res.Mensagem = res.Mensagem
        DocComercial.Res.Erro = res.Erro
        Return DocComercial
    End Function

    Function DocumentoProcessado(id As String) As velvovoKernel2022.Result Implements IDataProvider.DocumentoProcessado
        DocumentoProcessado = New velvovoKernel2022.Result(velvovoKernel2022.Result.EnumResultType.Ok, "")
        Dim drd As DataRow = Nothing

        drd = DocToImportFindById(id)
        If Not IsNothing(drd) Then
            Dim tstr() As String = Split(drd(1), IO.Path.DirectorySeparatorChar)
            ' Renames <name>_PROC to <name>_BAK in the same folder: x.txt_PROC becomes x.txt_BAK,
            ' which keeps it out of later TXT listings. Nothing here is caught, so a failed rename
            ' throws to the caller. An unknown id does nothing and still returns Ok.
            My.Computer.FileSystem.RenameFile(drd(1) & "_PROC", tstr(UBound(tstr)) + "_BAK")
        End If

    End Function
    Sub DocumentoPreProcessar(doc As velvovoGcoConnector2022.VelvovoDocComercial) Implements IDataProvider.DocumentoPreProcessar
        ' Pre-Carrega Documento Original
        Dim res As New velvovoKernel2022.Result(velvovoKernel2022.Result.EnumResultType.Ok, "")
        Try

            ' A Nothing document is ignored and gets no error.
            If Not (IsNothing(doc)) Then

                ' Only the first order key is used. DocumentoParaImportar adds exactly one when
                ' the file name parses.
                If doc.DocsOriginais.Count > 0 Then
                    ' Each call replaces mDocCom and mDocOriginal, so they belong to the latest
                    ' file preprocessed.
                    mDocCom = New velvovoGcoConnector2022.DocumentoComercial(mApiXGCO)
                    mDocOriginal = mDocCom.Load(doc.DocsOriginais(0).TipoDocumento, doc.DocsOriginais(0).Numero, doc.DocsOriginais(0).Serie, doc.DocsOriginais(0).Ano, res)
                    If res.Tipo = velvovoKernel2022.Result.EnumResultType.Ok Then
                        ' The order's date, read late-bound from the loaded header, is copied into
                        ' the key.
                        doc.DocsOriginais(0).Data = mDocOriginal.cab.data
                        ' The order lines are read from the database tables, not from the loaded
                        ' object. CustFile_ValidaLinhas filters them by ARTIGO and reads ARMAZEM
                        ' and PRUNIT from them, and DocumentoImportar passes them on to the
                        ' insert.
                        mDocOriginalLines = velvovoGcoConnector2022.GcHlpDb.DocGcLinGenericGet(doc.DocsOriginais(0).TipoDocumento,
                                                                                           doc.DocsOriginais(0).Numero,
                                                                                           doc.DocsOriginais(0).Serie,
                                                                                           doc.DocsOriginais(0).Ano)
                        If res.Tipo = velvovoKernel2022.Result.EnumResultType.Ok Then
                            ' The validation outcome is reported only through doc.Res. Nothing is
                            ' thrown.
                            res = CustFile_ValidaLinhas(doc)
                            doc.Res.Tipo = res.Tipo
                            doc.Res.Mensagem = res.Mensagem
                        End If
                    Else
                        doc.Res.Tipo = velvovoKernel2022.Result.EnumResultType.Err
                        doc.Res.Mensagem = res.Mensagem
                    End If
                    ' Runs whether or not the order loaded.
                    mDocOriginalCpLiv = velvovoGcoConnector2022.GcHlpDb.DocGcCabCpLivresGet(doc.DocsOriginais(0).TipoDocumento,
                                                                                           doc.DocsOriginais(0).Numero,
                                                                                           doc.DocsOriginais(0).Serie,
                                                                                           doc.DocsOriginais(0).Ano)
                Else
                    doc.Res.Tipo = velvovoKernel2022.Result.EnumResultType.Err
                    doc.Res.Mensagem = "Não existe documento original definido."
                End If
            End If
        Catch ex As Exception
            doc.Res.Tipo = velvovoKernel2022.Result.EnumResultType.Err
            doc.Res.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then doc.Res.Mensagem += vbNewLine + ex.InnerException.Message
        End Try

    End Sub
    Sub DocumentoImportar(velvovoDoc As velvovoGcoConnector2022.VelvovoDocComercial) Implements IDataProvider.DocumentoImportar
        Dim res As New velvovoKernel2022.Result(velvovoKernel2022.Result.EnumResultType.Ok, "")

        'Fase de conversão Transferencia do Artigo
        Dim kpDest As velvovoGcoConnector2022.VelvovoDocComKeyPar = Nothing
        Try
            ' The destination comes only from ExtraParam02, not from the equivalence list. A badly
            ' formed value throws here and is caught below.
            kpDest = CustFile_DocACriar(mExtraParam02)
            If IsNothing(kpDest) Then
                res.Tipo = velvovoKernel2022.Result.EnumResultType.Err
                res.Mensagem = String.Format(errNoEqvParaDoc, velvovoDoc.Header.ExternalId)
            Else
                ' mDocCom is only set by DocumentoPreProcessar. Called without it, the insert
                ' throws and the error comes back in velvovoDoc.Res.
                With velvovoDoc.Header
                    ' T marks the document as a transfer. The three dates are the current day,
                    ' written as dd-MM-yyyy text.
                    .TipoMovimento = "T"
                    .Terceiro = mExtraParam01
                    .TipoDocumento = kpDest.Destino.TipoDocumento
                    .Serie = kpDest.Destino.Serie
                    .Sector = kpDest.Destino.Sector
                    .Data = Format(Now, "dd-MM-yyyy")
                    .TipoPreco = 6
                    .Moeda = "EUR"
                    .IVAIncluido = 0
                    .DataCarga = Format(Now, "dd-MM-yyyy")
                    .DataDescarga = Format(Now, "dd-MM-yyyy")
                    .Origem = velvovoGcoConnector2022.BaseXGCOApi.NextOrigemDocumento.DocumentoGerado

                End With
                ' Assume linhas comuns a todos os documento
                For Each ln As velvovoGcoConnector2022.VelvovoDocComLine In velvovoDoc.Lines
                    ' UseDefaultPrecoUnitario is False because CustFile_ValidaLinhas already
                    ' copied PRUNIT from the matching order line into PrecoUnitario. Discount,
                    ' description, VAT rate and unit come from the article.
                    With ln
                        .TipoDeLinha = velvovoGcoConnector2022.EnumHlpVelvovoGco.TipoLinha.Artigo
                        .UseDefaultDesconto = True ' Utiliza a definição do artigo
                        .UseDefaultDescricao = True ' Utiliza a definição do artigo
                        .UseDefaultPrecoUnitario = False
                        .UseDefaultTaxaIva = True ' Utiliza a definição do artigo
                        .UseDefaultUnidade = True
                    End With
                Next ln

                ' Preenche o resto da informação
                res = mDocCom.InsertFromVelvovoDoc(velvovoDoc, mDocOriginalLines)
            End If


        Catch Ex As Exception
            res.Tipo = velvovoKernel2022.Result.EnumResultType.Err
            ' The class and method prefix is added only when an exception was caught.
            res.Mensagem = "DTCaltavoEncMatPrima::DocumentoImportar Erro: " + Ex.Message
            If Not IsNothing(Ex.InnerException) Then res.Mensagem += vbNewLine + Ex.InnerException.Message
        End Try
        velvovoDoc.Res.Tipo = res.Tipo
        velvovoDoc.Res.Mensagem = res.Mensagem

    End Sub
    Sub DocumentoPosProcessar(velvovoDoc As velvovoGcoConnector2022.VelvovoDocComercial) Implements IDataProvider.DocumentoPosProcessar
        ' Acerta Quantidades dos artigos no documento origem
        Dim res As New velvovoKernel2022.Result(velvovoKernel2022.Result.EnumResultType.Ok, "")
        Dim newQnt As Double
        Dim dtr As DataTable = Nothing
        Dim drda As DataTable = Nothing
        Dim dr As DataRow = Nothing
        Dim dra() As DataRow
        Try
            ' The lines are read again from the database instead of reusing mDocOriginalLines, so
            ' they reflect what is stored now. The DataTable's row states then record which rows
            ' this method changes.
            dtr = velvovoGcoConnector2022.GcHlpDb.DocGcLinGenericGet(velvovoDoc.DocsOriginais(0).TipoDocumento,
                                                                                       velvovoDoc.DocsOriginais(0).Numero,
                                                                                       velvovoDoc.DocsOriginais(0).Serie,
                                                                                       velvovoDoc.DocsOriginais(0).Ano)
            ' When no lines come back, res stays Ok and mAlterouLinhasOriginal stays False, and
            ' the stock and movement updates below still run.
            If Not IsNothing(dtr) Then
                For Each ln As velvovoGcoConnector2022.VelvovoDocComLine In velvovoDoc.Lines
                    ' QuantidadeOriginal is consumed, not Quantidade. Both start equal to the
                    ' file's quantity in CustFile_GetLines.
                    newQnt = ln.QuantidadeOriginal
                    ' Rows of the same article are consumed in the order the query returns them. A
                    ' second import line for the same article sees what the first one left.
                    dra = dtr.Select("ARTIGO='" + ln.Artigo + "' ")
                    ' What the order holds of this article before this line reduces it.
                    Dim SomaTt As Double = 0
                    For Each dr In dra
                        SomaTt += dr("QUANT")
                    Next
                    ' Example: order rows of 5 and 8, importing 10. The first row drops to 0 and
                    ' leaves 5 to place, the second drops to 3 and newQnt reaches 0. Importing 15
                    ' instead empties both rows and leaves 2, which is reported with SomaTt 13.
                    For Each dr In dra
                        If newQnt > 0 Then
                            ' Rows already at zero are skipped, so a row emptied by an earlier
                            ' import line is not touched again.
                            If dr("QUANT") > 0 Then
                                If dr("QUANT") < newQnt Then
                                    ' Quantidade a importar maior que Quantidade da linha a Transferir
                                    newQnt = newQnt - dr("QUANT")
                                    dr("QUANT") = 0
                                ElseIf dr("QUANT") = newQnt Then
                                    newQnt = 0
                                    dr("QUANT") = 0
                                ElseIf dr("QUANT") > newQnt Then
                                    ' Quantidade na linha maior que quantidade a importar. Transferença parcial
                                    dr("QUANT") = dr("QUANT") - newQnt
                                    newQnt = 0
                                End If
                            End If
                        Else
                            Exit For
                        End If
                    Next
                    ' Each short line overwrites res.Mensagem, so the message names the last
                    ' shortage. Any one shortage stops the write-back below.
                    If newQnt > 0 Then
                        ' Não existe quantidade suficiente na origem para importar.
                        res.Tipo = velvovoKernel2022.Result.EnumResultType.Err
                        res.Mensagem = String.Format(errNoQntSuficiente, ln.Quantidade, ln.Artigo, SomaTt, velvovoDoc.DocsOriginais(0).TipoDocumento, velvovoDoc.DocsOriginais(0).Numero, velvovoDoc.DocsOriginais(0).Serie, velvovoDoc.DocsOriginais(0).Ano)
                    End If
                Next ln
                If res.Tipo = velvovoKernel2022.Result.EnumResultType.Ok Then
                    ' Rows changed above are in Modified state. Selecting them yields exactly the
                    ' lines whose QUANT must be written back, and dr("QUANT") reads their current
                    ' value.
                    dra = dtr.Select("", "", DataViewRowState.ModifiedOriginal)

                    ' Todas as linhas tratadas. Atualiza os valores no documento original
                    For Each dr In dra
                        velvovoGcoConnector2022.GcHlpDb.DocGcLinQuantUpd(dr("TPDOCUM"), dr("NNUMDOC"), dr("SERIE"), dr("ANO"), dr("NUMLINHA"), dr("QUANT"))
                    Next
                    ' Clears the Modified states only on this local table, after the database
                    ' writes are done.
                    dtr.AcceptChanges()
                    mAlterouLinhasOriginal = True

                End If

            Else
                ' Problemas porque documento original não tem linhas.
                ' Isto nem sequer será teoricamente possível
            End If
            ' Verifica se os novas quantidades no documento original geraram um documento Convertido
            If mAlterouLinhasOriginal Then
                ' The order counts as fully converted only when no line has QUANT above zero.
                ' DocGcCabConvertidoUpd is then called with -1. DocumentoCancelarProcessamento
                ' resets that same flag to 0 when it restores the order lines.
                Dim DocEstaCompleto As Boolean = True
                For Each dr In dtr.Rows
                    If dr("QUANT") > 0 Then
                        DocEstaCompleto = False
                        Exit For
                    End If
                Next
                If DocEstaCompleto Then velvovoGcoConnector2022.GcHlpDb.DocGcCabConvertidoUpd(velvovoDoc.DocsOriginais(0).TipoDocumento,
                                                                               velvovoDoc.DocsOriginais(0).Numero,
                                                                               velvovoDoc.DocsOriginais(0).Serie,
                                                                               velvovoDoc.DocsOriginais(0).Ano,
                                                                                                  -1)
            End If
            ' The order is released both on success and on a quantity shortage. An exception
            ' thrown before this line skips the release.
            If Not IsNothing(mDocOriginal) Then mDocCom.Release(mDocOriginal)
            If res.Tipo = velvovoKernel2022.Result.EnumResultType.Ok Then
                ' Insere no Log das linhas da transferencia
                For Each ln As velvovoGcoConnector2022.VelvovoDocComLine In velvovoDoc.Lines
                    velvovoGcoConnector2022.GcHlpDb.CaltaVoLocalExistQuantUpd(ln.Artigo,
                                                                        ln.NossoLote,
                                                                        ln.VossoLote,
                                                                        ln.CaltaVoLocal,
                                                                        ln.CaltaVoRolo,
                                                                        ln.Armazem,
                                                                        -ln.QuantidadeOriginal)
                    velvovoGcoConnector2022.GcHlpDb.CaltaVoLocalMovimIns(velvovoDoc.Header.TipoDocumento,
                                                                velvovoDoc.Header.NossoNoDocumento,
                                                                velvovoDoc.Header.Serie,
                                                                velvovoDoc.Header.Ano,
                                                                ln.NumeroDaLinhaIns,
                                                                ln.Artigo,
                                                                ln.NossoLote,
                                                                ln.VossoLote,
                                                                ln.CaltaVoLocal,
                                                                ln.CaltaVoRolo,
                                                                -ln.QuantidadeOriginal)

                Next
            Else
                ' After a shortage the order lines, the local stock and the movement log are all
                ' left as they were.
                velvovoDoc.Res.Tipo = velvovoKernel2022.Result.EnumResultType.Err
                velvovoDoc.Res.Mensagem = res.Mensagem
            End If
        Catch ex As Exception
            velvovoDoc.Res.Tipo = velvovoKernel2022.Result.EnumResultType.Err
            velvovoDoc.Res.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then velvovoDoc.Res.Mensagem += vbNewLine + ex.InnerException.Message
        End Try
    End Sub
    Function DocumentoCancelarProcessamento(velvovoDoc As velvovoGcoConnector2022.VelvovoDocComercial) As velvovoKernel2022.Result Implements IDataProvider.DocumentoCancelarProcessamento
        DocumentoCancelarProcessamento = New velvovoKernel2022.Result(velvovoKernel2022.Result.EnumResultType.Ok, "")
        Dim drd As DataRow = Nothing
        Dim stmp() As String
        Dim dtd As DataTable = Nothing
        Dim drda As DataTable = Nothing
        Dim dr As DataRow = Nothing
        Dim drs() As DataRow
        Try
            ' Under Option Strict Off the document number converts to Boolean. Any non-zero number
            ' means a document was created and must be deleted, while zero skips the delete.
            If velvovoDoc.Header.NossoNoDocumento Then
                ' Apaga encomenda
                With velvovoDoc.Header
                    ' Delete's Result becomes the return value, but the steps below still run
                    ' whatever it reports.
                    DocumentoCancelarProcessamento = mDocCom.Delete(.TipoDocumento,
                                                             .NossoNoDocumento,
                                                             .Serie,
                                                             .Ano)
                End With
            End If

            ' Skipped when DocumentoPosProcessar never wrote the order lines, so cancelling after
            ' a shortage leaves the order unchanged.
            If mAlterouLinhasOriginal Then
                ' Regista os acertos ao documento original

                dtd = velvovoGcoConnector2022.GcHlpDb.DocGcLinGenericGet(velvovoDoc.DocsOriginais(0).TipoDocumento,
                                                                                       velvovoDoc.DocsOriginais(0).Numero,
                                                                                       velvovoDoc.DocsOriginais(0).Serie,
                                                                                       velvovoDoc.DocsOriginais(0).Ano)
                If Not IsNothing(dtd) Then

                    For Each ln As velvovoGcoConnector2022.VelvovoDocComLine In velvovoDoc.Lines
                        ' Example: rows with QUANT 3 of QTDORIG 8 and QUANT 0 of QTDORIG 5,
                        ' restoring 10. The first row is filled to 8 using 5, and the second takes
                        ' the remaining 5 and reaches 5.
                        Dim qnt2aCompletar As Double = ln.QuantidadeOriginal
                        drs = dtd.Select("ARTIGO='" + ln.Artigo + "' ")
                        For Each dr In drs
                            If qnt2aCompletar > 0 Then
                                ' Ver qual é a quantidade a restabelecer
                                If dr("QUANT") + qnt2aCompletar <= dr("QTDORIG") Then
                                    dr("QUANT") += qnt2aCompletar
                                    qnt2aCompletar = 0
                                Else
                                    qnt2aCompletar -= dr("QTDORIG") - dr("QUANT")
                                    dr("QUANT") = dr("QTDORIG")
                                End If
                            Else
                                Exit For
                            End If
                        Next dr
                    Next ln

                    ' No final destes ajustes faz o update
                    drs = dtd.Select("", "", DataViewRowState.ModifiedOriginal)
                    ' Todas as linhas tratadas. Atualiza os valores no documento original
                    For Each dr In drs
                        velvovoGcoConnector2022.GcHlpDb.DocGcLinQuantUpd(dr("TPDOCUM"), dr("NNUMDOC"), dr("SERIE"), dr("ANO"), dr("NUMLINHA"), dr("QUANT"))
                    Next
                    dtd.AcceptChanges()

                Else
                    ' Problemas porque documento original não tem linhas.
                    ' Isto nem sequer será teoricamente possível
                End If

                ' Descarta estado de conversão total
                velvovoGcoConnector2022.GcHlpDb.DocGcCabConvertidoUpd(velvovoDoc.DocsOriginais(0).TipoDocumento,
                                                                                       velvovoDoc.DocsOriginais(0).Numero,
                                                                                       velvovoDoc.DocsOriginais(0).Serie,
                                                                                       velvovoDoc.DocsOriginais(0).Ano,
                                                                                       0)
            End If
            If Not IsNothing(mDocOriginal) Then mDocCom.Release(mDocOriginal)

            ' When all else fails or after success clean up

            drd = DocToImportFindById(velvovoDoc.Header.ExternalId)
            If Not IsNothing(drd) Then
                stmp = Split(drd("FileName"), IO.Path.DirectorySeparatorChar)
                ' Renames <name>_PROC back to the original name, so the next read of
                ' DocumentosParaImportar lists the file again.
                My.Computer.FileSystem.RenameFile(drd("FileName") & "_PROC", stmp(UBound(stmp)))
            Else
                DocumentoCancelarProcessamento.Tipo = velvovoKernel2022.Result.EnumResultType.Err
                DocumentoCancelarProcessamento.Mensagem = String.Format(errDocIdInvalido, velvovoDoc.Header.ExternalId)
            End If

        Catch ex As Exception
            DocumentoCancelarProcessamento.Tipo = velvovoKernel2022.Result.EnumResultType.Err
            DocumentoCancelarProcessamento.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then DocumentoCancelarProcessamento.Mensagem += vbNewLine + ex.InnerException.Message
        End Try
    End Function

#End Region
#Region " Connections and Logging methods "
    Function ConnectionsOpen() As velvovoKernel2022.Result Implements IDataProvider.ConnectionsOpen
        ' Assume Gc Base de Dados é o Sage200c.
        velvovoGcoConnector2022.GcHlpDb.mDbServer = mBDServer
        velvovoGcoConnector2022.GcHlpDb.mDbDataBase = mBDDataBase
        velvovoGcoConnector2022.GcHlpDb.mDbUserId = mBDUser
        velvovoGcoConnector2022.GcHlpDb.mDbPassword = mBDPassword
        ' The logger needs the connection string built from those settings, so it must come after
        ' the four assignments.
        mSysLog = New velvovoKernel2022.Logger(velvovoGcoConnector2022.GcHlpDb.DbSysBuildConnectionString(), "Caltavo Mat.Prima", "Sistema")
        ' The API result is returned as the result of opening. The logger exists even when that
        ' result is an error.
        Return ApiInicializar()
    End Function

    Function ConnectionsClose() As velvovoKernel2022.Result Implements IDataProvider.ConnectionsClose
        ' Needs mApiXGCO, which ConnectionsOpen creates.
        Return ApiFinalizar()
    End Function
    Public Sub SysLog(texto As String, tipo As velvovoKernel2022.Logger.LogEntryType) Implements IDataProvider.SysLog
        mSysLog.WriteEntry(texto, tipo, True)
    End Sub
#End Region

#Region " Local private procedures and functions "
    Private Function BuildDocumentsList() As DataTable
        ' Eleven columns. DocumentosParaImportar fills only ID and FileName, so the other columns
        ' of its rows hold DBNull.
        BuildDocumentsList = New DataTable
        BuildDocumentsList.Columns.Add("ID", GetType(String))
        BuildDocumentsList.Columns.Add("FileName", GetType(String))
        BuildDocumentsList.Columns.Add("Terminal", GetType(String))
        BuildDocumentsList.Columns.Add("DataSync", GetType(String))
        BuildDocumentsList.Columns.Add("Terceiro", GetType(String))
        BuildDocumentsList.Columns.Add("TerceiroNome", GetType(String))
        BuildDocumentsList.Columns.Add("DocOrTipo", GetType(String))
        BuildDocumentsList.Columns.Add("DocOrSerie", GetType(String))
        BuildDocumentsList.Columns.Add("DocOrNumero", GetType(String))
        BuildDocumentsList.Columns.Add("DocOrAno", GetType(String))
        BuildDocumentsList.Columns.Add("Estado", GetType(Integer))
        Return BuildDocumentsList
    End Function
    Private Function CustFile_GetDocOriginal(sFilename As String) As velvovoGcoConnector2022.VelvovoDocComKey
        ' Possíveis documentos Origem. Do ficheiro Devolve o documento original associado ás linhas importadas.
        CustFile_GetDocOriginal = New velvovoGcoConnector2022.VelvovoDocComKey
        Try
            Dim lstr() As String = sFilename.Split(IO.Path.DirectorySeparatorChar)
            ' Only the bare file name is parsed, by 0-based position: 0 is skipped, 1–3 give the
            ' type (upper-cased), 4–5 the series, 6–11 the number and 12–15 the year.
            ' xENC010001230007.txt gives ENC, 01, 000123, 0007. A name under 16 characters throws,
            ' and the error is returned as Err.
            Dim fname As String = lstr(UBound(lstr))
            With CustFile_GetDocOriginal
                .TipoDocumento = fname.Substring(1, 3).ToUpper
                .Serie = fname.Substring(4, 2)
                .Numero = fname.Substring(6, 6)
                .Ano = fname.Substring(12, 4)
                .DirecaoMovimento = IIf(.TipoDocumento = "EMP", "T", "T")
            End With
        Catch ex As Exception
            CustFile_GetDocOriginal.Tipo = velvovoKernel2022.Result.EnumResultType.Err
            CustFile_GetDocOriginal.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then CustFile_GetDocOriginal.Mensagem += vbNewLine + ex.InnerException.Message
        End Try
        Return CustFile_GetDocOriginal
    End Function
    Public Function CustFile_GetLines(sFileName As String, Lns As List(Of velvovoGcoConnector2022.VelvovoDocComLine)) As velvovoKernel2022.Result

        CustFile_GetLines = New velvovoKernel2022.Result(velvovoKernel2022.Result.EnumResultType.Ok, "")
        Dim sLn As velvovoGcoConnector2022.VelvovoDocComLine = Nothing
        Dim art As DataTable = Nothing
        Try
            ' Reads the renamed _PROC file, so DocumentoEmProcessamento must already have run for
            ' this file. A missing file is caught and returned as Err.
            Dim objReader As New System.IO.StreamReader(sFileName + "_PROC")
            Dim stmp As String = objReader.ReadToEnd()
            objReader.Close()
            objReader.Dispose()
            ' Splitting on LF and then removing CR from each piece accepts both LF and CRLF line
            ' endings.
            Dim vDocs() As String = stmp.Split(vbLf)
            Dim tDoc() As String
            Dim linha As String = ""
            Dim lncount As Integer = 0
            For Each stmp In vDocs
                lncount += 1
                If lncount = 1 Then Continue For ' Hearders provides information not really needed.
                'Processar linha
                linha = stmp.Replace(Convert.ToString(Chr(13)), "")
                If linha.Length = 0 Then Continue For ' Ignora linhas vazias
                ' Fields by position: barcode, NossoLote, VossoLote, CaltaVoRolo, CaltaVoLocal,
                ' quantity. A line whose barcode is found but has fewer than six fields throws,
                ' and the catch replaces every message gathered so far with that one.
                tDoc = linha.Split("|")
                ' Only the first active article found for the barcode is used.
                art = velvovoGcoConnector2022.GcHlpDb.ArtigosByCodBarrasActivo(tDoc(0))
                If art.Rows.Count > 0 Then
                    sLn = New velvovoGcoConnector2022.VelvovoDocComLine()
                    With sLn
                        .Artigo = art.Rows(0)(0)
                        .NossoLote = tDoc(1)
                        .VossoLote = tDoc(2)
                        .CaltaVoRolo = tDoc(3)
                        .CaltaVoLocal = tDoc(4)
                        ' The quantity text is converted implicitly under Option Strict Off, using
                        ' the current culture's number format.
                        .Quantidade = tDoc(5)
                        .QuantidadeOriginal = tDoc(5)
                        .LinhaDeContagem = lncount

                    End With
                    Lns.Add(sLn)
                Else
                    ' An unknown barcode marks the result Err but reading goes on, so one pass
                    ' reports every bad barcode, one per line of the message.
                    CustFile_GetLines.Tipo = velvovoKernel2022.Result.EnumResultType.Err
                    CustFile_GetLines.Mensagem &= IIf(CustFile_GetLines.Mensagem.Length = 0,
                                                      String.Format(errCodBarrasSemArtigo, tDoc(0), lncount),
                                                      vbNewLine + String.Format(errCodBarrasSemArtigo, tDoc(0), lncount))
                End If
            Next

        Catch ex As Exception
            CustFile_GetLines.Tipo = velvovoKernel2022.Result.EnumResultType.Err
            CustFile_GetLines.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then CustFile_GetLines.Mensagem += vbNewLine + ex.InnerException.Message
        End Try
        Return CustFile_GetLines
    End Function
    Private Function CustFile_ValidaLinhas(docimp As velvovoGcoConnector2022.VelvovoDocComercial) As velvovoKernel2022.Result
        'Valida informação do Documento das Linhas. 
        ' Fica tudo para o Pós-Processamento processar. 
        ' É necessário acertar quantidades de Trasnferefência no original.
        CustFile_ValidaLinhas = New velvovoKernel2022.Result(velvovoKernel2022.Result.EnumResultType.Ok, "")
        Dim dtLocs As DataTable = Nothing
        Dim drows() As DataRow
        Try
            ' All locations are loaded once and filtered in memory for each line.
            dtLocs = velvovoGcoConnector2022.GcHlpDb.CaltavoLocalizacoesGet("", "")
            For Each ln As velvovoGcoConnector2022.VelvovoDocComLine In docimp.Lines
                drows = dtLocs.Select("LOCAL='" + ln.CaltaVoLocal + "' ")
                If drows.Count = 0 Then
                    CustFile_ValidaLinhas.Tipo = velvovoKernel2022.Result.EnumResultType.Err
                    CustFile_ValidaLinhas.Mensagem &= IIf(CustFile_ValidaLinhas.Mensagem.Length = 0,
                                                          String.Format(errLocalNaoExiste, ln.CaltaVoLocal, ln.LinhaDeContagem),
                                                          vbNewLine + String.Format(errLocalNaoExiste, ln.CaltaVoLocal, ln.LinhaDeContagem)
                                                          )
                End If
                ' The destination local is checked only on lines that have one set.
                If Not IsNothing(ln.CaltaVoLocalDest) Then
                    drows = dtLocs.Select("LOCAL='" + ln.CaltaVoLocalDest + "' ")
                    If drows.Count = 0 Then
                        CustFile_ValidaLinhas.Tipo = velvovoKernel2022.Result.EnumResultType.Err
                        CustFile_ValidaLinhas.Mensagem &= IIf(CustFile_ValidaLinhas.Mensagem.Length = 0,
                                                              String.Format(errLocalDestinoNaoExiste, ln.CaltaVoLocalDest, ln.LinhaDeContagem),
                                                              vbNewLine + String.Format(errLocalDestinoNaoExiste, ln.CaltaVoLocalDest, ln.LinhaDeContagem)
                                                              )
                    End If
                End If
                ' Any article that has a composition is rejected.
                If velvovoGcoConnector2022.GcHlpDb.ArtigoTemComposicao(ln.Artigo) Then
                    ' É uma Matéria_prima. Logo não deve ter uma composição 
                    CustFile_ValidaLinhas.Tipo = velvovoKernel2022.Result.EnumResultType.Err
                    CustFile_ValidaLinhas.Mensagem &= IIf(CustFile_ValidaLinhas.Mensagem.Length = 0,
                                                              String.Format(errNaoComposto, ln.Artigo, ln.LinhaDeContagem),
                                                              vbNewLine + String.Format(errNaoComposto, ln.Artigo, ln.LinhaDeContagem)
                                                              )
                End If
                ' Needs mDocOriginalLines from DocumentoPreProcessar. When the article is on
                ' several order lines, warehouse and price come from the first one.
                drows = mDocOriginalLines.Select("ARTIGO='" + ln.Artigo + "'")
                If drows.Count = 0 Then
                    CustFile_ValidaLinhas.Tipo = velvovoKernel2022.Result.EnumResultType.Err
                    CustFile_ValidaLinhas.Mensagem &= IIf(CustFile_ValidaLinhas.Mensagem.Length = 0,
                                                              String.Format(errNoArtigo, ln.Artigo, ln.LinhaDeContagem),
                                                              vbNewLine + String.Format(errNoArtigo, ln.Artigo, ln.LinhaDeContagem)
                                                              )
                Else
                    ' Completar linha de Encomenda com informação do documento origem.
                    ln.Armazem = drows(0).Item("ARMAZEM")
                    ln.PrecoUnitario = drows(0).Item("PRUNIT")
                    ' Stock is checked for this line's Quantidade in the warehouse just copied, so
                    ' the check depends on the order line found above.
                    If Not velvovoGcoConnector2022.GcHlpDb.ArtigoTemExistenciaSuficiente(ln.Artigo, ln.Quantidade, ln.Armazem) Then
                        CustFile_ValidaLinhas.Tipo = velvovoKernel2022.Result.EnumResultType.Err
                        CustFile_ValidaLinhas.Mensagem &= IIf(CustFile_ValidaLinhas.Mensagem.Length = 0,
                                                          String.Format(errNoStock, ln.Artigo, ln.LinhaDeContagem, ln.Armazem),
                                                          vbNewLine + String.Format(errNoStock, ln.Artigo, ln.LinhaDeContagem, ln.Armazem)
                                                          )
                    End If
                End If
            Next
        Catch ex As Exception
            ' An exception replaces all messages gathered so far with its own text.
            CustFile_ValidaLinhas.Tipo = velvovoKernel2022.Result.EnumResultType.Err
            CustFile_ValidaLinhas.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then CustFile_ValidaLinhas.Mensagem += vbNewLine + ex.InnerException.Message
        End Try
    End Function
    Private Function CustFile_Equivalencia(velvovoDoc As velvovoGcoConnector2022.VelvovoDocComercial) As velvovoGcoConnector2022.VelvovoDocComKeyPar
        ' Devolve o Doc Destino de equivalência para o Doc Origem do velvovoDoc
        CustFile_Equivalencia = Nothing
        ' Novo teste de documentos. O destino sera imediato
        Dim checkDoc As velvovoGcoConnector2022.VelvovoDocComKeyPar = Nothing
        checkDoc = Nothing
        Dim docTipo As String = String.Empty
        Dim docDirMov As String = String.Empty
        Dim docSector As String = String.Empty
        Dim docSerie As Integer = 0
        ' Without an order key the result is Nothing.
        If velvovoDoc.DocsOriginais.Count > 0 Then
            docTipo = velvovoDoc.DocsOriginais.Item(0).TipoDocumento.ToUpper
            docSerie = velvovoDoc.DocsOriginais.Item(0).Serie
            docSector = velvovoDoc.DocsOriginais.Item(0).Sector.ToUpper
            docDirMov = velvovoDoc.DocsOriginais.Item(0).DirecaoMovimento.ToUpper
            ' Only the document side is upper-cased before comparing. The configured type and
            ' sector are compared as they were stored.
            checkDoc = mDocsEquival.Find(Function(x) x.Origem.TipoDocumento = docTipo AndAlso
                                                        x.Origem.Serie = docSerie AndAlso
                                                        x.Origem.Sector = docSector AndAlso
                                                        x.Origem.DirecaoMovimento = docDirMov)

            ' Danger. Non matching found. Try neasties match: Doc+Sector only! Serie is zero!
            ' Special case when the moment of conversion between regimes
            If IsNothing(checkDoc) Then checkDoc = mDocsEquival.Find(Function(x) x.Origem.TipoDocumento = docTipo AndAlso
                                                        x.Origem.Serie = 0 AndAlso
                                                        x.Origem.Sector = docSector AndAlso
                                                        x.Origem.DirecaoMovimento = docDirMov)

        End If
        Return checkDoc
    End Function
    Private Function CustFile_DocACriar(param As String) As velvovoGcoConnector2022.VelvovoDocComKeyPar
        ' Returns the destination document
        Dim kpDest As velvovoGcoConnector2022.VelvovoDocComKeyPar = Nothing
        ' Only a destination is given here, and its fifth field sets Imprime. ENC,,A,S,N gives
        ' type ENC, series 0, sector A, Finaliza True and Imprime False.
        Dim tDocDestino() As String = param.Split(",")
        ' <encomenda>,<serie>,<sector>,<finalizado>,<imprime>
        If tDocDestino.Length <> 5 Then Throw New Exception("Documento destino para Saída de Consumo, está mal definido.")
        kpDest = New velvovoGcoConnector2022.VelvovoDocComKeyPar
        kpDest.Destino.TipoDocumento = tDocDestino(0).Trim
        kpDest.Destino.Serie = IIf(tDocDestino(1).Trim = "", 0, tDocDestino(1).Trim)
        kpDest.Destino.Sector = tDocDestino(2).Trim
        If tDocDestino(3).Trim.ToUpper = "S" Then kpDest.Destino.Finaliza = True
        If tDocDestino(4).Trim.ToUpper = "S" Then kpDest.Destino.Imprime = True
        Return kpDest

    End Function

    Private Function DocToImportFindById(id As String) As DataRow
        DocToImportFindById = Nothing
        Dim drs() As DataRow
        ' The id is matched as text inside a filter expression. The first match is returned, or
        ' Nothing when there is none. mDocToImport must already exist, so DocumentosParaImportar
        ' has to be read first.
        Dim filter As String = "Id ='" + id + "'"
        Dim ndx As Integer
        drs = mDocToImport.Select(filter)
        For ndx = 0 To drs.GetUpperBound(0)
            DocToImportFindById = drs(ndx)
            Exit For
        Next
        Return DocToImportFindById
    End Function
    Private Function ApiInicializar() As velvovoKernel2022.Result
        ' The API object is created once. Calling ConnectionsOpen again runs Inicializar again on
        ' the same object.
        If IsNothing(mApiXGCO) Then
            mApiXGCO = New velvovoGcoConnector2022.BaseXGCOApi
        End If
        Return mApiXGCO.Inicializar(mXGCOPercWin, mXGCOPercLog, mXGCOEmpresa, mXGCOLogin, mXGCOPassword, mXGCOLoginAlt, mXGCOPasswordAlt)
    End Function
    Private Function ApiFinalizar() As velvovoKernel2022.Result
        ApiFinalizar = New velvovoKernel2022.Result(velvovoKernel2022.Result.EnumResultType.Ok, "")
        ' Needs mApiXGCO from an earlier ConnectionsOpen. The Result returned is the Ok one built
        ' above.
        mApiXGCO.Terminar()
    End Function

#End Region


End Class

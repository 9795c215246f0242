' Imports purchase documents from a spreadsheet into the commercial system through the XGCO API,
' acting as an IDataProvider driven by an external caller. ConnectionsOpen points the shared
' GcHlpDb helper at the database, creates the logger and starts the API session.
' DocumentosParaImportar reads and sorts the spreadsheet and lists one entry per supplier and
' document number. Each entry then passes through DocumentoParaImportar (lines),
' DocumentoPreProcessar (a new DocumentoComercial), DocumentoImportar (header and insert) and
' DocumentoPosProcessar (free header fields), or DocumentoCancelarProcessamento (delete).
' mXlsToImport and mDocToImport must be filled by the list read before any per-document call, and
' mDocCom must be created by pre-processing before import or cancel.
Imports velvovoKernel2022
Imports velvovoGcoConnector2022

Public Class DTMeldenoControl
    Implements IDataProvider

#Region "Messages"
    ''' <summary>
    ''' Message templates for String.Format. The numbered placeholders take the article or location,
    ''' the counting line and similar values from the method that reports the problem.
    ''' </summary>
    Const errCodBarrasSemArtigo As String = "Código de Barras < {0] > sem artigo associado. Na linha {1} do ficheiro de Contagens"
    Const errLocalNaoExiste As String = "O Local < {0} > indicado na linha {1} do ficheiro de Contagens, não existe."
    Const errLocalDestinoNaoExiste As String = "O Local Destino < {0} > indicado na linha {1} do ficheiro de Contagens, não existe."
    Const errNaoComposto As String = "O artigo < {0} > indicado na linha {1} do ficheiro de Contagens, é um composto."
    Const errDocIdInvalido As String = "Não existe documento com o Identificador < {0} >."
    Const errDocOrigId As String = "Surgiram problemas ao extrair identificação do documento original."
    Const errNoValidLines As String = "Ficheiro de leituras < {0} > sem linhas válidas."
    Const errNoStock As String = "Artigo < {0} > indicado na linha {1}, sem existência suficiente {2}."
    Const errNoQntSuficiente As String = "A quantidade {0} importada do artigo {1}, é superior á quantidade {2} existente no documento {3}-{4}-{5}-{6}."
    Const errNoArtigo As String = "Artigo < {0} > indicado na linha {1}, não existe no documento origem."
    Const errNoEqvParaDoc As String = "Documento com ID {0} não tem documento de equivalência. Não foi processado."
#End Region
#Region "Properties"
    ''' <summary>
    ''' Connection settings set by the caller. The BD* values are copied into GcHlpDb by
    ''' ConnectionsOpen, and the XGCO* values are passed to the API's Inicializar in ApiInicializar.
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

    ''' <summary>
    ''' Free parameters set by the caller. 01 holds "type,series" for the header, 02 the sector, 03
    ''' the article used for leftover lines, and 06 to 08 the destination read by
    ''' CustFile_DocACriar.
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

    ''' <summary>
    ''' Created once by ApiInicializar and reused across later connections, so its version is set
    ''' only at creation.
    ''' </summary>
    Private mApiXGCO As BaseXGCOApi
    ''' <summary>
    ''' Rebuilt on every read of DocumentosParaImportar; DocToImportFindById looks up entries here
    ''' by ID.
    ''' </summary>
    Private mDocToImport As DataTable
    ''' <summary>
    ''' Filled by the DocumentosEquivalencias setter and searched by CustFile_Equivalencia.
    ''' </summary>
    Private mDocsEquival As New List(Of VelvovoDocComKeyPar)
    ''' <summary>
    ''' Sorted spreadsheet rows. CustFile_GetLines and DocumentoImportar select from this table by
    ''' supplier and document number, so it must be loaded before either runs.
    ''' </summary>
    Private mXlsToImport As DataTable
    ''' <summary>
    ''' Created per document in DocumentoPreProcessar; used for insert, delete and release.
    ''' </summary>
    Private mDocCom As DocumentoComercial = Nothing
    ''' <summary>
    ''' Released through mDocCom after post-processing or cancel whenever it holds a value.
    ''' </summary>
    Private mDocOriginal As Object
    ''' <summary>
    ''' Passed to InsertFromVelvovoDoc, and searched by CustFile_ValidaLinhas for the article's
    ''' warehouse and price.
    ''' </summary>
    Private mDocOriginalLines As DataTable
    Private mDocOriginalCpLiv As DataTable
    Private mAlterouLinhasOriginal As Boolean = False
    ''' <summary>
    ''' Created in ConnectionsOpen; SysLog writes through it, so logging needs ConnectionsOpen to
    ''' have run first.
    ''' </summary>
    Private mSysLog As Logger = Nothing

#Region "Implementa IDataProvider"
    ''' <summary>
    ''' ExtraParam01 to ExtraParam11 only store and return the value; their meaning comes from where
    ''' the fields are read.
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
    Public Property DataSource As String Implements IDataProvider.DataSource
        Get
            Return mDataSource
        End Get
        Set(value As String)
            mDataSource = value
        End Set
    End Property
    Public ReadOnly Property DocumentosParaImportar As DataTable Implements IDataProvider.DocumentosParaImportar
        Get
            ' IDs run from 1 in the order distinct documents are met in the sorted rows.
            Dim lID As Integer = 1

            ' Each read starts a new empty list, so every access re-reads the file and reassigns
            ' IDs from 1.
            mDocToImport = BuildDocumentsList()

            Try
                Dim ExcelData As New XclDataReader
                ExcelData.FileName = mDataSource
                mXlsToImport = ExcelData.ReadDataFile("")

                If mXlsToImport.Rows.Count > 0 Then

                    Dim xView As DataView

                    xView = New DataView(mXlsToImport)
                    ' Sorting by date and then number means earlier documents get lower IDs. The
                    ' brackets are needed because the column name contains spaces and '#'.
                    xView.Sort = "Data, [No# Docum#]"

                    ' The sorted copy replaces the table read from the file, so later Select calls
                    ' work on the sorted rows.
                    mXlsToImport = xView.ToTable

                    ' One entry is added per supplier and number, so a document with several rows
                    ' appears once. Its ID loads all rows of that supplier and number.
                    For Each ln As DataRow In mXlsToImport.Rows
                        If mDocToImport.AsEnumerable.Any(Function(r) r("DocOrNumero") = ln("No# Docum#").ToString AndAlso r("Terceiro") = ln("Fornecedor").ToString) Then Continue For
                        Dim newln As DataRow = mDocToImport.NewRow
                        ' ID goes into a String column, which is why DocToImportFindById compares
                        ' it as a quoted text value.
                        newln("ID") = lID
                        newln("FileName") = mDataSource
                        newln("DocOrNumero") = ln("No# Docum#").ToString
                        newln("Terceiro") = ln("Fornecedor").ToString
                        lID = lID + 1
                        mDocToImport.Rows.Add(newln)
                    Next

                End If

            Catch ex As Exception
                ' SysLog needs mSysLog, which exists only after ConnectionsOpen.
                SysLog(ex.Message, Logger.LogEntryType.Error)
            End Try

            ' Any read or sort failure goes to the system log, and the list is returned as built
            ' so far, possibly empty.
            Return mDocToImport

        End Get
    End Property
    ''' <summary>
    ''' Always returns Nothing; only DocumentosParaImportar provides a list.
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
    Public Property BDServer As String Implements IDataProvider.BDServer
        Get
            Return mBDServer
        End Get
        Set(value As String)
            mBDServer = value
        End Set
    End Property
    Public Property BDDataBase As String Implements IDataProvider.BDDataBase
        Get
            Return mBDDataBase
        End Get
        Set(value As String)
            mBDDataBase = value
        End Set
    End Property
    Public Property BDUser As String Implements IDataProvider.BDUser
        Get
            Return mBDUser
        End Get
        Set(value As String)
            mBDUser = value
        End Set
    End Property
    Public Property BDPassword As String Implements IDataProvider.BDPassword
        Get
            Return mBDPassword
        End Get
        Set(value As String)
            mBDPassword = value
        End Set
    End Property

    ''' <summary>
    ''' The getter always returns Nothing. The setter parses each entry as "origin;destination". The
    ''' origin has 4 comma-separated fields (type, series, sector, direction), and the destination
    ''' has 5 (type, series, sector, finalise flag, and a fifth that is not read). For example,
    ''' "A,1,X,s;B,,X,S,N" gives origin A/1/X/S and destination B with series 0, set to finalise.
    ''' </summary>
    Public Property DocumentosEquivalencias As String() Implements IDataProvider.DocumentosEquivalencias
        Get
            Return Nothing
        End Get
        Set
            Dim ItemsEqui() As String
            Dim Config() As String
            Dim Origem() As String
            Dim Destino() As String
            Dim i As Integer = 0
            Dim keyPar As VelvovoDocComKeyPar = Nothing

            'Torna a String[] como singleton, aqui faço reset
            mDocsEquival.Clear()

            ItemsEqui = value

            ' Starts at index 1, so the first array element is never parsed, and empty entries are
            ' skipped.
            For i = 1 To ItemsEqui.Length - 1
                If ItemsEqui(i) <> "" Then
                    Config = ItemsEqui(i).Split(";")
                    ' A malformed entry throws out of the setter. Earlier entries stay in
                    ' mDocsEquival because the list was already cleared and partly refilled.
                    If Config.Length <> 2 Then
                        Throw New Exception("Conjunto " & i.ToString & " de equivalência de documentos está mal definido.")
                    End If

                    Origem = Config(0).Split(",")
                    Destino = Config(1).Split(",")

                    If Origem.Length <> 4 Then
                        Throw New Exception("Documento origem do Conjunto " & i.ToString & " de equivalência de documentos está mal definido.")
                    End If
                    If Destino.Length <> 5 Then
                        Throw New Exception("Documento destino do Conjunto " & i.ToString & " de equivalência de documentos está mal definido.")
                    End If

                    keyPar = New VelvovoDocComKeyPar
                    keyPar.Origem.TipoDocumento = Origem(0).Trim
                    ' An empty series becomes 0, which CustFile_Equivalencia treats as the
                    ' fallback for any series.
                    keyPar.Origem.Serie = IIf(Origem(1).Trim = "", 0, Origem(1).Trim)
                    ' Type and sector are only trimmed, while CustFile_Equivalencia compares them
                    ' with upper-cased values, so they match only when configured in capitals.
                    keyPar.Origem.Sector = Origem(2).Trim
                    keyPar.Origem.DirecaoMovimento = Origem(3).ToUpper.Trim
                    keyPar.Destino.TipoDocumento = Destino(0).Trim
                    keyPar.Destino.Serie = IIf(Destino(1).Trim = "", 0, Destino(1).Trim)
                    keyPar.Destino.Sector = Destino(2).Trim
                    ' Finaliza is set only for "S" in any case; any other value leaves it as the
                    ' new key pair has it.
                    If (Destino(3).Trim.ToUpper = "S") Then
                        keyPar.Destino.Finaliza = True
                    End If
                    mDocsEquival.Add(keyPar)
                End If
            Next i
        End Set
    End Property

    ''' <summary>
    ''' Returns a new Result without doing anything else.
    ''' </summary>
    Public Function DocumentoEmProcessamento(id As String) As Result Implements IDataProvider.DocumentoEmProcessamento
        Return New Result
    End Function
    ''' <summary>
    ''' Finds the list entry by ID, then builds lines from all spreadsheet rows for that supplier
    ''' and number. It returns a document in every case, with the outcome copied into its Res
    ''' instead of being thrown.
    ''' </summary>
    Public Function DocumentoParaImportar(id As String) As VelvovoDocComercial Implements IDataProvider.DocumentoParaImportar
        Dim res As New Result
        Dim newDoc As New VelvovoDocComercial  ' Garante a instancia que será preenchida
        Dim newLn As VelvovoDocComLine
        Dim docRow As DataRow = Nothing

        Try
            docRow = DocToImportFindById(id)
            If IsNothing(docRow) Then
                res.Tipo = Result.EnumResultType.Error
                res.Mensagem = String.Format(errDocIdInvalido, id)
            End If

            ' ExternalId is set even when the lookup fails, because DocumentoImportar finds the
            ' spreadsheet rows again through this value.
            newDoc.Header.ExternalId = id

            If res.Tipo = Result.EnumResultType.Success Then
                ' CustFile_GetLines appends straight into newDoc.Lines and returns its own Result.
                res = CustFile_GetLines(docRow("Terceiro").ToString, docRow("DocOrNumero").ToString, newDoc.Lines)
            End If

            If res.Tipo = Result.EnumResultType.Success Then
                ' Zero lines means every matching row had a zero quantity or an empty article.
                If newDoc.Lines.Count = 0 Then
                    res.Tipo = Result.EnumResultType.Error
                    res.Mensagem = String.Format(errNoValidLines, docRow("FileName"))
                End If
            End If

        Catch ex As Exception
            res.Tipo = Result.EnumResultType.Error
            res.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then
                res.Mensagem = res.Mensagem & Chr(13) & Chr(10) & ex.InnerException.Message
            End If
        End Try

        newDoc.Res.Tipo = res.Tipo
        newDoc.Res.Mensagem = res.Mensagem
        newDoc.Res.Erro = res.Erro

        Return newDoc

    End Function
    ''' <summary>
    ''' Returns a new Result without doing anything else.
    ''' </summary>
    Public Function DocumentoProcessado(id As String) As Result Implements IDataProvider.DocumentoProcessado
        Return New Result
    End Function
    ''' <summary>
    ''' Gives each document a fresh DocumentoComercial bound to the API session. This needs
    ''' ConnectionsOpen before it, must run before DocumentoImportar, and does nothing for a Nothing
    ''' document.
    ''' </summary>
    Public Sub DocumentoPreProcessar(doc As VelvovoDocComercial) Implements IDataProvider.DocumentoPreProcessar
        Dim res As New Result
        Try
            If Not IsNothing(doc) Then
                mDocCom = New DocumentoComercial(mApiXGCO)
            End If
        Catch ex As Exception
            doc.Res.Tipo = Result.EnumResultType.Error
            doc.Res.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then
                doc.Res.Mensagem = doc.Res.Mensagem & Chr(13) & Chr(10) & ex.InnerException.Message
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Fills the header from the first spreadsheet row of the document and fixed settings, forces
    ''' line flags, and inserts through mDocCom. Errors go into isiDoc.Res.
    ''' </summary>
    Public Sub DocumentoImportar(isiDoc As VelvovoDocComercial) Implements IDataProvider.DocumentoImportar
        Dim res As New Result
        Dim keyPar As VelvovoDocComKeyPar = Nothing
        Dim docRow As DataRow
        Dim docRowsAll() As DataRow
        Dim cpLivre() As String

        Try
            docRow = DocToImportFindById(isiDoc.Header.ExternalId)
            If IsNothing(docRow) Then
                res.Tipo = Result.EnumResultType.Error
                res.Mensagem = String.Format(errDocIdInvalido, isiDoc.Header.ExternalId)
            End If

            ' Takes all rows for the supplier and number. Because of the date sort, the first of
            ' these is the earliest and supplies the header values.
            docRowsAll = mXlsToImport.Select("Fornecedor='" & docRow("Terceiro").ToString & "' AND [No# Docum#]='" & docRow("DocOrNumero").ToString & "' ")
            If docRowsAll.Length > 0 Then docRow = docRowsAll(0)

            With isiDoc.Header
                .TipoMovimento = "C"
                ' Left-pads the supplier to 5 characters with zeros, e.g. "42" gives "00042"; a
                ' longer value keeps only its last 5 characters.
                .Terceiro = Right("00000" & docRow("Fornecedor").ToString, 5)
                ' ExtraParam01 must hold at least "type,series"; with fewer parts the index throws
                ' and the error is caught below.
                cpLivre = mExtraParam01.Split(",")
                .TipoDocumento = cpLivre(0)
                .Serie = cpLivre(1)
                .Sector = mExtraParam02
                .NossoNoDocumento = docRow("No# Docum#").ToString
                ' Keeps the first 10 characters of the date cell's text; shorter text throws and
                ' is caught.
                .Data = docRow("Data").ToString.Substring(0, 10)
                .TipoPreco = 6
                .IVAIncluido = 0
                .DataCarga = .Data
                .DataDescarga = .Data
                .Origem = BaseXGCOApi.NextOrigemDocumento.Outros
                ' External numbering together with NossoNoDocumento makes the document number come
                ' from the spreadsheet.
                .NumeracaoExterna = True
                .GeraMovContabilistico = False
            End With

            ' Price, discount and unit stay as CustFile_GetLines set them, while the VAT rate is
            ' left to the system default.
            For Each newLn In isiDoc.Lines
                With newLn
                    .TipoDeLinha = EnumHlpVelvovoGco.TipoLinha.Artigo
                    .UseDefaultDesconto = False
                    .UseDefaultPrecoUnitario = False
                    .UseDefaultTaxaIva = True
                    .UseDefaultUnidade = False
                End With
            Next

            ' Import process
            res = mDocCom.InsertFromVelvovoDoc(isiDoc, mDocOriginalLines)

        Catch ex As Exception
            res.Tipo = Result.EnumResultType.Error
            ' Every message from this method starts with this fixed prefix.
            res.Mensagem = "DTCaltavoEncMatPrima::DocumentoImportar Erro: " & ex.Message
            If Not IsNothing(ex.InnerException) Then
                res.Mensagem = res.Mensagem & Chr(13) & Chr(10) & ex.InnerException.Message
            End If
        End Try

        isiDoc.Res.Tipo = res.Tipo
        isiDoc.Res.Mensagem = res.Mensagem

    End Sub
    ''' <summary>
    ''' Stores the first line's lot values (acidity and kilograms of oil, from CustFile_GetLines) as
    ''' free header fields CL01 and CL02 of the created document, then releases mDocOriginal.
    ''' </summary>
    Public Sub DocumentoPosProcessar(isiDoc As VelvovoDocComercial) Implements IDataProvider.DocumentoPosProcessar
        Dim res As New Result
        Dim dtLots As DataTable = Nothing

        Dim tblLivres As DataTable
        Dim newRow As DataRow = Nothing

        Try
            ' The returned table is used only for its columns, through NewRow.
            tblLivres = GcHlpDb.DocGcCabCpLivresGet(isiDoc.Header.TipoDocumento, isiDoc.Header.NossoNoDocumento, isiDoc.Header.Serie, isiDoc.Header.Ano)

            newRow = tblLivres.NewRow
            newRow("TIPODOC") = isiDoc.Header.TipoDocumento
            newRow("SERIE") = isiDoc.Header.Serie
            newRow("NDOC") = isiDoc.Header.NossoNoDocumento
            newRow("ANO") = isiDoc.Header.Ano
            ' isiDoc.Lines(0) requires at least one line; an empty list throws and is reported
            ' through the catch.
            newRow("CL01") = isiDoc.Lines(0).NossoLote
            newRow("CL02") = isiDoc.Lines(0).VossoLote

            res = GcHlpDb.DocGcCabCpLivresAdd(newRow)
            ' A failed add marks the document as an error, but the release below still runs.
            If res.Tipo <> Result.EnumResultType.Success Then
                isiDoc.Res.Tipo = Result.EnumResultType.Error
                isiDoc.Res.Mensagem = res.Mensagem
            End If

            If Not IsNothing(mDocOriginal) Then
                mDocCom.Release(mDocOriginal)
            End If

        Catch ex As Exception
            isiDoc.Res.Tipo = Result.EnumResultType.Error
            isiDoc.Res.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then
                isiDoc.Res.Mensagem = isiDoc.Res.Mensagem & Chr(13) & Chr(10) & ex.InnerException.Message
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Deletes the created document only when a number was assigned and CriouDocumento is set, so a
    ''' failed insert that created nothing is left alone. It then releases mDocOriginal.
    ''' </summary>
    Public Function DocumentoCancelarProcessamento(isiDoc As VelvovoDocComercial) As Result Implements IDataProvider.DocumentoCancelarProcessamento
        Dim res As New Result
        Dim rowOrigDestino As DataRow = Nothing
        Dim tblOrigDestino As DataTable = Nothing

        Dim rowLot As DataRow = Nothing
        Dim tblLots As DataTable = Nothing

        Try

            ' And evaluates both conditions; the header must have a number as well as the created
            ' flag.
            If isiDoc.Header.NossoNoDocumento <> 0 And isiDoc.Header.CriouDocumento Then
                With isiDoc.Header
                    res = mDocCom.Delete(.TipoDocumento, .NossoNoDocumento, .Serie, .Ano)
                End With
            End If

            ' Liberta a memoria
            If Not IsNothing(mDocOriginal) Then
                mDocCom.Release(mDocOriginal)
            End If

        Catch ex As Exception
            res.Tipo = Result.EnumResultType.Error
            res.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then
                res.Mensagem = res.Mensagem & Chr(13) & Chr(10) & ex.InnerException.Message
            End If
        End Try

        Return res
    End Function
    ''' <summary>
    ''' The GcHlpDb fields are set on the helper itself, so every later GcHlpDb call uses these
    ''' settings. They must be set before the logger asks for its connection string.
    ''' </summary>
    Public Function ConnectionsOpen() As Result Implements IDataProvider.ConnectionsOpen
        GcHlpDb.mDbServer = mBDServer
        GcHlpDb.mDbDataBase = mBDDataBase
        GcHlpDb.mDbUserId = mBDUser
        GcHlpDb.mDbPassword = mBDPassword
        mSysLog = New Logger(GcHlpDb.DbSysBuildConnectionString(), "Meldeno Winlagar Control", "Sistema")
        ' The connection result is the API start-up result; the database settings are only stored
        ' here.
        Return ApiInicializar()
    End Function
    ''' <summary>
    ''' Returns whatever ApiFinalizar returns, which is a fresh Result whatever Terminar did.
    ''' </summary>
    Public Function ConnectionsClose() As Result Implements IDataProvider.ConnectionsClose
        Return ApiFinalizar()
    End Function
    Public Sub SysLog(texto As String, tipo As Logger.LogEntryType) Implements IDataProvider.SysLog
        mSysLog.WriteEntry(texto, tipo, True)
    End Sub
#End Region
#Region "Métodos principais"
    ''' <summary>
    ''' Only ID, FileName, Terceiro and DocOrNumero are filled by DocumentosParaImportar; the other
    ''' columns stay empty.
    ''' </summary>
    Private Function BuildDocumentsList() As DataTable
        Dim RetVal As New DataTable
        RetVal.Columns.Add("ID", GetType(String))
        RetVal.Columns.Add("FileName", GetType(String))

        RetVal.Columns.Add("Terminal", GetType(String))
        RetVal.Columns.Add("DataSync", GetType(String))
        RetVal.Columns.Add("Terceiro", GetType(String))     ' Cliente ou Fornecedor

        RetVal.Columns.Add("TerceiroNome", GetType(String))     ' Cliente ou Fornecedor

        RetVal.Columns.Add("DocOrTipo", GetType(String))    ' Documento do ano Original
        RetVal.Columns.Add("DocOrSerie", GetType(String))   ' Documento do ano Original
        RetVal.Columns.Add("DocOrNumero", GetType(String))  ' Documento do ano Original
        RetVal.Columns.Add("DocOrAno", GetType(String))     ' Documento do ano Original
        RetVal.Columns.Add("Estado", GetType(Integer))

        Return RetVal
    End Function

    ''' <summary>
    ''' Reads a document key from the last path segment. The first character is skipped, then 1-3
    ''' give the type (upper-cased), 4-5 the series, 6-11 the number and 12-15 the year. For
    ''' example, "xABC01000042YYYY.csv" gives type ABC, series 01, number 000042, year YYYY. A
    ''' shorter name throws, and the error goes into RetVal.
    ''' </summary>
    Private Function CustFile_GetDocOriginal(ByVal sFilename As String) As VelvovoDocComKey
        Dim RetVal As New VelvovoDocComKey

        Try
            Dim sName() As String = sFilename.Split("\")
            Dim sFile As String = sName(UBound(sName))

            With RetVal
                .TipoDocumento = sFile.Substring(1, 3).ToUpper
                .Serie = sFile.Substring(4, 2)
                .Numero = sFile.Substring(6, 6)
                .Ano = sFile.Substring(12, 4)
                .DirecaoMovimento = IIf(.TipoDocumento = "EMP", "T", "T")

            End With

        Catch ex As Exception
            RetVal.Tipo = Result.EnumResultType.Error
            RetVal.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then
                RetVal.Mensagem = RetVal.Mensagem & Chr(13) & Chr(10) & ex.InnerException.Message
            End If

        End Try

        Return RetVal

    End Function
    ''' <summary>
    ''' Appends one article line per usable spreadsheet row of the given supplier and number to Lns.
    ''' It adds a second line when the price split leaves a remainder. If an exception occurs, lines
    ''' already added stay in Lns and the error is returned.
    ''' </summary>
    Public Function CustFile_GetLines(ByVal Fornecedor As String, ByVal Numdoc As String, ByVal Lns As List(Of VelvovoDocComLine)) As Result
        Dim RetVal As New Result

        Dim tmp As VelvovoDocComLine = Nothing
        Dim xlsRows() As DataRow
        Dim xlsRow As DataRow
        Dim ln As Integer

        Dim lQnt As Double = 0
        Dim lNumSaco As String = String.Empty
        Dim lArmazRec As String = String.Empty
        Dim lUnid As String = String.Empty
        Dim lArmazOri As String = String.Empty
        Dim lLoc As String = String.Empty
        Dim lPrUn As String = String.Empty
        Dim lAcidez As Double = 0
        Dim lKgsAzeite As Double = 0
        Dim lTotal As Double = 0
        Dim lAgua As Double = 0
        Dim lSL As Double = 0

        Try
            xlsRows = mXlsToImport.Select("Fornecedor='" & Fornecedor & "' AND [No# Docum#]='" & Numdoc & "' ")

            ' Numbers both article lines and leftover lines, in order, for LinhaDeContagem.
            ln = 0
            For Each xlsRow In xlsRows

                ' NotNull supplies the default when a cell has no value, so a missing quantity or
                ' article makes the row skipped below.
                lQnt = GcHlpDb.NotNull(xlsRow("Quantd#"), 0)
                lNumSaco = GcHlpDb.NotNull(xlsRow("Artigo"), "")
                lUnid = GcHlpDb.NotNull(xlsRow("Unid#"), "")
                lPrUn = GcHlpDb.NotNull(xlsRow("Preço Un#"), "")
                lArmazRec = GcHlpDb.NotNull(xlsRow("Armaz#"), "")

                lAcidez = GcHlpDb.NotNull(xlsRow("Acidez"), 0)
                lKgsAzeite = GcHlpDb.NotNull(xlsRow("Kgs Azeite"), 0)
                lTotal = GcHlpDb.NotNull(xlsRow("Total"), 0)

                ' Rows with a zero quantity or an empty article are skipped and do not advance the
                ' line counter.
                If lQnt <> 0 And lNumSaco <> "" Then

                    tmp = New VelvovoDocComLine

                    ln = ln + 1
                    Dim lSobra As Double = 0
                    With tmp
                        ' Left-pads the warehouse to 3 characters, e.g. "7" gives "007".
                        .Armazem = Right("000" & lArmazRec, 3)
                        .Artigo = lNumSaco
                        .Desconto = ""
                        .DescontoValor = 0
                        .Descricao = ""
                        .Estado = 1
                        .UseDefaultDescricao = True
                        .Factor = 1
                        .LinhaOriginal = 0
                        .LinhaRelacionada = 0
                        .NumeroDaLinha = 0
                        .NumeroOriginal = 0
                        .OrDoc = ""
                        .OrAno = 0
                        .OrNum = 0
                        .OrSerie = 0

                        If lPrUn = "" Then
                            .PrecoUnitario = 0
                        Else
                            Dim temp As Double = 0
                            lPrUn = lPrUn.Replace(".", ",")
                            Double.TryParse(lPrUn, temp)
                            .PrecoUnitario = temp
                        End If
                        ' The price always comes from Total divided by quantity, replacing the
                        ' value set just above. lSobra receives the amount the truncated price
                        ' leaves short of Total.
                        .PrecoUnitario = CustFile_Prunitario(lTotal, lQnt, lSobra)
                        .UseDefaultPrecoUnitario = False
                        .Quantidade = lQnt
                        .TaxaDesconto = 0
                        .UseDefaultDesconto = True
                        .TaxaIva = 0
                        .UseDefaultTaxaIva = True
                        .TipoDeLinha = 1
                        .Unidade = lUnid
                        .UseDefaultUnidade = False
                        .ValorDescontoLinha = 0
                        .Vendedor = ""

                        ' Acidity and kilograms of oil travel as lot text; DocumentoPosProcessar
                        ' copies the first line's values into the header.
                        .NossoLote = lAcidez.ToString()
                        .VossoLote = lKgsAzeite.ToString()
                        .DataValidadeLote = ""
                        .NumeroSerie = ""
                        .MotivoIsencao = ""

                        .LinhaDeContagem = ln
                        .EcotaxaProcessada = True
                    End With
                    Lns.Add(tmp)

                    'CRIA UMA LINHA PARA A AGUA

                    If lSobra > 0 Then
                        Dim tmpAgua As New VelvovoDocComLine

                        ln = ln + 1
                        With tmpAgua
                            .Armazem = Right("000" & lArmazRec, 3)
                            ' The leftover line uses the ExtraParam03 article with quantity 1 and
                            ' price sobra, so the two lines together reach Total.
                            .Artigo = mExtraParam03
                            .Desconto = ""
                            .DescontoValor = 0
                            .Estado = 1
                            .UseDefaultDescricao = True
                            .Factor = 1
                            .LinhaOriginal = 0
                            .LinhaRelacionada = 0
                            .NumeroDaLinha = 0
                            .NumeroOriginal = 0
                            .OrDoc = ""
                            .OrAno = 0
                            .OrNum = 0
                            .OrSerie = 0

                            .PrecoUnitario = lSobra
                            .UseDefaultPrecoUnitario = False
                            .Quantidade = 1
                            .TaxaDesconto = 0
                            .UseDefaultDesconto = True
                            .TaxaIva = 0
                            .UseDefaultTaxaIva = True
                            .TipoDeLinha = 1
                            .Unidade = lUnid
                            .UseDefaultUnidade = False
                            .ValorDescontoLinha = 0
                            .Vendedor = ""

                            .NossoLote = ""
                            .VossoLote = ""
                            .DataValidadeLote = ""
                            .NumeroSerie = ""
                            .MotivoIsencao = ""

                            .LinhaDeContagem = ln
                            .EcotaxaProcessada = True
                        End With
                        Lns.Add(tmpAgua)
                    End If

                End If
            Next

        Catch ex As Exception
            RetVal.Tipo = Result.EnumResultType.Error
            RetVal.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then
                RetVal.Mensagem = RetVal.Mensagem & Chr(13) & Chr(10) & ex.InnerException.Message
            End If
        End Try

        Return RetVal

    End Function
    ''' <summary>
    ''' Splits Total into a unit price the line can carry plus a leftover amount for a separate
    ''' line. The unit price is cut to 3 decimals, never rounded up. For example, val 1 and qnt 7
    ''' give 0.142; the product 0.994 rounds to 0.99, so sobra becomes 0.01 and 0.99 + 0.01 gives
    ''' back 1.
    ''' </summary>
    Private Function CustFile_Prunitario(ByVal val As Double, ByVal qnt As Double, ByRef sobra As Double) As Double
        Dim prUnit As Double = 0
        Dim valorLinha As Decimal = 0

        ' CustFile_GetLines calls this only with a non-zero quantity, so the division always has a
        ' divisor.
        prUnit = val / qnt
        prUnit = Math.Truncate(prUnit * 1000) / 1000
        ' valorLinha is Decimal, so the product is converted before rounding to cents, with halves
        ' rounded away from zero.
        valorLinha = prUnit * qnt
        valorLinha = Math.Round(valorLinha, 2, MidpointRounding.AwayFromZero)

        If Convert.ToDouble(valorLinha) = val Then
            sobra = 0
        ElseIf Convert.ToDouble(valorLinha) < val Then
            sobra = (val - Convert.ToDouble(valorLinha))
            sobra = Math.Truncate(sobra * 100) / 100
        ElseIf Convert.ToDouble(valorLinha) > val Then
            prUnit = val / qnt
            prUnit = Math.Truncate(prUnit * 100) / 100
            ' In this branch the product is not rounded, so valorLinha is exactly price times
            ' quantity.
            valorLinha = prUnit * qnt
            If Convert.ToDouble(valorLinha) = val Then
                sobra = 0
            ElseIf Convert.ToDouble(valorLinha) < val Then
                sobra = (val - Convert.ToDouble(valorLinha))
                sobra = Math.Truncate(sobra * 100) / 100
            End If
        End If

        ' Adds whatever the cent truncation of sobra dropped, so that sobra plus valorLinha reaches
        ' val. If the 2-decimal product still exceeds val, sobra keeps the value passed in, which
        ' CustFile_GetLines sets to 0, so no extra line is made.
        If (sobra + Convert.ToDouble(valorLinha)) < val Then
            Console.WriteLine("")
            ' Continuing the 0.996 case: sobra 0.006 truncates to 0.00, and this raises it back to
            ' 0.006.
            sobra = sobra + (val - (sobra + Convert.ToDouble(valorLinha)))
        End If

        ' The same condition checked again; because the sum minus val is negative here,
        ' subtracting it also raises sobra by the shortfall.
        If (sobra + Convert.ToDouble(valorLinha)) < val Then
            Console.WriteLine("")
            sobra = sobra - ((sobra + Convert.ToDouble(valorLinha)) - val)
        End If

        ' Returns the truncated unit price. The leftover goes back only through sobra.
        Return prUnit

    End Function
    ''' <summary>
    ''' Checks every line and collects all problems, joined by line breaks, instead of stopping at
    ''' the first. The checks are: location exists, destination location exists when set, article
    ''' has no composition, and article appears in mDocOriginalLines. mDocOriginalLines must be
    ''' loaded before this runs.
    ''' </summary>
    Private Function CustFile_ValidaLinhas(docimp As VelvovoDocComercial) As Result
        Dim RetVal As New Result
        Dim tblLoc As DataTable = Nothing
        Dim arrRows() As DataRow

        Try
            ' Loads all locations once; each line is then matched against them in memory.
            tblLoc = GcHlpDb.CaltavoLocalizacoesGet("", "")

            For Each myln As VelvovoDocComLine In docimp.Lines
                arrRows = tblLoc.Select("LOCAL='" & myln.CaltaVoLocal & "' ")
                If arrRows.Count = 0 Then
                    RetVal.Tipo = Result.EnumResultType.Error
                    ' IIf evaluates both branches; the first message is added without a leading
                    ' line break.
                    RetVal.Mensagem = RetVal.Mensagem & IIf(RetVal.Mensagem.Length = 0, String.Format(errLocalNaoExiste, myln.CaltaVoLocal, myln.LinhaDeContagem),
                                                                                        Chr(13) & Chr(10) & String.Format(errLocalNaoExiste, myln.CaltaVoLocal, myln.LinhaDeContagem))
                End If

                If Not IsNothing(myln.CaltaVoLocalDest) Then
                    arrRows = tblLoc.Select("LOCAL='" & myln.CaltaVoLocalDest & "' ")
                    If arrRows.Count = 0 Then
                        RetVal.Tipo = Result.EnumResultType.Error
                        RetVal.Mensagem = RetVal.Mensagem & IIf(RetVal.Mensagem.Length = 0, String.Format(errLocalDestinoNaoExiste, myln.CaltaVoLocalDest, myln.LinhaDeContagem),
                                                                                            Chr(13) & Chr(10) & String.Format(errLocalDestinoNaoExiste, myln.CaltaVoLocalDest, myln.LinhaDeContagem))
                    End If
                End If


                If GcHlpDb.ArtigoTemComposicao(myln.Artigo) Then
                    RetVal.Tipo = Result.EnumResultType.Error
                    RetVal.Mensagem = RetVal.Mensagem & IIf(RetVal.Mensagem.Length = 0, String.Format(errNaoComposto, myln.Artigo, myln.LinhaDeContagem),
                                                                                        Chr(13) & Chr(10) & String.Format(errNaoComposto, myln.Artigo, myln.LinhaDeContagem))
                End If

                arrRows = mDocOriginalLines.Select("ARTIGO='" & myln.Artigo & "'")
                If arrRows.Count = 0 Then
                    RetVal.Tipo = Result.EnumResultType.Error
                    RetVal.Mensagem = RetVal.Mensagem & IIf(RetVal.Mensagem.Length = 0, String.Format(errNoArtigo, myln.Artigo, myln.LinhaDeContagem),
                                                                        Chr(13) & Chr(10) & String.Format(errNoArtigo, myln.Artigo, myln.LinhaDeContagem))

                Else
                    ' Warehouse and price are replaced from the first original line with the same
                    ' article, and the stock check below uses that warehouse.
                    myln.Armazem = arrRows(0)("ARMAZEM")
                    myln.PrecoUnitario = arrRows(0)("PRUNIT")  ' Garante que o preço é igual ao do documento original!

                    If Not GcHlpDb.ArtigoTemExistenciaSuficiente(myln.Artigo, myln.Quantidade, myln.Armazem) Then
                        RetVal.Tipo = Result.EnumResultType.Error
                        RetVal.Mensagem = RetVal.Mensagem & IIf(RetVal.Mensagem.Length = 0, String.Format(errNoStock, myln.Artigo, myln.LinhaDeContagem, myln.Armazem),
                                                                            Chr(13) & Chr(10) & String.Format(errNoStock, myln.Artigo, myln.LinhaDeContagem, myln.Armazem))

                    End If

                End If

            Next

        Catch ex As Exception
            RetVal.Tipo = Result.EnumResultType.Error
            RetVal.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then
                RetVal.Mensagem = RetVal.Mensagem & Chr(13) & Chr(10) & ex.InnerException.Message
            End If
        End Try

        Return RetVal
    End Function
    ''' <summary>
    ''' Matches only the first original document against the configured pairs. An exact series match
    ''' wins, and an entry with series 0 is used as a fallback. It returns Nothing when there is no
    ''' original document or no match.
    ''' </summary>
    Private Function CustFile_Equivalencia(ByVal isiDoc As VelvovoDocComercial) As VelvovoDocComKeyPar
        Dim RetVal As VelvovoDocComKeyPar = Nothing
        Dim found As VelvovoDocComKeyPar = Nothing
        Dim DirecaoMov As String = String.Empty
        Dim Ord_TipoDoc As String = String.Empty
        Dim Ord_Setor As String = String.Empty
        Dim Ord_Serie As Integer = 0

        If isiDoc.DocsOriginais.Count > 0 Then
            Ord_TipoDoc = isiDoc.DocsOriginais(0).TipoDocumento.ToUpper
            Ord_Serie = isiDoc.DocsOriginais(0).Serie
            Ord_Setor = isiDoc.DocsOriginais(0).Sector.ToUpper
            DirecaoMov = isiDoc.DocsOriginais(0).DirecaoMovimento.ToUpper

            found = mDocsEquival.Find(Function(x) (x.Origem.TipoDocumento = Ord_TipoDoc) AndAlso (x.Origem.Serie = Ord_Serie) AndAlso (x.Origem.Sector = Ord_Setor) AndAlso (x.Origem.DirecaoMovimento = DirecaoMov))
            If IsNothing(found) Then
                found = mDocsEquival.Find(Function(x) (x.Origem.TipoDocumento = Ord_TipoDoc) AndAlso (x.Origem.Serie = 0) AndAlso (x.Origem.Sector = Ord_Setor) AndAlso (x.Origem.DirecaoMovimento = DirecaoMov))
            End If

        End If

        Return found
    End Function
    ''' <summary>
    ''' Builds a key pair whose destination comes from ExtraParam06 to 08, set neither to finalise
    ''' nor to print.
    ''' </summary>
    Private Function CustFile_DocACriar(param As String) As VelvovoDocComKeyPar
        Dim RetVal As VelvovoDocComKeyPar = Nothing

        RetVal = New VelvovoDocComKeyPar

        RetVal.Destino.TipoDocumento = mExtraParam06
        RetVal.Destino.Serie = mExtraParam07
        RetVal.Destino.Sector = mExtraParam08
        RetVal.Destino.Finaliza = False
        RetVal.Destino.Imprime = False

        Return RetVal
    End Function

    ''' <summary>
    ''' Returns the first list row whose ID equals id, or Nothing. IDs are unique because
    ''' DocumentosParaImportar numbers them in sequence.
    ''' </summary>
    Private Function DocToImportFindById(id As String) As DataRow
        Dim retVal As DataRow = Nothing

        Dim condFind As String = "Id ='" & id & "'"
        Dim rows() As DataRow

        rows = mDocToImport.Select(condFind)
        For Each row As DataRow In rows
            retVal = row
            Exit For
        Next

        Return retVal
    End Function
#End Region
#Region "Métodos auxiliares"
    ''' <summary>
    ''' Creates the API object only the first time, then starts a session on every call with the
    ''' XGCO settings, including the alternate login.
    ''' </summary>
    Private Function ApiInicializar() As Result
        If IsNothing(mApiXGCO) Then
            mApiXGCO = New BaseXGCOApi
            mApiXGCO.VersaoGestaoEmpresarial = BaseXGCOApi.VersoesGestaoEmpresarial.PRI2020
        End If
        Return mApiXGCO.Inicializar(mXGCOPercWin, mXGCOPercLog, mXGCOEmpresa, mXGCOLogin, mXGCOPassword, mXGCOLoginAlt, mXGCOPasswordAlt)
    End Function
    ''' <summary>
    ''' Requires ApiInicializar to have created mApiXGCO; returns a new Result without looking at
    ''' what Terminar did.
    ''' </summary>
    Private Function ApiFinalizar() As Result
        Dim retVal As New Result

        mApiXGCO.Terminar()

        Return retVal
    End Function

#End Region
End Class

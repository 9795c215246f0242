' Turns a spreadsheet of document lines into commercial documents and inserts them through the GCO
' connector API. DocumentosParaImportar must be read first: it loads the file into mXlsToImport
' and builds mDocToImport, with one numbered row for each distinct Data, TipoDoc and NumDoc. For
' each of those IDs, DocumentoParaImportar filters the same spreadsheet rows into lines and a
' header. DocumentoPreProcessar creates mDocCom, which DocumentoImportar needs, and
' DocumentoPosProcessar or DocumentoCancelarProcessamento finish the document. ConnectionsOpen
' must come before SysLog and ConnectionsClose, because it creates the logger and the API object.
' DocumentosEquivalencias must be set before headers are built, since it fills mDocsEquival.
Imports velvovoKernel2022
Imports velvovoGcoConnector2022

Public Class DTRondaEncFromPrimavera
    Implements IDataProvider

#Region "Declarações Locais"

    Const errCodBarrasSemArtigo As String = "Código de Barras < {0] > sem artigo associado. Na linha {1} do ficheiro de Contagens"
    ''' <summary>
    ''' Templates filled with String.Format; {0} is the local or article code and {1} is the line's
    ''' LinhaDeContagem, as passed in CustFile_ValidaLinhas.
    ''' </summary>
    Const errLocalNaoExiste As String = "O Local < {0} > indicado na linha {1} do ficheiro de Contagens, não existe."
    Const errLocalDestinoNaoExiste As String = "O Local Destino < {0} > indicado na linha {1} do ficheiro de Contagens, não existe."
    Const errNaoComposto As String = "O artigo < {0} > indicado na linha {1} do ficheiro de Contagens, é um composto."
    ''' <summary>
    ''' Used by each method that looks a document up with DocToImportFindById; {0} is the ID as the
    ''' caller passed it.
    ''' </summary>
    Const errDocIdInvalido As String = "Não existe documento com o Identificador < {0} >."
    Const errDocOrigId As String = "Surgiram problemas ao extrair identificação do documento original."
    Const errNoValidLines As String = "Ficheiro de leituras < {0} > sem linhas válidas."
    Const errNoStock As String = "Artigo < {0} > indicado na linha {1}, sem existência suficiente {2}."
    Const errNoQntSuficiente As String = "A quantidade {0} importada do artigo {1}, é superior á quantidade {2} existente no documento {3}-{4}-{5}-{6}."
    Const errNoArtigo As String = "Artigo < {0} > indicado na linha {1}, não existe no documento origem."
    Const errNoEqvParaDoc As String = "Documento com ID {0} não tem documento de equivalência. Não foi processado."

    Private mBook As String
    ''' <summary>
    ''' Path of the spreadsheet, given to XclDataReader.FileName each time DocumentosParaImportar is
    ''' read.
    ''' </summary>
    Private mDataSource As String
    Private mInitialCatalog As String
    Private mUser As String
    Private mPassword As String

    ''' <summary>
    ''' Copied into the shared GcHlpDb fields in ConnectionsOpen, before the logger's connection
    ''' string is built from them.
    ''' </summary>
    Private mBDServer As String
    Private mBDDataBase As String
    Private mBDUser As String
    Private mBDPassword As String

    ''' <summary>
    ''' Passed in this exact order to mApiXGCO.Inicializar by ApiInicializar.
    ''' </summary>
    Private mXGCOPercWin As String
    Private mXGCOPercLog As String
    Private mXGCOEmpresa As String
    Private mXGCOLogin As String
    Private mXGCOPassword As String
    Private mXGCOLoginAlt As String
    Private mXGCOPasswordAlt As String

    ''' <summary>
    ''' Of these, only mExtraParam06, 07 and 08 are read, by CustFile_DocACriar, as destination
    ''' type, series and sector.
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
    ''' Created on the first ConnectionsOpen and reused by later opens; ConnectionsClose needs it to
    ''' exist.
    ''' </summary>
    Private mApiXGCO As velvovoGcoConnector2022.BaseXGCOApi

    ''' <summary>
    ''' Rebuilt on every read of DocumentosParaImportar; DocToImportFindById searches its ID column,
    ''' so the per-document methods fail until it has been read.
    ''' </summary>
    Private mDocToImport As DataTable
    ''' <summary>
    ''' Cleared and refilled on each assignment of DocumentosEquivalencias, then searched by origin
    ''' key in CustFile_BuildHeader and CustFile_Equivalencia.
    ''' </summary>
    Private mDocsEquival As New List(Of VelvovoDocComKeyPar)         ' Coleção com configuração de documentos de importação / criação
    ''' <summary>
    ''' Replaced by a new instance for each document in DocumentoPreProcessar, and used afterwards
    ''' for insert, delete and release.
    ''' </summary>
    Private mDocCom As velvovoGcoConnector2022.DocumentoComercial = Nothing
    Private mDocOriginal As Object
    ''' <summary>
    ''' Passed to InsertFromVelvovoDoc, and searched by ARTIGO in CustFile_ValidaLinhas, which also
    ''' reads ARMAZEM and PRUNIT from it.
    ''' </summary>
    Private mDocOriginalLines As DataTable
    Private mDocOriginalCpLiv As DataTable
    Private mAlterouLinhasOriginal As Boolean = False

    ''' <summary>
    ''' Created in ConnectionsOpen; until then SysLog has no logger to write to.
    ''' </summary>
    Private mSysLog As Logger = Nothing
    ''' <summary>
    ''' Raw spreadsheet rows, read in full once for each read of DocumentosParaImportar. The code
    ''' reads the columns Data, TipoDoc, NumDoc, NumLinha, Artigo, Armazem, Quantidade, PrecUnit,
    ''' Entidade and CONTRAMARCA.
    ''' </summary>
    Private mXlsToImport As DataTable

#End Region

#Region "Propriedades"
    ''' <summary>
    ''' Like the other configuration properties below, only the setter does anything: it stores the
    ''' value in the matching field. Reading the property throws NotImplementedException.
    ''' </summary>
    Public Property ExtraParam01 As String Implements IDataProvider.ExtraParam01
        Get
            Throw New NotImplementedException
        End Get
        Set(value As String)
            mExtraParam01 = value
        End Set
    End Property

    Public Property ExtraParam02 As String Implements IDataProvider.ExtraParam02
        Get
            Throw New NotImplementedException
        End Get
        Set(value As String)
            mExtraParam02 = value
        End Set
    End Property

    Public Property ExtraParam03 As String Implements IDataProvider.ExtraParam03
        Get
            Throw New NotImplementedException
        End Get
        Set(value As String)
            mExtraParam03 = value
        End Set
    End Property

    Public Property ExtraParam04 As String Implements IDataProvider.ExtraParam04
        Get
            Throw New NotImplementedException
        End Get
        Set(value As String)
            mExtraParam04 = value
        End Set
    End Property

    Public Property ExtraParam05 As String Implements IDataProvider.ExtraParam05
        Get
            Throw New NotImplementedException
        End Get
        Set(value As String)
            mExtraParam05 = value
        End Set
    End Property

    Public Property ExtraParam06 As String Implements IDataProvider.ExtraParam06
        Get
            Throw New NotImplementedException
        End Get
        Set(value As String)
            mExtraParam06 = value
        End Set
    End Property

    Public Property ExtraParam07 As String Implements IDataProvider.ExtraParam07
        Get
            Throw New NotImplementedException
        End Get
        Set(value As String)
            mExtraParam07 = value
        End Set
    End Property

    Public Property ExtraParam08 As String Implements IDataProvider.ExtraParam08
        Get
            Throw New NotImplementedException
        End Get
        Set(value As String)
            mExtraParam08 = value
        End Set
    End Property

    Public Property ExtraParam09 As String Implements IDataProvider.ExtraParam09
        Get
            Throw New NotImplementedException
        End Get
        Set(value As String)
            mExtraParam09 = value
        End Set
    End Property

    Public Property ExtraParam10 As String Implements IDataProvider.ExtraParam10
        Get
            Throw New NotImplementedException
        End Get
        Set(value As String)
            mExtraParam10 = value
        End Set
    End Property

    Public Property ExtraParam11 As String Implements IDataProvider.ExtraParam11
        Get
            Throw New NotImplementedException
        End Get
        Set(value As String)
            mExtraParam11 = value
        End Set
    End Property

    Public Property Book As String Implements IDataProvider.Book
        Get
            Throw New NotImplementedException
        End Get
        Set(value As String)
            mBook = value
        End Set
    End Property

    Public Property DataSource As String Implements IDataProvider.DataSource
        Get
            Throw New NotImplementedException
        End Get
        Set(value As String)
            mDataSource = value
        End Set
    End Property
    ''' <summary>
    ''' Each read re-reads the file and renumbers the documents, so the IDs are valid only until the
    ''' next read.
    ''' </summary>
    Public ReadOnly Property DocumentosParaImportar As DataTable Implements IDataProvider.DocumentosParaImportar
        Get
            Const indexInicial = 1
            Dim intIdx As Integer = indexInicial
            Dim dvOrd As DataView
            Dim tabDistDocs As DataTable
            Dim Line As DataRow
            Dim NewLine As DataRow
            Dim CustFile As XclDataReader
            Dim camposDistintos() As String
            ' Built before the Try, so a failed read still returns a table with the expected
            ' columns.
            mDocToImport = BuildDocumentsList()
            Try
                CustFile = New XclDataReader
                CustFile.FileName = mDataSource
                mXlsToImport = CustFile.ReadDataFile("")

                If mXlsToImport.Rows.Count > 0 Then
                    ' exemplo para obtenção de documentos distintos
                    dvOrd = New DataView(mXlsToImport)
                    dvOrd.Sort = "Data, TipoDoc, NumDoc"
                    tabDistDocs = dvOrd.ToTable()

                    dvOrd = New DataView(tabDistDocs)
                    camposDistintos = {"Data", "TipoDoc", "NumDoc"}
                    ' The distinct pass collapses repeated keys. For example, rows with keys A, A
                    ' and B, where B sorts first, give two documents: B gets ID 1 and A gets ID 2.
                    tabDistDocs = dvOrd.ToTable(True, camposDistintos)


                    For Each Line In tabDistDocs.Rows
                        NewLine = mDocToImport.NewRow()
                        ' IDs start at indexInicial (1) and are stored as text, because the ID
                        ' column is a String column.
                        NewLine("ID") = intIdx
                        NewLine("DocOrTipo") = Line("TipoDoc").ToString()
                        NewLine("DocOrNumero") = Line("NumDoc").ToString()
                        ' DocOrAno holds the whole Data value, not only a year; later filters and
                        ' CDate in CustFile_BuildHeader rely on it being the same text as in the
                        ' file.
                        NewLine("DocOrAno") = Line("Data").ToString()
                        intIdx += 1
                        mDocToImport.Rows.Add(NewLine)
                    Next
                End If
            Catch ex As Exception
                SysLog(ex.Message, Logger.LogEntryType.Error)
            End Try
            ' If reading the file fails, the exception goes to the system log and the list is
            ' returned empty or with the rows added so far.
            Return mDocToImport
        End Get
    End Property

    Public ReadOnly Property DocumentosTodos As DataTable Implements IDataProvider.DocumentosTodos
        Get
            Throw New NotImplementedException
        End Get
    End Property

    Public Property InitialCatalog As String Implements IDataProvider.InitialCatalog
        Get
            Throw New NotImplementedException
        End Get
        Set(value As String)
            mInitialCatalog = value
        End Set
    End Property

    Public Property Password As String Implements IDataProvider.Password
        Get
            Throw New NotImplementedException
        End Get
        Set(value As String)
            mPassword = value
        End Set
    End Property

    Public Property User As String Implements IDataProvider.User
        Get
            Throw New NotImplementedException
        End Get
        Set(value As String)
            mUser = value
        End Set
    End Property

    Public Property XGCOPercWin As String Implements IDataProvider.XGCOPercWin
        Get
            Throw New NotImplementedException
        End Get
        Set(value As String)
            mXGCOPercWin = value
        End Set
    End Property

    Public Property XGCOPercLog As String Implements IDataProvider.XGCOPercLog
        Get
            Throw New NotImplementedException
        End Get
        Set(value As String)
            mXGCOPercLog = value
        End Set
    End Property

    Public Property XGCOEmpresa As String Implements IDataProvider.XGCOEmpresa
        Get
            Throw New NotImplementedException
        End Get
        Set(value As String)
            mXGCOEmpresa = value
        End Set
    End Property

    Public Property XGCOLogin As String Implements IDataProvider.XGCOLogin
        Get
            Throw New NotImplementedException
        End Get
        Set(value As String)
            mXGCOLogin = value
        End Set
    End Property

    Public Property XGCOPassword As String Implements IDataProvider.XGCOPassword
        Get
            Throw New NotImplementedException
        End Get
        Set(value As String)
            mXGCOPassword = value
        End Set
    End Property

    Public Property XGCOLoginAlt As String Implements IDataProvider.XGCOLoginAlt
        Get
            Throw New NotImplementedException
        End Get
        Set(value As String)
            mXGCOLoginAlt = value
        End Set
    End Property

    Public Property XGCOPasswordAlt As String Implements IDataProvider.XGCOPasswordAlt
        Get
            Throw New NotImplementedException
        End Get
        Set(value As String)
            mXGCOPasswordAlt = value
        End Set
    End Property


    Public Property BDServer As String Implements IDataProvider.BDServer
        Get
            Throw New NotImplementedException
        End Get
        Set(value As String)
            mBDServer = value
        End Set
    End Property

    Public Property BDDataBase As String Implements IDataProvider.BDDataBase
        Get
            Throw New NotImplementedException
        End Get
        Set(value As String)
            mBDDataBase = value
        End Set
    End Property

    Public Property BDUser As String Implements IDataProvider.BDUser
        Get
            Throw New NotImplementedException
        End Get
        Set(value As String)
            mBDUser = value
        End Set
    End Property

    Public Property BDPassword As String Implements IDataProvider.BDPassword
        Get
            Throw New NotImplementedException
        End Get
        Set(value As String)
            mBDPassword = value
        End Set
    End Property

    ''' <summary>
    ''' Each set element has the form "origin;destination". The origin has four comma-separated
    ''' parts (type, series, sector, direction) and the destination has five (type, series, sector,
    ''' finish flag and one more part that is not read).
    ''' </summary>
    Public Property DocumentosEquivalencias As String() Implements IDataProvider.DocumentosEquivalencias
        Get
            Throw New NotImplementedException
        End Get
        Set(value As String())
            Dim ConjuntoEquivalencias() As String
            Dim DocsOrigDest() As String
            Dim Origem() As String
            Dim Destino() As String
            Dim i As Integer = 0
            Dim DocPar As VelvovoDocComKeyPar = Nothing
            ' Cleared before parsing, so when a malformed set throws, the sets parsed before it
            ' stay in the list and the ones after it are lost.
            mDocsEquival.Clear()
            ConjuntoEquivalencias = value
            ' The loop starts at index 1, so element 0 of the array is never parsed.
            For i = 1 To ConjuntoEquivalencias.Length - 1
                If ConjuntoEquivalencias(i) <> "" Then
                    ' Cada elemento do Array é o Documento Origem, Documento Destino
                    DocsOrigDest = ConjuntoEquivalencias(i).Split(";")
                    If DocsOrigDest.Length <> 2 Then
                        Throw New Exception("Conjunto " & i.ToString & " de equivalência de documentos está mal definido.")
                    End If
                    ' 
                    Origem = DocsOrigDest(0).Split(",")
                    Destino = DocsOrigDest(1).Split(",")
                    ' 
                    If Origem.Length <> 4 Then
                        Throw New Exception("Documento origem do Conjunto " & i.ToString & " de equivalência de documentos está mal definido.")
                    End If
                    If Destino.Length <> 5 Then
                        Throw New Exception("Documento destino do Conjunto " & i.ToString & " de equivalência de documentos está mal definido.")
                    End If

                    DocPar = New VelvovoDocComKeyPar

                    DocPar.Origem.TipoDocumento = Origem(0).Trim
                    ' A blank series becomes 0. In lookups, 0 is the series value that
                    ' CustFile_BuildHeader requires and the fallback that CustFile_Equivalencia
                    ' tries.
                    DocPar.Origem.Serie = IIf(Origem(1).Trim = "", 0, Origem(1).Trim)
                    DocPar.Origem.Sector = Origem(2).Trim
                    ' Upper-cased so that it compares equal to the upper-cased direction used in
                    ' the lookups. The type and sector are only trimmed, so those must be given in
                    ' the case the lookups use.
                    DocPar.Origem.DirecaoMovimento = Origem(3).ToUpper().Trim

                    DocPar.Destino.TipoDocumento = Destino(0).Trim
                    DocPar.Destino.Serie = IIf(Destino(1).Trim = "", 0, Destino(1).Trim)
                    DocPar.Destino.Sector = Destino(2).Trim
                    ' Any value other than "S" (case-insensitive) leaves Finaliza at its default.
                    If Destino(3).Trim.ToUpper = "S" Then DocPar.Destino.Finaliza = True

                    ' Faz a equivalência entre o documento origem e o destino
                    mDocsEquival.Add(DocPar)
                End If
            Next
        End Set
    End Property

    ''' <summary>
    ''' Checks only that the ID exists in mDocToImport. A missing ID or an exception comes back as
    ''' an Erro result and is never thrown.
    ''' </summary>
    Public Function DocumentoEmProcessamento(id As String) As Result Implements IDataProvider.DocumentoEmProcessamento
        Dim Ris As New Result(Result.EnumResultType.Sucesso, "")
        Dim drDoc As DataRow = Nothing
        Try
            drDoc = DocToImportFindById(id)
            If IsNothing(drDoc) Then
                Ris.Tipo = Result.EnumResultType.Erro
                Ris.Mensagem = String.Format(errDocIdInvalido, id)
            End If

        Catch ex As Exception
            Ris.Tipo = Result.EnumResultType.Erro
            Ris.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then Ris.Mensagem &= vbCrLf & ex.InnerException.Message
        End Try
        Return Ris
    End Function

    Public Function DocumentoParaImportar(id As String) As VelvovoDocComercial Implements IDataProvider.DocumentoParaImportar
        Dim velvovoDoc As New VelvovoDocComercial
        Dim Ris As New Result(Result.EnumResultType.Sucesso, "")
        Dim drDoc As DataRow = Nothing
        Try
            ' A missing ID sets Ris to Erro, and the Sucesso checks below then skip the line and
            ' header steps.
            drDoc = DocToImportFindById(id)
            If IsNothing(drDoc) Then
                Ris.Tipo = Result.EnumResultType.Erro
                Ris.Mensagem = String.Format(errDocIdInvalido, id)
            End If
            ' Set even when the ID is unknown, because DocumentoPosProcessar and the error
            ' messages read the ID back from the header.
            velvovoDoc.Header.ExternalId = id

            ' Lines are built before the header, and both filter mXlsToImport by the same Data,
            ' TipoDoc and NumDoc values taken from the list row.
            If Ris.Tipo = Result.EnumResultType.Sucesso Then Ris = CustFile_GetLines(drDoc("DocOrAno").ToString, drDoc("DocOrTipo").ToString, drDoc("DocOrNumero").ToString, velvovoDoc.Lines)
            If Ris.Tipo = Result.EnumResultType.Sucesso Then Ris = CustFile_BuildHeader(drDoc("DocOrAno").ToString, drDoc("DocOrTipo").ToString, drDoc("DocOrNumero").ToString, velvovoDoc)

            If Ris.Tipo = Result.EnumResultType.Sucesso Then
                ' A document whose key matched no rows gets errNoValidLines, with the key joined
                ' as "Data-Tipo-Numero".
                If velvovoDoc.Lines.Count = 0 Then
                    Ris.Tipo = Result.EnumResultType.Erro
                    Ris.Mensagem = String.Format(errNoValidLines, drDoc("DocOrAno") & "-" & drDoc("DocOrTipo") & "-" & drDoc("DocOrNumero"))
                End If
            End If
        Catch ex As Exception
            Ris.Tipo = Result.EnumResultType.Erro
            Ris.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then Ris.Mensagem &= vbCrLf & ex.InnerException.Message
        End Try
        ' The outcome is returned inside the document's Res; the caller must check it there, since
        ' no exception escapes.
        velvovoDoc.Res.Tipo = Ris.Tipo
        velvovoDoc.Res.Mensagem = Ris.Mensagem
        velvovoDoc.Res.Erro = Ris.Erro
        Return velvovoDoc
    End Function

    Public Function DocumentoProcessado(id As String) As Result Implements IDataProvider.DocumentoProcessado
        ' Always returns Sucesso and changes no state.
        Return New Result(Result.EnumResultType.Sucesso, "")
    End Function

    Public Sub DocumentoPreProcessar(doc As VelvovoDocComercial) Implements IDataProvider.DocumentoPreProcessar
        Dim Ris As New Result(Result.EnumResultType.Sucesso, "")
        Try
            If Not IsNothing(doc) Then
                ' Needs mApiXGCO, so ConnectionsOpen must have run. If doc is Nothing, mDocCom
                ' keeps the instance from the previous document.
                mDocCom = New DocumentoComercial(mApiXGCO)
            End If
        Catch ex As Exception
            doc.Res.Tipo = Result.EnumResultType.Erro
            doc.Res.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then doc.Res.Mensagem &= vbCrLf & ex.InnerException.Message
        End Try
    End Sub

    Public Sub DocumentoImportar(velvovoDoc As VelvovoDocComercial) Implements IDataProvider.DocumentoImportar
        Dim line As VelvovoDocComLine
        Dim Ris As New Result(Result.EnumResultType.Sucesso, "")
        Dim DocPar As VelvovoDocComKeyPar = Nothing
        Try
            ' These flags override those set in CustFile_GetLines: the file's unit price is kept,
            ' while VAT rate and unit come from defaults.
            For Each line In velvovoDoc.Lines
                line.TipoDeLinha = 1
                line.UseDefaultDesconto = False
                line.UseDefaultPrecoUnitario = False
                line.UseDefaultTaxaIva = True
                line.UseDefaultUnidade = True
            Next
            ' Uses the mDocCom made in DocumentoPreProcessar; if that step was skipped, the call
            ' fails and the exception is turned into an Erro result.
            Ris = mDocCom.InsertFromVelvovoDoc(velvovoDoc, mDocOriginalLines)
        Catch ex As Exception
            Ris.Tipo = Result.EnumResultType.Erro
            Ris.Mensagem = "DTCaltavoEncMatPrima::DocumentoImportar Erro: " & ex.Message
            If Not IsNothing(ex.InnerException) Then Ris.Mensagem &= vbCrLf & ex.InnerException.Message
        End Try
        velvovoDoc.Res.Tipo = Ris.Tipo
        velvovoDoc.Res.Mensagem = Ris.Mensagem
    End Sub

    Public Sub DocumentoPosProcessar(velvovoDoc As VelvovoDocComercial) Implements IDataProvider.DocumentoPosProcessar
        Dim Ris As New Result(Result.EnumResultType.Sucesso, "")
        Dim DocOrigLns As DataTable = Nothing
        Dim tmpHlpDest As DataTable = Nothing
        Dim L1 As DataRow = Nothing
        Dim drDoc As DataRow = Nothing
        Dim drXls As DataRow = Nothing
        Dim contramarca As String = String.Empty
        Dim LnsOrig() As DataRow
        Try
            drDoc = DocToImportFindById(velvovoDoc.Header.ExternalId)
            If IsNothing(drDoc) Then
                Ris.Tipo = Result.EnumResultType.Erro
                Ris.Mensagem = String.Format(errDocIdInvalido, velvovoDoc.Header.ExternalId)
            End If


            ' This step relies on the header fields set by the insert and by CustFile_BuildHeader
            ' (type, number, series, year) to address the created document.
            If Ris.Tipo = Result.EnumResultType.Sucesso Then

                ' Pretende-se guardar o campo contramarca em Gc Docs Cab Ext
                LnsOrig = mXlsToImport.Select("Data='" & drDoc("DocOrAno").ToString() & "' AND TipoDoc='" &
                                              drDoc("DocOrTipo").ToString() & "' AND NumDoc='" & drDoc("DocOrNumero").ToString() & "' ")

                ' The contramarca comes from the first spreadsheet row of the document. A DBNull
                ' value is stored as an empty string.
                If LnsOrig.Length > 0 Then
                    drXls = LnsOrig(0)
                    contramarca = IIf(IsDBNull(drXls("CONTRAMARCA")), "", drXls("CONTRAMARCA").ToString())
                    GcHlpDb.RondaDocGcCabExtInsert(velvovoDoc.Header.TipoDocumento, velvovoDoc.Header.NossoNoDocumento, velvovoDoc.Header.Serie, velvovoDoc.Header.Ano, contramarca)
                End If

                ' Pretende-se guardar o campo quantidade em caixas e unidades Gc Docs Lin Ext
                For Each isiln As VelvovoDocComLine In velvovoDoc.Lines
                    ' Documentos destino
                    LnsOrig = mXlsToImport.Select("Data='" & drDoc("DocOrAno").ToString() & "' AND TipoDoc='" & drDoc("DocOrTipo").ToString() & "' AND NumDoc='" & drDoc("DocOrNumero").ToString() & "' AND NumLinha='" & isiln.NumeroOriginal.ToString() & "' ")
                    ' Each line finds its spreadsheet row through NumLinha, using NumeroOriginal
                    ' from CustFile_GetLines. A line with no match gets no extension row.
                    If LnsOrig.Length > 0 Then
                        drXls = LnsOrig(0)
                        GcHlpDb.RondaDocGcLinExtInsert(velvovoDoc.Header.TipoDocumento, velvovoDoc.Header.NossoNoDocumento, velvovoDoc.Header.Serie, velvovoDoc.Header.Ano, isiln.NumeroOriginal, drXls)
                    End If
                Next

            End If

            ' Liberta documento original da instância
            If Not IsNothing(mDocOriginal) Then
                ' Release runs even when the ID lookup failed, but only when mDocOriginal holds an
                ' object.
                mDocCom.Release(mDocOriginal)
            End If

        Catch ex As Exception
            velvovoDoc.Res.Tipo = Result.EnumResultType.Erro
            velvovoDoc.Res.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then velvovoDoc.Res.Mensagem &= vbCrLf & ex.InnerException.Message
        End Try
    End Sub

    Public Function DocumentoCancelarProcessamento(velvovoDoc As VelvovoDocComercial) As Result Implements IDataProvider.DocumentoCancelarProcessamento
        Dim Ris As New Result(Result.EnumResultType.Sucesso, "")
        Dim L1 As DataRow = Nothing
        Dim LnsOrig As DataTable = Nothing
        Dim L2 As DataTable = Nothing
        Dim L3 As DataRow = Nothing

        Try
            ' Se o documento tiver sido criado apaga-o
            If velvovoDoc.Header.NossoNoDocumento <> 0 And velvovoDoc.Header.CriouDocumento Then

                With velvovoDoc.Header
                    Ris = mDocCom.Delete(.TipoDocumento, .NossoNoDocumento, .Serie, .Ano)
                End With
            End If

            ' Liberta documento original da instância
            If Not IsNothing(mDocOriginal) Then
                mDocCom.Release(mDocOriginal)
            End If

        Catch ex As Exception
            Ris.Tipo = Result.EnumResultType.Erro
            Ris.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then Ris.Mensagem &= vbCrLf & ex.InnerException.Message
        End Try
        Return Ris
    End Function

    Public Function ConnectionsOpen() As Result Implements IDataProvider.ConnectionsOpen
        ' These GcHlpDb fields are shared, so every later GcHlpDb query in this class uses this
        ' server and these credentials.
        GcHlpDb.mDbServer = mBDServer
        GcHlpDb.mDbDataBase = mBDDataBase
        GcHlpDb.mDbUserId = mBDUser
        GcHlpDb.mDbPassword = mBDPassword
        GcHlpDb.mModulo = "M6"
        ' Needs the fields above, because the connection string is built from them.
        mSysLog = New Logger(GcHlpDb.DbSysBuildConnectionString(), "velvovoRondaImporter " & GcHlpDb.mModulo, "Sistema")
        ' The result of opening is the API initialisation result; the logger is created even when
        ' that result is an error.
        Return ApiInicializar()
    End Function

    Public Function ConnectionsClose() As Result Implements IDataProvider.ConnectionsClose
        ' Needs a prior ConnectionsOpen, because ApiFinalizar calls the API object directly.
        Return ApiFinalizar()
    End Function

    Public Sub SysLog(texto As String, tipo As Logger.LogEntryType) Implements IDataProvider.SysLog
        ' Writes through the logger made in ConnectionsOpen.
        mSysLog.WriteEntry(texto, tipo, True)
    End Sub

#End Region

#Region "Metodos Privados"

    ''' <summary>
    ''' All columns are text except Estado. DocumentosParaImportar fills only ID, DocOrTipo,
    ''' DocOrNumero and DocOrAno.
    ''' </summary>
    Private Function BuildDocumentsList() As DataTable
        Dim lst As New DataTable
        lst.Columns.Add("ID", GetType(String))
        lst.Columns.Add("FileName", GetType(String))
        lst.Columns.Add("Terminal", GetType(String))
        lst.Columns.Add("DataSync", GetType(String))
        lst.Columns.Add("Terceiro", GetType(String))
        lst.Columns.Add("TerceiroNome", GetType(String))
        lst.Columns.Add("DocOrTipo", GetType(String))
        lst.Columns.Add("DocOrSerie", GetType(String))
        lst.Columns.Add("DocOrNumero", GetType(String))
        lst.Columns.Add("DocOrAno", GetType(String))
        lst.Columns.Add("Estado", GetType(Integer))
        Return lst
    End Function

    ''' <summary>
    ''' Takes the part of the path after the last backslash and reads type, series, number and year
    ''' from fixed character positions. A name that is too short makes Substring throw, and the
    ''' error is returned in DocKey instead of being thrown.
    ''' </summary>
    Private Function CustFile_GetDocOriginal(ByVal sFilename As String) As VelvovoDocComKey
        Dim DocKey As New VelvovoDocComKey
        Try
            Dim ListaDeFiles() As String = sFilename.Split("\")
            Dim FicheiroVelvovo As String = ListaDeFiles(UBound(ListaDeFiles))
            ' Processa Nome
            ' "E001 01 00055333  2014.CSV"

            With DocKey
                .TipoDocumento = FicheiroVelvovo.Substring(1, 3).ToUpper
                .Serie = FicheiroVelvovo.Substring(4, 2)
                .Numero = FicheiroVelvovo.Substring(6, 6)
                .Ano = FicheiroVelvovo.Substring(12, 4)
                .DirecaoMovimento = IIf(.TipoDocumento = "EMP", "T", "T")
            End With

        Catch ex As Exception
            DocKey.Tipo = Result.EnumResultType.Erro
            DocKey.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then DocKey.Mensagem &= vbCrLf & ex.InnerException.Message
        End Try
        Return DocKey
    End Function

    Private Function CustFile_BuildHeader(ByVal Data As String, ByVal TipoDoc As String, ByVal Numdoc As String, velvovoDoc As VelvovoDocComercial) As Result
        Dim Ris As New Result(Result.EnumResultType.Sucesso, "")
        Dim DocPar As VelvovoDocComKeyPar = Nothing
        Dim fileData As DataTable = Nothing
        Dim drXls As DataRow = Nothing
        Dim dsDocs() As DataRow
        Dim CustFile As XclDataReader
        Dim tipoMov As String = String.Empty
        Dim idx As Integer
        Try
            ' Only the first row of the document is used for header data such as Entidade.
            dsDocs = mXlsToImport.Select("Data='" & Data & "' AND TipoDoc='" & TipoDoc & "' AND NumDoc='" & Numdoc & "' ")
            If dsDocs.Length > 0 Then
                drXls = dsDocs(0)
                With velvovoDoc.Header
                    .TipoMovimento = "S"
                    .TipoTerceiro = 2
                    ' Because the movement was just set to "S", the lookup below only matches sets
                    ' whose origin direction is S.
                    tipoMov = velvovoDoc.Header.TipoMovimento.ToUpper()


                    'Obter documento de equivalência
                    DocPar = mDocsEquival.Find(Function(x) x.Origem.TipoDocumento = TipoDoc AndAlso x.Origem.Serie = 0 AndAlso x.Origem.Sector = "" AndAlso x.Origem.DirecaoMovimento = tipoMov)
                    If IsNothing(DocPar) Then
                        Ris.Tipo = Result.EnumResultType.Erro
                        ' On a miss the result becomes Erro, but the rest of the header is still
                        ' filled; the caller sees the error in Ris.
                        Ris.Mensagem = String.Format(errNoEqvParaDoc, velvovoDoc.Header.ExternalId)
                    Else
                        .Terceiro = drXls("Entidade").ToString()
                        .TipoDocumento = DocPar.Destino.TipoDocumento
                        .Serie = DocPar.Destino.Serie
                        .Sector = DocPar.Destino.Sector
                        .Finaliza = DocPar.Destino.Finaliza
                    End If



                    ' CDate parses Data using the current culture and the result is reformatted as
                    ' dd-MM-yyyy. Text that cannot be parsed throws, and the Catch below reports
                    ' it.
                    .Data = CDate(Data).ToString("dd-MM-yyyy")
                    .Origem = BaseXGCOApi.NextOrigemDocumento.Manual
                    ' With NumeracaoExterna, the file's document number becomes the document's own
                    ' number. CLng throws on a non-numeric NumDoc.
                    .NossoNoDocumento = CLng(Numdoc)
                    .NumeracaoExterna = True
                    ' For example, TipoDoc ENC with NumDoc 125 gives "ENC-125".
                    .VossoNoDocumento = TipoDoc & "-" & Numdoc
                    ' Single quotes are doubled for the filter, so a code such as O'NEIL is
                    ' searched as 'O''NEIL'. When no client is found, Vendedor and
                    ' NumeroContribuinte stay unset.
                    Dim dtClien As DataTable = GcHlpDb.ClientesGenericQuery("CODIGO='" & Replace(.Terceiro, "'", "''") & "'", "", GcHlpDb.Atributos.Nenhum)
                    If dtClien.Rows.Count > 0 Then
                        Dim drClien As DataRow = dtClien.Rows(0)
                        .Vendedor = drClien("VENDEDOR")
                        .NumeroContribuinte = drClien("NCONTRIB")
                    End If
                    .TipoPreco = 6
                    .Moeda = "EUR"
                    .IVAIncluido = 0
                    .DOCREFNUMBERCODE_ORIGINAL = ""
                    .DOCREFNUMBER_ORIGINAL = ""
                    .FEGLNEMPRESA = ""
                    .FEIDDEPTERCEIRO = ""
                    .FETPDOCOUTRO = ""
                    .DTPRESTACAO = ""
                End With
            Else
                Ris.Tipo = Result.EnumResultType.Erro
                Ris.Mensagem = "Não exite o documento Data = " & Data & " AND Tipo = " & TipoDoc & " Numero = " & Numdoc
            End If
        Catch ex As Exception
            Ris.Tipo = Result.EnumResultType.Erro
            Ris.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then Ris.Mensagem &= vbCrLf & ex.InnerException.Message
        Finally

        End Try
        Return Ris
    End Function

    ''' <summary>
    ''' Appends to Lns without clearing it, one line per spreadsheet row of the document, in the
    ''' order Select returns them.
    ''' </summary>
    Public Function CustFile_GetLines(ByVal Data As String, ByVal TipoDoc As String, ByVal Numdoc As String, Lns As List(Of VelvovoDocComLine)) As Result
        Dim Ris As New Result(Result.EnumResultType.Sucesso, "")
        Dim Line As VelvovoDocComLine = Nothing
        Dim FileLines As DataTable = Nothing
        Dim valorLido As Double = 0
        Dim dsDocs() As DataRow
        Dim Ref As String = String.Empty
        Dim Barras As String = String.Empty
        Dim Linha As Integer = 0
        Try
            Dim linhaContagem As Integer = 0
            dsDocs = mXlsToImport.Select("Data='" & Data & "' AND TipoDoc='" & TipoDoc & "' AND NumDoc='" & Numdoc & "' ")

            For Each dsRow As DataRow In dsDocs
                Line = New VelvovoDocComLine

                With Line
                    .Armazem = dsRow("Armazem").ToString()   'ok
                    .Artigo = dsRow("Artigo").ToString()     'ok
                    valorLido = 0
                    ' TryParse uses the current culture and leaves 0 on failure. For example,
                    ' "2,5" reads as 2.5 under a comma-decimal culture, and text that is not a
                    ' number gives a quantity of 0.
                    Double.TryParse(dsRow("Quantidade").ToString(), valorLido)
                    .Quantidade = valorLido
                    Linha = 0
                    Integer.TryParse(dsRow("NumLinha").ToString(), Linha)
                    .NumeroDaLinha = Linha
                    ' The file's line number is kept in NumeroOriginal so that
                    ' DocumentoPosProcessar can find the source row again; a NumLinha that cannot
                    ' be parsed gives 0.
                    .NumeroOriginal = Linha
                    valorLido = 0
                    Double.TryParse(dsRow("PrecUnit").ToString(), valorLido)
                    .PrecoUnitario = valorLido
                    .UseDefaultPrecoUnitario = False
                    .Desconto = ""
                    .DescontoValor = 0
                    .Descricao = ""
                    .Estado = 1
                    .UseDefaultDescricao = True
                    .Factor = 1
                    .LinhaOriginal = 0
                    .LinhaRelacionada = 0
                    .OrDoc = ""
                    .OrAno = 0
                    .OrNum = 0
                    .OrSerie = 0
                    .TaxaIva = 0
                    .UseDefaultTaxaIva = True
                    .TipoDeLinha = 1
                    .UseDefaultUnidade = True
                    .ValorDescontoLinha = 0
                    .Vendedor = ""
                    .NossoLote = ""
                    .VossoLote = ""
                    .DataValidadeLote = ""
                    .NumeroSerie = ""
                    .MotivoIsencao = ""
                    .LinhaDeContagem = linhaContagem
                    .EcotaxaProcessada = True
                End With

                Lns.Add(Line)
            Next

        Catch ex As Exception
            Ris.Tipo = Result.EnumResultType.Erro
            Ris.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then Ris.Mensagem &= vbCrLf & ex.InnerException.Message
        End Try
        Return Ris
    End Function

    ''' <summary>
    ''' Collects every problem instead of stopping at the first one, joining the messages with line
    ''' breaks. An exception replaces all collected messages with its own.
    ''' </summary>
    Private Function CustFile_ValidaLinhas(docimp As VelvovoDocComercial) As Result
        Dim ris As New Result(Result.EnumResultType.Sucesso, "")
        Dim DtableLocais As DataTable = Nothing
        Dim dv As DataView
        Dim rowsHlp() As DataRow
        Try

            DtableLocais = GcHlpDb.CaltavoLocalizacoesGet("", "")

            For Each isiln As VelvovoDocComLine In docimp.Lines

                ' Verificar local
                rowsHlp = DtableLocais.Select("LOCAL='" & isiln.CaltaVoLocal & "' ")
                If rowsHlp.Count = 0 Then
                    ris.Tipo = Result.EnumResultType.Erro
                    ris.Mensagem &= IIf(ris.Mensagem.Length = 0, String.Format(errLocalNaoExiste, isiln.CaltaVoLocal, isiln.LinhaDeContagem), vbCrLf & String.Format(errLocalNaoExiste, isiln.CaltaVoLocal, isiln.LinhaDeContagem))
                End If

                ' Verificar local Destino
                If Not IsNothing(isiln.CaltaVoLocalDest) Then
                    rowsHlp = DtableLocais.Select("LOCAL='" & isiln.CaltaVoLocalDest & "' ")
                    If rowsHlp.Count = 0 Then
                        ris.Tipo = Result.EnumResultType.Erro
                        ris.Mensagem &= IIf(ris.Mensagem.Length = 0, String.Format(errLocalDestinoNaoExiste, isiln.CaltaVoLocalDest, isiln.LinhaDeContagem), vbCrLf & String.Format(errLocalDestinoNaoExiste, isiln.CaltaVoLocalDest, isiln.LinhaDeContagem))
                    End If
                End If

                ' Verificar se o artigo é compostos
                If GcHlpDb.ArtigoTemComposicao(isiln.Artigo) Then
                    ris.Tipo = Result.EnumResultType.Erro
                    ris.Mensagem &= IIf(ris.Mensagem.Length = 0, String.Format(errNaoComposto, isiln.Artigo, isiln.LinhaDeContagem), vbCrLf & String.Format(errNaoComposto, isiln.Artigo, isiln.LinhaDeContagem))
                End If


                ' The article must appear in the original document lines. The first match supplies
                ' the warehouse and unit price, and these overwrite the values read from the file.
                rowsHlp = mDocOriginalLines.Select("ARTIGO='" & isiln.Artigo & "'")
                If rowsHlp.Count = 0 Then
                    ris.Tipo = Result.EnumResultType.Erro
                    ris.Mensagem &= IIf(ris.Mensagem.Length = 0, String.Format(errNoArtigo, isiln.Artigo, isiln.LinhaDeContagem), vbCrLf & String.Format(errNoArtigo, isiln.Artigo, isiln.LinhaDeContagem))
                Else
                    isiln.Armazem = rowsHlp(0)("ARMAZEM")
                    isiln.PrecoUnitario = rowsHlp(0)("PRUNIT")

                    ' Stock is checked against the warehouse just taken from the original line, so
                    ' this check runs only for articles that were found.
                    If Not GcHlpDb.ArtigoTemExistenciaSuficiente(isiln.Artigo, isiln.Quantidade, isiln.Armazem) Then
                        ris.Tipo = Result.EnumResultType.Erro
                        ris.Mensagem &= IIf(ris.Mensagem.Length = 0, String.Format(errNoStock, isiln.Artigo, isiln.LinhaDeContagem, docimp.Header.Terceiro), vbCrLf & String.Format(errNoStock, isiln.Artigo, isiln.LinhaDeContagem, isiln.Armazem))
                    End If
                End If
            Next
        Catch ex As Exception
            ris.Tipo = Result.EnumResultType.Erro
            ris.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then ris.Mensagem &= vbCrLf & ex.InnerException.Message
        End Try
        Return ris
    End Function

    Private Function CustFile_Equivalencia(velvovoDoc As VelvovoDocComercial) As VelvovoDocComKeyPar
        Dim ris As VelvovoDocComKeyPar = Nothing
        Dim kp As VelvovoDocComKeyPar = Nothing
        Dim DirMov As String = String.Empty
        Dim TpDoc As String = String.Empty
        Dim Sector As String = String.Empty
        Dim Serie As Integer = 0

        ' With no original documents the result is Nothing. Otherwise only the first original
        ' document's key is used.
        If velvovoDoc.DocsOriginais.Count > 0 Then
            TpDoc = velvovoDoc.DocsOriginais(0).TipoDocumento.ToUpper
            Serie = velvovoDoc.DocsOriginais(0).Serie
            Sector = velvovoDoc.DocsOriginais(0).Sector.ToUpper
            DirMov = velvovoDoc.DocsOriginais(0).DirecaoMovimento.ToUpper

            ' Obter o documento origem
            ris = mDocsEquival.Find(Function(x) x.Origem.TipoDocumento = TpDoc AndAlso x.Origem.Serie = Serie AndAlso x.Origem.Sector = Sector AndAlso x.Origem.DirecaoMovimento = DirMov)

            If IsNothing(ris) Then
                ris = mDocsEquival.Find(Function(x) x.Origem.TipoDocumento = TpDoc AndAlso x.Origem.Serie = 0 AndAlso x.Origem.Sector = Sector AndAlso x.Origem.DirecaoMovimento = DirMov)

            End If
        End If
        Return ris
    End Function

    Private Function CustFile_DocACriar(param As String) As VelvovoDocComKeyPar
        Dim ris As VelvovoDocComKeyPar = Nothing
        ris = New VelvovoDocComKeyPar
        ' The destination is built from the extra parameters, not from mDocsEquival. CInt throws
        ' when ExtraParam07 is not numeric text.
        ris.Destino.TipoDocumento = mExtraParam06
        ris.Destino.Serie = CInt(mExtraParam07)
        ris.Destino.Sector = mExtraParam08
        ris.Destino.Finaliza = False
        ris.Destino.Imprime = False
        Return ris
    End Function

    Private Function DocToImportFindById(id As String) As DataRow
        Dim localRow As DataRow = Nothing
        ' Matches the ID as text, which fits the String column that holds the IDs.
        Dim sSearch As String = "Id ='" & id & "'"
        Dim SelectedFiles() As DataRow
        Dim indx As Integer
        SelectedFiles = mDocToImport.Select(sSearch)
        ' The loop stops at the first row, so the result is the first match, or Nothing when
        ' nothing matches.
        For indx = 0 To SelectedFiles.GetUpperBound(0)
            localRow = SelectedFiles(indx)
            Exit For
        Next
        Return localRow
    End Function

    Private Function ApiInicializar() As Result
        ' The API object is created only once. Every later call still runs Inicializar with the
        ' current XGCO settings.
        If IsNothing(mApiXGCO) Then
            mApiXGCO = New velvovoGcoConnector2022.BaseXGCOApi
            mApiXGCO.VersaoGestaoEmpresarial = velvovoGcoConnector2022.BaseXGCOApi.VersoesGestaoEmpresarial.XgcOne
        End If
        Return mApiXGCO.Inicializar(mXGCOPercWin, mXGCOPercLog, mXGCOEmpresa, mXGCOLogin, mXGCOPassword, mXGCOLoginAlt, mXGCOPasswordAlt)
    End Function

    Private Function ApiFinalizar() As Result
        Dim ris As New Result(Result.EnumResultType.Sucesso, "")
        ' Returns Sucesso whatever Terminar does; an exception from Terminar goes straight to the
        ' caller.
        mApiXGCO.Terminar()
        Return ris
    End Function
#End Region

End Class

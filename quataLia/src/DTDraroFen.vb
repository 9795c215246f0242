' Turns invoice XML files found in a folder into commercial documents created through the XGCO
' API, acting as an IDataProvider. DocumentosParaImportar builds the list mDocToImport that every
' id lookup searches. DocumentoEmProcessamento renames a listed file with a "_PROC" suffix, and
' DocumentoParaImportar must follow it because it loads that renamed file and fills the header,
' customer and lines from it. DocumentoPreProcessar creates mDocCom, which DocumentoImportar and
' DocumentoCancelarProcessamento then use to insert or delete the document. DocumentoProcessado
' renames the "_PROC" file to "_BAK", while DocumentoCancelarProcessamento restores its listed
' name. ConnectionsOpen must come first, and the equivalence rules set through
' DocumentosEquivalencias decide each target document type.
Imports System.Xml
Imports velvovoKernel2022
Imports velvovoGcoConnector2022
''' <summary>
''' Keeps its state across calls: the file list, the equivalence rules, the API session and the
''' document being inserted all live in fields, so one instance serves a whole import run and its
''' calls must share it.
''' </summary>
Public Class DTDraroFen
    Implements IDataProvider

#Region "Constantes"
    ''' <summary>
    ''' Message templates filled by String.Format, where {0}, {1} and later markers take the
    ''' arguments in order; the ones referenced below report an unknown file id, a file with no
    ''' lines and a document type with no equivalence rule.
    ''' </summary>
    Private Const errCodBarrasSemArtigo As String = "Código de Barras < {0] > sem artigo associado. Na linha {1} do ficheiro de Contagens"
    Private Const errLocalNaoExiste As String = "O Local < {0} > indicado na linha {1} do ficheiro de Contagens, não existe."
    Private Const errLocalDestinoNaoExiste As String = "O Local Destino < {0} > indicado na linha {1} do ficheiro de Contagens, não existe."
    Private Const errNaoComposto As String = "O artigo < {0} > indicado na linha {1} do ficheiro de Contagens, não é um composto."
    Private Const errDocIdInvalido As String = "Não existe documento com o Identificador < {0} >."
    Private Const errDocOrigId As String = "Surgiram problemas ao extrair identificação do documento original."
    Private Const errNoValidLines As String = "Ficheiro de leituras < {0} > sem linhas válidas."
    Private Const errNoStock As String = "Artigo < {0} > indicado na linha {1}, sem existência suficiente {2}."
    Private Const errNoQntSuficiente As String = "A quantidade {0} importada do artigo {1}, é superior á quantidade {2} existente no documento {3}-{4}-{5}-{6}."
    Private Const errNoStkNoArmazem As String = "Não existe quantidade suficiente no armazém para os artigos:"
    Private Const errNoStkNoArtigo As String = "{0} necessita de {1} existem {2} no armazem {3}. "
    Private Const errNoEqvParaDoc As String = "Documento com ID {0} não tem documento de equivalência. Não foi processado."


    'Parâmetros do sistema.
    Private Const ParametrosArmazemOrigem As String = "001"
    Private Const ParametrosArmazemDestino As String = "002"
    Private Const ParametrosTransTipoDoc As String = "TRF"
    Private Const ParametrosTransSerie As Integer = 1
    Private Const ParametrosTransSector As String = "ANS"
#End Region

#Region "Variaveis Membro"
    'Propriedades do provider.
    Private mBook As String
    ''' <summary>
    ''' Folder scanned for input files by DocumentosParaImportar; ConnectionsOpen also hands the
    ''' same value to GcHlpDb as the source server.
    ''' </summary>
    Private mDataSource As String
    ''' <summary>
    ''' Pattern passed to GetFiles, so it picks which files in the folder are considered at all.
    ''' </summary>
    Private mInitialCatalog As String
    Private mUser As String
    Private mPassword As String

    Private mBDServer As String
    Private mBDDataBase As String
    Private mBDUser As String
    Private mBDPassword As String

    Private mXGCOPercWin As String
    ''' <summary>
    ''' Folder that receives the log file built in ConnectionsOpen; the same value is also an
    ''' argument of the API initialisation.
    ''' </summary>
    Private mXGCOPercLog As String
    Private mXGCOEmpresa As String
    Private mXGCOLogin As String
    Private mXGCOPassword As String
    Private mXGCOLoginAlt As String
    Private mXGCOPasswordAlt As String
    ''' <summary>
    ''' Code of the article copied when CustFile_ValidarArtigos must create an unknown article.
    ''' </summary>
    Private mExtraParam01 As String
    ''' <summary>
    ''' Code of the customer copied when CustFile_ValidarTerceiro must create an unknown customer.
    ''' </summary>
    Private mExtraParam02 As String
    ''' <summary>
    ''' Warehouse put on product lines and standalone service lines in CustFile_GetLines.
    ''' </summary>
    Private mExtraParam03 As String
    ''' <summary>
    ''' Article code used for service lines attached to a product, and for standalone services that
    ''' carry no DisplayNumber.
    ''' </summary>
    Private mExtraParam04 As String
    Private mExtraParam05 As String
    Private mExtraParam06 As String
    Private mExtraParam07 As String
    Private mExtraParam08 As String
    Private mExtraParam09 As String
    Private mExtraParam10 As String
    Private mExtraParam11 As String


    'Objectos do sistema
    Private mApiXGCO As BaseXGCOApi
    ''' <summary>
    ''' List of candidate files, rebuilt by DocumentosParaImportar; DocToImportFindById searches it,
    ''' so every id-based call depends on the last listing.
    ''' </summary>
    Private mDocToImport As DataTable
    ''' <summary>
    ''' Parsed equivalence rules, replaced by each assignment of DocumentosEquivalencias and cleared
    ''' by ConnectionsClose; CustFile_GetHeader picks the target document from them.
    ''' </summary>
    Private mDocsEquival As New List(Of VelvovoDocComKeyPar)
    ''' <summary>
    ''' Created anew for each document by DocumentoPreProcessar; inserting, deleting and releasing a
    ''' document all go through it.
    ''' </summary>
    Private mDocCom As DocumentoComercial = Nothing

    Private mDocOriginal As Object
    ''' <summary>
    ''' Passed to InsertFromVelvovoDoc with each document, then cleared and disposed between
    ''' documents by LibertarEstruturasEntreDocumentos.
    ''' </summary>
    Private mDocOriginalLines As DataTable
    Private mDocOriginalCpLiv As DataTable
    Private mAlterouLinhasOriginal As Boolean = False

    ''' <summary>
    ''' Created by ConnectionsOpen; SysLog writes through it, so ConnectionsOpen has to run before
    ''' any logging.
    ''' </summary>
    Private mSysLog As Logger = Nothing

#End Region


    Public Property ExtraParam01 As String Implements IDataProvider.ExtraParam01
        Get

        End Get
        Set(value As String)
            ' Kept for CustFile_ValidarArtigos as the base article code.
            mExtraParam01 = value
        End Set
    End Property
    Public Property ExtraParam02 As String Implements IDataProvider.ExtraParam02
        Get

        End Get
        Set(value As String)
            ' Kept for CustFile_ValidarTerceiro as the base customer code.
            mExtraParam02 = value
        End Set
    End Property
    Public Property ExtraParam03 As String Implements IDataProvider.ExtraParam03
        Get

        End Get
        Set(value As String)
            ' Kept for CustFile_GetLines as the warehouse of product and standalone service lines.
            mExtraParam03 = value
        End Set
    End Property
    Public Property ExtraParam04 As String Implements IDataProvider.ExtraParam04
        Get

        End Get
        Set(value As String)
            ' Kept for CustFile_GetLines as the article of service lines.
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
            ' Becomes the source database name given to GcHlpDb in ConnectionsOpen.
            mBook = value
        End Set
    End Property

    Public Property DataSource As String Implements IDataProvider.DataSource
        Get

        End Get
        Set(value As String)
            ' Serves twice: as the folder listed for input files and as the source server given to
            ' GcHlpDb.
            mDataSource = value
        End Set
    End Property

    Public ReadOnly Property DocumentosTodos As DataTable Implements IDataProvider.DocumentosTodos
        Get

        End Get
    End Property

    Public Property InitialCatalog As String Implements IDataProvider.InitialCatalog
        Get

        End Get
        Set(value As String)
            ' Pattern given to GetFiles; of its matches, only names ending in XML are listed.
            mInitialCatalog = value
        End Set
    End Property

    Public Property Password As String Implements IDataProvider.Password
        Get

        End Get
        Set(value As String)
            ' Source credentials, copied to GcHlpDb together with User in ConnectionsOpen.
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
            ' Passed to the API's Inicializar call in ApiInicializar.
            mXGCOPercWin = value
        End Set
    End Property

    Public Property XGCOPercLog As String Implements IDataProvider.XGCOPercLog
        Get

        End Get
        Set(value As String)
            ' Also names the folder of the log file; ConnectionsOpen adds a trailing backslash
            ' when it is missing.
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
            ' The four BD settings become GcHlpDb's main database settings in ConnectionsOpen,
            ' before any GcHlpDb lookup in this class runs.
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
    ''' Each entry has the form "origin;destination", origin being four comma-separated fields
    ''' (type, series, sector, movement direction) and destination six (type, series, sector, then
    ''' three S/N flags for Finaliza, Imprime and GeraMovContabilisticos). For example
    ''' "FT,1,A,S;FAC,2,B,S,N,S" yields origin FT, series 1, sector A, direction S, and destination
    ''' FAC, series 2, sector B with Finaliza and GeraMovContabilisticos set and Imprime left unset.
    ''' </summary>
    Public Property DocumentosEquivalencias As String() Implements IDataProvider.DocumentosEquivalencias
        Get
            ' Parsed rules are kept only in mDocsEquival; the raw strings are not stored, so there
            ' is nothing to give back.
            Return Nothing
        End Get
        Set(value As String())
            Dim i As Integer = 0
            Dim temp() As String
            Dim eqKey As VelvovoDocComKeyPar = Nothing
            ' Clearing first makes each assignment replace the rules; if an entry throws, the
            ' entries parsed before it stay in the list.
            mDocsEquival.Clear()
            Dim Orig() As String
            Dim Des() As String
            For x As Integer = 0 To value.Length - 1
                ' Empty entries are skipped but still count in x, so the zero-based number in an
                ' error message matches the entry's position in the array.
                If value(x) <> "" Then
                    temp = value(x).Split(";")
                    ' Exactly one ";" is required; a third part or a missing destination raises an
                    ' exception that stops the whole assignment.
                    If temp.Length <> 2 Then
                        Throw New Exception("Conjunto " + x.ToString + " de equivalência de documentos está mal definido.")
                    End If

                    Orig = temp(0).Split(",")
                    Des = temp(1).Split(",")

                    If Orig.Length <> 4 Then
                        Throw New Exception("Documento origem do Conjunto " + x.ToString + " de equivalência de documentos está mal definido.")
                    End If

                    If Des.Length <> 6 Then
                        Throw New Exception("Documento destino do Conjunto " + x.ToString + " de equivalência de documentos está mal definido.")
                    End If

                    eqKey = New VelvovoDocComKeyPar()
                    eqKey.Origem.TipoDocumento = Orig(0).Trim().ToUpper()
                    ' An empty series becomes 0; any other text that is not a number makes CInt
                    ' throw.
                    eqKey.Origem.Serie = CInt(IIf(Orig(1).Trim = "", 0, Orig(1).Trim))
                    eqKey.Origem.Sector = Orig(2).Trim().ToUpper()
                    eqKey.Origem.DirecaoMovimento = Orig(3).ToUpper().Trim()

                    eqKey.Destino.TipoDocumento = Des(0).Trim().ToUpper()
                    eqKey.Destino.Serie = CInt(IIf(Des(1).Trim = "", 0, Des(1).Trim))
                    eqKey.Destino.Sector = Des(2).Trim().ToUpper()
                    ' Only "S", in any case and with spaces trimmed, turns a flag on; any other
                    ' text leaves it at its default.
                    If Des(3).Trim().ToUpper() = "S" Then
                        eqKey.Destino.Finaliza = True
                    End If
                    If Des(4).Trim().ToUpper() = "S" Then
                        eqKey.Destino.Imprime = True
                    End If
                    If Des(5).Trim().ToUpper() = "S" Then
                        eqKey.Destino.GeraMovContabilisticos = True
                    End If
                    ' Order is kept because CustFile_GetHeader takes the first rule whose origin
                    ' type matches, so of two rules for one type the earlier wins.
                    mDocsEquival.Add(eqKey)
                End If

            Next
        End Set
    End Property

    ''' <summary>
    ''' Rebuilds mDocToImport on every read. Ids are 1-based positions in the GetFiles enumeration,
    ''' counted before the XML filter, so skipped files leave gaps: with a.txt then b.xml, b.xml
    ''' gets id "2". After sorting by FileName the ids no longer follow row order.
    ''' </summary>
    Public ReadOnly Property DocumentosParaImportar As DataTable Implements IDataProvider.DocumentosParaImportar
        Get

            Try
                Dim i As Integer = 0
                mDocToImport = BuildDocumentsList()
                For Each fileName As String In My.Computer.FileSystem.GetFiles(mDataSource,
                                                                                FileIO.SearchOption.SearchTopLevelOnly,
                                                                                {mInitialCatalog})
                    i = i + 1

                    ' Case-insensitive check of the last three characters; a file renamed to
                    ' "_PROC" or "_BAK" ends otherwise, so files already taken or finished drop
                    ' out of later listings.
                    If UCase(Right(fileName, 3)) = "XML" Then
                        mDocToImport.Rows.Add(i.ToString(), fileName)
                    End If
                Next
                ' Sorting through a DataView and ToTable produces a new table, which replaces the
                ' unsorted one.
                Dim dv As New DataView(mDocToImport)
                dv.Sort = " FileName ASC"
                mDocToImport = dv.ToTable

                Return mDocToImport
            Catch ex As Exception
                ' Any failure, such as a missing folder, yields an empty table with the full
                ' column set instead of a partial list.
                mDocToImport = BuildDocumentsList()
            End Try

            Return mDocToImport
        End Get
    End Property

    ''' <summary>
    ''' Marks a file as taken by appending "_PROC" to its name; DocumentoParaImportar loads that
    ''' renamed file, so this must run first. RenameFile expects a bare name, hence the last path
    ''' segment is used: "C:\in\f1.xml" becomes "f1.xml_PROC" in the same folder. An unknown id or a
    ''' failed rename comes back as an error result.
    ''' </summary>
    Public Function DocumentoEmProcessamento(id As String) As Result Implements IDataProvider.DocumentoEmProcessamento
        Dim temp As New Result(0, "")
        Dim row As DataRow = Nothing
        Dim nameSplit() As String
        Try
            row = DocToImportFindById(id)
            If Not IsNothing(row) Then
                ' Column 1 is FileName in the table from BuildDocumentsList.
                nameSplit = Split(row(1), IO.Path.DirectorySeparatorChar)
                My.Computer.FileSystem.RenameFile(row("FileName"), nameSplit(UBound(nameSplit)) + "_PROC")
            Else
                temp.Tipo = Result.EnumResultType.tipoErro
                temp.Mensagem = String.Format(errDocIdInvalido, id)
            End If
        Catch ex As System.Exception
            temp.Tipo = Result.EnumResultType.tipoErro
            temp.Mensagem = ex.Message

            If Not IsNothing(ex.InnerException) Then
                temp.Mensagem &= vbNewLine & ex.InnerException.Message
            End If
        End Try
        Return temp
    End Function

    ''' <summary>
    ''' Builds the document from the "_PROC" file in a chain where each step runs only while the
    ''' result is still a success, so the first failure stops the rest and its message ends up in
    ''' tempDoc.Res. The header is read before the customer check because that check uses the
    ''' header's Terceiro and NumeroContribuinte.
    ''' </summary>
    Public Function DocumentoParaImportar(id As String) As VelvovoDocComercial Implements IDataProvider.DocumentoParaImportar
        Dim tempDoc As New VelvovoDocComercial()
        Dim temp As New Result(0, "")
        Dim row As DataRow = Nothing

        Try
            row = DocToImportFindById(id)
            If IsNothing(row) Then
                temp.Tipo = Result.EnumResultType.tipoErro
                temp.Mensagem = String.Format(errDocIdInvalido, id)
            End If

            ' Set even for an unknown id, so an error document can still be traced to its id;
            ' CustFile_GetHeader also puts it in its message.
            tempDoc.Header.ExternalId = id

            Dim xmlProcFile As XmlDocument = New XmlDocument()

            If temp.Tipo = Result.EnumResultType.Sucesso Then
                ' Full path plus the suffix DocumentoEmProcessamento added.
                xmlProcFile.Load(row("Filename") & "_PROC")
            End If

            If temp.Tipo = Result.EnumResultType.Sucesso Then
                temp = CustFile_GetHeader(xmlProcFile, tempDoc.Header)
            End If

            If temp.Tipo = Result.EnumResultType.Sucesso Then
                temp = CustFile_ValidarTerceiro(xmlProcFile, tempDoc.Header)
            End If

            If temp.Tipo = Result.EnumResultType.Sucesso Then
                temp = CustFile_GetLines(xmlProcFile, tempDoc)
            End If

            If temp.Tipo = Result.EnumResultType.Sucesso Then
                ' Reports the file by its listed name, without the suffix.
                If tempDoc.Lines.Count = 0 Then
                    temp.Tipo = Result.EnumResultType.tipoErro
                    temp.Mensagem = String.Format(errNoValidLines, row("FileName").ToString())
                End If
            End If

        Catch ex As System.Exception
            temp.Tipo = Result.EnumResultType.tipoErro
            temp.Mensagem = ex.Message

            If Not IsNothing(ex.InnerException) Then
                temp.Mensagem &= vbNewLine & ex.InnerException.Message
            End If


        End Try
        ' The caller reads the outcome from Res; the document object is returned whether or not it
        ' succeeded.
        tempDoc.Res.Tipo = temp.Tipo
        tempDoc.Res.Mensagem = temp.Mensagem
        tempDoc.Res.Erro = temp.Erro
        Return tempDoc
    End Function

    ''' <summary>
    ''' Moves a finished file from "_PROC" to "_BAK", for example "f1.xml_PROC" to "f1.xml_BAK", so
    ''' later listings skip it. No handler surrounds the rename, so an IO failure reaches the caller
    ''' as an exception.
    ''' </summary>
    Public Function DocumentoProcessado(id As String) As Result Implements IDataProvider.DocumentoProcessado
        Dim row As DataRow = Nothing
        Dim temp As New Result(0, "")
        Dim nameSplit() As String

        row = DocToImportFindById(id)
        If Not IsNothing(row) Then

            nameSplit = Split(row(1), IO.Path.DirectorySeparatorChar)
            My.Computer.FileSystem.RenameFile(row(1) & "_PROC", nameSplit(UBound(nameSplit)) + "_BAK")
        Else
            temp.Tipo = Result.EnumResultType.tipoErro
            temp.Mensagem = String.Format(errDocIdInvalido, id)
        End If
        Return temp
    End Function

    ''' <summary>
    ''' Creates a fresh DocumentoComercial on the API session for each document; DocumentoImportar
    ''' and DocumentoCancelarProcessamento use mDocCom, so this call must come before them. Errors
    ''' reach the caller through doc.Res.
    ''' </summary>
    Public Sub DocumentoPreProcessar(doc As VelvovoDocComercial) Implements IDataProvider.DocumentoPreProcessar
        Dim tempRes As New Result(0, "")
        Dim results As DataTable

        Try
            mDocCom = New DocumentoComercial(mApiXGCO)

            If Not IsNothing(doc) Then

            End If

        Catch ex As System.Exception
            doc.Res.Tipo = Result.EnumResultType.tipoErro
            doc.Res.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then
                doc.Res.Mensagem &= vbNewLine & ex.InnerException.Message
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Runs after the lines are built, so these flags win over the ones CustFile_GetLines set:
    ''' description, unit price and discount come from the line itself, while VAT rate and unit are
    ''' marked as defaults.
    ''' </summary>
    Public Sub DocumentoImportar(velvovoDoc As VelvovoDocComercial) Implements IDataProvider.DocumentoImportar

        Dim temp As New Result(0, "")
        Dim oLn As VelvovoDocComLine

        Try
            For Each oLn In velvovoDoc.Lines
                oLn.UseDefaultDesconto = False
                oLn.UseDefaultDescricao = False
                oLn.UseDefaultPrecoUnitario = False
                oLn.UseDefaultTaxaIva = True
                oLn.UseDefaultUnidade = True
            Next
            If temp.Tipo = Result.EnumResultType.Sucesso Then
                ' Inserts the document through mDocCom together with the original lines table.
                temp = mDocCom.InsertFromVelvovoDoc(velvovoDoc, mDocOriginalLines)
            End If


            If temp.Tipo = Result.EnumResultType.Sucesso Then
                Dim row As DataRow = Nothing
                ' Records the created document's type, series, number and year in the listing row,
                ' reading them from the header after the insert.
                row = DocToImportFindById(velvovoDoc.Header.ExternalId)
                row("DocDtTipo") = velvovoDoc.Header.TipoDocumento
                row("DocDtSerie") = velvovoDoc.Header.Serie.ToString()
                row("DocDtNumero") = velvovoDoc.Header.NossoNoDocumento.ToString()
                row("DocDtAno") = velvovoDoc.Header.Ano.ToString()
            End If

        Catch ex As System.Exception
            temp.Tipo = Result.EnumResultType.tipoErro
            temp.Mensagem = "DocumentoImportar Erro: " & ex.Message
            If Not IsNothing(ex.InnerException) Then
                temp.Mensagem &= vbNewLine & ex.InnerException.Message
            End If
        End Try
        velvovoDoc.Res.Tipo = temp.Tipo
        velvovoDoc.Res.Mensagem = temp.Mensagem
    End Sub

    ''' <summary>
    ''' Frees what one document held so the next one starts from empty structures; errors land in
    ''' velvovoDoc.Res.
    ''' </summary>
    Public Sub DocumentoPosProcessar(velvovoDoc As VelvovoDocComercial) Implements IDataProvider.DocumentoPosProcessar
        Dim temp As New Result(0, "")
        Dim results As DataTable = Nothing
        Dim cLiv As DataTable = Nothing
        Dim row As DataRow = Nothing

        Try

            LibertarEstruturasEntreDocumentos()

        Catch ex As System.Exception
            velvovoDoc.Res.Tipo = Result.EnumResultType.tipoErro
            velvovoDoc.Res.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then
                velvovoDoc.Res.Mensagem &= vbNewLine & ex.InnerException.Message
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Undoes a document: when a number was assigned it deletes the created document, then renames
    ''' the "_PROC" file back to its listed name so the next listing picks it up again. The rename
    ''' runs even when the delete reports an error; that error stays in the result unless the id is
    ''' also unknown.
    ''' </summary>
    Public Function DocumentoCancelarProcessamento(velvovoDoc As VelvovoDocComercial) As Result Implements IDataProvider.DocumentoCancelarProcessamento
        Dim temp As New Result(0, "")
        Dim row As DataRow = Nothing

        Dim nameSplit() As String
        Try

            ' A zero number means no document was created, so there is nothing to delete.
            If velvovoDoc.Header.NossoNoDocumento <> 0 Then
                With velvovoDoc.Header
                    temp = mDocCom.Delete(.TipoDocumento, .NossoNoDocumento, .Serie, .Ano)
                End With
            End If

            row = DocToImportFindById(velvovoDoc.Header.ExternalId)
            If Not IsNothing(row) Then
                nameSplit = Split(row("FileName"), IO.Path.DirectorySeparatorChar)
                My.Computer.FileSystem.RenameFile(row("FileName") & "_PROC",
                                                  nameSplit(UBound(nameSplit)))
            Else
                temp.Tipo = Result.EnumResultType.tipoErro
                temp.Mensagem = String.Format(errDocIdInvalido, velvovoDoc.Header.ExternalId)
            End If

        Catch ex As System.Exception
            temp.Tipo = Result.EnumResultType.tipoErro
            temp.Mensagem = ex.Message

            If Not IsNothing(ex.InnerException) Then
                temp.Mensagem &= vbNewLine & ex.InnerException.Message
            End If
        End Try
        Return temp
    End Function

    ''' <summary>
    ''' Must run before any file work. It hands both database settings to GcHlpDb, points the log
    ''' file, builds the logger from GcHlpDb's connection string, which is why the settings are
    ''' copied first, and starts the API session whose result is returned.
    ''' </summary>
    Public Function ConnectionsOpen() As Result Implements IDataProvider.ConnectionsOpen
        GcHlpDb.mDbServer = mBDServer
        GcHlpDb.mDbDataBase = mBDDataBase
        GcHlpDb.mDbUserId = mBDUser
        GcHlpDb.mDbPassword = mBDPassword
        GcHlpDb.mDbServerSource = mDataSource
        GcHlpDb.mDbDataBaseSource = mBook
        GcHlpDb.mDbUserIdSource = mUser
        GcHlpDb.mDbPasswordSource = mPassword
        ' Adds the missing backslash: "C:\Logs" gives "C:\Logs\velvovoBatchImporter.TXT".
        GcHlpDb.mLogFile = IIf(Right(mXGCOPercLog, 1) = "\", mXGCOPercLog, mXGCOPercLog + "\") & "velvovoBatchImporter.TXT"
        mSysLog = New Logger(GcHlpDb.DbSysBuildConnectionString(),
                               "Cliente Exemplo",
                               "Sistema")
        Return ApiInicializar()
    End Function

    ''' <summary>
    ''' Clears the equivalence rules, so DocumentosEquivalencias must be set again before another
    ''' run, then ends the API session.
    ''' </summary>
    Public Function ConnectionsClose() As Result Implements IDataProvider.ConnectionsClose
        If Not IsNothing(mDocsEquival) Then
            mDocsEquival.Clear()
        End If
        Return ApiFinalizar()
    End Function

    ''' <summary>
    ''' Writes through the logger created in ConnectionsOpen.
    ''' </summary>
    Public Sub SysLog(texto As String, tipo As Logger.LogEntryType) Implements IDataProvider.SysLog
        mSysLog.WriteEntry(texto,
                           tipo,
                           True)
    End Sub

    ''' <summary>
    ''' Column order matters: DocumentoEmProcessamento and DocumentoProcessado reach FileName as
    ''' column 1. The listing fills ID and FileName, and DocumentoImportar fills the DocDt columns.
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
        dt.Columns.Add("DocDtTipo", GetType(String))
        dt.Columns.Add("DocDtSerie", GetType(String))
        dt.Columns.Add("DocDtNumero", GetType(String))
        dt.Columns.Add("DocDtAno", GetType(String))
        dt.Columns.Add("Estado", GetType(Integer))

        Return dt
    End Function

    Private Function DocComercialBuildHeader(velvovoDoc As VelvovoDocComercial) As Result
        Dim temp As New Result(0, "")
        Dim kp As VelvovoDocComKeyPar = Nothing
        Dim localString As String = String.Empty
        Dim localInt As Integer = 0
        Dim documentoRefAno As String = String.Empty
        Dim documentoRefNumero As String = String.Empty
        Dim dt As DataTable = Nothing
        Dim row As DataRow = Nothing

        Try


        Catch ex As System.Exception
            temp.Tipo = Result.EnumResultType.tipoErro
            temp.Mensagem = ex.Message

            If Not IsNothing(ex.InnerException) Then
                temp.Mensagem &= vbNewLine & ex.InnerException.Message
            End If

        Finally

        End Try
        Return temp
    End Function

    ''' <summary>
    ''' Makes sure the customer code read into the header exists. An unknown code is created by
    ''' copying the row of the base customer in mExtraParam02, overwriting its contact fields with
    ''' the invoice address, and giving it the next number and the header's code; a known code needs
    ''' nothing. A missing name or tax number stops the creation with an error.
    ''' </summary>
    Public Function CustFile_ValidarTerceiro(ByVal xmlProcFile As XmlDocument, ByVal docheader As VelvovoDocComHeader) As Result

        Dim temp As New Result(0, "")
        Dim resDadosCli As Result = Nothing

        Try
            Dim clientes As DataTable = Nothing
            Dim cCliente As String
            Dim rowCliente As DataRow
            cCliente = docheader.Terceiro
            ' Single quotes are doubled so the code stays one literal inside the filter.
            clientes = GcHlpDb.ClientesGenericQuery("CODIGO='" & Replace(cCliente, "'", "''") & "'", "")
            If clientes.Rows.Count = 0 Then
                ' The base row serves as a template: it is changed in memory and inserted as a new
                ' customer.
                clientes = GcHlpDb.ClientesGenericQuery("CODIGO='" & mExtraParam02 & "'", "")
                If clientes.Rows.Count = 0 Then
                    temp.Tipo = Result.EnumResultType.tipoErro
                    temp.Mensagem = "CustFile_ValidarTerceiro Erro: Não foi possivel criar o Cliente <" & cCliente & ">. Não existe o Cliente Base <" & mExtraParam02 & ">."
                Else
                    rowCliente = clientes.Rows(0)
                    Dim dtDadosCli As DataTable = Nothing
                    resDadosCli = CustFile_GetTerceiro(xmlProcFile, dtDadosCli)
                    If dtDadosCli.Rows.Count > 0 Then
                        Dim dr As DataRow = dtDadosCli(0)
                        rowCliente("NOME") = dr("Nome")
                        rowCliente("TELEF") = dr("Telefone")
                        rowCliente("MORADA") = dr("Morada")
                        ' The tax number comes from the header, read from TaxNumberCustomer, not
                        ' from the address block.
                        rowCliente("NCONTRIB") = docheader.NumeroContribuinte
                        rowCliente("LOCAL") = dr("Localidade")
                        rowCliente("CDPOSTAL") = dr("CodPostal")
                        rowCliente("PAIS") = dr("Pais")
                        rowCliente("CONTACTO") = dr("Contacto")
                    Else
                        temp.Tipo = Result.EnumResultType.tipoErro
                        temp.Mensagem = "CustFile_ValidarTerceiro Erro: Não existem dados do Cliente no ficheiro de importação."
                    End If

                    If temp.Tipo = Result.EnumResultType.Sucesso Then
                        ' A missing CompanyName leaves the field DBNull, whose ToString is empty,
                        ' so this check rejects it.
                        If rowCliente("NOME").ToString.Length = 0 Then
                            temp.Tipo = Result.EnumResultType.tipoErro
                            temp.Mensagem = "CustFile_ValidarTerceiro Erro: Nome do cliente não está definido no ficheiro de importação." &
                                            "Não foi possivel criar o Cliente <" & cCliente & ">."
                        End If
                    End If

                    If temp.Tipo = Result.EnumResultType.Sucesso Then
                        If rowCliente("NCONTRIB").ToString.Length = 0 Then
                            temp.Tipo = Result.EnumResultType.tipoErro
                            temp.Mensagem = "CustFile_ValidarTerceiro Erro: Nº Contribuinte do cliente não está definido no ficheiro de importação." &
                                            "Não foi possivel criar o Cliente <" & cCliente & ">."
                        End If
                    End If

                    If temp.Tipo = Result.EnumResultType.Sucesso Then
                        ' The next number is the highest plus one: a MAXIMO of "41" gives 42,
                        ' while an empty result or text that does not parse gives 1.
                        Dim nt As DataTable = GcHlpDb.TerceirosUltimoNumero(True)
                        Dim iNumCliente As Integer = 0
                        If nt.Rows.Count > 0 Then
                            Integer.TryParse(nt(0)("MAXIMO").ToString(), iNumCliente)
                        End If
                        iNumCliente += 1
                        rowCliente("Numero") = iNumCliente
                        rowCliente("CODIGO") = docheader.Terceiro
                        GcHlpDb.TerceirosInsereNovo(rowCliente, True)
                    End If
                End If
            Else

            End If

        Catch ex As System.Exception
            temp.Tipo = Result.EnumResultType.tipoErro
            temp.Mensagem = "CustFile_ValidarTerceiro Erro: " & ex.Message
            If Not IsNothing(ex.InnerException) Then
                temp.Mensagem &= vbNewLine & ex.InnerException.Message
            End If
        End Try
        Return temp
    End Function

    ''' <summary>
    ''' Makes sure an article code exists. An unknown code is created by copying the base article
    ''' named in mExtraParam01, then setting the next number, the trimmed code and a name of at most
    ''' 80 characters before inserting it. A known code is accepted unchanged; a missing base
    ''' article is an error.
    ''' </summary>
    Public Function CustFile_ValidarArtigos(ByVal sCodArt As String, ByVal sDesignacao As String) As Result

        Dim temp As New Result(0, "")

        Try
            Dim art As DataTable = GcHlpDb.ArtigosGenericQuery("CODIGO='" & Replace(sCodArt.Trim, "'", "''") & "'", "")

            If art.Rows.Count = 0 Then
                art = GcHlpDb.ArtigosGenericQuery("CODIGO='" & mExtraParam01.Trim & "'", "")
                If art.Rows.Count = 0 Then
                    temp.Tipo = Result.EnumResultType.tipoErro
                    temp.Mensagem = "CustFile_ValidarArtigos Erro: O artigo base <" & mExtraParam01 & ">. Não existe."
                Else
                    Dim rowArt As DataRow

                    rowArt = art(0)

                    Dim nt As DataTable = GcHlpDb.ArtigosUltimoNumero()
                    Dim iNumeroArtigo As Integer = 0
                    If nt.Rows.Count > 0 Then
                        Integer.TryParse(nt(0)("MAXIMO").ToString(), iNumeroArtigo)
                    End If
                    ' Highest article number plus one; with no result or unparsable text the new
                    ' article gets 1.
                    iNumeroArtigo += 1


                    rowArt("NUMERO") = iNumeroArtigo
                    rowArt("CODIGO") = sCodArt.Trim
                    ' The name takes at most 80 characters, so a longer designation is cut to its
                    ' first 80.
                    If sDesignacao.Trim.Length > 80 Then
                        rowArt("NOME") = sDesignacao.Substring(0, 80)
                    Else
                        rowArt("NOME") = sDesignacao.Trim

                    End If

                    GcHlpDb.ArtigosInsereNovo(rowArt)

                End If
            End If
        Catch ex As System.Exception
            temp.Tipo = Result.EnumResultType.tipoErro
            temp.Mensagem = "CustFile_ValidarArtigos Erro: " & ex.Message
            If Not IsNothing(ex.InnerException) Then
                temp.Mensagem &= vbNewLine & ex.InnerException.Message
            End If
        End Try
        Return temp
    End Function


    ''' <summary>
    ''' Copies the invoice address into a one-row table whose column names CustFile_ValidarTerceiro
    ''' reads. Absent elements leave their column DBNull. Parts are joined with spaces: Street "Main
    ''' St" and HouseNumber "12" give "Main St 12".
    ''' </summary>
    Public Function CustFile_GetTerceiro(ByVal xmlProcFile As XmlDocument, ByRef table As DataTable) As Result

        Dim temp As New Result(0, "")

        Try
            table = New DataTable
            table.Columns.Add("Contacto", GetType(String))
            table.Columns.Add("Telefone", GetType(String))
            table.Columns.Add("Morada", GetType(String))
            table.Columns.Add("Localidade", GetType(String))
            table.Columns.Add("CodPostal", GetType(String))
            table.Columns.Add("Pais", GetType(String))
            table.Columns.Add("Nome", GetType(String))
            Dim xNode As XmlNode = Nothing
            Dim dRow As DataRow = table.NewRow

            ' FirstName, then FamilyName after a space, form Contacto.
            xNode = xmlProcFile.SelectSingleNode("//Invoice/AddressInvoice/Address/FirstName")
            If Not IsNothing(xNode) Then dRow("Contacto") = xNode.InnerText

            xNode = xmlProcFile.SelectSingleNode("//Invoice/AddressInvoice/Address/FamilyName")
            If Not IsNothing(xNode) Then dRow("Contacto") &= " " & xNode.InnerText

            xNode = xmlProcFile.SelectSingleNode("//Invoice/AddressInvoice/Address/PhoneNumber")
            If Not IsNothing(xNode) Then dRow("Telefone") = xNode.InnerText

            ' The prefix is read after the number and put in front of it: prefix "+1" and number
            ' "5550100" give "+1 5550100".
            xNode = xmlProcFile.SelectSingleNode("//Invoice/AddressInvoice/Address/PhoneNumberPrefix")
            If Not IsNothing(xNode) Then dRow("Telefone") = xNode.InnerText & " " & dRow("Telefone")

            xNode = xmlProcFile.SelectSingleNode("//Invoice/AddressInvoice/Address/Street")
            If Not IsNothing(xNode) Then dRow("Morada") = xNode.InnerText

            xNode = xmlProcFile.SelectSingleNode("//Invoice/AddressInvoice/Address/HouseNumber")
            If Not IsNothing(xNode) Then dRow("Morada") &= " " & xNode.InnerText

            xNode = xmlProcFile.SelectSingleNode("//Invoice/AddressInvoice/Address/City")
            If Not IsNothing(xNode) Then dRow("Localidade") = xNode.InnerText

            xNode = xmlProcFile.SelectSingleNode("//Invoice/AddressInvoice/Address/PostCode")
            If Not IsNothing(xNode) Then dRow("CodPostal") = xNode.InnerText

            xNode = xmlProcFile.SelectSingleNode("//Invoice/AddressInvoice/Address/Country")
            If Not IsNothing(xNode) Then dRow("Pais") = xNode.InnerText

            xNode = xmlProcFile.SelectSingleNode("//Invoice/AddressInvoice/Address/CompanyName")
            If Not IsNothing(xNode) Then dRow("Nome") = xNode.InnerText

            table.Rows.Add(dRow)
        Catch ex As System.Exception
            temp.Tipo = Result.EnumResultType.tipoErro
            temp.Mensagem = "CustFile_GetTerceiro Erro: " & ex.Message
            If Not IsNothing(ex.InnerException) Then
                temp.Mensagem &= vbNewLine & ex.InnerException.Message
            End If
        End Try
        Return temp
    End Function


    ''' <summary>
    ''' Turns the flattened item table into document lines, numbering every line in one sequence
    ''' through lnContagem, which the helpers advance by reference. Order: each product with its
    ''' attached services, its property text and a closing blank line; then standalone services; one
    ''' blank line; cancellation texts; discount lines. An invalid article sets the error but the
    ''' build goes on, and the error stays since nothing resets temp.
    ''' </summary>
    Public Function CustFile_GetLines(ByVal xmlProcFile As XmlDocument, ByVal d As VelvovoDocComercial) As Result
        Dim temp As New Result(0, "")
        Dim table As New DataTable
        Dim lnContagem As Integer = 0
        Dim xLine As VelvovoDocComLine = Nothing
        Dim resArtigo As New Result(0, "")

        Try
            temp = CustFile_ProcessaXml(xmlProcFile, table)
            If temp.Tipo = Result.EnumResultType.Sucesso Then
                '***Inserir nova linha
                Dim products As DataRow() = table.Select("type='product'")
                ' Rows with another type, or none, are not products; Select returns them in table
                ' order, which follows the file.
                For Each prod As DataRow In products
                    ' DisplayNumber is the article code and ItemKind its description; an unknown
                    ' code is created from the base article.
                    resArtigo = CustFile_ValidarArtigos(prod("DisplayNumber"), prod("ItemKind"))

                    If resArtigo.Tipo = Result.EnumResultType.Sucesso Then
                        lnContagem += 1
                        xLine = New VelvovoDocComLine
                        xLine.Armazem = mExtraParam03
                        xLine.Artigo = prod("DisplayNumber")
                        xLine.Descricao = prod("ItemKind")
                        xLine.UseDefaultDescricao = False
                        xLine.Estado = 1 'Importado

                        xLine.NumeroDaLinha = lnContagem
                        xLine.NumeroOriginal = lnContagem
                        ' Net unit price is the absolute gross minus the absolute tax: PriceGross
                        ' 12.30 and TaxValue 2.30 give 10.00, and the same values with negative
                        ' signs also give 10.00.
                        xLine.PrecoUnitario = Math.Abs(prod("PrGross")) - Math.Abs(prod("PrTaxVal"))
                        xLine.UseDefaultPrecoUnitario = False

                        xLine.Quantidade = 1
                        xLine.UseDefaultDesconto = False

                        ' TaxRate arrives as a fraction and a missing one counts as 0: 0.23
                        ' becomes 23.
                        xLine.TaxaIva = GcHlpDb.NotNull(prod("PrTaxRate"), 0) * 100

                        xLine.UseDefaultTaxaIva = False
                        xLine.TipoDeLinha = 1
                        xLine.UseDefaultUnidade = True

                        xLine.LinhaDeContagem = lnContagem
                        d.Lines.Add(xLine)

                        '***Linhas de Serviço do Artigo
                        Dim servicos As DataRow() = table.Select("type='service' AND idSource='" & prod("id") & "'")

                        ' Services attached to this product are the rows whose idSource equals its
                        ' id; they carry no warehouse and use the article in mExtraParam04.
                        For Each prodservice As DataRow In servicos
                            lnContagem += 1
                            xLine = New VelvovoDocComLine
                            xLine.Armazem = ""
                            xLine.Artigo = mExtraParam04
                            xLine.Descricao = prodservice("ItemKind")
                            xLine.UseDefaultDescricao = False
                            xLine.Estado = 1 'Importado

                            xLine.NumeroDaLinha = lnContagem
                            xLine.NumeroOriginal = lnContagem
                            xLine.PrecoUnitario = Math.Abs(prodservice("PrGross")) - Math.Abs(prodservice("PrTaxVal"))
                            xLine.UseDefaultPrecoUnitario = False

                            xLine.Quantidade = 1
                            xLine.UseDefaultDesconto = False

                            xLine.TaxaIva = GcHlpDb.NotNull(prodservice("PrTaxRate"), 0) * 100

                            xLine.UseDefaultTaxaIva = False
                            xLine.TipoDeLinha = 1
                            xLine.UseDefaultUnidade = True

                            xLine.LinhaDeContagem = lnContagem
                            d.Lines.Add(xLine)

                        Next

                        ' Property text follows the product's services; CustFile_PlainText adds
                        ' the blank lines around it.
                        CustFile_PlainText(lnContagem, d, prod("PlainText"))
                    Else
                        temp.Tipo = Result.EnumResultType.tipoErro
                        temp.Mensagem = "CustFile_GetLines Erro: Artigos inválidos."
                    End If

                    ' Runs for every product, valid or not, so each product block ends with a
                    ' blank line.
                    CustFile_LinhaEmBranco(lnContagem, d)
                Next

                '***Inserir serviços Fechados
                Dim codArtigo As String = String.Empty
                ' An empty idSource, which CustFile_ProcessaXml sets when the attribute is
                ' missing, marks a service not attached to any product.
                Dim servicosFechados As DataRow() = table.Select("type='service' AND idSource= ''")
                For Each servicoFechado As DataRow In servicosFechados
                    ' A missing DisplayNumber becomes an empty code.
                    codArtigo = GcHlpDb.NotNull(servicoFechado("DisplayNumber"), "")
                    If codArtigo = "" Then
                        codArtigo = mExtraParam04
                        ' Resetting the result keeps a failure left over from an earlier article
                        ' from rejecting this line.
                        resArtigo.Tipo = Result.EnumResultType.Sucesso
                    Else
                        resArtigo = CustFile_ValidarArtigos(codArtigo, servicoFechado("ItemKind"))
                    End If

                    If resArtigo.Tipo = Result.EnumResultType.Sucesso Then
                        lnContagem += 1
                        xLine = New VelvovoDocComLine
                        xLine.Armazem = mExtraParam03
                        xLine.Artigo = codArtigo
                        xLine.Descricao = servicoFechado("ItemKind")
                        If d.Header.DocReference IsNot Nothing AndAlso d.Header.DocReference <> "" Then
                            ' Only a file that refers to a source invoice takes Reason and Observacoes
                            ' from its standalone services; the last one processed wins.
                            d.Header.Reason = servicoFechado("ItemName").ToString
                            d.Header.Observacoes = servicoFechado("ItemName").ToString
                        End If
                        xLine.UseDefaultDescricao = False
                        xLine.Estado = 1 'Importado
                        xLine.PrecoUnitario = Math.Abs(servicoFechado("PrGross")) - Math.Abs(servicoFechado("PrTaxVal"))
                        xLine.UseDefaultPrecoUnitario = False

                        xLine.Quantidade = 1

                        xLine.TaxaIva = GcHlpDb.NotNull(servicoFechado("PrTaxRate"), 0) * 100

                        xLine.UseDefaultTaxaIva = False
                        ' The price was made positive above, so the sign of PriceGross picks the
                        ' line type: zero or more gives 1, negative gives 3.
                        If servicoFechado("PrGross") >= 0 Then
                            xLine.TipoDeLinha = 1
                        Else
                            xLine.TipoDeLinha = 3
                        End If
                        xLine.UseDefaultUnidade = True

                        xLine.NumeroDaLinha = lnContagem
                        xLine.NumeroOriginal = lnContagem

                        xLine.LinhaDeContagem = lnContagem
                        d.Lines.Add(xLine)

                    Else
                        temp.Tipo = Result.EnumResultType.tipoErro
                        temp.Mensagem = "CustFile_GetLines Erro: Artigos inválidos."
                    End If
                Next
                ' Separates the standalone services from the text lines that follow.
                CustFile_LinhaEmBranco(lnContagem, d)
                ' Cancellation rows reach the table only with non-empty text; each becomes a text
                ' line with quantity 0 and no article.
                Dim textosCancelamento As DataRow() = table.Select("type='TextCancelation' AND idSource= ''")
                For Each textoCancelamento As DataRow In textosCancelamento
                    codArtigo = ""

                    lnContagem += 1
                    xLine = New VelvovoDocComLine
                    xLine.Armazem = ""
                    xLine.Artigo = codArtigo
                    xLine.Descricao = textoCancelamento("PlainText")
                    xLine.UseDefaultDescricao = False
                    xLine.Estado = 1 'Importado

                    xLine.UseDefaultPrecoUnitario = False

                    xLine.Quantidade = 0

                    xLine.UseDefaultTaxaIva = False

                    xLine.TipoDeLinha = 1
                    xLine.UseDefaultUnidade = True

                    xLine.NumeroDaLinha = lnContagem
                    xLine.NumeroOriginal = lnContagem

                    xLine.LinhaDeContagem = lnContagem
                    d.Lines.Add(xLine)
                Next
                '***Verificar se existe desconto
                Dim rowsDescontos As DataRow() = table.Select("type='discount'")
                ' Each discount becomes a text line with zero price and no VAT that shows the net
                ' amount, while the gross amount is added to the header's Abatimentos. ItemKind
                ' "Desconto" with PriceGross -10 and TaxValue -2 gives "Desconto ( -8 )" and adds
                ' 10 to Abatimentos.
                For Each rowDesc As DataRow In rowsDescontos
                    lnContagem += 1
                    xLine = New VelvovoDocComLine
                    xLine.Armazem = ""
                    xLine.Artigo = ""
                    xLine.Descricao = rowDesc("ItemKind") & " ( -" & (Math.Abs(rowDesc("PrGross")) - Math.Abs(rowDesc("PrTaxVal"))) & " )"
                    xLine.UseDefaultDescricao = False
                    xLine.Estado = 1 'Importado

                    xLine.PrecoUnitario = 0
                    xLine.UseDefaultPrecoUnitario = False

                    xLine.Quantidade = 1

                    xLine.TaxaIva = 0
                    xLine.UseDefaultTaxaIva = False

                    xLine.TipoDeLinha = 1
                    xLine.UseDefaultUnidade = True
                    xLine.NumeroDaLinha = lnContagem
                    xLine.NumeroOriginal = lnContagem
                    xLine.LinhaDeContagem = lnContagem
                    d.Lines.Add(xLine)
                    'retira valor do abatimento do cabeçalho!!!
                    d.Header.Abatimentos += Math.Abs(rowDesc("PrGross"))
                Next

            End If
        Catch ex As System.Exception
            temp.Tipo = Result.EnumResultType.tipoErro
            temp.Mensagem = "CustFile_GetLines :: " & ex.Message
            If Not IsNothing(ex.InnerException) Then
                temp.Mensagem &= vbNewLine & ex.InnerException.Message
            End If
        End Try

        Return temp
    End Function
    ''' <summary>
    ''' Appends a line with only its numbers set, used as a separator; the counter is ByRef so the
    ''' caller's numbering moves on.
    ''' </summary>
    Private Sub CustFile_LinhaEmBranco(ByRef lnContagem As Integer, ByVal d As VelvovoDocComercial)
        Dim xLine As VelvovoDocComLine = Nothing
        lnContagem += 1
        xLine = New VelvovoDocComLine
        xLine.NumeroDaLinha = lnContagem
        xLine.NumeroOriginal = lnContagem

        xLine.LinhaDeContagem = lnContagem
        d.Lines.Add(xLine)
    End Sub

    ''' <summary>
    ''' Splits text on "|", dropping empty pieces, into one line each. For example "Color: red|Size:
    ''' M|" yields a blank line, "Color: red", "Size: M" and a blank line. An exception is ignored,
    ''' keeping the lines already added.
    ''' </summary>
    Private Sub CustFile_PlainText(ByRef lnContagem As Integer, ByVal d As VelvovoDocComercial, ByVal text As String)
        Dim xLine As VelvovoDocComLine = Nothing
        Try
            Dim linhas As String() = Nothing
            linhas = text.Split(New String() {"|"}, StringSplitOptions.RemoveEmptyEntries)

            ' Text is written when there is at least one entry, after a blank line. An empty text
            ' produces only the trailing blank line.
            If linhas.Length > 0 Then
                CustFile_LinhaEmBranco(lnContagem, d)
                For i As Integer = 0 To linhas.Length - 1  'Loop em cada Linha de Texto
                    lnContagem += 1
                    xLine = New VelvovoDocComLine
                    xLine.Descricao = linhas(i)
                    xLine.NumeroDaLinha = lnContagem
                    xLine.NumeroOriginal = lnContagem
                    xLine.LinhaDeContagem = lnContagem
                    d.Lines.Add(xLine)
                Next
            End If
            CustFile_LinhaEmBranco(lnContagem, d)

        Catch ex As System.Exception


        End Try
    End Sub

    ''' <summary>
    ''' Flattens each Invoice/Item into one row, taking type, id and idSource from the ItemData
    ''' attributes and the texts, prices, DisplayNumber and properties from its children, then adds
    ''' one row per Invoice/TextCancelation that has text. Seq numbers the rows in file order. The
    ''' table must arrive without columns, since the columns are added here.
    ''' </summary>
    Private Function CustFile_ProcessaXml(ByVal xmlProcFile As XmlDocument, ByRef table As DataTable) As Result
        Dim temp As New Result(0, "")
        Dim xNodes As System.Xml.XmlNodeList
        Dim xNode As System.Xml.XmlNode
        Dim sNode As System.Xml.XmlNode
        Dim att As XmlAttribute = Nothing
        Dim sf As XmlNode = Nothing
        Dim seq As Integer = 0

        Try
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
            xNodes = xmlProcFile.SelectNodes("//Invoice/Item")
            For Each xNode In xNodes
                Dim dRow As DataRow = table.NewRow

                ' Empty defaults mean a missing idSource counts as standalone and missing text as
                ' empty, rather than DBNull.
                dRow("id") = ""
                dRow("idSource") = ""
                dRow("PlainText") = ""
                For Each sNode In xNode.ChildNodes
                    ' Only ItemData children are read; other children of the item are ignored.
                    If sNode.Name = "ItemData" Then
                        For Each att In sNode.Attributes
                            Select Case att.Name
                                Case "idSource"
                                    dRow("idSource") = sNode.Attributes("idSource").Value
                                Case "id"
                                    dRow("id") = sNode.Attributes("id").Value
                                Case "type"
                                    dRow("type") = sNode.Attributes("type").Value
                            End Select
                        Next
                        For Each sf In sNode.ChildNodes
                            Select Case sf.Name
                                Case "ItemKind"
                                    dRow("ItemKind") = sf.InnerText

                                Case "ItemName"
                                    dRow("ItemName") = sf.InnerText

                                Case "Pricing"
                                    For Each n As XmlNode In sf.ChildNodes
                                        Select Case n.Name
                                            Case "PriceNet"
                                                ' Dots become commas before Double.Parse, which
                                                ' follows the current culture, so the values parse
                                                ' as decimals when that culture uses a comma:
                                                ' "12.30" becomes "12,30" and then 12.3.
                                                dRow("PrNet") = Double.Parse(n.InnerText.Replace(".", ","))

                                            Case "PriceGross"
                                                dRow("PrGross") = Double.Parse(n.InnerText.Replace(".", ","))
                                            Case "TaxValue"
                                                dRow("PrTaxVal") = Double.Parse(n.InnerText.Replace(".", ","))
                                            Case "TaxRate"
                                                dRow("PrTaxRate") = Double.Parse(n.InnerText.Replace(".", ","))
                                        End Select
                                    Next
                                Case "DisplayNumber"
                                    dRow("DisplayNumber") = sf.InnerText
                                Case "Property"
                                    For Each n As XmlNode In sf.ChildNodes
                                        Select Case n.Name
                                            Case "Name"
                                                ' Each Name/Value pair is appended as "Name:
                                                ' Value|": Name "Color" and Value "red" add "Color:
                                                ' red|", which CustFile_PlainText later splits on
                                                ' "|".
                                                dRow("PlainText") &= n.InnerText

                                            Case "Value"
                                                dRow("PlainText") &= ": " & n.InnerText & "|"
                                        End Select
                                    Next
                            End Select
                        Next
                    End If
                Next
                seq += 1
                dRow("Seq") = seq
                table.Rows.Add(dRow)
            Next
            xNodes = xmlProcFile.SelectNodes("//Invoice/TextCancelation")
            For Each xNode In xNodes
                Dim dRow As DataRow = table.NewRow

                dRow("id") = ""
                dRow("idSource") = ""
                dRow("PlainText") = ""
                ' The type is set here since these elements have no ItemData.
                dRow("type") = "TextCancelation"

                For Each sNode In xNode.ChildNodes
                    If sNode.Name = "Plain" Then
                        dRow("PlainText") = sNode.InnerText
                    End If
                Next

                ' Rows with empty text are dropped and do not use up a Seq number.
                If dRow("PlainText") <> "" Then
                    seq += 1

                    dRow("Seq") = seq
                    table.Rows.Add(dRow)
                End If

            Next


        Catch ex As System.Exception
            temp.Tipo = Result.EnumResultType.tipoErro
            temp.Mensagem = "CustFile_ProcessaXml Erro: " & ex.Message
            If Not IsNothing(ex.InnerException) Then
                temp.Mensagem &= vbNewLine & ex.InnerException.Message
            End If
        End Try

        Return temp
    End Function

    ''' <summary>
    ''' Fills the header from the invoice: tax number, customer code, payment method, date, invoice
    ''' number, source reference and delivery address, then fixed values for price type, currency,
    ''' VAT and stock. The target document type, series, sector and flags come from the first
    ''' equivalence rule whose origin type matches Meta/DocumentType; with no match the result is an
    ''' error.
    ''' </summary>
    Public Function CustFile_GetHeader(ByVal xmlProcFile As XmlDocument, ByVal dh As VelvovoDocComHeader) As Result

        Dim temp As New Result(0, "")

        Try
            dh.Origem = BaseXGCOApi.NextOrigemDocumento.Pessoal
            Dim xNode As XmlNode = Nothing
            '****CABECALHO****

            xNode = xmlProcFile.SelectSingleNode("//Invoice/TaxNumberCustomer/TaxNumber")

            If Not IsNothing(xNode) Then
                ' Every ": " in the text is removed: ": 123456789" becomes "123456789".
                dh.NumeroContribuinte = xNode.InnerText
                dh.NumeroContribuinte = dh.NumeroContribuinte.Replace(": ", "")

            End If

            xNode = xmlProcFile.SelectSingleNode("//Invoice/CustomerNumber/CustomerNumberValue")

            If Not IsNothing(xNode) Then dh.Terceiro = xNode.InnerText

            xNode = xmlProcFile.SelectSingleNode("//Invoice/PaymentMethod/PaymentMethodId")
            If Not IsNothing(xNode) Then dh.ModoDePagamento = xNode.InnerText

            xNode = xmlProcFile.SelectSingleNode("//Invoice/DateInvoice/Date")
            If Not IsNothing(xNode) Then
                ' CDate reads the text in the current culture; the date is stored as dd-MM-yyyy
                ' text and reused for the loading and unloading dates.
                dh.Data = Format(CDate(xNode.InnerText), "dd-MM-yyyy")

                dh.DataCarga = dh.Data
                dh.DataDescarga = dh.Data
            End If

            xNode = xmlProcFile.SelectSingleNode("//Invoice/InvoiceNumber/InvoiceNumberValue")
            If Not IsNothing(xNode) Then dh.Processo = xNode.InnerText

            xNode = xmlProcFile.SelectSingleNode("//Invoice/InvoiceNumberSource/InvoiceNumberSourceValue")
            If Not IsNothing(xNode) Then
                dh.DocReference = xNode.InnerText
                If dh.DocReference <> "" Then
                    ' When an existing document has the source invoice number as PROCESSO, the
                    ' reference becomes its TPDOC-SERIE-NNUMDOC-ANO key, two spaces, "Origem: "
                    ' and the source number; otherwise the raw number stays. A non-empty reference
                    ' later lets standalone services set Reason and Observacoes in
                    ' CustFile_GetLines.
                    Dim dt As DataTable = GcHlpDb.DocGcCabGenericQuery("PROCESSO='" & Replace(dh.DocReference, "'", "''") & "'", "")
                    If dt.Rows.Count > 0 Then
                        Dim r As DataRow = dt(0)
                        dh.DocReference = r("TPDOC").ToString & "-" & r("SERIE").ToString & "-" & r("NNUMDOC").ToString & "-" & r("ANO").ToString & "  Origem: " & dh.DocReference

                    End If

                End If

            End If
            ' Two spaces as the default reason, which CustFile_GetLines may replace.
            dh.Reason = "  "
            xNode = xmlProcFile.SelectSingleNode("//Invoice/AddressInvoice/Address/Country")
            If Not IsNothing(xNode) Then dh.PaisDescarga = xNode.InnerText

            Dim street As String = String.Empty
            xNode = xmlProcFile.SelectSingleNode("//Invoice/AddressInvoice/Address/Street")
            If Not IsNothing(xNode) Then street = xNode.InnerText

            Dim housenumber As String = String.Empty
            xNode = xmlProcFile.SelectSingleNode("//Invoice/AddressInvoice/Address/HouseNumber")
            If Not IsNothing(xNode) Then housenumber = xNode.InnerText

            ' Joined even when parts are missing, so no street and no number give a single space.
            dh.MoradaDescarga = street & " " & housenumber

            xNode = xmlProcFile.SelectSingleNode("//Invoice/AddressInvoice/Address/PostCode")
            If Not IsNothing(xNode) Then dh.CodigoPostalDescarga = xNode.InnerText

            xNode = xmlProcFile.SelectSingleNode("//Invoice/AddressInvoice/Address/City")
            If Not IsNothing(xNode) Then dh.LocalDescarga = xNode.InnerText

            Dim tpDoc As String = String.Empty

            xNode = xmlProcFile.SelectSingleNode("//Invoice/Meta/DocumentType")
            If Not IsNothing(xNode) Then tpDoc = xNode.InnerText

            dh.DataCarga = dh.Data
            ' Loading time is the current time plus 30 minutes: at 14:45 it is "15:15".
            dh.HoraCarga = Format(DateAdd("n", 30, Now), "HH:mm")
            dh.TipoPreco = 6
            dh.Moeda = "EUR"
            dh.IVAIncluido = 0
            dh.SaidaDeStock = True
            ' Default direction, replaced by the matched rule's origin direction.
            dh.TipoMovimento = "S"

            Dim eqKey As VelvovoDocComKeyPar = Nothing
            ' Only the document type is compared, case-insensitively; origin series and sector
            ' play no part. Without a DocumentType element tpDoc is empty and only a rule with an
            ' empty origin type matches.
            eqKey = mDocsEquival.Find(Function(x As VelvovoDocComKeyPar)
                                          Return (x.Origem.TipoDocumento.ToUpper = tpDoc.ToUpper)
                                      End Function)


            If IsNothing(eqKey) Then
                temp.Tipo = Result.EnumResultType.tipoErro
                ' ExternalId was set by DocumentoParaImportar before this call, so the message
                ' names the file id.
                temp.Mensagem = String.Format(errNoEqvParaDoc, dh.ExternalId)
            Else
                dh.NumeracaoExterna = False
                ' Type, series, sector and flags come from the rule's destination, while the
                ' movement direction comes from its origin.
                dh.TipoDocumento = eqKey.Destino.TipoDocumento
                dh.Serie = eqKey.Destino.Serie
                dh.Sector = eqKey.Destino.Sector
                dh.Finaliza = eqKey.Destino.Finaliza
                dh.TipoMovimento = eqKey.Origem.DirecaoMovimento
                dh.GeraMovContabilistico = eqKey.Destino.GeraMovContabilisticos
            End If

        Catch ex As System.Exception
            temp.Tipo = Result.EnumResultType.tipoErro
            temp.Mensagem = "CustFile_GetHeader Erro: " & ex.Message
            If Not IsNothing(ex.InnerException) Then
                temp.Mensagem &= vbNewLine & ex.InnerException.Message
            End If
        End Try

        Return temp
    End Function


    ''' <summary>
    ''' Returns the first listing row with that id, or Nothing when none matches; on an empty result
    ''' GetUpperBound is -1 and the loop never runs. Needs DocumentosParaImportar to have built
    ''' mDocToImport.
    ''' </summary>
    Private Function DocToImportFindById(id As String) As DataRow
        Dim row As DataRow = Nothing

        Dim foundRows = mDocToImport.Select("Id ='" & id & "'")

        Dim i As Integer
        For i = 0 To foundRows.GetUpperBound(0)
            row = foundRows(i)
            Exit For
        Next

        Return row
    End Function

    ''' <summary>
    ''' Creates the API object once and reuses it when the connections are reopened; the version is
    ''' set before Inicializar, which receives the XGCO settings and whose result ConnectionsOpen
    ''' returns.
    ''' </summary>
    Private Function ApiInicializar() As Result
        If IsNothing(mApiXGCO) Then
            mApiXGCO = New BaseXGCOApi()
        End If
        mApiXGCO.VersaoGestaoEmpresarial = BaseXGCOApi.VersoesGestaoEmpresarial.ver100

        Return mApiXGCO.Inicializar(mXGCOPercWin, mXGCOPercLog, mXGCOEmpresa, mXGCOLogin, mXGCOPassword, mXGCOLoginAlt, mXGCOPasswordAlt)
    End Function

    ''' <summary>
    ''' Ends the API session; the returned result does not reflect the outcome of Terminar.
    ''' </summary>
    Private Function ApiFinalizar() As Result
        Dim temp As New Result(0, "")

        mApiXGCO.Terminar()

        Return temp
    End Function

    ''' <summary>
    ''' Releases the original document through mDocCom, then clears and disposes the two tables;
    ''' DocumentoPosProcessar calls it after each document.
    ''' </summary>
    Private Function LibertarEstruturasEntreDocumentos() As Result
        Dim temp As New Result(0, "")

        If Not IsNothing(mDocOriginal) Then
            mDocCom.Release(mDocOriginal)
        End If

        If Not IsNothing(mDocOriginalCpLiv) Then
            mDocOriginalCpLiv.Clear()
            mDocOriginalCpLiv.Dispose()
        End If

        If Not IsNothing(mDocOriginalLines) Then
            mDocOriginalLines.Clear()
            mDocOriginalLines.Dispose()
        End If

        Return temp
    End Function

    Private Function LibertarEstruturasEntreExecucoes() As Result
        Return New Result(0, "")
    End Function

End Class

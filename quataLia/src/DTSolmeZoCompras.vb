Imports velvovoGcoConnector2022
Imports velvovoKernel2022
''' <summary>
''' Import provider that turns one supplier spreadsheet into one purchase document. The methods
''' depend on each other's state. ConnectionsOpen sets up the database helper, the logger and the
''' API. DocumentosParaImportar builds the table that the id lookups search. DocumentoPreProcessar
''' creates mDocCom, which DocumentoImportar and DocumentoCancelarProcessamento use.
''' </summary>
Public Class DTSolmeZoCompras
    Implements IDataProvider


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

#Region "Declaração de Variáveis Membro"

    ''' <summary>
    ''' Os métodos do desenvolvedor acedem aos dados associados aos parâmetros alojados na janela de importação
    ''' "Importar Entidades"
    ''' os dados inseridos nesta janela são associados a variáveis membro do Provider 
    ''' atualmente a instanciar na classe DynamicClassLoader, que implementa a interface IDataProvider 
    ''' as variáveis membro são:
    ''' - Para suportar linhas que se repetem - ExtraParamNN (#NN)
    '''   - mExtraParam##
    ''' - Para suportar campos que não se repetem - ExtraParamNN (#NN)
    '''   - mHdrParam##
    ''' </summary>

    ''' <summary>
    ''' Primeira TAB - Ficheiro Exportação
    ''' </summary>

    Dim mBook As String 'Ficheiro '
    Dim mDataSource As String

    ''' <summary>
    ''' Segunda TAB - Dados DATASOURCE INTERNO XGCO
    ''' </summary>
    Dim mInitialCatalog As String
    Dim mUser As String
    Dim mPassword As String

    Dim mBDServer As String
    Dim mBDDataBase As String
    Dim mBDUser As String
    Dim mBDPassword As String

    ''' <summary>
    ''' Terceira TAB - Dados SDK XGCO
    ''' </summary>
    Dim mXGCOPercWin As String
    Dim mXGCOPercLog As String
    Dim mXGCOEmpresa As String
    Dim mXGCOLogin As String
    Dim mXGCOPassword As String
    Dim mXGCOLoginAlt As String
    Dim mXGCOPasswordAlt As String

    ''' <summary>
    ''' SEXTA TAB 
    ''' Se documentos de origem para gerar equivalente
    ''' Para este documento obter
    ''' - Documento equivalente
    ''' </summary>
    Dim mExtraParam01 As String
    ''' <summary>
    ''' Column and document settings, together with mExtraParam01 above. 01 is the article code
    ''' column, 02 the supplier reference column, 03 the quantity column, 04 the price column and 05
    ''' the discount column. 06, 07 and 08 are the destination type, series and sector. 09 is the
    ''' supplier, 10 is the document number or "&lt;NOVO&gt;", and 11 is the warehouse.
    ''' </summary>
    Dim mExtraParam02 As String
    Dim mExtraParam03 As String
    Dim mExtraParam04 As String
    Dim mExtraParam05 As String
    Dim mExtraParam06 As String
    Dim mExtraParam07 As String
    Dim mExtraParam08 As String
    Dim mExtraParam09 As String
    Dim mExtraParam10 As String
    Dim mExtraParam11 As String

    Dim mApiXGCO As BaseXGCOApi 'Objeto de Negócio API XGCOHLP

    ''' <summary>
    ''' Rebuilt on every read of DocumentosParaImportar, so id lookups only see the most recent
    ''' build.
    ''' </summary>
    Dim mDocToImport As DataTable
    ''' <summary>
    ''' Filled by the DocumentosEquivalencias setter and cleared on each assignment.
    ''' </summary>
    Dim mDocsEquival As New List(Of VelvovoDocComKeyPar)
    ''' <summary>
    ''' Replaced for each document in DocumentoPreProcessar. It stays Nothing until a non-null
    ''' document has been pre-processed.
    ''' </summary>
    Dim mDocCom As DocumentoComercial = Nothing
    Dim mDocOriginal As Object 'Documento original a partir do qual se gerou o ficheiro de contagens
    Dim mDocOriginalLines As DataTable 'Linhas do documento original
    Dim mDocOriginalCpLiv As DataTable
    Dim mAlterouLinhasOriginal As Boolean = False

    Dim mSysLog As Logger = Nothing


#End Region

    ''' <summary>
    ''' Atribuir referência ao parâmetro associado a uma coluna especifica da Linha, neste caso cada um dos parâmetros adicionais
    ''' </summary>
    ''' <remarks></remarks>
    Public Property ExtraParam01 As String Implements IDataProvider.ExtraParam01
        Get
            ' Reading any of these parameters throws. The class itself only reads the backing
            ' fields.
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mExtraParam01 = value
        End Set
    End Property
    Public Property ExtraParam02 As String Implements IDataProvider.ExtraParam02
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mExtraParam02 = value
        End Set
    End Property

    Public Property ExtraParam03 As String Implements IDataProvider.ExtraParam03
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mExtraParam03 = value
        End Set
    End Property
    Public Property ExtraParam04 As String Implements IDataProvider.ExtraParam04
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mExtraParam04 = value
        End Set
    End Property

    Public Property ExtraParam05 As String Implements IDataProvider.ExtraParam05
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mExtraParam05 = value
        End Set
    End Property
    Public Property ExtraParam06 As String Implements IDataProvider.ExtraParam06
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mExtraParam06 = value
        End Set
    End Property

    Public Property ExtraParam07 As String Implements IDataProvider.ExtraParam07
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mExtraParam07 = value
        End Set
    End Property

    Public Property ExtraParam08 As String Implements IDataProvider.ExtraParam08
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mExtraParam08 = value
        End Set
    End Property

    Public Property ExtraParam09 As String Implements IDataProvider.ExtraParam09
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mExtraParam09 = value
        End Set
    End Property

    Public Property ExtraParam10 As String Implements IDataProvider.ExtraParam10
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mExtraParam10 = value
        End Set
    End Property

    Public Property ExtraParam11 As String Implements IDataProvider.ExtraParam11
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mExtraParam11 = value
        End Set
    End Property

#Region "Parametros Comuns a todos os Providers"
    ''' <summary>
    ''' Nome do Ficheiro a Importar
    ''' </summary>
    Public Property Book As String Implements IDataProvider.Book
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mBook = value
        End Set
    End Property

    ''' <summary>
    ''' Fonte Exportação 
    ''' </summary>
    Public Property DataSource As String Implements IDataProvider.DataSource
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mDataSource = value
        End Set
    End Property
    Public ReadOnly Property DocumentosParaImportar As DataTable Implements IDataProvider.DocumentosParaImportar
        Get
            ' Always exactly one row, with ID "1". The DataSource path goes in the FileName
            ' column, which CustFile_GetLines later opens. The other columns stay null.
            Dim id = 1
            ' Each read discards the previous table, so anything the caller did to the old rows is
            ' lost.
            mDocToImport = BuildDocumentsList()
            mDocToImport.Rows.Add(New Object() {id.ToString, mDataSource})
            Return mDocToImport
        End Get
    End Property

    Public ReadOnly Property DocumentosTodos As DataTable Implements IDataProvider.DocumentosTodos
        Get
            Throw New NotImplementedException()
        End Get
    End Property
    Public Property InitialCatalog As String Implements IDataProvider.InitialCatalog
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mInitialCatalog = value
        End Set
    End Property

    Public Property Password As String Implements IDataProvider.Password
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mPassword = value
        End Set
    End Property

    Public Property User As String Implements IDataProvider.User
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mUser = value
        End Set
    End Property

    Public Property XGCOPercWin As String Implements IDataProvider.XGCOPercWin
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mXGCOPercWin = value
        End Set
    End Property

    Public Property XGCOPercLog As String Implements IDataProvider.XGCOPercLog
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mXGCOPercLog = value
        End Set
    End Property

    Public Property XGCOEmpresa As String Implements IDataProvider.XGCOEmpresa
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mXGCOEmpresa = value
        End Set
    End Property

    Public Property XGCOLogin As String Implements IDataProvider.XGCOLogin
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mXGCOLogin = value
        End Set
    End Property

    Public Property XGCOPassword As String Implements IDataProvider.XGCOPassword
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

    Public Property BDServer As String Implements IDataProvider.BDServer
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mBDServer = value
        End Set
    End Property

    Public Property BDDataBase As String Implements IDataProvider.BDDataBase
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mBDDataBase = value
        End Set
    End Property

    Public Property BDUser As String Implements IDataProvider.BDUser
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mBDUser = value
        End Set
    End Property

    Public Property BDPassword As String Implements IDataProvider.BDPassword
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mBDPassword = value
        End Set
    End Property

    Public Property DocumentosEquivalencias As String() Implements IDataProvider.DocumentosEquivalencias
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String())
            Dim i As Integer = 0
            Dim parts, origem, destino As String()
            Dim newItem As VelvovoDocComKeyPar = Nothing
            mDocsEquival.Clear()
            ' Only entries from index 1 onwards are parsed, and blank entries are skipped. Each
            ' entry must be "origin;destination". The origin needs exactly four comma-separated
            ' fields: type, series, sector and direction. The destination needs exactly five, with
            ' the fourth being "S" to finish. For example, "ABC,1,X,T;DEF,,Y,S,N" passes.
            For i = 1 To (value.Length - 1)
                If value(i) <> "" Then
                    parts = value(i).Split(";")
                    If parts.Length <> 2 Then
                        Throw New Exception("Conjunto " + i.ToString() + " de equivalência de documentos está mal definido.")
                    End If
                    origem = parts(0).Split(",")
                    destino = parts(1).Split(",")
                    If origem.Length <> 4 Then
                        Throw New Exception("Documento origem do Conjunto " + i.ToString() + " de equivalência de documentos está mal definido.")
                    End If
                    If destino.Length <> 5 Then
                        Throw New Exception("Documento destino do Conjunto " + i.ToString() + " de equivalência de documentos está mal definido.")
                    End If

                    newItem = New VelvovoDocComKeyPar
                    newItem.Origem.TipoDocumento = origem(0).Trim
                    ' A blank series becomes 0, which CustFile_Equivalencia treats as the
                    ' any-series entry. A non-numeric series fails conversion here and throws out
                    ' of the setter.
                    newItem.Origem.Serie = IIf(origem(1).Trim = "", 0, origem(1).Trim)
                    newItem.Origem.Sector = origem(2).Trim
                    ' Only direction is upper-cased here. Type and sector are kept as written, but
                    ' CustFile_Equivalencia upper-cases the values it compares them with. Those
                    ' fields must therefore be configured in upper case to match.
                    newItem.Origem.DirecaoMovimento = origem(3).ToUpper.Trim

                    newItem.Destino.TipoDocumento = destino(0).Trim
                    newItem.Destino.Serie = IIf(destino(1).Trim = "", 0, destino(1).Trim)
                    newItem.Destino.Sector = destino(2).Trim
                    ' Any value other than "S", "s" included, leaves Finaliza at the default of
                    ' the new key pair.
                    If destino(3).Trim.ToUpper = "S" Then
                        newItem.Destino.Finaliza = True
                    End If
                    mDocsEquival.Add(newItem)
                End If
            Next

        End Set
    End Property

#End Region 'Parametros Comuns a todos os Providers


    ''' <summary>
    ''' Quando se processa o documento, verificar se ainda exist no DataSource de origem, se já foi exportado, se exportação está em curso?
    '''
    ''' </summary>
    ''' <param name="id"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function DocumentoEmProcessamento(id As String) As Result Implements IDataProvider.DocumentoEmProcessamento

        Dim res As New Result
        Dim drRet As DataRow = Nothing

        Try

            ' The only check is that the id exists in the table from the last
            ' DocumentosParaImportar read. A found id returns a success result unchanged.
            drRet = DocToImportFindById(id)
            If Not IsNothing(drRet) Then
                'Código irá verificar se ainda existe, se já foi processado, não deve permitir, impedindo de voltar a processar lançando erro de validação
            Else
                res.Tipo = Result.EnumResultType.error
                res.Mensagem = String.Format(errDocIdInvalido, id)
            End If
        Catch ex As Exception
            res.Tipo = Result.EnumResultType.error
            res.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then
                res.Mensagem = res.Mensagem & vbCrLf & ex.InnerException.Message
            End If
        End Try
        Return res

    End Function

    ''' <summary>
    ''' Sempre que é iniciado o processamento, serão lidas as linhas do documento e, as linhas válidas carregadas para um datatble
    ''' indicando no fim, se existe movimentação para importara
    ''' </summary>
    ''' <param name="id">A chave com que será identificado no arquivo, a mesma retornada no método DocumentosImportar.ID</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ''' 
    Public Function DocumentoParaImportar(id As String) As VelvovoDocComercial Implements IDataProvider.DocumentoParaImportar

        Dim doc As New VelvovoDocComercial
        Dim res As New Result
        Dim drRet As DataRow = Nothing

        Try

            drRet = DocToImportFindById(id)
            If IsNothing(drRet) Then
                res.Tipo = Result.EnumResultType.error
                res.Mensagem = String.Format(errDocIdInvalido, id)
            End If
            ' Set before any failure so the caller can still tell which document the error belongs
            ' to.
            doc.Header.ExternalId = id
            'As linhas são mais úteis no destino do que na origem
            If res.Tipo = Result.EnumResultType.success Then
                ' Runs only when the id was found, because drRet is Nothing otherwise.
                res = CustFile_GetLines(drRet!Filename, doc.Lines)
            End If
            If res.Tipo = Result.EnumResultType.success Then
                ' A file whose rows all have zero quantity or no article still fails here, even
                ' though reading it succeeded.
                If doc.Lines.Count = 0 Then
                    res.Tipo = Result.EnumResultType.error
                    res.Mensagem = String.Format(errNoValidLines, drRet!FileName)
                End If
            End If

        Catch ex As Exception
            res.Tipo = Result.EnumResultType.error
            res.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then
                res.Mensagem = res.Mensagem & vbCrLf & ex.InnerException.Message
            End If
        End Try
        ' Errors are never thrown to the caller. They are only reported through doc.Res, which
        ' must be checked.
        doc.Res.Tipo = res.Tipo
        doc.Res.Mensagem = res.Mensagem
        doc.Res.Erro = res.Erro

        Return doc


    End Function


    ''' <summary>
    ''' Resultado dos métodos invocados de exportação, respondem com mensagens para os ppsroemas que vão sendo encontrados no processo
    ''' </summary>
    ''' <param name="id"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function DocumentoProcessado(id As String) As Result Implements IDataProvider.DocumentoProcessado
        Dim res As New Result
        Return res
    End Function

    ''' <summary>
    ''' Permite mais uma camada de protecção, mais do que codificar na rtina de exportação que dispara erros ou avisos durante o processamento
    ''' Regarda outras histórias da validação como por exemplo, datas de exportaçã, se já foi convertido, controlado pela aplicação
    ''' neste provider
    ''' </summary>
    ''' <param name="doc">Objecto comercial documendo xGCO VelvovoDocComercial</param>
    ''' <remarks></remarks>
    Public Sub DocumentoPreProcessar(doc As VelvovoDocComercial) Implements IDataProvider.DocumentoPreProcessar
        Dim res As New Result
        Try
            If Not IsNothing(doc) Then
                ' Bound to mApiXGCO, so ConnectionsOpen must have run first. For a null document,
                ' mDocCom keeps the instance from the previous document.
                mDocCom = New DocumentoComercial(mApiXGCO)
            End If
        Catch ex As Exception
            doc.Res.Tipo = Result.EnumResultType.error
            doc.Res.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then
                doc.Res.Mensagem = doc.Res.Mensagem & vbCrLf & ex.InnerException.Message
            End If

        End Try

    End Sub

    ''' <summary>
    ''' neste provider
    ''' </summary>
    ''' <param name="velvovoDoc">Objecto comercial documendo xGCO VelvovoDocComercial</param>
    ''' <remarks></remarks>
    Public Sub DocumentoImportar(velvovoDoc As VelvovoDocComercial) Implements IDataProvider.DocumentoImportar
        Dim res As New Result

        Dim line As VelvovoDocComLine
        Dim docParamEquiv As VelvovoDocComKeyPar = Nothing
        Dim i As Integer

        Try

            ' The destination type, series and sector come from ExtraParam06 to 08. A non-numeric
            ' ExtraParam07 throws inside CustFile_DocACriar and is reported by the Catch below.
            docParamEquiv = CustFile_DocACriar(mExtraParam02)
            'Esta validação eventualmente podia ter sido realizada de forma agregada
            If IsNothing(docParamEquiv) Then
                res.Tipo = Result.EnumResultType.error
                res.Mensagem = String.Format(errNoEqvParaDoc, velvovoDoc.Header.ExternalId)
            Else
                'Criar documento com base na tabela  de equivalências
                i = 0
                ' "<NOVO>" leaves the number at 0. Any other text goes through Val, which reads
                ' leading digits: "125" gives 125, "12A" gives 12 and "A12" gives 0.
                If mExtraParam10 <> "<NOVO>" Then
                    i = Val(mExtraParam10)
                End If
                With velvovoDoc.Header
                    .TipoMovimento = "C"
                    ' The same supplier used to resolve supplier references in CustFile_GetLines.
                    ' Changing one without the other makes the references resolve against a
                    ' different supplier.
                    .Terceiro = mExtraParam09
                    .TipoDocumento = docParamEquiv.Destino.TipoDocumento
                    .Serie = docParamEquiv.Destino.Serie
                    .Sector = docParamEquiv.Destino.Sector
                    .NossoNoDocumento = i
                    .Data = Format(Now, "dd-MM-yyyy")
                    .TipoPreco = 6 'Por enquanto é o tipo da tabela de preços ao público
                    .IVAIncluido = BaseXGCOApi.NextIVAIncluido.Desconhecido
                    .DataCarga = Format(Now, "dd-MM-yyyy")
                    .DataDescarga = Format(Now, "dd-MM-yyyy")
                    .Origem = BaseXGCOApi.NextOrigemDocumento.RemoteUI
                End With

                ' This loop also covers the leading description line. UseDefaultDesconto is
                ' cleared only when a discount column is configured, so without one the lines
                ' keep the default discount that CustFile_GetLines asked for.
                For Each line In velvovoDoc.Lines
                    line.TipoDeLinha = 1
                    If mExtraParam05 <> "" Then line.UseDefaultDesconto = False
                    line.UseDefaultPrecoUnitario = False
                    line.UseDefaultTaxaIva = True
                    line.UseDefaultUnidade = True
                Next
                res = mDocCom.InsertFromVelvovoDoc(velvovoDoc, mDocOriginalLines)

            End If

        Catch ex As Exception
            res.Tipo = Result.EnumResultType.error
            res.Mensagem = "DTCaltavoEncMatPrima::DocumentoImportar Erro: " + ex.Message
            If Not IsNothing(ex.InnerException) Then
                res.Mensagem = res.Mensagem & vbCrLf & ex.InnerException.Message
            End If
        End Try

        ' Like the other entry points, failures are only reported on velvovoDoc.Res.
        velvovoDoc.Res.Tipo = res.Tipo
        velvovoDoc.Res.Mensagem = res.Mensagem

    End Sub

    ''' <summary>
    ''' Após processamento, libertar elementos COM, e executar rotinas de pós-processamento.
    ''' </summary>
    ''' <param name="velvovoDoc">Objecto comercial documendo xGCO VelvovoDocComercial</param>
    ''' <remarks></remarks>
    Public Sub DocumentoPosProcessar(velvovoDoc As VelvovoDocComercial) Implements IDataProvider.DocumentoPosProcessar
        Dim res As New Result
        Dim dtOrig As DataTable = Nothing
        Dim dtOrigCpLivr As DataTable = Nothing
        Dim r4 As DataRow = Nothing

        Try
            'Remover Documento Original da memória
            If Not IsNothing(mDocOriginal) Then
                mDocCom.Release(mDocOriginal)
            End If

        Catch ex As Exception
            velvovoDoc.Res.Tipo = Result.EnumResultType.error
            velvovoDoc.Res.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then
                velvovoDoc.Res.Mensagem = velvovoDoc.Res.Mensagem & vbCrLf & ex.InnerException.Message
            End If

        End Try


    End Sub


    ''' <summary>
    ''' Este método será invocado quando:
    ''' - a cabeça e as linhas do documento se encontram validasdas, em modo simulação de exportação;
    ''' - a tentativa de criar ou atualizar um documento na BaseDados e já ocorreram erros, necessitando, por isso de se avalluar, se deve ou não ser cancelado
    ''' - Neste provider, só acontece se fizer algum update prévio do documento destino
    ''' </summary>
    ''' <param name="velvovoDoc"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function DocumentoCancelarProcessamento(velvovoDoc As VelvovoDocComercial) As Result Implements IDataProvider.DocumentoCancelarProcessamento
        Dim res As New Result
        Dim drTrab As DataRow = Nothing
        Dim dtLns As DataTable = Nothing
        Dim dtDesc As DataTable = Nothing
        Dim drLine As DataRow = Nothing


        'neste provider, só acontece se fizer algum update prévio do documento destino

        Try
            ' A zero number means no document is identified, so nothing is deleted. Only the
            ' release below runs.
            If velvovoDoc.Header.NossoNoDocumento <> 0 Then
                With velvovoDoc.Header
                    res = mDocCom.Delete(.TipoDocumento, .NossoNoDocumento, .Serie, .Ano)
                End With
            End If

            'Remover Documento Original da memória
            If Not IsNothing(mDocOriginal) Then
                mDocCom.Release(mDocOriginal)
            End If

        Catch ex As Exception
            res.Tipo = Result.EnumResultType.error
            res.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then
                res.Mensagem = res.Mensagem & vbCrLf & ex.InnerException.Message
            End If

        End Try
        Return res

    End Function

    Public Function ConnectionsOpen() As Result Implements IDataProvider.ConnectionsOpen
        ' These shared connection settings must be in place before the logger's connection string
        ' is built. They must also be set before any GcHlpDb query in CustFile_GetLines.
        GcHlpDb.mDbServer = mBDServer
        GcHlpDb.mDbDataBase = mBDDataBase
        GcHlpDb.mDbUserId = mBDUser
        GcHlpDb.mDbPassword = mBDPassword

        ' SysLog writes through this logger, so it cannot be used before ConnectionsOpen.
        mSysLog = New Logger(GcHlpDb.DbSysBuildConnectionString(), "SolmeZo Compras", "Sistema")

        Return ApiInicializar()

    End Function

    Public Function ConnectionsClose() As Result Implements IDataProvider.ConnectionsClose

        Return ApiFinalizar()

    End Function

    Public Sub SysLog(texto As String, tipo As Logger.LogEntryType) Implements IDataProvider.SysLog
        mSysLog.WriteEntry(texto, tipo, True)
    End Sub

    ''' <summary>
    ''' Cria um dataTable onde são colocados, para cada documento a importar, os seus dados:
    ''' "ID", "FileName", "Terminal", "DataSync", "Terceiro", "TerceiroNome", "DocOrTipo", "DocOrSerie", "DocOrNumero", "DocOrAno", "Estado"
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function BuildDocumentsList() As DataTable
        Dim retVal As New DataTable
        retVal.Columns.Add("ID", GetType(String))
        retVal.Columns.Add("FileName", GetType(String))
        retVal.Columns.Add("Terminal", GetType(String))
        retVal.Columns.Add("DataSync", GetType(String))
        retVal.Columns.Add("Terceiro", GetType(String))
        'TerceiroNome está a null a mandar erro de conversão
        retVal.Columns.Add("TerceiroNome", GetType(String))
        retVal.Columns.Add("DocOrTipo", GetType(String))
        retVal.Columns.Add("DocOrSerie", GetType(String))
        retVal.Columns.Add("DocOrNumero", GetType(String))
        retVal.Columns.Add("DocOrAno", GetType(String))
        ' Estado is the only non-string column. Rows added elsewhere must supply an Integer or
        ' null there.
        retVal.Columns.Add("Estado", GetType(Integer))


        Return retVal

    End Function

    ''' <summary>
    ''' Obter documento original, ao qual será associado o ficheiro de leituras
    ''' Se estiver inválido num dos campos, retorna campo.Entity.id = 0
    ''' </summary>
    ''' <param name="sFilename"></param>
    ''' <returns></returns>
    ''' <remarks>Outros elementos constituintes do filename LS202206061749.txt</remarks>
    Private Function CustFile_GetDocOriginal(sFilename As String) As VelvovoDocComKey
        ' Fields that fail to parse leave retVal carrying an error result instead of throwing.
        Dim retVal As New VelvovoDocComKey
        Try
            Dim parts() As String = sFilename.Split("\")
            Dim fname As String = parts(UBound(parts))
            With retVal
                ' Positional layout of the file name, ignoring the folder part. The first
                ' character is skipped. Characters 1 to 3 are the type, 4 and 5 the series, 6 to
                ' 11 the number and 12 to 15 Ano. For example, "_ABC070000421234.txt" gives type
                ' "ABC", series 7, number 42 and Ano 1234. Names shorter than 16 characters or
                ' with non-digits in the numeric parts end in the Catch.
                .TipoDocumento = fname.Substring(1, 3).ToUpper
                .Serie = CInt(fname.Substring(4, 2))
                .Numero = CInt(fname.Substring(6, 6))
                .Ano = CInt(fname.Substring(12, 4))
                .DirecaoMovimento = IIf(.TipoDocumento = "EMP", "T", "T")
            End With

        Catch ex As Exception
            retVal.Tipo = Result.EnumResultType.error
            retVal.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then
                retVal.Mensagem = retVal.Mensagem & vbCrLf & ex.InnerException.Message
            End If
        End Try
        Return retVal
    End Function

    ''' <summary>
    ''' Lê as linhas do ficheiro e constrói as linhas do documento
    ''' </summary>
    ''' <param name="sFileName"></param>
    ''' <param name="Lns"></param>
    ''' <returns></returns>
    ''' <remarks>
    '''         Parâmetro 1 - Coluna do código do artigo
    '''         Parâmetro 2 - Coluna do código do artigo no fornecedor
    '''         Parâmetro 3 - Coluna da quantidade
    '''         Parâmetro 4 - Coluna do preço unitário
    '''         Parâmetro 5 - Coluna do desconto
    ''' </remarks>
    Public Function CustFile_GetLines(sFileName As String, Lns As List(Of VelvovoDocComLine)) As Result
        Dim line As VelvovoDocComLine = Nothing
        Dim dtArtigos As DataTable = Nothing
        Dim res As New Result
        Dim qnt As Double = 0
        Dim artStr As String = String.Empty
        Dim erroStr As String = String.Empty
        Try
            Dim rdr As New XclDataReader
            rdr.FileName = sFileName
            ' The path comes from the FileName column of the import table. mBook is passed to the
            ' reader to choose what is read inside that file.
            Dim dti As DataTable = rdr.ReadDataFile(Me.mBook)
            ' Counts data rows from 1. It is the row number shown in error messages and stored in
            ' LinhaDeContagem.
            Dim counter As Integer = 0

            For Each dri As DataRow In dti.Rows
                counter += 1
                ' The quantity column must exist, or the whole file fails in the Catch. A
                ' non-numeric quantity also aborts the whole file. Rows with quantity 0 are
                ' skipped without any article check.
                qnt = GcHlpDb.NotNull(dri(mExtraParam03), 0)
                If qnt <> 0 Then
                    'Se o artigo não estiver indicado então validar se qnt diferente de zero
                    artStr = String.Empty
                    ' The article code column takes precedence. The supplier reference is only
                    ' used when the code cell is blank or no code column is configured.
                    If mExtraParam01 <> "" Then
                        artStr = GcHlpDb.NotNull(dri(mExtraParam01), "")
                    End If
                    If artStr = "" Then
                        If mExtraParam02.Trim <> "" Then
                            artStr = GcHlpDb.NotNull(dri(mExtraParam02), "")
                            If artStr <> "" Then
                                dtArtigos = GcHlpDb.ArtigosByRefFornecedor(mExtraParam09, artStr)
                                If dtArtigos.Rows.Count > 0 Then
                                    ' With several matches for the reference, the first column of
                                    ' the first row returned is taken as the article code.
                                    artStr = dtArtigos.Rows(0).Item(0)
                                Else
                                    'Não existe artigo com aquele código de fornecedor
                                    erroStr = "Código artigo (Fornecedor) <" + artStr + "> não existe. Na linha <" + counter.ToString + "> do ficheiro a importar."
                                    res.Tipo = Result.EnumResultType.error
                                    ' Errors are collected and the loop continues, so every bad
                                    ' row is reported in one message. The row itself is dropped by
                                    ' clearing artStr.
                                    res.Mensagem = IIf(res.Mensagem.Length = 0, erroStr, res.Mensagem + vbCrLf + erroStr)
                                    artStr = ""


                                End If
                            End If
                        Else
                            ''Não tem o artigo nem o seu código
                        End If
                    Else
                        'tem o codigo do artigo então verificar se código existe
                        dtArtigos = GcHlpDb.ArtigosGenericQuery("CODIGO='" + artStr.Replace("'", "''") + "' ", "", GcHlpDb.Atributos.Nenhum)
                        If dtArtigos.Rows.Count = 0 Then
                            erroStr = "Código artigo (SolmeZo) <" + artStr + "> não existe. Na linha <" + counter.ToString + "> do ficheiro a importar."
                            res.Tipo = Result.EnumResultType.error
                            res.Mensagem = IIf(res.Mensagem.Length = 0, erroStr, res.Mensagem + vbCrLf + erroStr)
                            artStr = ""

                        End If
                    End If
                End If
                ' Rows with a quantity but neither a code nor a supplier reference configured are
                ' dropped without an error.
                If qnt <> 0 And artStr <> "" Then
                    'Imprtar linha
                    line = New VelvovoDocComLine
                    With line
                        .Armazem = mExtraParam11
                        .Artigo = artStr
                        .Desconto = ""
                        .DescontoValor = 0
                        .Descricao = ""
                        .Estado = DocumentoComercial.EnumEstadoLinhas.Agendada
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
                        If mExtraParam04 = "" Then
                            .PrecoUnitario = 0
                        Else
                            Dim dpr As Double = 0
                            Dim dprStr As String = GcHlpDb.NotNull((dri(mExtraParam04).ToString), "")
                            ' Dots are turned into commas before parsing with the current culture,
                            ' so "12.50" and "12,50" read alike under a comma-decimal culture. A
                            ' value that still fails to parse, such as "1.234,50", is reported with
                            ' its row; a blank cell is price 0.
                            dprStr = dprStr.Replace(".", ",")
                            If Not Double.TryParse(dprStr, dpr) AndAlso dprStr.Trim <> "" Then
                                erroStr = "Preço <" + dri(mExtraParam04).ToString + "> inválido. Na linha <" + counter.ToString + "> do ficheiro a importar."
                                res.Tipo = Result.EnumResultType.error
                                res.Mensagem = IIf(res.Mensagem.Length = 0, erroStr, res.Mensagem + vbCrLf + erroStr)
                            End If
                            .PrecoUnitario = dpr
                        End If
                        .UseDefaultPrecoUnitario = False
                        .Quantidade = qnt
                        If mExtraParam05 = "" Then
                            .TaxaDesconto = 0
                            .UseDefaultDesconto = True
                        Else
                            ' Taken from the cell as is. The conversion to the line's discount
                            ' type happens on assignment.
                            .TaxaDesconto = GcHlpDb.NotNull(dri(mExtraParam05), 0)
                            .UseDefaultDesconto = False
                        End If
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
                        .LinhaDeContagem = counter
                        .EcotaxaProcessada = False
                    End With
                    ' The description line is inserted once, before the first valid row. Three
                    ' valid rows therefore give four lines, and the description line has an empty
                    ' article.
                    If Lns.Count = 0 Then
                        'Não existe linha "dummy" para rendinserir o cliente, então inserir aqui este registo
                        Dim lineDmy As New VelvovoDocComLine
                        With lineDmy
                            .Artigo = ""
                            .Descricao = "Importação em " + Format(Now(), "dd-MM-yyyy") + "  " + Format(Now(), "HH:mm")
                            .Estado = DocumentoComercial.EnumEstadoLinhas.Agendada
                            .UseDefaultDescricao = False
                            .PrecoUnitario = 0
                            .UseDefaultPrecoUnitario = False
                            .Quantidade = 0
                            .UseDefaultTaxaIva = False
                            .TipoDeLinha = 1
                            .UseDefaultUnidade = False
                        End With
                        Lns.Add(lineDmy)
                    End If
                    Lns.Add(line)
                End If
            Next

        Catch ex As Exception
            res.Tipo = Result.EnumResultType.error
            res.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then
                res.Mensagem = res.Mensagem & vbCrLf & ex.InnerException.Message
            End If
        End Try
        Return res

    End Function

    ''' <summary>
    ''' Valida linhas do ficheiro de leituras em memória:
    ''' - Se lcoalização existe
    ''' - Se o artigo indicado existe;
    ''' - Se se o artigo tem composição
    ''' </summary>
    ''' <param name="docimp">Objecto para importar para o erp</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function CustFile_ValidaLinhas(docimp As VelvovoDocComercial) As Result
        Dim res As New Result
        Dim dtlocais As DataTable = Nothing

        Try

            dtlocais = GcHlpDb.CaltavoLocalizacoesGet("", "")
            For Each lin As VelvovoDocComLine In docimp.Lines
                'Validar Local
                Dim drs As DataRow() = dtlocais.Select("LOCAL='" + lin.CaltaVoLocal + "' ")
                ' Every failing check appends its own message, so all problems in the file are
                ' reported together.
                If drs.Count = 0 Then
                    res.Tipo = Result.EnumResultType.error
                    res.Mensagem = res.Mensagem & IIf(res.Mensagem.Length = 0, String.Format(errLocalNaoExiste, lin.CaltaVoLocal, lin.LinhaDeContagem), vbCrLf & String.Format(errLocalNaoExiste, lin.CaltaVoLocal, lin.LinhaDeContagem))
                End If
                'Validar Local Destino
                If IsNothing(lin.CaltaVoLocalDest) = False Then
                    drs = dtlocais.Select("LOCAL='" + lin.CaltaVoLocalDest + "' ")
                    If drs.Count = 0 Then
                        res.Tipo = Result.EnumResultType.error
                        res.Mensagem = res.Mensagem & IIf(res.Mensagem.Length = 0, String.Format(errLocalDestinoNaoExiste, lin.CaltaVoLocalDest, lin.LinhaDeContagem), vbCrLf & String.Format(errLocalDestinoNaoExiste, lin.CaltaVoLocalDest, lin.LinhaDeContagem))
                    End If
                End If

                'Validar artigo se composto ou não
                If GcHlpDb.ArtigoTemComposicao(lin.Artigo) Then
                    res.Tipo = Result.EnumResultType.error
                    res.Mensagem = res.Mensagem & IIf(res.Mensagem.Length = 0, String.Format(errNaoComposto, lin.Artigo, lin.LinhaDeContagem), vbCrLf & String.Format(errNaoComposto, lin.Artigo, lin.LinhaDeContagem))
                End If
                'Validar se artigo está nas linhas do documento original
                drs = mDocOriginalLines.Select("ARTIGO='" + lin.Artigo + "'")

                If drs.Count = 0 Then
                    res.Tipo = Result.EnumResultType.error
                    res.Mensagem = res.Mensagem & IIf(res.Mensagem.Length = 0, String.Format(errNoArtigo, lin.Artigo, lin.LinhaDeContagem), vbCrLf & String.Format(errNoArtigo, lin.Artigo, lin.LinhaDeContagem))
                Else
                    'Obter armazem e Preço do documento original
                    lin.Armazem = drs(0).Item("ARMAZEM")
                    lin.PrecoUnitario = drs(0).Item("PRUNIT")
                    'Validar Stock do Armazem
                    If Not GcHlpDb.ArtigoTemExistenciaSuficiente(lin.Artigo, lin.Quantidade, lin.Armazem) Then
                        res.Tipo = Result.EnumResultType.error
                        res.Mensagem = res.Mensagem & IIf(res.Mensagem.Length = 0, String.Format(errNoStock, lin.Artigo, lin.LinhaDeContagem, docimp.Header.Terceiro), vbCrLf & String.Format(errNoStock, lin.Artigo, lin.LinhaDeContagem, lin.Armazem))
                    End If
                End If
            Next
        Catch ex As Exception
            res.Tipo = Result.EnumResultType.error
            res.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then
                res.Mensagem = res.Mensagem & vbCrLf & ex.InnerException.Message
            End If
        End Try
        Return res
    End Function

    Private Function CustFile_Equivalencia(velvovoDoc As VelvovoDocComercial) As VelvovoDocComKeyPar
        Dim retVal As VelvovoDocComKeyPar = Nothing
        Dim idp As VelvovoDocComKeyPar = Nothing 'Chave inicial
        Dim tipo As String = String.Empty
        Dim sector As String = String.Empty
        Dim ser As Integer = 0
        Dim direc As String = String.Empty

        ' Only the first original document is used. Without any originals the result is Nothing.
        If velvovoDoc.DocsOriginais.Count > 0 Then
            tipo = velvovoDoc.DocsOriginais(0).TipoDocumento.ToUpper
            ser = velvovoDoc.DocsOriginais(0).Serie
            sector = velvovoDoc.DocsOriginais(0).Sector.ToUpper
            direc = velvovoDoc.DocsOriginais(0).DirecaoMovimento.ToUpper

            ' An exact match on type, series, sector and direction wins. Only when none exists is
            ' an entry configured with series 0 used.
            retVal = mDocsEquival.Find(Function(x) x.Origem.TipoDocumento = tipo AndAlso
                                                     x.Origem.Serie = ser AndAlso
                                                     x.Origem.Sector = sector AndAlso
                                                     x.Origem.DirecaoMovimento = direc)
            If IsNothing(retVal) Then
                retVal = mDocsEquival.Find(Function(x) x.Origem.TipoDocumento = tipo AndAlso
                                                     x.Origem.Serie = 0 AndAlso
                                                     x.Origem.Sector = sector AndAlso
                                                     x.Origem.DirecaoMovimento = direc)
            End If
        End If

        Return retVal
    End Function

    ''' <summary>
    ''' Faz um parse da informação usada nas definições do provider para definir o tpo do documento a gerar a partir das leituras do inventário do equipamento em anális
    ''' Se as informações estão mal definidas emite um erro que interrompe o carregamento das informações relativas á exportação
    ''' </summary>
    ''' <param name="param"></param>
    ''' <returns> RETORNA VelvovoDocukmentoComKeyPar com o serie, número por preencher</returns>
    ''' <remarks></remarks>
    Private Function CustFile_DocACriar(param As String) As VelvovoDocComKeyPar
        Dim retVal As VelvovoDocComKeyPar = Nothing

        retVal = New VelvovoDocComKeyPar
        With retVal.Destino
            .TipoDocumento = mExtraParam06
            ' CInt throws on an empty or non-numeric ExtraParam07, and the exception reaches the
            ' caller.
            .Serie = CInt(mExtraParam07)
            .Sector = mExtraParam08
            .Finaliza = False
            .Imprime = False
        End With

        Return retVal
    End Function

    ''' <summary>
    ''' Obter DataRow associado ao ID
    ''' </summary>
    ''' <param name="id"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function DocToImportFindById(id As String) As DataRow
        Dim retVal As DataRow = Nothing
        Dim drs() As DataRow = mDocToImport.Select("Id ='" + id + "'")
        Dim upper As Integer = drs.GetUpperBound(0)
        Dim i As Integer = 0

        ' Returns the first matching row. With no match the upper bound is -1, the loop does not
        ' run, and Nothing is returned.
        For i = 0 To upper
            retVal = drs(i)
            Exit For
        Next
        Return retVal

    End Function

#Region "Métodos CRUD de Abertura Fecho XGCO"

    ''' <summary>
    ''' Uma vez inicializada disponibiliza para criar outros objectos.
    ''' Não chamar Finalizar se já tiver invocado o método de Terminar método invocado.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ApiInicializar() As Result
        ' The API object is created once and reused across reconnections, but Inicializar runs on
        ' every call.
        If IsNothing(mApiXGCO) Then
            mApiXGCO = New BaseXGCOApi
            mApiXGCO.VersaoGestaoEmpresarial = BaseXGCOApi.VersoesGestaoEmpresarial.PrimaveraBSS900
        End If
        Return mApiXGCO.Inicializar(mXGCOPercWin, mXGCOPercLog, mXGCOEmpresa, mXGCOLogin, mXGCOPassword, mXGCOLoginAlt, mXGCOPasswordAlt)
    End Function

    Private Function ApiFinalizar() As Result
        Dim res As New Result
        ' Requires ConnectionsOpen to have created mApiXGCO. The returned result is always a new
        ' default Result, whatever Terminar does.
        mApiXGCO.Terminar()
        Return res
    End Function
#End Region

End Class

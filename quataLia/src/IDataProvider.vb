Imports velvovoKernel2022
Imports velvovoGcoConnector2022

''' <summary>
''' An import provider: the host hands it the settings, then runs the document loop (list, mark in
''' processing, read, pre-process, import, post-process, mark processed or cancel).
''' </summary>
Public Interface IDataProvider
    ''' <summary>
    ''' Eleven free-text settings whose meaning each provider fixes; DTTellelio's reading is given
    ''' in its own summary.
    ''' </summary>
    Property ExtraParam01 As String
    Property ExtraParam02 As String
    Property ExtraParam03 As String
    Property ExtraParam04 As String
    Property ExtraParam05 As String
    Property ExtraParam06 As String
    Property ExtraParam07 As String
    Property ExtraParam08 As String
    Property ExtraParam09 As String
    Property ExtraParam10 As String
    Property ExtraParam11 As String
    ''' <summary>
    ''' Book, DataSource, User and Password address the origin data, XGCO* the API session, and BD*
    ''' the destination database.
    ''' </summary>
    Property Book As String
    Property DataSource As String
    Property InitialCatalog As String
    Property User As String
    Property Password As String
    Property XGCOPercWin As String
    Property XGCOPercLog As String
    Property XGCOEmpresa As String
    Property XGCOLogin As String
    Property XGCOPassword As String
    Property XGCOLoginAlt As String
    Property XGCOPasswordAlt As String
    Property BDServer As String
    Property BDDataBase As String
    Property BDUser As String
    Property BDPassword As String
    ''' <summary>
    ''' Raw equivalence rules; the implementing provider parses them.
    ''' </summary>
    Property DocumentosEquivalencias As String()
    ''' <summary>
    ''' Its ID column holds the ids that the document methods below take.
    ''' </summary>
    ReadOnly Property DocumentosParaImportar As DataTable
    ReadOnly Property DocumentosTodos As DataTable
    ''' <summary>
    ''' In DTTellelio, each id is looked up in the table last returned by DocumentosParaImportar.
    ''' </summary>
    Function DocumentoEmProcessamento(id As String) As Result
    Function DocumentoParaImportar(id As String) As VelvovoDocComercial
    Function DocumentoProcessado(id As String) As Result
    Sub DocumentoPreProcessar(doc As VelvovoDocComercial)
    Sub DocumentoImportar(doc As VelvovoDocComercial)
    Sub DocumentoPosProcessar(doc As VelvovoDocComercial)
    ''' <summary>
    ''' Alternative to DocumentoProcessado at the end of a document's loop.
    ''' </summary>
    Function DocumentoCancelarProcessamento(doc As VelvovoDocComercial) As Result
    ''' <summary>
    ''' Runs before the loop; in DTTellelio, the lookups and the API depend on it.
    ''' </summary>
    Function ConnectionsOpen() As Result
    Function ConnectionsClose() As Result
    Sub SysLog(texto As String, tipo As Logger.LogEntryType)
End Interface

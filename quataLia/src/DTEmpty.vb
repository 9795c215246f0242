' Implements IDataProvider with no working data access. Almost every member throws
' NotImplementedException, so a caller gets that exception when it reads a setting, asks for a
' document table, opens or closes connections, or sends a document through pre-processing, import,
' post-processing or cancellation. Only two kinds of member complete. The eleven ExtraParam
' setters store the assigned string in a matching field, and SysLog creates a Logger on its first
' call and writes every entry through it. The logger is the only state that later calls share, and
' neither path needs any earlier call.
Imports velvovoKernel2022

Public Class DTEmpty
    Implements IDataProvider

    Dim mBook As String
    Dim mDataSource As String
    Dim mInitialCatalog As String
    Dim mUser As String
    Dim mPassword As String
    ''' <summary>
    ''' Each of these fields is written only by its ExtraParam setter, with no check. A Nothing or
    ''' empty string is kept exactly as assigned.
    ''' </summary>
    Dim mExtraParam01 As String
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
    ''' <summary>
    ''' Assigning works and the value lands in mExtraParam01, but reading the property throws. Code
    ''' that sets a value and then reads it back fails on the read. ExtraParam02 through
    ''' ExtraParam11 follow the same split.
    ''' </summary>
    Property ExtraParam01 As String Implements IDataProvider.ExtraParam01
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mExtraParam01 = value
        End Set
    End Property

    Property ExtraParam02 As String Implements IDataProvider.ExtraParam02
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mExtraParam02 = value
        End Set
    End Property

    Property ExtraParam03 As String Implements IDataProvider.ExtraParam03
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mExtraParam03 = value
        End Set
    End Property

    Property ExtraParam04 As String Implements IDataProvider.ExtraParam04
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mExtraParam04 = value
        End Set
    End Property

    Property ExtraParam05 As String Implements IDataProvider.ExtraParam05
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mExtraParam05 = value
        End Set
    End Property

    Property ExtraParam06 As String Implements IDataProvider.ExtraParam06
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mExtraParam06 = value
        End Set
    End Property

    Property ExtraParam07 As String Implements IDataProvider.ExtraParam07
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mExtraParam07 = value
        End Set
    End Property

    Property ExtraParam08 As String Implements IDataProvider.ExtraParam08
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mExtraParam08 = value
        End Set
    End Property

    Property ExtraParam09 As String Implements IDataProvider.ExtraParam09
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mExtraParam09 = value
        End Set
    End Property

    Property ExtraParam10 As String Implements IDataProvider.ExtraParam10
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mExtraParam10 = value
        End Set
    End Property

    Property ExtraParam11 As String Implements IDataProvider.ExtraParam11
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mExtraParam11 = value
        End Set
    End Property

    ''' <summary>
    ''' Both accessors throw, so even assigning this setting fails. Generic setup code that
    ''' configures a provider by assigning Book, DataSource, InitialCatalog or the credentials stops
    ''' at the first such assignment.
    ''' </summary>
    Property Book As String Implements IDataProvider.Book
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            Throw New NotImplementedException()
        End Set
    End Property

    Property DataSource As String Implements IDataProvider.DataSource
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            Throw New NotImplementedException()
        End Set
    End Property
    ''' <summary>
    ''' A read throws instead of returning a DataTable, even an empty one. A caller that loops over
    ''' the rows never reaches the loop. DocumentosTodos below behaves the same way.
    ''' </summary>
    ReadOnly Property DocumentosParaImportar As DataTable Implements IDataProvider.DocumentosParaImportar
        Get
            Throw New NotImplementedException()
        End Get
    End Property
    ReadOnly Property DocumentosTodos As DataTable Implements IDataProvider.DocumentosTodos
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    Property InitialCatalog As String Implements IDataProvider.InitialCatalog
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            Throw New NotImplementedException()
        End Set
    End Property

    Property Password As String Implements IDataProvider.Password
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            Throw New NotImplementedException()
        End Set
    End Property

    Property User As String Implements IDataProvider.User
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            Throw New NotImplementedException()
        End Set
    End Property
    ''' <summary>
    ''' The XGCO and BD settings throw on both get and set, the same as Book and DataSource.
    ''' Assigning any one of them raises the exception before a value is kept.
    ''' </summary>
    Property XGCOPercWin As String Implements IDataProvider.XGCOPercWin
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            Throw New NotImplementedException()
        End Set
    End Property

    Property XGCOPercLog As String Implements IDataProvider.XGCOPercLog
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            Throw New NotImplementedException()
        End Set
    End Property

    Property XGCOEmpresa As String Implements IDataProvider.XGCOEmpresa
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            Throw New NotImplementedException()
        End Set
    End Property

    Property XGCOLogin As String Implements IDataProvider.XGCOLogin
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            Throw New NotImplementedException()
        End Set
    End Property

    Property XGCOPassword As String Implements IDataProvider.XGCOPassword
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            Throw New NotImplementedException()
        End Set
    End Property
    Property XGCOLoginAlt As String Implements IDataProvider.XGCOLoginAlt
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            Throw New NotImplementedException()
        End Set
    End Property

    Property XGCOPasswordAlt As String Implements IDataProvider.XGCOPasswordAlt
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            Throw New NotImplementedException()
        End Set
    End Property

    Property BDServer As String Implements IDataProvider.BDServer
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            Throw New NotImplementedException()
        End Set
    End Property

    Property BDDataBase As String Implements IDataProvider.BDDataBase
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            Throw New NotImplementedException()
        End Set
    End Property

    Property BDUser As String Implements IDataProvider.BDUser
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            Throw New NotImplementedException()
        End Set
    End Property

    Property BDPassword As String Implements IDataProvider.BDPassword
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            Throw New NotImplementedException()
        End Set
    End Property

    ''' <summary>
    ''' Both the array getter and the setter throw, so callers cannot read an empty or Nothing array
    ''' here.
    ''' </summary>
    Property DocumentosEquivalencias As String() Implements IDataProvider.DocumentosEquivalencias
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String())
            Throw New NotImplementedException()
        End Set
    End Property

    ''' <summary>
    ''' Starts as Nothing and is assigned by SysLog at most once, when a Logger is built
    ''' successfully. Every later SysLog call on the same instance then reuses it.
    ''' </summary>
    Private mSysLog As Logger = Nothing

    ''' <summary>
    ''' The status queries throw instead of returning a Result. Callers that branch on a failed
    ''' Result never see one and must handle the exception. DocumentoProcessado behaves the same
    ''' way.
    ''' </summary>
    Public Function DocumentoEmProcessamento(docId As String) As Result Implements IDataProvider.DocumentoEmProcessamento
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' No VelvovoDocComercial is ever returned, so a caller cannot reach the per-document subs
    ''' below with a document obtained from this provider.
    ''' </summary>
    Public Function DocumentoParaImportar(docId As String) As velvovoGcoConnector2022.VelvovoDocComercial Implements IDataProvider.DocumentoParaImportar
        Throw New NotImplementedException()
    End Function

    Public Function DocumentoProcessado(docId As String) As Result Implements IDataProvider.DocumentoProcessado
        Throw New NotImplementedException()
    End Function


    ''' <summary>
    ''' The pre-processing, import and post-processing steps each throw at entry. A document passed
    ''' to any of them is not touched, whatever order the caller uses.
    ''' </summary>
    Public Sub DocumentoPreProcessar(velvovoDoc As velvovoGcoConnector2022.VelvovoDocComercial) Implements IDataProvider.DocumentoPreProcessar
        Throw New NotImplementedException()
    End Sub

    Public Sub DocumentoImportar(velvovoDoc As velvovoGcoConnector2022.VelvovoDocComercial) Implements IDataProvider.DocumentoImportar
        Throw New NotImplementedException()
    End Sub


    Public Sub DocumentoPosProcessar(velvovoDoc As velvovoGcoConnector2022.VelvovoDocComercial) Implements IDataProvider.DocumentoPosProcessar
        Throw New NotImplementedException()
    End Sub


    ''' <summary>
    ''' Cancelling throws like the other document calls, so no Result reports the cancellation.
    ''' </summary>
    Public Function DocumentoCancelarProcessamento(velvovoDoc As velvovoGcoConnector2022.VelvovoDocComercial) As Result Implements IDataProvider.DocumentoCancelarProcessamento
        Throw New NotImplementedException()
    End Function


    ''' <summary>
    ''' Opening throws before any connection or logger is set up. SysLog does not depend on this
    ''' call, because it creates its own logger.
    ''' </summary>
    Public Function ConnectionsOpen() As Result Implements IDataProvider.ConnectionsOpen
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' Closing throws as well, so a caller that closes connections in a cleanup path sees this
    ''' exception there.
    ''' </summary>
    Public Function ConnectionsClose() As Result Implements IDataProvider.ConnectionsClose
        Throw New NotImplementedException()
    End Function

    Public Sub SysLog(texto As String, tipo As Logger.LogEntryType) Implements IDataProvider.SysLog
        ' No ConnectionsOpen here creates the logger, so the first call does.
        If IsNothing(mSysLog) Then mSysLog = New Logger(velvovoGcoConnector2022.GcHlpDb.DbSysBuildConnectionString(), "Empty", "Sistema")
        ' texto and tipo are passed through unchanged, with True as the third argument on every
        ' call, whether the logger was just built or reused.
        mSysLog.WriteEntry(texto, tipo, True)
    End Sub
End Class

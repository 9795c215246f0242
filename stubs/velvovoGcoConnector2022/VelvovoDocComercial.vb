' Stand-in for the maker's velvovoGcoConnector2022 library (see README): the document model that the
' providers fill and DocumentoComercial writes to the company database. Written from its callers only.
Imports velvovoKernel2022

''' <summary>A commercial document: header, lines, its original and created documents, and its state.</summary>
Public Class VelvovoDocComercial
    Public ReadOnly Property Header As New VelvovoDocComHeader
    Public Property Lines As New List(Of VelvovoDocComLine)
    Public Property DocsOriginais As New List(Of VelvovoDocComKey)
    Public Property DocsCriados As New List(Of VelvovoDocComKey)
    Public Property Res As New Result
End Class

Public Class VelvovoDocComHeader
    Public Property ExternalId As String = ""
    Public Property TipoMovimento As String = ""
    Public Property Terceiro As String = ""
    Public Property TipoTerceiro As Integer
    Public Property TipoDocumento As String = ""
    Public Property Serie As Integer
    Public Property Sector As String = ""
    Public Property NossoNoDocumento As Integer
    Public Property Ano As Integer
    Public Property CriouDocumento As Boolean
    Public Property Data As String = ""
    Public Property DataCarga As String = ""
    Public Property DataDescarga As String = ""
    Public Property HoraCarga As String = ""
    Public Property TipoPreco As Integer
    Public Property Moeda As String = ""
    Public Property IVAIncluido As BaseXGCOApi.NextIVAIncluido
    Public Property Origem As BaseXGCOApi.NextOrigemDocumento
    Public Property NumeracaoExterna As Boolean
    Public Property Finaliza As Boolean
    Public Property GeraMovContabilistico As Boolean
    Public Property SaidaDeStock As Boolean
    Public Property Imprime As Boolean
    Public Property DescontoCabecalho As Double
    Public Property Abatimentos As Double
    Public Property NumeroContribuinte As String = ""
    Public Property DocReference As String = ""
    Public Property Processo As String = ""
    Public Property Reason As String = ""
    Public Property ModoDePagamento As String = ""
    Public Property MoradaDescarga As String = ""
    Public Property LocalDescarga As String = ""
    Public Property CodigoPostalDescarga As String = ""
    Public Property PaisDescarga As String = ""
    Public Property Observacoes As String = ""
    Public Property VossoNoDocumento As String = ""
    Public Property ModeloImpressao As String = ""
    Public Property SaftInvoiceStatus As String = ""
    Public Property SaftDocTotTaxPayable As Double
    Public Property SaftDocTotNetTotal As Double
    Public Property SaftDocTotGrossTotal As Double
    Public Property SaftAjustaTotais As Boolean
    Public Property DOCREFNUMBERCODE_ORIGINAL As String = ""
    Public Property DOCREFNUMBER_ORIGINAL As String = ""
    Public Property FEGLNEMPRESA As String = ""
    Public Property FEIDDEPTERCEIRO As String = ""
    Public Property FETPDOCOUTRO As String = ""
    Public Property DTPRESTACAO As String = ""
    Public Property Vendedor As String = ""
    Public Property RegimeIva As String = ""
    Public Property OndeCobrar As String = ""
    Public Property OndeEntregarDoc As String = ""
    Public Property OndeEnviarDoc As String = ""
    Public Property Matricula As String = ""
    Public Property MatriculaReboque As String = ""
    Public Property MeioDeTransporte As String = ""
    Public Property ModoExpedicao As String = ""
End Class

Public Class VelvovoDocComLine
    Public Property Artigo As String = ""
    Public Property Descricao As String = ""
    Public Property Armazem As String = ""
    Public Property Quantidade As Double
    Public Property QuantidadeOriginal As Double
    Public Property PrecoUnitario As Double
    Public Property TaxaIva As Double
    Public Property TaxaDesconto As Double
    Public Property Desconto As String = ""
    Public Property DescontoValor As Double
    Public Property ValorDescontoLinha As Double
    Public Property Factor As Double
    Public Property Unidade As String = ""
    Public Property NossoLote As String = ""
    Public Property VossoLote As String = ""
    Public Property DataValidadeLote As String = ""
    Public Property NumeroSerie As String = ""
    Public Property MotivoIsencao As String = ""
    Public Property Vendedor As String = ""
    Public Property TipoDeLinha As Integer
    Public Property Estado As Integer
    Public Property UseDefaultDesconto As Boolean
    Public Property UseDefaultDescricao As Boolean
    Public Property UseDefaultPrecoUnitario As Boolean
    Public Property UseDefaultTaxaIva As Boolean
    Public Property UseDefaultUnidade As Boolean
    Public Property EcotaxaProcessada As Boolean
    Public Property LinhaDeContagem As Integer
    Public Property NumeroDaLinha As Integer
    Public Property NumeroOriginal As Integer
    Public Property NumeroDaLinhaIns As Integer
    Public Property LinhaOriginal As Integer
    Public Property LinhaRelacionada As Integer
    Public Property OrDoc As String = ""
    Public Property OrAno As Integer
    Public Property OrNum As Integer
    Public Property OrSerie As Integer
    Public Property CaltaVoLocal As String = ""
    Public Property CaltaVoLocalDest As String
    Public Property CaltaVoRolo As String = ""
    Public Property StkArm As Double
    Public Property StkCtrlStock As Integer
    Public Property StkArtOuDesc As Integer
    Public Property StkFactorEmb As Double
    Public Property StkFactorTrp As Double
    Public Property StkUnEmbalagem As String = ""
    Public Property StkUnTransporte As String = ""
End Class

''' <summary>Key of a document; carries a status like a Result.</summary>
Public Class VelvovoDocComKey
    Inherits Result
    Public Property TipoDocumento As String = ""
    Public Property Serie As Integer
    Public Property Numero As Integer
    Public Property Ano As Integer
    Public Property Data As String = ""
    Public Property DirecaoMovimento As String = ""
    Public Property Sector As String = ""
    Public Property Finaliza As Boolean
    Public Property Imprime As Boolean
    Public Property GeraMovContabilisticos As Boolean
End Class

''' <summary>An equivalence rule: an origin key and the destination it maps to.</summary>
Public Class VelvovoDocComKeyPar
    Public ReadOnly Property Origem As New VelvovoDocComKey
    Public ReadOnly Property Destino As New VelvovoDocComKey
End Class

Public Class EnumHlpVelvovoGco
    Public Enum TipoLinha
        Artigo = 1
    End Enum
End Class

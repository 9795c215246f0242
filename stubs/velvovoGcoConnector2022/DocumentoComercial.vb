' Stand-in for the maker's velvovoGcoConnector2022 library (see README): writes, reads and deletes the
' commercial documents of the company database kept by GcHlpDb. Written from its callers only.
Imports System.Globalization
Imports velvovoKernel2022

Public Class DocumentoComercial

    Public Enum EnumEstadoLinhas
        Agendada = 2
    End Enum

    Private mApi As BaseXGCOApi

    ''' <summary>Article of the line that makes the lines' total equal the header's SAF-T gross total.</summary>
    Public Property CodArtAjustes As String = ""

    Public Sub New(api As BaseXGCOApi)
        mApi = api
    End Sub

    ''' <summary>
    ''' Writes the document: checks the third party (by TipoTerceiro, or the document type's) and the
    ''' articles, takes the year from Data and the next number of type, series and year (or the given
    ''' one with NumeracaoExterna), fills what the UseDefault* flags ask from the article and third
    ''' party, links lines to <paramref name="linhasOriginal"/> and takes from them what is left to the ERP, and numbers the lines.
    ''' </summary>
    Public Function InsertFromVelvovoDoc(doc As VelvovoDocComercial, linhasOriginal As DataTable) As Result
        Try
            Dim ds As DataSet = GcHlpDb.Db()
            Dim h As VelvovoDocComHeader = doc.Header
            Dim tipos As DataRow() = ds.Tables("TIPOSDOC").Select(GcHlpDb.Eq("CODIGO", h.TipoDocumento))
            If tipos.Length = 0 Then Return Falha("Tipo de documento <" & h.TipoDocumento & "> não existe.")
            Dim tipoTerc As Integer = If(h.TipoTerceiro <> 0, h.TipoTerceiro, CInt(tipos(0)("TIPOTERCEIRO")))
            Dim terc As DataRow = Nothing
            If tipoTerc <> 0 Then
                Dim tercs As DataRow() = ds.Tables(If(tipoTerc = 1, "FORNECEDORES", "CLIENTES")).Select(GcHlpDb.Eq("CODIGO", h.Terceiro))
                If tercs.Length = 0 Then Return Falha(If(tipoTerc = 1, "Fornecedor", "Cliente") & " <" & h.Terceiro & "> não existe.")
                terc = tercs(0)
            End If

            Dim data As DateTime = Now
            If h.Data <> "" Then data = DateTime.ParseExact(h.Data.Trim().Substring(0, 10), {"dd-MM-yyyy", "dd/MM/yyyy", "yyyy-MM-dd"}, CultureInfo.InvariantCulture, DateTimeStyles.None)
            h.Ano = data.Year
            Dim cab As DataTable = ds.Tables("DOCGCCAB")
            Dim chave As String = GcHlpDb.Eq("TPDOC", h.TipoDocumento) & " AND SERIE=" & h.Serie & " AND ANO=" & h.Ano
            Dim numero As Integer = h.NossoNoDocumento
            If h.NumeracaoExterna Then
                If cab.Select(chave & " AND NNUMDOC=" & numero).Length > 0 Then
                    Return Falha("Documento " & h.TipoDocumento & "/" & h.Serie & "/" & numero & "/" & h.Ano & " já existe.")
                End If
            Else
                numero = cab.Select(chave).Select(Function(r) CInt(r("NNUMDOC"))).DefaultIfEmpty(0).Max() + 1
            End If

            For Each l As VelvovoDocComLine In doc.Lines
                Dim erro As String = LinhaDefaults(ds, l, terc, tipoTerc)
                If erro <> "" Then Return Falha(erro)
                If linhasOriginal IsNot Nothing AndAlso l.Artigo <> "" Then
                    ' The original line that the line names, else the first of its article; a price or
                    ' discount left at 0 and not defaulted is taken from it.
                    Dim o As DataRow = Nothing
                    If l.OrDoc <> "" Then o = linhasOriginal.Select(GcHlpDb.DocKey(l.OrDoc, l.OrNum, l.OrSerie, l.OrAno, "TPDOCUM") & " AND NUMLINHA=" & l.NumeroOriginal).FirstOrDefault()
                    If o Is Nothing Then o = linhasOriginal.Select(GcHlpDb.Eq("ARTIGO", l.Artigo)).FirstOrDefault()
                    If o IsNot Nothing Then
                        If l.OrDoc = "" Then l.OrDoc = o("TPDOCUM") : l.OrNum = o("NNUMDOC") : l.OrSerie = o("SERIE") : l.OrAno = o("ANO")
                        If l.PrecoUnitario = 0 AndAlso Not l.UseDefaultPrecoUnitario Then l.PrecoUnitario = o("PRUNIT")
                        If l.TaxaDesconto = 0 AndAlso Not l.UseDefaultDesconto Then l.TaxaDesconto = o("TAXADESCONTO")
                    End If
                End If
            Next
            If h.SaftAjustaTotais AndAlso CodArtAjustes <> "" Then
                Dim total As Double = doc.Lines.Sum(Function(l) l.Quantidade * l.PrecoUnitario * (1 - l.TaxaDesconto / 100) * (1 + l.TaxaIva / 100))
                Dim diferenca As Double = Math.Round(h.SaftDocTotGrossTotal - total, 2)
                If diferenca <> 0 Then
                    Dim ajuste As New VelvovoDocComLine With {.Artigo = CodArtAjustes, .Quantidade = 1, .PrecoUnitario = diferenca, .TipoDeLinha = EnumHlpVelvovoGco.TipoLinha.Artigo,
                        .Armazem = If(doc.Lines.Count > 0, doc.Lines(0).Armazem, ""), .UseDefaultDescricao = True, .UseDefaultUnidade = True}
                    Dim erro As String = LinhaDefaults(ds, ajuste, Nothing, 0)
                    If erro <> "" Then Return Falha(erro)
                    doc.Lines.Add(ajuste)
                End If
            End If

            ' The number is given to the header only once nothing can refuse the document.
            h.NossoNoDocumento = numero
            h.CriouDocumento = True
            Dim row As DataRow = cab.NewRow()
            For Each p As Reflection.PropertyInfo In GetType(VelvovoDocComHeader).GetProperties()
                Dim v As Object = p.GetValue(h)
                row(If(GcHlpDb.ColunasCab.ContainsKey(p.Name), GcHlpDb.ColunasCab(p.Name), p.Name)) = If(TypeOf v Is [Enum], CInt(v), If(v, ""))
            Next
            cab.Rows.Add(row)
            Dim n As Integer = 0
            For Each l As VelvovoDocComLine In doc.Lines
                n += 1
                l.NumeroDaLinhaIns = n
                ds.Tables("DOCGCLIN").Rows.Add(h.TipoDocumento, h.Serie, h.NossoNoDocumento, h.Ano, n, l.Artigo, l.Descricao, l.Quantidade, l.Quantidade,
                    l.Armazem, l.PrecoUnitario, l.Unidade, l.TaxaIva, l.TaxaDesconto, l.TipoDeLinha, l.Estado, l.NossoLote, l.VossoLote, l.OrDoc, l.OrSerie, l.OrNum, l.OrAno)
            Next
            GcHlpDb.Save(ds)
            Return New Result()
        Catch ex As Exception
            Return Falha(ex.Message)
        End Try
    End Function

    ''' <summary>Checks the line's article and fills what its UseDefault* flags ask; the error, or "".</summary>
    Private Function LinhaDefaults(ds As DataSet, l As VelvovoDocComLine, terc As DataRow, tipoTerc As Integer) As String
        If l.Artigo = "" Then Return ""
        Dim arts As DataRow() = ds.Tables("ARTIGOS").Select(GcHlpDb.Eq("CODIGO", l.Artigo))
        If arts.Length = 0 Then Return "Artigo <" & l.Artigo & "> não existe."
        If l.UseDefaultDescricao Then l.Descricao = arts(0)("NOME")
        If l.UseDefaultPrecoUnitario Then l.PrecoUnitario = arts(0)("PRECO")
        If l.UseDefaultTaxaIva Then l.TaxaIva = arts(0)("TAXAIVA")
        If l.UseDefaultUnidade Then l.Unidade = arts(0)("UNIDADEV")
        If l.UseDefaultDesconto AndAlso terc IsNot Nothing Then l.TaxaDesconto = terc(If(tipoTerc = 1, "DESCCOM", "DESCCOMP"))
        Return ""
    End Function

    ''' <summary>The document with its header (Cab) and customer (Cliente); Nothing, with the error in <paramref name="res"/>, when it does not exist.</summary>
    Public Function Load(tipoDocumento As String, numero As Integer, serie As Integer, ano As Integer, ByRef res As Result) As Object
        Dim cab As DataTable = GcHlpDb.Query("DOCGCCAB", GcHlpDb.DocKey(tipoDocumento, numero, serie, ano), "")
        If cab.Rows.Count = 0 Then
            res.Tipo = Result.EnumResultType.Error
            res.Mensagem = "Documento " & tipoDocumento & "/" & serie & "/" & numero & "/" & ano & " não existe."
            Return Nothing
        End If
        Return New DocumentoCarregado(cab.Rows(0))
    End Function

    Public Function Delete(tipoDocumento As String, numero As Integer, serie As Integer, ano As Integer) As Result
        Try
            Dim ds As DataSet = GcHlpDb.Db()
            Dim rows As DataRow() = ds.Tables("DOCGCCAB").Select(GcHlpDb.DocKey(tipoDocumento, numero, serie, ano))
            If rows.Length = 0 Then Return Falha("Documento " & tipoDocumento & "/" & serie & "/" & numero & "/" & ano & " não existe.")
            For Each r As DataRow In rows.Concat(ds.Tables("DOCGCLIN").Select(GcHlpDb.DocKey(tipoDocumento, numero, serie, ano, "TPDOCUM")))
                r.Delete()
            Next
            GcHlpDb.Save(ds)
            Return New Result()
        Catch ex As Exception
            Return Falha(ex.Message)
        End Try
    End Function

    ''' <summary>Lets go of a document that Load returned; the stand-in holds nothing, so repeats are harmless.</summary>
    Public Sub Release(doc As Object)
    End Sub

    Private Shared Function Falha(mensagem As String) As Result
        Return New Result(Result.EnumResultType.Error, mensagem)
    End Function
End Class

''' <summary>A document read by DocumentoComercial.Load.</summary>
Public Class DocumentoCarregado
    Public ReadOnly Property Cab As New DocumentoCarregadoCab
    Public ReadOnly Property Cliente As New DocumentoCarregadoCliente

    Friend Sub New(row As DataRow)
        For Each p As Reflection.PropertyInfo In GetType(VelvovoDocComHeader).GetProperties()
            Dim v As Object = row(If(GcHlpDb.ColunasCab.ContainsKey(p.Name), GcHlpDb.ColunasCab(p.Name), p.Name))
            If Not IsDBNull(v) Then p.SetValue(Cab, If(p.PropertyType.IsEnum, [Enum].ToObject(p.PropertyType, v), Convert.ChangeType(v, p.PropertyType)))
        Next
        Dim cli As DataTable = GcHlpDb.ClientesGenericQuery(GcHlpDb.Eq("CODIGO", Cab.Terceiro), "")
        If cli.Rows.Count > 0 Then Cliente.REGIVA = cli.Rows(0)("REGIVA")
    End Sub
End Class

''' <summary>The header of a loaded document, with the ERP's names for the original document's reference.</summary>
Public Class DocumentoCarregadoCab
    Inherits VelvovoDocComHeader
    Public ReadOnly Property DocRefNumberCodeOriginal As String
        Get
            Return DOCREFNUMBERCODE_ORIGINAL
        End Get
    End Property
    Public ReadOnly Property DocRefNumberOriginal As String
        Get
            Return DOCREFNUMBER_ORIGINAL
        End Get
    End Property
End Class

Public Class DocumentoCarregadoCliente
    Public Property REGIVA As String = ""
End Class

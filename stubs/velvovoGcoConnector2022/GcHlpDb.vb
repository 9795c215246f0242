' Stand-in for the maker's velvovoGcoConnector2022 library (see README): the ERP company database. Each
' company is a DataSet kept in the XML file <server folder>/<database>.xml, saved at every write. Written
' from its callers only.
Imports System.IO
Imports velvovoKernel2022

Public Class GcHlpDb

    Public Shared mDbServer As String = ""
    Public Shared mDbDataBase As String = ""
    Public Shared mDbUserId As String = ""
    Public Shared mDbPassword As String = ""
    Public Shared mDbServerSource As String = ""
    Public Shared mDbDataBaseSource As String = ""
    Public Shared mDbUserIdSource As String = ""
    Public Shared mDbPasswordSource As String = ""
    Public Shared mLogFile As String = ""
    Public Shared mModulo As String = ""

    Public Enum Atributos
        Nenhum = 0
    End Enum

    Public Enum EstadoLeitura
        AguardaImportacao = 0
        Ficheiro = 0
        EmProcessamento = 1
        Processamento = 1
        Processado = 2
        Importado = 2
    End Enum

    ' The tables: "NAME:COLUMN[ type],..." with type S (default) String, I Int32, D Double, B Boolean.
    ' DOCGCCAB also has one column for each property of VelvovoDocComHeader (see Schema).
    Private Shared ReadOnly Tabelas As String() = {
        "CLIENTES:CODIGO,NUMERO I,NOME,NOME2,MORADA,LOCAL,CDPOSTAL,PAIS,TELEF,FAX,EMAIL,CONTACTO,NCONTRIB,DESCCOMP D,VENDEDOR,REGIVA",
        "FORNECEDORES:CODIGO,NUMERO I,NOME,NOME2,MORADA,LOCAL,CDPOSTAL,PAIS,TELEF,FAX,EMAIL,CONTACTO,NCONTRIB,DESCCOM D,REGIVA",
        "ARTIGOS:CODIGO,NUMERO I,NOME,UNIDADEV,CODBARRAS,ACTIVO B,PRECO D,TAXAIVA D,COMPOSTO B",
        "ARTIGOSFORNECEDOR:ARTIGO,FORNECEDOR,REFFORN",
        "STOCK:ARTIGO,ARMAZEM,STOCK D",
        "TIPOSDOC:CODIGO,NOME,EMISSAO1,TPFSTC I,TIPOTERCEIRO I",
        "DOCGCCAB:TPDOC,SERIE I,NNUMDOC I,ANO I,CONVERTIDO I",
        "DOCGCLIN:TPDOCUM,SERIE I,NNUMDOC I,ANO I,NUMLINHA I,ARTIGO,DESCRICAO,QUANT D,QTDORIG D,ARMAZEM,PRUNIT D,UNIDADE,TAXAIVA D,TAXADESCONTO D,TIPOLINHA I,ESTADO I,NOSSOLOTE,VOSSOLOTE,ORDOC,ORSERIE I,ORNUM I,ORANO I",
        "DOCGCCABCPLIVRES:TIPODOC,SERIE I,NDOC I,ANO I,CL01,CL02,CL03,CL04,CL05",
        "CALTAVOLOCALIZACOES:LOCAL,DESCRICAO",
        "CALTAVOLOCALEXIST:ARTIGO,NOSSOLOTE,VOSSOLOTE,LOCAL,ROLO,ARMAZEM,QUANT D",
        "CALTAVOLOCALMOVIM:TPDOC,NNUMDOC I,SERIE I,ANO I,NUMLINHA I,ARTIGO,NOSSOLOTE,VOSSOLOTE,LOCAL,ROLO,QUANT D",
        "LEITURASCAB:ID,Terminal,DataSync,Terceiro,TerceiroNome,TipoMov,DocOrTipo,DocOrSerie,DocOrNumero,DocOrAno,Estado I",
        "LEITURAS:Terminal,DataSync,NumeroLinha I,Armazem,Artigo,DescLinTxt,Descricao,Estado I,Ordenaca I,DocOrigTipo,DocOrigAno I,DocOrigNumero I,DocOrigSerie I,PrecoUnitario D,Quantidade D,DescLin D,TpLinha I,Unidade,NossoLote,VossoLote,DataValidade,NumeroSerie,UnEmbalagem,UnTransporte,FactorEmb D,FactorTrp D,StockArm D,CtrlStock I,ArtOuDesc I,TipoMov,Tpterc I,Terceiro,DescCab D,Dest_TpDoc,Dest_Serie I,Dest_Sector,Dest_Finaliza,Dest_GeraCtb,Dest_Imprime,ArtAssoc",
        "RONDADOCGCCABEXT:TPDOC,SERIE I,NNUMDOC I,ANO I,CONTRAMARCA",
        "RONDADOCGCLINEXT:TPDOC,SERIE I,NNUMDOC I,ANO I,NUMLINHA I,CAIXAS D,UNIDADES D"}

    ''' <summary>Header property names whose DOCGCCAB column has the ERP's own name.</summary>
    Friend Shared ReadOnly ColunasCab As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
        {"TipoDocumento", "TPDOC"}, {"Serie", "SERIE"}, {"NossoNoDocumento", "NNUMDOC"}, {"Ano", "ANO"}}

#Region " Database "

    Public Shared Function DbSysBuildConnectionString() As String
        Return "Data Source=" & mDbServer & ";Initial Catalog=" & mDbDataBase & ";User ID=" & mDbUserId & ";Password=" & mDbPassword
    End Function

    Public Shared Function NotNull(value As Object, valueIfNull As Object) As Object
        If value Is Nothing OrElse IsDBNull(value) Then Return valueIfNull
        Return value
    End Function

    ''' <summary>An empty company database: every table with its columns and their defaults.</summary>
    Friend Shared Function Schema() As DataSet
        Dim ds As New DataSet("BaseDados")
        For Each def As String In Tabelas
            Dim parts As String() = def.Split(":"c)
            Dim t As DataTable = ds.Tables.Add(parts(0))
            For Each col As String In parts(1).Split(","c)
                Dim nt As String() = col.Split(" "c)
                Dim tipo As Type = GetType(String)
                If nt.Length > 1 Then tipo = If(nt(1) = "I", GetType(Integer), If(nt(1) = "D", GetType(Double), GetType(Boolean)))
                AddColumn(t, nt(0), tipo)
            Next
        Next
        For Each p As Reflection.PropertyInfo In GetType(VelvovoDocComHeader).GetProperties()
            Dim tipo As Type = If(p.PropertyType.IsEnum, GetType(Integer), p.PropertyType)
            If Not ColunasCab.ContainsKey(p.Name) Then AddColumn(ds.Tables("DOCGCCAB"), p.Name.ToUpper(), tipo)
        Next
        Return ds
    End Function

    Private Shared Sub AddColumn(t As DataTable, name As String, tipo As Type)
        Dim c As DataColumn = t.Columns.Add(name, tipo)
        c.DefaultValue = If(tipo Is GetType(String), CObj(""), Activator.CreateInstance(tipo))
    End Sub

    Private Shared Function DbFile(source As Boolean) As String
        If source Then Return Path.Combine(mDbServerSource, mDbDataBaseSource & ".xml")
        Return Path.Combine(mDbServer, mDbDataBase & ".xml")
    End Function

    ''' <summary>Reads the company database (the origin one when <paramref name="source"/>).</summary>
    Friend Shared Function Db(Optional source As Boolean = False) As DataSet
        Dim ds As DataSet = Schema()
        Dim fl As String = DbFile(source)
        If Not File.Exists(fl) Then Throw New FileNotFoundException("Base de dados não existe: " & fl)
        ds.ReadXml(fl, XmlReadMode.IgnoreSchema)
        ' A value the file leaves out takes the column's default, as a row added by NewRow does.
        For Each t As DataTable In ds.Tables
            For Each r As DataRow In t.Rows
                For Each c As DataColumn In t.Columns
                    If IsDBNull(r(c)) Then r(c) = c.DefaultValue
                Next
            Next
        Next
        ds.AcceptChanges()
        Return ds
    End Function

    Friend Shared Sub Save(ds As DataSet, Optional source As Boolean = False)
        ds.WriteXml(DbFile(source), XmlWriteMode.WriteSchema)
    End Sub

    ''' <summary>A copy of the rows of <paramref name="table"/> that <paramref name="filtro"/> selects.</summary>
    Friend Shared Function Query(table As String, filtro As String, ordem As String, Optional source As Boolean = False) As DataTable
        Dim t As DataTable = Db(source).Tables(table)
        Dim res As DataTable = t.Clone()
        For Each r As DataRow In t.Select(filtro, ordem)
            res.ImportRow(r)
        Next
        res.AcceptChanges()
        Return res
    End Function

    ''' <summary>Applies <paramref name="change"/> to each row that <paramref name="filtro"/> selects and saves; the rows changed.</summary>
    Friend Shared Function Update(table As String, filtro As String, change As Action(Of DataRow), Optional source As Boolean = False) As Integer
        Dim ds As DataSet = Db(source)
        Dim rows As DataRow() = ds.Tables(table).Select(filtro)
        For Each r As DataRow In rows
            change(r)
        Next
        Save(ds, source)
        Return rows.Length
    End Function

    ''' <summary>Adds a row to <paramref name="table"/>: the values of the columns that both share, then <paramref name="values"/>.</summary>
    Friend Shared Sub Insert(table As String, row As DataRow, ParamArray values As Object())
        Dim ds As DataSet = Db()
        Dim t As DataTable = ds.Tables(table)
        Dim nr As DataRow = t.NewRow()
        If row IsNot Nothing Then
            For Each c As DataColumn In row.Table.Columns
                If t.Columns.Contains(c.ColumnName) AndAlso Not IsDBNull(row(c)) Then nr(c.ColumnName) = row(c)
            Next
        End If
        For i As Integer = 0 To values.Length - 2 Step 2
            nr(CStr(values(i))) = values(i + 1)
        Next
        t.Rows.Add(nr)
        Save(ds)
    End Sub

    ''' <summary>A filter expression comparing <paramref name="column"/> with a text value.</summary>
    Friend Shared Function Eq(column As String, value As Object) As String
        Return column & "='" & CStr(NotNull(value, "")).Replace("'", "''") & "'"
    End Function

    Friend Shared Function DocKey(tipo As String, numero As Object, serie As Object, ano As Object, Optional colTipo As String = "TPDOC", Optional colNum As String = "NNUMDOC") As String
        Return Eq(colTipo, tipo) & " AND " & colNum & "=" & CInt(numero) & " AND SERIE=" & CInt(serie) & " AND ANO=" & CInt(ano)
    End Function

    Private Shared Function Maximo(table As String) As DataTable
        Dim res As New DataTable
        res.Columns.Add("MAXIMO", GetType(Integer))
        Dim t As DataTable = Db().Tables(table)
        res.Rows.Add(If(t.Rows.Count = 0, 0, t.AsEnumerable().Max(Function(r) CInt(r("NUMERO")))))
        Return res
    End Function

#End Region

#Region " Third parties and articles "

    Public Shared Function ClientesGenericQuery(filtro As String, ordem As String, Optional atributos As Atributos = Atributos.Nenhum) As DataTable
        Return Query("CLIENTES", filtro, ordem)
    End Function

    Public Shared Function FornecedoresGenericQuery(filtro As String, ordem As String, Optional atributos As Atributos = Atributos.Nenhum) As DataTable
        Return Query("FORNECEDORES", filtro, ordem)
    End Function

    Public Shared Function TerceirosUltimoNumero(cliente As Boolean) As DataTable
        Return Maximo(If(cliente, "CLIENTES", "FORNECEDORES"))
    End Function

    Public Shared Sub TerceirosInsereNovo(row As DataRow, cliente As Boolean)
        Insert(If(cliente, "CLIENTES", "FORNECEDORES"), row)
    End Sub

    Public Shared Function ArtigosGenericQuery(filtro As String, ordem As String, Optional atributos As Atributos = Atributos.Nenhum) As DataTable
        Return Query("ARTIGOS", filtro, ordem)
    End Function

    Public Shared Function ArtigosByCodBarrasActivo(codBarras As String) As DataTable
        Return Query("ARTIGOS", Eq("CODBARRAS", codBarras) & " AND ACTIVO=True", "")
    End Function

    Public Shared Function ArtigosByRefFornecedor(fornecedor As String, refFornecedor As String) As DataTable
        Return Query("ARTIGOSFORNECEDOR", Eq("FORNECEDOR", fornecedor) & " AND " & Eq("REFFORN", refFornecedor), "")
    End Function

    Public Shared Function ArtigosUltimoNumero() As DataTable
        Return Maximo("ARTIGOS")
    End Function

    Public Shared Sub ArtigosInsereNovo(row As DataRow)
        Insert("ARTIGOS", row)
    End Sub

    Public Shared Function ArtigoTemComposicao(artigo As String) As Boolean
        Return Query("ARTIGOS", Eq("CODIGO", artigo) & " AND COMPOSTO=True", "").Rows.Count > 0
    End Function

    Public Shared Function ArtigoTemExistenciaSuficiente(artigo As String, quantidade As Double, armazem As String) As Boolean
        Dim stock As DataTable = Query("STOCK", Eq("ARTIGO", artigo) & " AND " & Eq("ARMAZEM", armazem), "")
        Return stock.AsEnumerable().Sum(Function(r) CDbl(r("STOCK"))) >= quantidade
    End Function

#End Region

#Region " Documents "

    Public Shared Function TiposDocumentoGet(filtro As String, ordem As String) As DataTable
        Return Query("TIPOSDOC", filtro, ordem)
    End Function

    Public Shared Function DocGcCabGenericQuery(filtro As String, ordem As String) As DataTable
        Return Query("DOCGCCAB", filtro, ordem)
    End Function

    Public Shared Function DocGcLinGenericGet(tipoDoc As String, numero As Integer, serie As Integer, ano As Integer) As DataTable
        Return Query("DOCGCLIN", DocKey(tipoDoc, numero, serie, ano, "TPDOCUM"), "NUMLINHA")
    End Function

    ''' <summary>Sets the quantity still to deliver of one line of a document.</summary>
    Public Shared Sub DocGcLinQuantUpd(tipoDoc As Object, numDoc As Object, serie As Object, ano As Object, numLinha As Object, quant As Object)
        Update("DOCGCLIN", DocKey(tipoDoc, numDoc, serie, ano, "TPDOCUM") & " AND NUMLINHA=" & CInt(numLinha), Sub(r) r("QUANT") = CDbl(quant))
    End Sub

    ''' <summary>Marks a document converted (-1) or not (0).</summary>
    Public Shared Sub DocGcCabConvertidoUpd(tipoDoc As String, numero As Integer, serie As Integer, ano As Integer, convertido As Integer)
        Update("DOCGCCAB", DocKey(tipoDoc, numero, serie, ano), Sub(r) r("CONVERTIDO") = convertido)
    End Sub

    Public Shared Function DocGcCabCpLivresGet(tipoDoc As String, numero As Integer, serie As Integer, ano As Integer) As DataTable
        Return Query("DOCGCCABCPLIVRES", DocKey(tipoDoc, numero, serie, ano, "TIPODOC", "NDOC"), "")
    End Function

    Public Shared Function DocGcCabCpLivresAdd(row As DataRow) As Result
        Try
            Insert("DOCGCCABCPLIVRES", row)
            Return New Result()
        Catch ex As Exception
            Return New Result(Result.EnumResultType.Error, ex.Message)
        End Try
    End Function

    Public Shared Function DocGcCabCpLivresDel(tipoDoc As String, numero As Integer, serie As Integer, ano As Integer) As Result
        Try
            Update("DOCGCCABCPLIVRES", DocKey(tipoDoc, numero, serie, ano, "TIPODOC", "NDOC"), Sub(r) r.Delete())
            Return New Result()
        Catch ex As Exception
            Return New Result(Result.EnumResultType.Error, ex.Message)
        End Try
    End Function

    Public Shared Sub RondaDocGcCabExtInsert(tipoDoc As String, numero As Integer, serie As Integer, ano As Integer, contramarca As String)
        Insert("RONDADOCGCCABEXT", Nothing, "TPDOC", tipoDoc, "SERIE", serie, "NNUMDOC", numero, "ANO", ano, "CONTRAMARCA", contramarca)
    End Sub

    ''' <summary>Keeps the line's key and the columns of the sheet row that the table has.</summary>
    Public Shared Sub RondaDocGcLinExtInsert(tipoDoc As String, numero As Integer, serie As Integer, ano As Integer, numeroOriginal As Integer, row As DataRow)
        Insert("RONDADOCGCLINEXT", row, "TPDOC", tipoDoc, "SERIE", serie, "NNUMDOC", numero, "ANO", ano, "NUMLINHA", numeroOriginal)
    End Sub

#End Region

#Region " Origin company (the ...Source connection) "

    Public Shared Function DocGcCabSourceGenericQuery(filtro As String, ordem As String) As DataTable
        Return Query("DOCGCCAB", filtro, ordem, True)
    End Function

    Public Shared Function DocGcLinSourceGenericGet(tipoDoc As String, numero As Integer, serie As Integer, ano As Integer) As DataTable
        Return Query("DOCGCLIN", DocKey(tipoDoc, numero, serie, ano, "TPDOCUM"), "NUMLINHA", True)
    End Function

    Public Shared Sub DocGcCabSourceConvertidoUpd(tipoDoc As String, numero As Integer, serie As Integer, ano As Integer, convertido As Integer)
        Update("DOCGCCAB", DocKey(tipoDoc, numero, serie, ano), Sub(r) r("CONVERTIDO") = convertido, True)
    End Sub

    Public Shared Function TerceirosSourceGenericQuery(filtro As String, ordem As String, cliente As Boolean) As DataTable
        Return Query(If(cliente, "CLIENTES", "FORNECEDORES"), filtro, ordem, True)
    End Function

#End Region

#Region " CaltaVo locations "

    Public Shared Function CaltavoLocalizacoesGet(filtro As String, ordem As String) As DataTable
        Return Query("CALTAVOLOCALIZACOES", filtro, ordem)
    End Function

    ''' <summary>Adds <paramref name="quantidade"/> (negative takes out) to the stock of a lot in a location.</summary>
    Public Shared Sub CaltaVoLocalExistQuantUpd(artigo As String, nossoLote As String, vossoLote As String, local As String, rolo As String, armazem As String, quantidade As Double)
        Dim filtro As String = Eq("ARTIGO", artigo) & " AND " & Eq("NOSSOLOTE", nossoLote) & " AND " & Eq("VOSSOLOTE", vossoLote) & " AND " &
            Eq("LOCAL", local) & " AND " & Eq("ROLO", rolo) & " AND " & Eq("ARMAZEM", armazem)
        If Update("CALTAVOLOCALEXIST", filtro, Sub(r) r("QUANT") = CDbl(r("QUANT")) + quantidade) = 0 Then
            Insert("CALTAVOLOCALEXIST", Nothing, "ARTIGO", artigo, "NOSSOLOTE", nossoLote, "VOSSOLOTE", vossoLote, "LOCAL", local, "ROLO", rolo, "ARMAZEM", armazem, "QUANT", quantidade)
        End If
    End Sub

    Public Shared Sub CaltaVoLocalMovimIns(tipoDoc As String, numDoc As Integer, serie As Integer, ano As Integer, numLinha As Integer, artigo As String, nossoLote As String, vossoLote As String, local As String, rolo As String, quantidade As Double)
        Insert("CALTAVOLOCALMOVIM", Nothing, "TPDOC", tipoDoc, "NNUMDOC", numDoc, "SERIE", serie, "ANO", ano, "NUMLINHA", numLinha, "ARTIGO", artigo,
               "NOSSOLOTE", nossoLote, "VOSSOLOTE", vossoLote, "LOCAL", local, "ROLO", rolo, "QUANT", quantidade)
    End Sub

#End Region

#Region " Handheld readings "

    ''' <summary>The batches in state <paramref name="estado"/> whose movement is one of <paramref name="tiposMov"/> (a quoted list).</summary>
    Public Shared Function GenericBusinessLeiturasNotImportedGet(tiposMov As String, estado As Integer) As DataTable
        Return Query("LEITURASCAB", "Estado=" & estado & " AND TipoMov IN (" & tiposMov & ")", "ID")
    End Function

    Public Shared Function GenericBusinessLeiturasGet(terminal As String, dataSync As String) As DataTable
        Return Query("LEITURAS", Eq("Terminal", terminal) & " AND " & Eq("DataSync", dataSync), "NumeroLinha")
    End Function

    Public Shared Function GenericBusinessLeiturasEstadoSet(terminal As Object, dataSync As Object, estado As EstadoLeitura) As Result
        Try
            If Update("LEITURASCAB", Eq("Terminal", terminal) & " AND " & Eq("DataSync", dataSync), Sub(r) r("Estado") = CInt(estado)) = 0 Then
                Return New Result(Result.EnumResultType.Error, "Leitura " & CStr(terminal) & " / " & CStr(dataSync) & " não existe.")
            End If
            Return New Result()
        Catch ex As Exception
            Return New Result(Result.EnumResultType.Error, ex.Message)
        End Try
    End Function

#End Region

End Class

Imports quataLia
Imports velvovoKernel2022
Imports velvovoGcoConnector2022

''' <summary>
''' The library's example: quataLiaExample &lt;provider&gt; &lt;settings file&gt;. The settings file has one
''' "Property=value" line for each IDataProvider property to set (DataSource, BDServer, ExtraParam01 ...)
''' and one "Equivalencia=rule" line for each equivalence rule, in order. It runs the host's loop
''' (as isiTellelioImp does) and prints each document created, or the error and the cancel result.
''' </summary>
Public Module Program

    ''' <summary>
    ''' Reads a provider name and a settings file path from the command line, then Run configures
    ''' that provider and drives each listed document through the host's steps in order: mark in
    ''' processing, load, pre-process, import, post-process, then mark processed. A failure in any
    ''' step after loading prints the message and asks the provider to cancel that document. Main
    ''' returns 1 only when fewer than two arguments are given; an unknown provider name makes
    ''' Enum.Parse throw instead.
    ''' </summary>
    Public Function Main(args As String()) As Integer
        Console.OutputEncoding = New Text.UTF8Encoding(False)
        If args.Length < 2 Then
            Console.WriteLine("Uso: quataLiaExample <" & String.Join("|", [Enum].GetNames(GetType(Importer.CustumerProviders))) & "> <ficheiro de parâmetros>")
            Return 1
        End If
        ' The provider name is matched ignoring case, so "dtmeldenocontrol" and "DTMeldenoControl"
        ' both parse.
        Run(CType([Enum].Parse(GetType(Importer.CustumerProviders), args(0), True), Importer.CustumerProviders), args(1), Console.Out)
        Return 0
    End Function

    Public Sub Run(providerName As Importer.CustumerProviders, settingsFile As String, output As TextWriter)
        Dim importer As New Importer
        Dim provider As IDataProvider = importer.Create(providerName)
        ' The rule list starts with an empty entry, because DocumentosEquivalencias skips element
        ' 0 and reads rules from index 1 on.
        Dim rules As New List(Of String) From {""}
        For Each line As String In File.ReadAllLines(settingsFile)
            Dim pos As Integer = line.IndexOf("="c)
            ' Skips lines with no "=", lines that start with "=", and lines that start with "#".
            If pos <= 0 OrElse line.StartsWith("#") Then Continue For
            Dim name As String = line.Substring(0, pos).Trim()
            If name.Equals("Equivalencia", StringComparison.OrdinalIgnoreCase) Then
                rules.Add(line.Substring(pos + 1).Trim())
            Else
                ' Late-bound property set: "BDServer = srv1" assigns "srv1" to BDServer, and a
                ' name the provider lacks throws.
                CallByName(provider, name, CallType.Let, line.Substring(pos + 1).Trim())
            End If
        Next
        ' Rules are assigned only after the whole file is read, so they keep file order wherever
        ' they appear among the other lines.
        provider.DocumentosEquivalencias = rules.ToArray()

        Dim res As Result = provider.ConnectionsOpen()
        If res.Tipo <> Result.EnumResultType.Ok Then
            output.WriteLine("Erro ao estabelecer ligações. " & res.Mensagem)
        Else
            ' DTMeldenoControl rebuilds this list on every read, so it is read once and kept.
            Dim docs As DataTable = provider.DocumentosParaImportar
            output.WriteLine("Importação de " & docs.Rows.Count & " documentos.")
            For Each row As DataRow In docs.Rows
                Dim id As String = row("Id").ToString()
                res = provider.DocumentoEmProcessamento(id)
                If res.Tipo <> Result.EnumResultType.Ok Then
                    output.WriteLine("Erro: " & res.Mensagem)
                    Continue For
                End If
                Dim doc As VelvovoDocComercial = provider.DocumentoParaImportar(id)
                ' Each step runs only while the previous one left doc.Res at Ok.
                If doc.Res.Tipo = Result.EnumResultType.Ok Then provider.DocumentoPreProcessar(doc)
                If doc.Res.Tipo = Result.EnumResultType.Ok Then provider.DocumentoImportar(doc)
                If doc.Res.Tipo = Result.EnumResultType.Ok Then provider.DocumentoPosProcessar(doc)
                If doc.Res.Tipo = Result.EnumResultType.Ok Then
                    provider.DocumentoProcessado(id)
                    output.WriteLine("Documento: " & doc.Header.TipoDocumento & "/" & doc.Header.Serie & "/" & doc.Header.NossoNoDocumento)
                Else
                    output.WriteLine("Erro: " & doc.Res.Mensagem)
                    res = provider.DocumentoCancelarProcessamento(doc)
                    output.WriteLine("Cancelamento: " & If(res.Tipo = Result.EnumResultType.Ok, "ok", res.Mensagem))
                End If
            Next
        End If
        ' Close runs even when ConnectionsOpen failed.
        provider.ConnectionsClose()
        importer.Dispose(provider)
    End Sub
End Module

' Stand-in for the maker's velvovoGcoConnector2022 library (see README): the ERP engine's session.
' The ERP is a host program and is not rebuilt; a session only checks that a company and a login are given.
Imports velvovoKernel2022

Public Class BaseXGCOApi

    Public Enum VersoesGestaoEmpresarial
        ver100
        FuncionalidadesSimples
        VelvovoGestao
        PRI2020
        PRM2022
        PRMV10
        PrimaveraBSS900
        VERSAO_2016
        VSG2012R2
        XgcOne
        ERPGO
    End Enum

    Public Enum NextOrigemDocumento
        DocumentoGerado
        Pessoal
        Lancamento
        Outros
        Importacao
        OutraAplicacao
        Compras
        Manual
        RemoteUI
    End Enum

    Public Enum NextIVAIncluido
        Desconhecido
    End Enum

    Public Property VersaoGestaoEmpresarial As VersoesGestaoEmpresarial

    Public Function Inicializar(percWin As String, percLog As String, empresa As String, login As String, password As String, loginAlt As String, passwordAlt As String) As Result
        If empresa = "" Then Return New Result(Result.EnumResultType.Error, "Empresa não definida.")
        If login = "" Then Return New Result(Result.EnumResultType.Error, "Login não definido.")
        Return New Result()
    End Function

    ''' <summary>Ends the session; the stand-in holds nothing to release.</summary>
    Public Sub Terminar()
    End Sub
End Class

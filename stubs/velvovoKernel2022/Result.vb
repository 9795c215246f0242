' Stand-in for the maker's velvovoKernel2022 library (see README): written from its callers only.
''' <summary>
''' Outcome of an operation: a type (success or error) and a message. Each caller uses its own
''' spelling of the two values, so every spelling is a member with the same value.
''' </summary>
Public Class Result

    Public Enum EnumResultType
        Ok = 0
        Sucesso = 0
        Sucess = 0
        Success = 0
        resultOK = 0
        [Error] = 1
        Erro = 1
        Falha = 1
        tipoErro = 1
        Err = 1
        Cliente_Not_Exists = 2
    End Enum

    Public Property Tipo As EnumResultType = EnumResultType.Ok
    Public Property Mensagem As String = ""
    Public Property Erro As String = ""

    Public Sub New()
    End Sub

    Public Sub New(tipo As EnumResultType, mensagem As String)
        Me.Tipo = tipo
        Me.Mensagem = mensagem
    End Sub
End Class

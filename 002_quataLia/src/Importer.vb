''' <summary>Creates the provider of each customer, as the importer programs ask for it.</summary>
Public Class Importer

    Public Enum CustumerProviders
        Tellelio
        CaltaVoEncMatPrima
        DraroFen
        Empty
        GenericVendasBusiness
        MeldenoControl
        MeldenoSaft
        PelletraInventario
        QuavivoVendas
        RondaEncFromPrimavera
        SolmeZoCompras
        VelvovoMobileBusiness
    End Enum

    Public Function Create(provider As CustumerProviders) As IDataProvider
        Select Case provider
            Case CustumerProviders.Empty
                Return New DTEmpty
        End Select
        Throw New ArgumentException("Fornecedor de dados desconhecido: " & provider.ToString())
    End Function

    ''' <summary>Lets go of a provider that Create returned.</summary>
    Public Sub Dispose(ByRef provider As IDataProvider)
        provider = Nothing
    End Sub
End Class

''' <summary>Creates the provider of each customer, as the importer programs ask for it.</summary>
Public Class Importer

    ''' <summary>
    ''' Each member is matched by a Case in Create; a member added without a Case makes Create
    ''' throw.
    ''' </summary>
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

    ''' <summary>
    ''' Returns a new provider on every call; nothing is cached here.
    ''' </summary>
    Public Function Create(provider As CustumerProviders) As IDataProvider
        Select Case provider
            Case CustumerProviders.Tellelio
                Return New DTTellelio
            Case CustumerProviders.CaltaVoEncMatPrima
                Return New DTCaltaVoEncMatPrima
            Case CustumerProviders.DraroFen
                Return New DTDraroFen
            Case CustumerProviders.Empty
                Return New DTEmpty
            Case CustumerProviders.GenericVendasBusiness
                Return New DTGenericVendasBusiness
            Case CustumerProviders.MeldenoControl
                Return New DTMeldenoControl
            Case CustumerProviders.MeldenoSaft
                Return New DTMeldenoSaft
            Case CustumerProviders.PelletraInventario
                Return New DTPelletraInventario
            Case CustumerProviders.QuavivoVendas
                Return New DTQuavivoVendas
            Case CustumerProviders.RondaEncFromPrimavera
                Return New DTRondaEncFromPrimavera
            Case CustumerProviders.SolmeZoCompras
                Return New DTSolmeZoCompras
            Case CustumerProviders.VelvovoMobileBusiness
                Return New DTVelvovoMobileBusiness
        End Select
        ' Reached for any value with no Case, such as a CustumerProviders cast from 99, which the
        ' message shows as 99.
        Throw New ArgumentException("Fornecedor de dados desconhecido: " & provider.ToString())
    End Function

    ''' <summary>Lets go of a provider that Create returned.</summary>
    Public Sub Dispose(ByRef provider As IDataProvider)
        ' Only the caller's variable is set to Nothing, through ByRef; nothing is called on the
        ' provider, so running ConnectionsClose is left to the caller.
        provider = Nothing
    End Sub
End Class

Imports quataLia
Imports velvovoKernel2022

Public Class EmptyTests

    <Fact>
    Public Sub SysLogWritesToTheSystemLog()
        Dim folder As String = NewFolder()
        ' The log is written under the database server folder, so pointing mDbServer at a fresh
        ' folder lets the test read Sistema.log and find the message prefixed with the provider
        ' name.
        velvovoGcoConnector2022.GcHlpDb.mDbServer = folder
        Dim provider As IDataProvider = New Importer().Create(Importer.CustumerProviders.Empty)

        provider.SysLog("Sem fornecedor de dados.", Logger.LogEntryType.Warning)

        Assert.Contains("Empty: Sem fornecedor de dados.", File.ReadAllText(Path.Combine(folder, "Sistema.log")))
    End Sub
End Class

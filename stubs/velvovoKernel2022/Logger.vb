' Stand-in for the maker's velvovoKernel2022 library (see README): written from its callers only.
Imports System.Data.Common
Imports System.IO

''' <summary>
''' System log of a provider. Each entry is appended, with date, type and source, to the plain
''' text file "Sistema.log" (the category) in the Data Source folder of the connection string.
''' </summary>
Public Class Logger

    Public Enum LogEntryType
        Information = 0
        Warning = 1
        [Error] = 2
    End Enum

    Private mFile As String
    Private mSource As String

    Public Sub New(connectionString As String, source As String, category As String)
        Dim csb As New DbConnectionStringBuilder()
        csb.ConnectionString = connectionString
        Dim folder As String = ""
        If csb.ContainsKey("Data Source") Then folder = CStr(csb("Data Source"))
        mFile = Path.Combine(folder, category & ".log")
        mSource = source
    End Sub

    Public Sub WriteEntry(texto As String, tipo As LogEntryType, flag As Boolean)
        File.AppendAllText(mFile, Format(Now, "dd-MM-yyyy HH:mm:ss") & " " & tipo.ToString() & " " & mSource & ": " & texto & vbCrLf)
    End Sub
End Class

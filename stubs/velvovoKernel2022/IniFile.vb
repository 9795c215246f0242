' Stand-in for the maker's velvovoKernel2022 library (see README): written from its callers only.
Imports System.IO
Imports System.Text

''' <summary>
''' Reads a UTF-8 INI file. Sections and keys match without regard to case, as Windows INI
''' files do.
''' </summary>
Public Class IniFile

    Private mLines As String()

    Public Sub New(fileName As String)
        mLines = File.ReadAllLines(fileName, Encoding.UTF8)
    End Sub

    ''' <summary>The value of key= in [section], or "" when either is absent.</summary>
    Public Function Read(key As String, section As String) As String
        Dim inSection As Boolean = False
        For Each raw As String In mLines
            Dim line As String = raw.Trim()
            If line.StartsWith("[") AndAlso line.EndsWith("]") Then
                inSection = String.Equals(line.Substring(1, line.Length - 2).Trim(), section, StringComparison.OrdinalIgnoreCase)
            ElseIf inSection AndAlso line.Contains("=") Then
                Dim pos As Integer = line.IndexOf("="c)
                If String.Equals(line.Substring(0, pos).Trim(), key, StringComparison.OrdinalIgnoreCase) Then
                    Return line.Substring(pos + 1).Trim()
                End If
            End If
        Next
        Return ""
    End Function
End Class

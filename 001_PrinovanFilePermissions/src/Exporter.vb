Imports System.IO
Imports System.Net
Imports System.Text

''' <summary>
''' Writes report results to a file, with the chosen columns in the order given.
''' </summary>
Public Class Exporter

    ''' <summary>
    ''' XLSX has no writer; exporting to it throws.
    ''' </summary>
    Public Enum ExportFormat
        CSV
        HTML
        XLSX
    End Enum

    ''' <summary>
    ''' Throws on failure. Append applies to CSV only: the rows go to the end of an existing file,
    ''' and the header is written only when the file is new. Directories are listed in the HTML page.
    ''' </summary>
    Public Shared Sub ExportResults(ByVal FilePath As String, ByVal Columns As List(Of ExportColumn), ByVal Results As List(Of FileResult),
                                    ByVal Format As ExportFormat, ByVal Append As Boolean, ByVal Directories As List(Of String))
        Select Case Format
            Case ExportFormat.CSV
                WriteCsv(FilePath, Columns, Results, Append)
            Case ExportFormat.HTML
                WriteHtml(FilePath, Columns, Results, Directories)
            Case Else
                Throw New NotSupportedException("Exporting to " & Format.ToString & " is not supported")
        End Select
    End Sub

    Private Shared Sub WriteCsv(ByVal FilePath As String, ByVal Columns As List(Of ExportColumn), ByVal Results As List(Of FileResult), ByVal Append As Boolean)
        Dim WriteHeader As Boolean = Not (Append AndAlso File.Exists(FilePath))
        Using sw As New StreamWriter(FilePath, Append, Encoding.UTF8)
            If WriteHeader Then
                sw.WriteLine(String.Join(",", Columns.Select(Function(c) CsvField(c.ToString))))
            End If
            For Each Result In Results
                sw.WriteLine(String.Join(",", Columns.Select(Function(c) CsvField(GetValue(c, Result)))))
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Every field is quoted, with embedded quotes doubled.
    ''' </summary>
    Private Shared Function CsvField(ByVal Value As String) As String
        Return """" & Value.Replace("""", """""") & """"
    End Function

    Private Shared Sub WriteHtml(ByVal FilePath As String, ByVal Columns As List(Of ExportColumn), ByVal Results As List(Of FileResult), ByVal Directories As List(Of String))
        Dim Page As New StringBuilder
        Page.AppendLine("<!DOCTYPE html>")
        Page.AppendLine("<html><head><meta charset=""utf-8""><title>File Permissions Report</title></head><body>")
        Page.AppendLine("<h1>File Permissions Report</h1>")
        If Directories IsNot Nothing AndAlso Directories.Count > 0 Then
            Page.AppendLine("<h2>Directories</h2><ul>")
            For Each DirPath In Directories
                Page.AppendLine("<li>" & WebUtility.HtmlEncode(DirPath) & "</li>")
            Next
            Page.AppendLine("</ul>")
        End If
        Page.AppendLine("<table border=""1"">")
        Page.AppendLine("<tr>" & String.Concat(Columns.Select(Function(c) "<th>" & WebUtility.HtmlEncode(c.ToString) & "</th>")) & "</tr>")
        For Each Result In Results
            Page.AppendLine("<tr>" & String.Concat(Columns.Select(Function(c) "<td>" & WebUtility.HtmlEncode(GetValue(c, Result)) & "</td>")) & "</tr>")
        Next
        Page.AppendLine("</table></body></html>")
        File.WriteAllText(FilePath, Page.ToString, Encoding.UTF8)
    End Sub

    ''' <summary>
    ''' The values that the results grid shows for each column.
    ''' </summary>
    Private Shared Function GetValue(ByVal Column As ExportColumn, ByVal Result As FileResult) As String
        Select Case Column.ColType
            Case ExportColumn.ColumnType.Path
                Return If(Result.Path, String.Empty)
            Case ExportColumn.ColumnType.AccessStatus
                Return FilePermissionReporter.GetFriendlyDescriptionForResultReason(Result.ResultReason)
            Case ExportColumn.ColumnType.Owner
                Return If(Result.Owner, String.Empty)
            Case ExportColumn.ColumnType.ShareStatus
                Return Result.InheritsPermissions.ToString
            Case ExportColumn.ColumnType.CreatedDate
                Return Result.Created.ToString
            Case Else
                Return Result.LastModified.ToString
        End Select
    End Function

End Class

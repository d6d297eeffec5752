Imports System.IO
Imports Xunit

''' <summary>
''' xUnit builds a new instance for each test and disposes it afterwards, so each test writes into
''' its own TempTree, which is then deleted.
''' </summary>
Public Class ExporterTests
    Implements IDisposable

    Private ReadOnly _Tree As New TempTree
    ''' <summary>
    ''' The single result's path holds a double quote, angle brackets and an ampersand. The same
    ''' data therefore exercises both CSV quote doubling and HTML encoding.
    ''' </summary>
    Private ReadOnly _Results As New List(Of FileResult) From {
        New FileResult With {.Path = "C:\a ""quoted"" <b>&.txt", .Owner = "DOMAIN\user", .InheritsPermissions = False,
                             .ResultReason = FilePermissionReporter.ResultReasonType.DoesNotInherit,
                             .Created = New Date(2020, 1, 2), .LastModified = New Date(2021, 3, 4)}}

    Private Shared Function Columns(ParamArray Types As ExportColumn.ColumnType()) As List(Of ExportColumn)
        Return Types.Select(Function(t) New ExportColumn(t)).ToList
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        _Tree.Dispose()
    End Sub

    <Fact>
    Public Sub CsvQuotesEveryFieldInColumnOrderAndAppendsWithoutASecondHeader()
        Dim FilePath = Path.Combine(_Tree.Root, "out.csv")
        ' These columns are in a different order from the enum, which shows that the output
        ' follows the list order rather than the enum order.
        Dim Cols = Columns(ExportColumn.ColumnType.Owner, ExportColumn.ColumnType.Path, ExportColumn.ColumnType.AccessStatus,
                           ExportColumn.ColumnType.ShareStatus, ExportColumn.ColumnType.CreatedDate, ExportColumn.ColumnType.LastModifiedDate)
        Dim Header = """Owner"",""Path"",""Access Status"",""Inherits Permissions"",""Date Created"",""Date Modified"""
        ' The expected dates use Date.ToString at test time, so they follow the same culture that
        ' the exporter uses. The path's embedded quotes appear doubled inside a quoted field.
        Dim Row = """DOMAIN\user"",""C:\a """"quoted"""" <b>&.txt"",""File does not inherit permissions"",""False"",""" &
                  New Date(2020, 1, 2).ToString & """,""" & New Date(2021, 3, 4).ToString & """"

        ' Both calls pass Append True. The first creates the file and writes the header because
        ' the file does not exist yet. The second sees the file and adds only a row, giving
        ' header, row, row.
        Exporter.ExportResults(FilePath, Cols, _Results, Exporter.ExportFormat.CSV, True, Nothing)
        Exporter.ExportResults(FilePath, Cols, _Results, Exporter.ExportFormat.CSV, True, Nothing)
        Assert.Equal({Header, Row, Row}, File.ReadAllLines(FilePath))
        Assert.Equal({&HEF, &HBB, &HBF}, File.ReadAllBytes(FilePath).Take(3).Select(Function(b) CInt(b)))

        ' Without Append the file is written anew.
        Exporter.ExportResults(FilePath, Cols, _Results, Exporter.ExportFormat.CSV, False, Nothing)
        ' With Append False the file is replaced, so it holds exactly one header and one row.
        Assert.Equal({Header, Row}, File.ReadAllLines(FilePath))
    End Sub

    <Fact>
    Public Sub HtmlListsTheDirectoriesAndEncodesValues()
        Dim FilePath = Path.Combine(_Tree.Root, "out.html")

        Exporter.ExportResults(FilePath, Columns(ExportColumn.ColumnType.Path, ExportColumn.ColumnType.Owner), _Results,
                               Exporter.ExportFormat.HTML, False, New List(Of String) From {"C:\Data & Co"})

        Dim Page = File.ReadAllText(FilePath)
        Assert.Contains("<li>C:\Data &amp; Co</li>", Page)
        ' The header cells come out in list order, Path before Owner, with each name HTML-encoded.
        Assert.Contains("<tr><th>Path</th><th>Owner</th></tr>", Page)
        Assert.Contains("<tr><td>C:\a &quot;quoted&quot; &lt;b&gt;&amp;.txt</td><td>DOMAIN\user</td></tr>", Page)
    End Sub

    <Fact>
    Public Sub ExportFailuresThrow()
        Dim Cols = Columns(ExportColumn.ColumnType.Path)
        ' The "missing" folder is never created, so opening the writer fails with an IOException
        ' subtype. ThrowsAny accepts that derived type.
        Assert.ThrowsAny(Of IOException)(Sub() Exporter.ExportResults(Path.Combine(_Tree.Root, "missing", "out.csv"), Cols, _Results, Exporter.ExportFormat.CSV, False, Nothing))
        ' XLSX falls to Case Else and throws before any file is opened.
        Assert.Throws(Of NotSupportedException)(Sub() Exporter.ExportResults(Path.Combine(_Tree.Root, "out.xlsx"), Cols, _Results, Exporter.ExportFormat.XLSX, False, Nothing))
    End Sub

End Class

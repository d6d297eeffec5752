Imports Prinovan.FilePermissions

''' <summary>
''' Reports on the folders given and exports the results with every column:
''' Example OUTPUT.csv|OUTPUT.html FOLDER [FOLDER ...]
''' </summary>
Module Program

    ''' <summary>
    ''' Main returns 2 and prints the usage line when fewer than two arguments are given, because
    ''' the first argument is the output file and at least one folder must follow it. It returns 0
    ''' only after the export call has finished without throwing.
    ''' </summary>
    Function Main(Args As String()) As Integer
        If Args.Length < 2 Then
            Console.Error.WriteLine("Usage: Example OUTPUT.csv|OUTPUT.html FOLDER [FOLDER ...]")
            Return 2
        End If

        ' Skip(1) drops the output path, so every remaining argument is treated as a folder. The
        ' same list is scanned and then passed to the export, where the HTML page lists it.
        Dim Folders As List(Of String) = Args.Skip(1).ToList
        Dim Results As New List(Of FileResult)
        Dim Reporter As New FilePermissionReporter
        ' Informational messages are switched on so that progress is printed as well as errors.
        ' Owners are requested so that Result.Owner has a value to print and export.
        Reporter.Settings.RaiseInformationalEvents = True
        Reporter.Settings.GetOwners = True
        AddHandler Reporter.DirectoryUpdate, Sub(Dir) Console.WriteLine("Directory: " & Dir)
        AddHandler Reporter.InformationalUpdate, Sub(Time, Details, IsError) Console.WriteLine(If(IsError, "Error: ", "Info: ") & Details)
        ' Results is read only after StartReport returns, so the export contains exactly the
        ' results raised during that call.
        AddHandler Reporter.ResultFound,
            Sub(Result)
                Results.Add(Result)
                Console.WriteLine("Result: " & Result.Path & " | " & FilePermissionReporter.GetFriendlyDescriptionForResultReason(Result.ResultReason) & " | " & Result.Owner)
            End Sub
        Reporter.StartReport(Folders)

        ' The extension check ignores case, so "out.HTML" gives HTML. Any other name, for example
        ' "out.txt", gives CSV.
        Dim Format As Exporter.ExportFormat = If(Args(0).EndsWith(".html", StringComparison.OrdinalIgnoreCase), Exporter.ExportFormat.HTML, Exporter.ExportFormat.CSV)
        ' Every ColumnType is included, in declaration order: Path, AccessStatus, Owner,
        ' ShareStatus, CreatedDate, LastModifiedDate.
        Dim Columns As List(Of ExportColumn) = [Enum].GetValues(GetType(ExportColumn.ColumnType)).Cast(Of ExportColumn.ColumnType).Select(Function(t) New ExportColumn(t)).ToList
        ' Append is False, so an existing CSV is replaced and written again with its header.
        Exporter.ExportResults(Args(0), Columns, Results, Format, False, Folders)
        Console.WriteLine(Results.Count & " results exported to " & Args(0))
        Return 0
    End Function

End Module

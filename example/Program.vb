''' <summary>
''' Does the host's part: sets a dgTranslator_Plugin up for one export file, with the database dcs.db
''' and the log dcs.log in the current folder, calls Translate and prints the sample entries.
''' </summary>
Module Program
    Sub Main(args() As String)
        If args.Length = 0 Then
            Console.WriteLine("usage: dotnet run --project example -- <export.csv> [<expected.NOM> [<validation rule id>]]")
            Return
        End If
        Dim plugin As New dgTranslator_Plugin With {.OriginalFileName = args(0), .ConnString = "Data Source=dcs.db", .LogFile = "dcs.log", ._Sessionid = 1,
            ._ValidationRule_ID = If(args.Length > 2, CInt(args(2)), 0), ._ValidMeasArray = New MEASTYPE(0) {}}
        plugin.defHeader.IsNominal = 1
        If args.Length > 1 Then
            ' The expected features: the rows of a .NOM copy that an earlier nominal run wrote.
            plugin.defHeader.IsNominal = 0
            plugin._ValidMeasArray = File.ReadAllLines(args(1)).Skip(1).Select(Function(line) line.Split(","c)).Select(Function(f) New MEASTYPE With {.MeasName = f(0), .MeasDir = f(1),
                .nom = Double.Parse(f(2), CultureInfo.InvariantCulture), .ldl = Double.Parse(f(3), CultureInfo.InvariantCulture), .udl = Double.Parse(f(4), CultureInfo.InvariantCulture)}).ToArray()
        End If

        Dim samples() As Dcs_DataPullSession_ChildInfo = Nothing
        Console.WriteLine("Translate returned " & plugin.Translate(samples))
        For Each entry In If(samples, {})
            Console.WriteLine($"Status {entry.Status}, LoadType {entry.LoadType}, FeaturesRead {entry.FeaturesRead}, FeaturesLoaded {entry.FeaturesLoaded}")
            Console.WriteLine($"Matched names {entry.NumFeatureMatch} ({entry.PercentFeatureMatch:0.#} %), in proximity {entry.NumProximityMatch} ({entry.PercentProximityMatch:0.#} %), in spec {entry.NumInSpecMatch} ({entry.PercentInSpecMatch:0.#} %)")
            Console.WriteLine($"S_SequenceNumber {entry.S_SequenceNumber}, S_DateTime {entry.S_DateTime}, ReportSentMessage {entry.ReportSentMessage}")
        Next
    End Sub
End Module

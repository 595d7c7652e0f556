''' <summary>
''' Sets a dgTranslator_Plugin up as the host does and runs Translate on small export files in a
''' temporary folder, with the SQLite database and the log file there too.
''' </summary>
Public Class TranslateTests
    ''' <summary>
    ''' The header row of the export, which every test writes before its data rows; in part9, part10
    ''' and blank.csv other lines come before it.
    ''' </summary>
    Private Const Columns As String = "Element,Property,Nominal,Actual,Tol -,Tol +,Dev,Datum"
    ''' <summary>
    ''' xUnit makes a new instance of the class for each test, so each test gets its own folder,
    ''' database and log, and Count sees only rows that test loaded.
    ''' </summary>
    Private ReadOnly Folder As String = Directory.CreateTempSubdirectory("gom").FullName
    ''' <summary>
    ''' Five expected features. With four names matched, the percentages come out as 4 / 5 = 80 %,
    ''' and three rows in spec give 3 / 5 = 60 %.
    ''' </summary>
    Private ReadOnly PartFeatures() As MEASTYPE = Features("Point 1,X,10,9.5,10.5", "Point 1,Y,20,19.5,20.5", "Point 1,Z,5,4.5,5.5", "Point 1,TP,0,0,1", "Surface 3.n,n,0,-0.3,0.3")

    ''' <summary>
    ''' Writes the lines in Latin-1 into the test's folder and returns the full path, which then
    ''' serves as OriginalFileName.
    ''' </summary>
    Private Function Export(name As String, ParamArray lines() As String) As String
        Dim file = Path.Combine(Folder, name)
        System.IO.File.WriteAllLines(file, lines, Encoding.Latin1)
        Return file
    End Function

    ''' <summary>
    ''' Each row is name, direction, nominal, lower and upper limit, in that order.
    ''' </summary>
    Private Shared Function Features(ParamArray rows() As String) As MEASTYPE()
        Return rows.Select(Function(row) row.Split(","c)).Select(Function(f) New MEASTYPE With {.MeasName = f(0), .MeasDir = f(1), .nom = CDbl(f(2)), .ldl = CDbl(f(3)), .udl = CDbl(f(4))}).ToArray()
    End Function

    ''' <summary>Without expected features the file loads as nominals, as the host asks for them.</summary>
    Private Function Run(file As String, Optional expected() As MEASTYPE = Nothing, Optional rule As Integer = 0) As (Result As Integer, Entry As Dcs_DataPullSession_ChildInfo)
        ' With no expected features, the plug-in gets a one-element array whose only element is
        ' Nothing, as Program also does.
        Dim plugin As New dgTranslator_Plugin With {.OriginalFileName = file, .ConnString = "Data Source=" & Path.Combine(Folder, "dcs.db"),
            .LogFile = Path.Combine(Folder, "dcs.log"), ._Sessionid = 7, ._ValidationRule_ID = rule, ._ValidMeasArray = If(expected, New MEASTYPE(0) {})}
        plugin.defHeader.IsNominal = If(expected Is Nothing, 1, 0)
        Dim samples() As Dcs_DataPullSession_ChildInfo = Nothing
        Dim result = plugin.Translate(samples)
        ' Reads only the first entry, so Translate must have filled samples with at least one
        ' entry, even when the file fails.
        Return (result, samples(0))
    End Function

    Private Function Count(loadType As String) As Long
        Using connection As New SqliteConnection("Data Source=" & Path.Combine(Folder, "dcs.db"))
            connection.Open()
            Dim command = connection.CreateCommand()
            command.CommandText = "SELECT COUNT(*) FROM SampleData WHERE LoadType = $type"
            command.Parameters.AddWithValue("$type", loadType)
            Return CLng(command.ExecuteScalar())
        End Using
    End Function

    <Fact>
    Public Sub LoadsNominals()
        ' The surface row has an empty nominal and still loads, so three rows are read and three
        ' are loaded.
        Dim file = Export("part1.csv", Columns, "Point 1.1,X,10,10.02,-0.5,0.5,0.02,", "Point 1.1,Y,20,19.97,-0.5,0.5,-0.03,", "Surface 3.n,n,,0.1,-0.3,0.3,0.1,")
        Dim run = Me.Run(file)
        Assert.Equal(3, run.Result)
        ' The sequence number is the file name without its extension.
        Assert.Equal((1, "Nominal", 3, 3, "part1"), (run.Entry.Status, run.Entry.LoadType, run.Entry.FeaturesRead, run.Entry.FeaturesLoaded, run.Entry.S_SequenceNumber))
        Assert.Equal(System.IO.File.GetLastWriteTime(file), run.Entry.S_DateTime)
        Assert.Equal(3, Count("Nominal"))
        ' The .NOM copy holds one header line plus the three rows.
        Assert.Equal(4, System.IO.File.ReadAllLines(file & ".NOM").Length)
    End Sub

    ''' <summary>
    ''' Under rule 1 no .ACTL copy is written; under rule 2 it is.
    ''' </summary>
    <Theory, InlineData(1, False), InlineData(2, True)>
    Public Sub LoadsActualsValidatedAgainstExpectedFeatures(rule As Integer, copied As Boolean)
        ' X at 10.6 lies beyond its +0.5 tolerance, so three of the four rows are in spec.
        Dim file = Export("part2.csv", Columns, "Point 1.1,X,10,10.6,-0.5,0.5,0.6,", "Point 1.1,Y,20,19.9,-0.5,0.5,-0.1,", "Point 1.1,Z,5,5.1,-0.5,0.5,0.1,", "Surface 3.n,n,,0.1,-0.3,0.3,0.1,")
        Dim run = Me.Run(file, PartFeatures, rule)
        Assert.Equal(4, run.Result)
        Assert.Equal((1, "Actual", 4, Nothing), (run.Entry.Status, run.Entry.LoadType, run.Entry.FeaturesLoaded, run.Entry.ReportSentMessage))
        Assert.Equal((4, 4, 3), (run.Entry.NumFeatureMatch, run.Entry.NumProximityMatch, run.Entry.NumInSpecMatch))
        Assert.Equal((80.0, 80.0, 60.0), (run.Entry.PercentFeatureMatch, run.Entry.PercentProximityMatch, run.Entry.PercentInSpecMatch))
        Assert.Equal(4, Count("Actual"))
        Assert.Equal(copied, System.IO.File.Exists(file & ".ACTL"))
    End Sub

    <Fact>
    Public Sub BlocksFileWithTooFewMatchedNames()
        ' Only two of the five expected names match, so rule 2 stops the load with -2 before any
        ' database file exists.
        Dim run = Me.Run(Export("part3.csv", Columns, "Point 1.1,X,10,10,-0.5,0.5,0,", "Point 1.1,Y,20,20,-0.5,0.5,0,", "Hole 9.1,X,1,1,-0.5,0.5,0,"), PartFeatures, 2)
        Assert.Equal(-2, run.Result)
        Assert.Equal(-2, run.Entry.Status)
        Assert.Contains("Failed MeasName Validation", run.Entry.ReportSentMessage)
        Assert.False(System.IO.File.Exists(Path.Combine(Folder, "dcs.db")))
    End Sub

    <Fact>
    Public Sub WritesStatusLog()
        Run(Export("part4.csv", Columns, "Point 1.1,X,10,10,-0.5,0.5,0,"))
        Assert.Contains("DCSTRANS_GOM_Scanbox;v.1.0.4", System.IO.File.ReadAllText(Path.Combine(Folder, "dcs.log")))
    End Sub

    <Fact>
    Public Sub LoadsFileFailingProximityWithItsMessage()
        ' Deviations of 40 on X and Y leave two of the four rows in proximity. The file still
        ' loads with status 1, and the message records the failure.
        Dim run = Me.Run(Export("part5.csv", Columns, "Point 1.1,X,10,50,-0.5,0.5,40,", "Point 1.1,Y,20,60,-0.5,0.5,40,", "Point 1.1,Z,5,5,-0.5,0.5,0,", "Surface 3.n,n,,0.1,-0.3,0.3,0.1,"), PartFeatures)
        Assert.Equal((4, 1, 2), (run.Result, run.Entry.Status, run.Entry.NumProximityMatch))
        Assert.Contains("Failed Proximity Validation", run.Entry.ReportSentMessage)
        Assert.Equal(4, Count("Actual"))
    End Sub

    <Fact>
    Public Sub FlagsSameSampleLoadedAgain()
        ' The xyz row counts as Point 1 TP, so four names match.
        Dim file = Export("part6.csv", Columns, "Point 1.1,X,10,10,-0.5,0.5,0,", "Point 1.1,Y,20,20,-0.5,0.5,0,", "Point 1.1,Z,5,5,-0.5,0.5,0,", "Point 1.1,xyz,,0,,1,0,")
        Run(file, PartFeatures)
        Dim again = Run(file, PartFeatures)
        ' A repeated actual load inserts nothing and returns status 0 with a duplicate message. A
        ' repeated nominal load also inserts nothing, but keeps status 1 and sets no message.
        Assert.Equal((0, 0), (again.Result, again.Entry.Status))
        Assert.Contains("Possible duplicate file", again.Entry.ReportSentMessage)
        Assert.Equal(4, Count("Actual"))
        Run(file)
        Dim nominalAgain = Run(file)
        Assert.Equal((0, 1, Nothing), (nominalAgain.Result, nominalAgain.Entry.Status, nominalAgain.Entry.ReportSentMessage))
        Assert.Equal(4, Count("Nominal"))
    End Sub

    <Fact>
    Public Sub FlagsFileThatCannotBeRead()
        ' Both a missing file and one whose first line is blank give result 0, status -9 and a
        ' message that starts with the path.
        For Each file In {Path.Combine(Folder, "missing.csv"), Export("blank.csv", "", Columns, "Point 1.1,X,10,10,-0.5,0.5,0,")}
            Dim run = Me.Run(file)
            Assert.Equal((0, -9), (run.Result, run.Entry.Status))
            Assert.StartsWith("File could not be read:" & file, run.Entry.ReportSentMessage)
        Next
    End Sub

    <Fact>
    Public Sub GathersXyzNominalsOntoEveryRowOfTheirElement()
        ' Each row carries its element's X, Y and Z nominals, with 0 where the element has no such
        ' row. B gets xnom 1 and ynom 2 but znom 0. In each row, ldl, udl and actl equal the
        ' nominal, and the ".1" suffix is dropped.
        Dim file = Export("part7.csv", Columns, "B.1,X,1,1,0,0,0,", "A.1,Z,3,3,0,0,0,", "B.1,Y,2,2,0,0,0,", "A.1,X,4,4,0,0,0,")
        Run(file)
        Assert.Equal({"MeasName,MeasDir,nom,ldl,udl,actl,xnom,ynom,znom", "B,X,1,1,1,1,1,2,0", "A,Z,3,3,3,3,4,0,3", "B,Y,2,2,2,2,1,2,0", "A,X,4,4,4,4,4,0,3"}, System.IO.File.ReadAllLines(file & ".NOM"))
    End Sub

    <Fact>
    Public Sub DropsDiameterRowsAndKeepsVectorNames()
        ' The Ø row and the three-field row are dropped. The n and t rows get nominal 0 and keep
        ' their tolerances. The xyz row becomes Point 1 TP with ldl 0 and udl 1.
        Dim file = Export("part8.csv", Columns, "Hole 2.1,Ø,8,8.05,-0.1,0.1,0.05,", "Surface 3.n,n,5,0.1,-0.3,0.3,0.1,", "Surface 3.t,t,5,0.2,-0.3,0.3,0.2,", "Point 1.1,xyz,7,0.4,,1,0.4,", "Short,X,1")
        Assert.Equal(3, Run(file).Entry.FeaturesRead)
        Assert.Equal({"MeasName,MeasDir,nom,ldl,udl,actl,xnom,ynom,znom", "Surface 3.n,n,0,-0.3,0.3,0.1,0,0,0", "Surface 3.t,t,0,-0.3,0.3,0.2,0,0,0", "Point 1,TP,0,0,1,0.4,0,0,0"}, System.IO.File.ReadAllLines(file & ".NOM"))
    End Sub

    <Fact>
    Public Sub TakesSampleDateFromTimestampLineOrLongFirstField()
        ' 12_21_15_08_16_PM is read as month, day, year, hour, minute, AM/PM, giving 2015-12-21
        ' 20:16. A dated first field, 03\04\16 12:05 AM, takes precedence and gives 2016-03-04
        ' 00:05.
        Dim stamped = Export("part9.csv", "Timestamp,12_21_15_08_16_PM,", Columns, "Point 1.1,X,10,10,-0.5,0.5,0,")
        Assert.Equal(New DateTime(2015, 12, 21, 20, 16, 0), Run(stamped).Entry.S_DateTime)
        Dim dated = Export("part10.csv", "Timestamp,12_21_15_08_16_PM,", "03\04\16 12:05 AM,,", Columns, "Point 1.1,X,10,10,-0.5,0.5,0,")
        Assert.Equal(New DateTime(2016, 3, 4, 0, 5, 0), Run(dated).Entry.S_DateTime)
    End Sub
End Class

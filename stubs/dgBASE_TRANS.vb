' Stand-in for the host's library dgBASE_TRANS, which is not to be had: the base class of a
' translator plug-in, with what the host sets before it calls Translate and the services the
' plug-in calls. It loads into SQLite through Microsoft.Data.Sqlite.
Namespace dgBASE_TRANS

    ''' <summary>The file header the host hands the translator.</summary>
    Public Class HEADERTYPE
        Public IsNominal As Integer
        Public defSINGLEOUTFILE As Integer
    End Class

    Public MustInherit Class dgBASE_TRANS_Plugin
        Public defHeader As New HEADERTYPE
        Public OriginalFileName As String
        Public _ValidMeasArray() As MEASTYPE
        Public ConnString As String
        Public LogFile As String
        Public _Sessionid As Integer
        Public _ValidationRule_ID As Integer

        Public MustOverride Function Translate(ByRef SampleArray() As Dcs_DataPullSession_ChildInfo) As Integer

        ''' <summary>The header under its other name.</summary>
        Public ReadOnly Property _HeaderRec As HEADERTYPE
            Get
                Return defHeader
            End Get
        End Property

        ''' <summary>The file under its other names.</summary>
        Public ReadOnly Property FileName As String
            Get
                Return OriginalFileName
            End Get
        End Property

        Public ReadOnly Property _strOrigFileName As String
            Get
                Return OriginalFileName
            End Get
        End Property

        ''' <summary>Appends a line (time, level, text) to the log file.</summary>
        Public Sub AddStatusLog(Text As String, LogFileName As String, Level As Integer)
            File.AppendAllText(LogFileName, DateTime.Now.ToString("s") & vbTab & Level & vbTab & Text & Environment.NewLine)
        End Sub

        ''' <summary>
        ''' Loads the sample's rows into the database that ConnectionString names, and returns how
        ''' many it inserted: none when the same sample (sequence number, date and load type) is
        ''' there already.
        ''' </summary>
        Public Function ExportData(SampleArray() As Dcs_DataPullSession_ChildInfo, dcsDataArray() As MEASTYPE, SequenceNumber As String, SampleDateTime As String, Header As HEADERTYPE, LogFileName As String, SourceFile As String, ConnectionString As String, SingleOutFile As Boolean) As Integer
            Using conn As New SqliteConnection(ConnectionString)
                conn.Open()
                Dim cmd = conn.CreateCommand()
                cmd.CommandText = "CREATE TABLE IF NOT EXISTS SampleData (SequenceNumber TEXT, SampleDateTime TEXT, LoadType TEXT, MeasName TEXT, MeasDir TEXT, nom REAL, ldl REAL, udl REAL, actl REAL, xnom REAL, ynom REAL, znom REAL)"
                cmd.ExecuteNonQuery()
                cmd.Parameters.AddWithValue("$seq", SequenceNumber)
                cmd.Parameters.AddWithValue("$date", SampleDateTime)
                cmd.Parameters.AddWithValue("$type", SampleArray(SampleArray.Length - 1).LoadType)
                cmd.CommandText = "SELECT COUNT(*) FROM SampleData WHERE SequenceNumber = $seq AND SampleDateTime = $date AND LoadType = $type"
                If CLng(cmd.ExecuteScalar()) > 0 Then Return 0

                cmd.CommandText = "INSERT INTO SampleData VALUES ($seq, $date, $type, $v0, $v1, $v2, $v3, $v4, $v5, $v6, $v7, $v8)"
                For i = 0 To 8
                    cmd.Parameters.AddWithValue("$v" & i, DBNull.Value)
                Next
                Using transaction = conn.BeginTransaction()
                    cmd.Transaction = transaction
                    For Each meas In dcsDataArray
                        Dim values() As Object = {meas.MeasName, meas.MeasDir, meas.nom, meas.ldl, meas.udl, meas.actl, meas.xnom, meas.ynom, meas.znom}
                        For i = 0 To 8
                            cmd.Parameters("$v" & i).Value = values(i)
                        Next
                        cmd.ExecuteNonQuery()
                    Next
                    transaction.Commit()
                End Using
                Return dcsDataArray.Length
            End Using
        End Function

        ''' <summary>Writes the sample's rows to OutFile as CSV: a header line, then one line a row.</summary>
        Public Sub ExportData_DB2CSV(SampleArray() As Dcs_DataPullSession_ChildInfo, dcsDataArray() As MEASTYPE, SequenceNumber As String, SampleDateTime As String, Header As HEADERTYPE, LogFileName As String, SourceFile As String, OutFile As String)
            Dim lines As New List(Of String) From {"MeasName,MeasDir,nom,ldl,udl,actl,xnom,ynom,znom"}
            For Each meas In dcsDataArray
                lines.Add(String.Format(CultureInfo.InvariantCulture, "{0},{1},{2},{3},{4},{5},{6},{7},{8}", meas.MeasName, meas.MeasDir, meas.nom, meas.ldl, meas.udl, meas.actl, meas.xnom, meas.ynom, meas.znom))
            Next
            File.WriteAllLines(OutFile, lines)
        End Sub
    End Class

End Namespace

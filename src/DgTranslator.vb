' Translates a comma-separated GOM inspection export into one session child record and a
' measurement list for the plugin host. Translate hands off to dgTranslate. dgTranslate reads
' optional preamble lines for a capture time, finds columns from the row that starts with Element,
' and turns each data row into a measurement. It fills each row's X/Y/Z nominals from rows of the
' same name by sorting on name and then sorting back into file order. The measurements are checked
' against the inherited reference list, stored through the inherited ExportData, and optionally
' written to CSV, while Convert2Dbl supplies defaults for empty or unparsable numbers.
Imports PluginInterface
Imports System.IO
Imports ErrorsAndEvents
Imports ErrorsAndEvents.Dcs_DataPullSessionInfo
Imports System.Text
Imports dgBASE_TRANS
Public Class dgTranslator_Plugin : Inherits dgBASE_TRANS_Plugin
    'Translator for GOM (Facilities propiertary format)
    Private dblNULLVALUE As Double = 9.9999999E+07
    Public Overrides Function Translate(ByRef SampleArray() As Dcs_DataPullSession_ChildInfo) As Integer
        Return dgTranslate(SampleArray)
    End Function

''' <summary>
''' Carries the 1-based read order in Index so the list can be sorted by name to gather nominals and
''' then sorted back into file order. Index values are unique, which makes the second sort
''' deterministic.
''' </summary>
Private Class meas_with_index
    Inherits MEASTYPE
    Public Index As Integer

End Class
Private Function dgTranslate(ByRef SampleArray() As Dcs_DataPullSession_ChildInfo) As Integer
    Dim tmp_array As ArrayList, tmp_nom_array As ArrayList, tmp_act_array As ArrayList
    Dim HeadRecord() As String, hdcnt As Integer, InFileArray() As String
    Dim colidx_date As Integer, colidx_feat As Integer, colidx_actual As Integer
    Dim colidx_elem As Integer, colidx_nominal As Integer, colidx_alarm As Integer, colidx_tol_p As Integer, colidx_tol_m As Integer
    Dim DelimChar As Char
    Dim file_DateTime As DateTime
    Dim SampleDataArray As List(Of meas_with_index)
    Dim xnom, ynom, znom As Double
    Dim intSampleCnt As Integer
    Dim IsNominal As Boolean
    Dim dcsDataArray() As MEASTYPE
    Dim WarningDeviation As Double
    Dim FailureDeviation As Double
    Dim WarningLimitPercent As Double
    Dim FailureLimitPercent As Double
    Dim ret_val As Integer = -1
    Dim Validfeatmatch As Integer
    Dim ValidProximityMatch As Integer
    Dim ValidInSpecMatch As Integer
    Dim retcnt As Integer

    'writes the insert into the status log thable
    Dim mycaption As String
    Dim version As String = "1.0.4"
    Dim NomVec As Boolean
    Dim DevName As String
    mycaption = "DCSTRANS_GOM_Scanbox;v." & version
    AddStatusLog(mycaption, LogFile, 0)
    '*************************************************************************************************************************************
    '***************************************************  Create array of inspection results and/or nominals ******************************
    '*************************************************************************************************************************************
    'Get the date and time of the file write
    Dim fields() As String
    Dim sampleID As String
    Dim encoding As Encoding
    Dim strline As String
    Dim TranslationEndDateTime As String
    Dim fname As String
    Dim headerPresent As Boolean
    Dim SingleOutFile As Integer
    'GOM files have nominals separately from the data
    WarningLimitPercent = 30
    WarningDeviation = 80
    FailureDeviation = 80
    FailureLimitPercent = 0
    IsNominal = False
    ' A nominal load, or an empty first reference entry, skips the comparison below and leaves all
    ' match counts at 0.
    If (defHeader.IsNominal = 1) Or (_ValidMeasArray(0) Is Nothing) Then
        IsNominal = True
    End If

    Validfeatmatch = 0
    ValidInSpecMatch = 0
    ValidProximityMatch = 0
    SingleOutFile = defHeader.defSINGLEOUTFILE
    DevName = "Element"

    Dim tdlen As Integer = -1
    SampleDataArray = New List(Of meas_with_index)
    fname = Path.GetFileName(_strOrigFileName)
    intSampleCnt = -1
    NomVec = False
    sampleID = Path.GetFileNameWithoutExtension(_strOrigFileName)
    ' Defaults for the sample time; a Timestamp line or a date line in the preamble replaces them.
    file_DateTime = System.IO.File.GetLastWriteTime(_strOrigFileName)
    TranslationEndDateTime = file_DateTime.ToString()
    tmp_array = New ArrayList
    tmp_nom_array = New ArrayList
    tmp_act_array = New ArrayList
    hdcnt = 0
    ReDim HeadRecord(0)
    colidx_actual = -1
    colidx_nominal = -1
    colidx_feat = -1
    colidx_elem = -1
    colidx_date = -1
    colidx_tol_p = -1
    colidx_tol_m = -1
    colidx_alarm = -1

    Dim is_diameter As Boolean
    Dim meas_with_index_ptr As meas_with_index
    Dim t As Integer
    Dim strDTS() As String
    Dim strCaptureDate As String
    Dim dtCaptureDate As DateTime
    DelimChar = ","
    encoding = System.Text.Encoding.UTF8

    ' ISO-8859-1 reads the diameter sign Ø as one character, so the diameter comparison below can match.
    encoding = System.Text.Encoding.GetEncoding("iso-8859-1")

    headerPresent = False
    Try

        ' Content is read from FileName, while the sample ID and write time come from
        ' _strOrigFileName. The preamble loop reads until it reaches the row starting with
        ' Element.
        Using readstream As New StreamReader(FileName, encoding)

            While Not readstream.EndOfStream
                strline = readstream.ReadLine() 'skip header
                If strline.StartsWith("Timestamp") Then
                    'Timestamp,12_21_15_08_16_AM,

                    headerPresent = True
                    'get the time and date
                    fields = strline.Split(",")
                    If (fields.Length >= 2) Then
                        strCaptureDate = fields(1).Trim()
                        ' The field must be exactly 17 characters: two digits each for month, day,
                        ' year, hour and minute, joined by underscores, plus AM or PM. If parsing
                        ' fails, the file write time stays.
                        If (strCaptureDate.Length = 17) Then
                            If (DateTime.TryParseExact(strCaptureDate, "MM_dd_yy_hh_mm_tt", System.Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, dtCaptureDate)) Then
                                file_DateTime = dtCaptureDate
                                TranslationEndDateTime = dtCaptureDate.ToString()
                            End If
                        End If
                    End If
                Else
                    ' The loop exits with strline holding the header row. If the file has no
                    ' lines, strline is Nothing and the header Split below throws into the Catch.
                    If (strline.StartsWith(DevName)) Then
                        Exit While
                    Else
                        ' A blank line before the header row is rejected as the wrong file type,
                        ' which lands in the Catch with status -9.
                        If (strline.Trim().Length > 0) Then
                            fields = strline.Split(",")
                            If fields.Length >= 1 Then
                                ' A first field of 16 or more characters is treated as a date line
                                ' of month/day/year hour:minute AM|PM with a two-digit year.
                                If fields(0).Length >= 16 Then
                                    'gather the date
                                    strDTS = fields(0).Trim().Split(" "c, "/"c, "\"c, ":"c)
                                    file_DateTime = System.IO.File.GetLastWriteTime(_strOrigFileName)
                                    If (strDTS.Length >= 6) Then
                                        Try
                                            ' For the hour, PM adds 12 to the hour mod 12, so 3 PM
                                            ' gives 15 and 12 PM gives 12; AM takes the hour mod
                                            ' 12, so 12 AM gives 0. Any conversion or range error
                                            ' keeps the file write time set just above.
                                            file_DateTime = New DateTime(2000 + Convert.ToInt16(strDTS(2)), Convert.ToInt16(strDTS(0)), Convert.ToInt16(strDTS(1)), IIf(strDTS(5).ToUpper() = "PM", (12 + Convert.ToInt16(strDTS(3)) Mod 12), Convert.ToInt16(strDTS(3)) Mod 12), Convert.ToInt16(strDTS(4)), 0)
                                        Catch ex1 As Exception

                                        End Try
                                    End If
                                    TranslationEndDateTime = file_DateTime.ToString()
                                End If
                            End If

                        Else
                            Throw New Exception("Invalid file type. Expecting: " & DevName & "  as column headers")
                        End If
                    End If
                End If
            End While
            ' Header names must match exactly. A missing one leaves its index at -1, and indexing
            ' a row with it throws into the Catch.
            InFileArray = strline.Split(DelimChar)          'column headers
            colidx_actual = Array.IndexOf(InFileArray, "Actual")
            colidx_nominal = Array.IndexOf(InFileArray, "Nominal")
            colidx_feat = Array.IndexOf(InFileArray, "Property")
            colidx_elem = Array.IndexOf(InFileArray, "Element")
            colidx_tol_p = Array.IndexOf(InFileArray, "Tol +")
            colidx_tol_m = Array.IndexOf(InFileArray, "Tol -")
            colidx_alarm = Array.IndexOf(InFileArray, "Dev")
            colidx_date = Array.IndexOf(InFileArray, "Datum")

            If (readstream.EndOfStream() = False) Then
                While (readstream.EndOfStream = False)     'Put everything in an array
                    strline = readstream.ReadLine()
                    fields = strline.Split(DelimChar)
                    is_diameter = False
                    ' Rows with fewer than eight comma-separated fields are skipped without error.
                    If (fields.Length >= 8) Then
                        meas_with_index_ptr = New meas_with_index
                        meas_with_index_ptr.MeasName = fields(colidx_elem).Trim()
                        meas_with_index_ptr.MeasDir = fields(colidx_feat).Trim()
                        ' A missing nominal or tolerance becomes 0, while a missing actual becomes
                        ' dblNULLVALUE so it can be told apart from a real zero.
                        meas_with_index_ptr.nom = Convert2Dbl(fields(colidx_nominal), 0.0#)
                        meas_with_index_ptr.ldl = Convert2Dbl(fields(colidx_tol_m), 0.0#)
                        meas_with_index_ptr.udl = Convert2Dbl(fields(colidx_tol_p), 0.0#)
                        meas_with_index_ptr.actl = Convert2Dbl(fields(colidx_actual), dblNULLVALUE)
                        ' A dotted element name is replaced by the first column's text before its
                        ' first dot, so a first field of Pt12.x yields Pt12. Rows named this way
                        ' then share one name for the X/Y/Z gathering.
                        If (meas_with_index_ptr.MeasName.Contains(".")) Then
                            meas_with_index_ptr.MeasName = fields(0).Substring(0, fields(0).IndexOf(".")).Trim()
                        End If
                        ' Property values map to directions: anything starting with xyz becomes
                        ' TP, n and t stay as vectors with the full element text, and the diameter
                        ' sign becomes DIA. TP, n and t get nominal 0, and every comparison except
                        ' the xyz one is case-sensitive.
                        If (meas_with_index_ptr.MeasDir.ToLower().StartsWith("xyz")) Then
                            meas_with_index_ptr.MeasDir = "TP"
                            meas_with_index_ptr.nom = 0.0
                        ElseIf (meas_with_index_ptr.MeasDir = "n") Then
                            ' Vector rows take the full Element text again, so the name cut above does
                            ' not apply to them.
                            meas_with_index_ptr.MeasName = fields(colidx_elem).Trim()   'In the current version of GOM, all the vector information are in the Element column
                            meas_with_index_ptr.nom = 0.0
                            meas_with_index_ptr.MeasDir = "n"
                        ElseIf (meas_with_index_ptr.MeasDir = "t") Then
                            meas_with_index_ptr.MeasName = fields(colidx_elem).Trim()   'In the current version of GOM, all the vector information are in the Element column
                            meas_with_index_ptr.nom = 0.0
                            meas_with_index_ptr.MeasDir = "t"
                        ElseIf (meas_with_index_ptr.MeasDir = "Ø") Then           'diameter
                            meas_with_index_ptr.MeasName = fields(colidx_elem).Trim()
                            meas_with_index_ptr.MeasDir = "DIA"
                            ' Diameter rows are flagged here and left out of the list, so they
                            ' never reach validation or export.
                            is_diameter = True
                        End If

                        ' Tolerance cells are offsets from the nominal and become absolute limits
                        ' here. Nominal 10 with Tol + 0.5 and Tol - -0.5 gives udl 10.5 and ldl
                        ' 9.5. For TP and vector rows the nominal is 0, so the limits stay equal
                        ' to the offsets.
                        If (meas_with_index_ptr.nom <> dblNULLVALUE) Then   'nominals and vectors do not need calculations
                            meas_with_index_ptr.udl = meas_with_index_ptr.udl + meas_with_index_ptr.nom
                            meas_with_index_ptr.ldl = meas_with_index_ptr.ldl + meas_with_index_ptr.nom
                        End If
                        If (is_diameter = False) Then
                            ' hdcnt counts only kept rows, starting at 1, and becomes the Index
                            ' used to restore file order.
                            hdcnt = hdcnt + 1
                            meas_with_index_ptr.Index = hdcnt
                            SampleDataArray.Add(meas_with_index_ptr)
                        End If
                    End If
                End While

            End If
        End Using
        Dim prev_actname As String

        prev_actname = ""
        Dim prev_nomname As String

        prev_nomname = ""
        ' Rows are grouped by name so the X, Y and Z nominals of one element can be gathered onto
        ' every row of that element. List.Sort is not stable, so rows with the same name may
        ' change order here; the Index sort below puts them back in file order.
        SampleDataArray.Sort(Function(x, y) x.MeasName.CompareTo(y.MeasName))
        Dim direction As String
        Dim groupSeen As Integer
        ' Walks the name-sorted list, keeping running X, Y and Z nominals for the current name.
        ' When the name changes, those values are written onto every row of the previous name and
        ' reset to 0 before the current row counts toward the new group. For example, rows named A
        ' with directions X, Y, Z and nominals 1, 2, 3 all end with xnom 1, ynom 2 and znom 3. An
        ' axis missing from a group gives 0.
        For Each meas_with_index_ptr In SampleDataArray
            prev_nomname = meas_with_index_ptr.MeasName
            If (prev_actname = "") Then
                prev_actname = prev_nomname
            End If
            If (prev_nomname <> prev_actname) Then
                groupSeen = -1
                ' The inner scan stops at the first row after the group, because sorting keeps
                ' each name contiguous.
                For Each meas_with_index_ptr1 In SampleDataArray
                    If (meas_with_index_ptr1.MeasName = prev_actname) Then


                        groupSeen = 1
                        meas_with_index_ptr1.xnom = xnom
                        meas_with_index_ptr1.ynom = ynom
                        meas_with_index_ptr1.znom = znom
                    End If
                    If (meas_with_index_ptr1.MeasName <> prev_actname) And (groupSeen = 1) Then
                        Exit For
                    End If

                Next
                xnom = 0.0
                ynom = 0.0
                znom = 0.0
                prev_actname = prev_nomname
            End If
            direction = meas_with_index_ptr.MeasDir.ToUpper()
            If (direction = "X") Then
                xnom = meas_with_index_ptr.nom
            ElseIf (direction = "Y") Then
                ynom = meas_with_index_ptr.nom
            ElseIf (direction = "Z") Then
                znom = meas_with_index_ptr.nom
            End If
        Next
        ' The last group never sees a name change, so it gets its values here. prev_nomname holds
        ' the last name, or stays empty when the list is empty and nothing matches.
        For Each meas_with_index_ptr In SampleDataArray
            If (meas_with_index_ptr.MeasName = prev_nomname) Then
                meas_with_index_ptr.xnom = xnom
                meas_with_index_ptr.ynom = ynom
                meas_with_index_ptr.znom = znom
            End If
        Next
        SampleDataArray.Sort(Function(x, y) x.Index.CompareTo(y.Index))

        ' With no kept rows, no child record is added and retcnt stays 0, which is what the
        ' function returns.
        If (SampleDataArray.Count > 0) Then
            ' Copies each row into a plain MEASTYPE, dropping Index, for the validation and export
            ' calls.
            ReDim dcsDataArray(SampleDataArray.Count - 1)
            For t = 0 To SampleDataArray.Count - 1
                dcsDataArray(t) = New MEASTYPE
                dcsDataArray(t).actl = SampleDataArray(t).actl
                dcsDataArray(t).area = SampleDataArray(t).area
                dcsDataArray(t).description = SampleDataArray(t).description
                dcsDataArray(t).ldl = SampleDataArray(t).ldl
                dcsDataArray(t).udl = SampleDataArray(t).udl
                dcsDataArray(t).nom = SampleDataArray(t).nom
                dcsDataArray(t).MeasDir = SampleDataArray(t).MeasDir
                dcsDataArray(t).MeasName = SampleDataArray(t).MeasName
                dcsDataArray(t).xnom = SampleDataArray(t).xnom
                dcsDataArray(t).ynom = SampleDataArray(t).ynom
                dcsDataArray(t).znom = SampleDataArray(t).znom
                dcsDataArray(t).veci = SampleDataArray(t).veci
                dcsDataArray(t).vecj = SampleDataArray(t).vecj
                dcsDataArray(t).veck = SampleDataArray(t).veck
            Next


            retcnt = 0

            intSampleCnt = intSampleCnt + 1
            ' intSampleCnt becomes 0 here, so the caller's array is resized to exactly one element
            ' and one sample is reported per file.
            ReDim Preserve SampleArray(intSampleCnt)
            'We will always set status to positive so the file will be archived by the main loop
            SampleArray(intSampleCnt) = New Dcs_DataPullSession_ChildInfo
            SampleArray(intSampleCnt).TranslationStartDateTime = Now()     'file write stamp returns as zero sometimes
            SampleArray(intSampleCnt).TranslationEndDateTime = Now()     'file write stamp returns as zero sometimes
            SampleArray(intSampleCnt).FileFormatValidity = "Invalid"
            SampleArray(intSampleCnt).DPSessionParentID = _Sessionid
            SampleArray(intSampleCnt).NumNominals = _ValidMeasArray.Length
            ' Validity is set to Invalid before InitChild and to Valid after it, so an exception
            ' there leaves Invalid on the record.
            SampleArray(intSampleCnt).InitChild(ConnString)

            ' LoadType follows _HeaderRec.IsNominal, while the other nominal checks in this method
            ' use defHeader.IsNominal.
            If (_HeaderRec.IsNominal = 1) Then
                SampleArray(intSampleCnt).LoadType = "Nominal"
            Else
                SampleArray(intSampleCnt).LoadType = "Actual"
            End If
            SampleArray(intSampleCnt).FileFormatValidity = "Valid"
            SampleArray(intSampleCnt).FeaturesRead = SampleDataArray.Count
            If Not (IsNominal) Then
                Validfeatmatch = 0
                ValidInSpecMatch = 0
                ValidProximityMatch = 0

                For t = 0 To UBound(dcsDataArray)
                    dcsDataArray(t).valid_featmatch = 0
                    dcsDataArray(t).valid_proximity = 0
                    dcsDataArray(t).valid_InSpec = 0
                    ' Each data row matches the first reference entry with the same name and
                    ' direction, joined with an underscore into one key. Proximity and in-spec are
                    ' tested only on a matched row, and the in-spec bounds are inclusive.
                    For r = 0 To UBound(_ValidMeasArray)
                        If (dcsDataArray(t).MeasName & "_" & dcsDataArray(t).MeasDir = _ValidMeasArray(r).MeasName & "_" & _ValidMeasArray(r).MeasDir) Then
                            dcsDataArray(t).valid_featmatch = 1
                            Validfeatmatch = Validfeatmatch + 1
                            If (Math.Abs(dcsDataArray(t).actl - _ValidMeasArray(r).nom) < WarningLimitPercent) Then
                                dcsDataArray(t).valid_proximity = 1
                                ValidProximityMatch = ValidProximityMatch + 1
                            End If
                            If (dcsDataArray(t).actl <= _ValidMeasArray(r).udl And dcsDataArray(t).actl >= _ValidMeasArray(r).ldl) Then
                                dcsDataArray(t).valid_InSpec = 1
                                ValidInSpecMatch = ValidInSpecMatch + 1
                            End If
                            Exit For
                        End If
                    Next
                Next
                ' Percentages divide by the reference count, not by the rows read: 9 matches
                ' against 10 reference entries gives 90. Duplicate data rows can push a value
                ' above 100.
                SampleArray(intSampleCnt).PercentFeatureMatch = (Validfeatmatch / _ValidMeasArray.Length) * 100
                SampleArray(intSampleCnt).PercentInSpecMatch = (ValidInSpecMatch / _ValidMeasArray.Length) * 100
                SampleArray(intSampleCnt).PercentProximityMatch = (ValidProximityMatch / _ValidMeasArray.Length) * 100

                ' Only the first failing check is recorded, in this order: feature match below 80
                ' gives -2, proximity below 80 gives -3, and in-spec below FailureLimitPercent
                ' gives -4.
                If SampleArray(intSampleCnt).PercentFeatureMatch < FailureDeviation Then
                    retcnt = -2
                    SampleArray(intSampleCnt).ReportSentMessage = " SampleID: [" & sampleID & "] - Failed MeasName Validation."
                ElseIf SampleArray(intSampleCnt).PercentProximityMatch < WarningDeviation Then
                    retcnt = -3
                    SampleArray(intSampleCnt).ReportSentMessage = " SampleID: [" & sampleID & "] - Failed Proximity Validation."
                ElseIf SampleArray(intSampleCnt).PercentInSpecMatch < FailureLimitPercent Then
                    retcnt = -4
                    SampleArray(intSampleCnt).ReportSentMessage = " SampleID: [" & sampleID & "] - Failed SpecLimit Validation."
                End If
            End If
            SampleArray(intSampleCnt).TranslationEndDateTime = Now()
            SampleArray(intSampleCnt).S_DateTime = file_DateTime
            SampleArray(intSampleCnt).S_SequenceNumber = sampleID
            SampleArray(intSampleCnt).NumFeatureMatch = Validfeatmatch
            SampleArray(intSampleCnt).NumProximityMatch = ValidProximityMatch
            SampleArray(intSampleCnt).NumInSpecMatch = ValidInSpecMatch

            ' Only -2 blocks loading. A -3 or -4 is overwritten by ExportData's return, so those
            ' rows still load and the failure shows only in ReportSentMessage.
            If (retcnt <> -2) Then     'load data if we at least have a valid part
                retcnt = ExportData(SampleArray, dcsDataArray, SampleArray(intSampleCnt).S_SequenceNumber, SampleArray(intSampleCnt).S_DateTime.ToString(), defHeader, LogFile, OriginalFileName, ConnString, SingleOutFile = 1)
                ' On an actual load, a non-positive load count is reported as a possible duplicate
                ' and kept as the status. Nominal loads get status 1 regardless.
                If (retcnt <= 0 And defHeader.IsNominal <> 1) Then
                    SampleArray(intSampleCnt).ReportSentMessage = " SampleID: [" & sampleID & "] -Data not inserted to database. Possible duplicate file."
                    SampleArray(intSampleCnt).Status = retcnt
                Else
                    SampleArray(intSampleCnt).Status = 1
                End If

                ' Nominal loads also write a .NOM file beside the original. Actual loads write
                ' .ACTL only when _ValidationRule_ID is 2 or more.
                If (defHeader.IsNominal = 1) Then 'write the nominal to file
                    ExportData_DB2CSV(SampleArray, dcsDataArray, SampleArray(intSampleCnt).S_SequenceNumber, SampleArray(intSampleCnt).S_DateTime.ToString(), defHeader, LogFile, _strOrigFileName, _strOrigFileName + ".NOM")
                End If

                If (defHeader.IsNominal = 0 And _ValidationRule_ID >= 2) Then 'write the actuals to file
                    ExportData_DB2CSV(SampleArray, dcsDataArray, SampleArray(intSampleCnt).S_SequenceNumber, SampleArray(intSampleCnt).S_DateTime.ToString(), defHeader, LogFile, _strOrigFileName, _strOrigFileName + ".ACTL")
                End If
                SampleArray(intSampleCnt).LoadEndDateTime = Now()
                SampleArray(intSampleCnt).FeaturesLoaded = retcnt
                ret_val = retcnt
            Else
                SampleArray(intSampleCnt).Status = retcnt
            End If
            If (retcnt > 0) Then   'record all returns from valid functions for our return
                ret_val = retcnt
            End If
        End If
    Catch ex As Exception
        ' The Catch needs a record to report on even when the failure came before one was made, so
        ' it creates slot 0 as needed.
        If (SampleArray Is Nothing) OrElse (intSampleCnt < 0) Then
            ReDim Preserve SampleArray(0)
            intSampleCnt = 0
        End If
        If (SampleArray(intSampleCnt) Is Nothing) Then
            SampleArray(intSampleCnt) = New Dcs_DataPullSession_ChildInfo
        End If
        SampleArray(intSampleCnt).TranslationEndDateTime = Now()
        SampleArray(intSampleCnt).LoadEndDateTime = Now()             'To avoid calculations in the conglolmerator
        SampleArray(intSampleCnt).Status = -9        'for widgets file. This means will retry
        SampleArray(intSampleCnt).ReportSentMessage = "File could not be read:" & FileName & ", error: " & ex.Message
    End Try
    ' Whatever ret_val held before, the function returns retcnt. That is the ExportData count, -2
    ' when loading was blocked, 0 when no rows were kept, or whatever retcnt held when an
    ' exception occurred.
    ret_val = retcnt
    Return ret_val
End Function

''' <summary>
''' Returns defval for null, empty or unparsable text. CDbl follows the current culture's number
''' format.
''' </summary>
Private Function Convert2Dbl(ByVal str As String, ByVal defval As Double) As Double

    Dim retval As Double

    retval = defval
    If (String.IsNullOrEmpty(str)) Then 'treat as null value
        retval = defval
    Else
        'then try to convert
        Try
            retval = CDbl(str)
        Catch ex As Exception
            retval = defval
        End Try

    End If

    Return retval
End Function

End Class

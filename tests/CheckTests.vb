''' <summary>
''' Tests the handler's checks on the sample, QC result, location, well, water-level, file and
''' test-batch sections. Each test loads rows from column=value pairs and reads back the error codes
''' recorded for a whole row or one of its cells. Most tests first assert the codes that bad values
''' raise, then edit cells and expect Err.Entries to end up empty, so every check must both raise
''' and clear. Some edits write back a value the cell already holds, so the row is checked again
''' after rows of another section have been added. Each test calls Start() for its own handler and
''' format.
''' </summary>
Public Class CheckTests
    ''' <summary>
    ''' Casts one numeric error code to EddErrors inside a one-element array, so it compares by
    ''' value with what Handler.Codes returns.
    ''' </summary>
    Private Shared Function Code(n As Integer) As EddErrors()
        Return {CType(n, EddErrors)}
    End Function

    <Fact>
    Public Sub LabSampleChecksRaiseAndClear()
        Dim s = Start()
        ' The only QC result here is for another sample, so the lab row LCS1 has no matching
        ' result and its whole-row codes are expected to be ERR_04_PARENT_NOT_FOUND.
        Load(s.Efd.Tables("TestResultsQC_v1"), "sys_sample_code=OTHER")
        ' The code ends in 1031 while sample_date reads 10:30, which draws code 28; an end_depth
        ' of 2 under a start_depth of 5 draws code 26, and the empty depth_unit draws code 27.
        Dim field = Load(s.Efd.Tables("LabSample_v1"), "sample_source=Field", "sample_date=2024-01-02 10:30", "sys_sample_code=MW1_202401021031", "sample_name=L1", "sample_type_code=FD", "start_depth=5", "end_depth=2")
        Dim lab = Load(s.Efd.Tables("LabSample_v1"), "sample_source=LAB", "sample_date=2024-01-02", "sys_sample_code=LCS1", "matrix_code=W", "sample_type_code=N")
        Load(s.Efd.Tables("TestResultsQC_v1"), "sys_sample_code=MW1_202401021030", "lab_sample_id=L1")
        Assert.Equal(Code(28), s.Handler.Codes(field, "sys_sample_code"))
        Assert.Equal({EddErrors.ERR_10_REQUIRED_VALUE}, s.Handler.Codes(field, "parent_sample_code"))
        Assert.Equal(Code(20), s.Handler.Codes(field, "sample_type_code"))
        Assert.Equal(Code(26), s.Handler.Codes(field, "end_depth"))
        Assert.Equal(Code(27), s.Handler.Codes(field, "depth_unit"))
        ' Code 19 on matrix_code W follows sample_source on every edit: it goes away for Field and
        ' comes back for LAB.
        Assert.Equal(Code(19), s.Handler.Codes(lab, "matrix_code"))
        Assert.Equal({EddErrors.ERR_04_PARENT_NOT_FOUND}, s.Handler.Codes(lab))
        lab("sample_source") = "Field"
        Assert.Empty(s.Handler.Codes(lab, "matrix_code"))
        lab("sample_source") = "LAB"
        Assert.Equal(Code(19), s.Handler.Codes(lab, "matrix_code"))

        ' This code agrees with the 10:30 date, but with sample_name L1 the row now matches the QC
        ' result loaded above with lab_sample_id L1, so code 25 holds until the name becomes S1.
        field("sys_sample_code") = "MW1_202401021030"
        field("sample_name") = "L1"
        Assert.Equal(Code(25), s.Handler.Codes(field, "sample_name"))
        field("parent_sample_code") = "MW1_P"
        field("sample_type_code") = "FD"
        field("end_depth") = "7"
        field("depth_unit") = "ft"
        field("sample_name") = "S1"
        lab("matrix_code") = "WQ"
        Load(s.Efd.Tables("TestResultsQC_v1"), "sys_sample_code=LCS1")
        ' Writing N, the value the cell already holds, checks the lab row again now that a QC
        ' result for LCS1 exists, and its ERR_04 must be gone.
        lab("sample_type_code") = "N"
        Assert.Empty(s.Handler.Err.Entries.Where(Function(x) x.Row Is field OrElse x.Row Is lab))

        ' Empty sample fields don't stop the load: the rows still get the handler's results.
        Dim undated = Load(s.Efd.Tables("LabSample_v1"), "sample_source=Field", "sample_name=L1")
        ' The row has no sample_source and gets no code on sys_sample_code, while the undated
        ' Field row above gets code 28 there.
        Dim unsourced = Load(s.Efd.Tables("LabSample_v1"), "sample_date=2024-01-02", "sys_sample_code=MW1_X")
        Assert.Equal(Code(28), s.Handler.Codes(undated, "sys_sample_code"))
        Assert.Empty(s.Handler.Codes(undated, "sample_name"))
        Assert.Empty(s.Handler.Codes(unsourced, "sys_sample_code"))
    End Sub

    <Fact>
    Public Sub FieldSampleChecksFillTheCodeAndRequireAParent()
        Dim s = Start()
        ' The empty sys_sample_code is filled with sys_loc_code, an underscore and sample_date as
        ' yyyyMMddHHmm: MW1 with 2024-01-02 10:30 gives MW1_202401021030.
        Dim row = Load(s.Efd.Tables("FieldSample_v1"), "sys_loc_code=MW1", "sample_date=2024-01-02 10:30", "sample_type_code=FD")
        Assert.Equal("MW1_202401021030", row("sys_sample_code").ToString())
        Assert.Equal({EddErrors.ERR_10_REQUIRED_VALUE}, s.Handler.Codes(row, "parent_sample_code"))
        ' A later date leaves the filled code unchanged, and no entry is left for the mismatch.
        row("sample_date") = "2024-02-03 04:05"
        Assert.Equal("MW1_202401021030", row("sys_sample_code").ToString())
        row("parent_sample_code") = "MW1_P"
        Assert.Empty(s.Handler.Err.Entries)
    End Sub

    <Fact>
    Public Sub QcResultChecksRaiseAndClear()
        Dim s = Start()
        Load(s.Efd.Tables("LabSample_v1"), "sample_source=LAB", "sample_date=2024-01-02", "sys_sample_code=S1", "matrix_code=WQ")
        Dim qc = s.Efd.Tables("TestResultsQC_v1")
        ' analysis_date 2024-01-01 is earlier than the lab sample's date; column_number NA,
        ' location LB, prep_method 3510 without prep_date, and qualifiers E, X and Z each break a
        ' rule.
        Dim row = Load(qc, "sys_sample_code=S1", "lab_anl_method_name=8081B", "analysis_date=2024-01-01", "column_number=NA", "analysis_location=LB", "prep_method=3510",
                       "result_type_code=TRG", "detect_flag=Y", "lab_qualifiers=E", "interpreted_qualifiers=X", "validator_qualifiers=Z", "reportable_result=Y", "chemical_name=Benzene")
        ' detect_flag N with result_value 5 draws code 30; setting result_value to DBNull clears
        ' it.
        Dim other = Load(qc, "sys_sample_code=S1", "result_type_code=TRG", "detect_flag=N", "result_value=5", "method_detection_limit=1", "prep_method=None")
        Assert.Equal({EddErrors.ERR_09_VALIDATE_DATE}, s.Handler.Codes(row, "analysis_date"))
        Assert.Equal(Code(31), s.Handler.Codes(row, "column_number"))
        ' Location LB makes each of these five columns draw code 11; location FD clears all five.
        For Each column In {"lab_name_code", "qc_level", "lab_sample_id", "lab_matrix_code", "dilution_factor"}
            Assert.Equal(Code(11), s.Handler.Codes(row, column))
        Next
        Assert.Equal(Code(29), s.Handler.Codes(row, "prep_date"))
        ' With detect_flag Y, both limits draw code 24 while neither is set; setting only
        ' method_detection_limit clears both.
        Assert.Equal(Code(24), s.Handler.Codes(row, "method_detection_limit"))
        Assert.Equal(Code(24), s.Handler.Codes(row, "reporting_detection_limit"))
        Assert.Equal(Code(6), s.Handler.Codes(row, "detect_flag"))
        ' Interpreted qualifier X draws two codes on the same cell, 21 then 22.
        Assert.Equal({CType(21, EddErrors), CType(22, EddErrors)}, s.Handler.Codes(row, "interpreted_qualifiers"))
        Assert.Equal(Code(23), s.Handler.Codes(row, "validator_qualifiers"))
        Assert.Equal({EddErrors.ERR_02_INAPPROPRIATE_FILLIN}, s.Handler.Codes(row, "reportable_result"))
        Assert.Equal(Code(30), s.Handler.Codes(other, "result_value"))
        ' Label:value pairs joined by '|' in a fixed order, empty values left blank; only
        ' chemical_name and detect_flag are set here.
        Assert.Equal("chemical_name:Benzene|cas_rn:|result_value:|MDL:|RDL:|QL:|result_unit:|detection_limit_unit:|detect_flag:Y", row("memorialization").ToString())

        row("analysis_date") = "2024-01-02"
        row("column_number") = "1"
        row("analysis_location") = "FD"
        row("prep_date") = "2024-01-03"
        row("method_detection_limit") = "0.5"
        row("result_value") = "3"
        row("lab_qualifiers") = "J"
        row("interpreted_qualifiers") = "J"
        row("validator_qualifiers") = "U"
        row("reportable_result") = "Y"
        other("result_value") = DBNull.Value
        Assert.Empty(s.Handler.Err.Entries)
        ' The string is rebuilt after its source cells change, so it now holds result_value 3 and
        ' MDL 0.5.
        Assert.Equal("chemical_name:Benzene|cas_rn:|result_value:3|MDL:0.5|RDL:|QL:|result_unit:|detection_limit_unit:|detect_flag:Y", row("memorialization").ToString())
    End Sub

    <Fact>
    Public Sub LocationChecksRaiseAndClear()
        Dim s = Start()
        ' x_coord, horz_accuracy_value and datum_value come without their partner columns, each of
        ' which then draws ERR_01.
        Dim row = Load(s.Efd.Tables("Location_v1"), "sys_loc_code=MW1", "data_provider=ACME", "x_coord=1", "horz_accuracy_value=2", "datum_value=3")
        For Each column In {"coord_type_code", "coord_identifier", "y_coord", "horz_accuracy_unit"}
            Assert.Equal({EddErrors.ERR_01_REQUIRED_FIELD}, s.Handler.Codes(row, column))
        Next
        Assert.Equal(Code(66), s.Handler.Codes(row, "datum_start_date"))
        Assert.Equal({EddErrors.ERR_07_VALIDATE_DATA_PROVIDER}, s.Handler.Codes(row, "data_provider"))

        ' Writing ACME back after the provider row exists checks data_provider against it again.
        Load(s.Efd.Tables("DataProvider_v1"), "data_provider=ACME")
        row("data_provider") = "ACME"
        row("y_coord") = "2"
        row("horz_accuracy_unit") = "ft"
        row("coord_type_code") = "LL"
        row("coord_identifier") = "1"
        row("datum_start_date") = "2024-01-01"
        Assert.Empty(s.Handler.Err.Entries)
    End Sub

    <Fact>
    Public Sub WaterLevelElevationIsReferenceLessDepthRoundedToTheColumn()
        Dim s = Start()
        ' 100 − 33.3333333333 = 66.6666666667, stored rounded to six places as 66.666667.
        Dim row = Load(s.Efd.Tables("WaterLevel_v1"), "sys_loc_code=MW1", "historical_reference_elev=100", "water_level_depth=33.3333333333")
        Assert.Equal("66.666667", row("water_level_elev").ToString())
        ' A depth that isn't a number leaves water_level_elev empty.
        row("water_level_depth") = "x"
        Assert.Equal("", row("water_level_elev").ToString())
    End Sub

    <Fact>
    Public Sub WellDatumNeedsAStartDate()
        Dim s = Start()
        Dim row = Load(s.Efd.Tables("Well_v1"), "sys_loc_code=MW1", "datum_value=3")
        Assert.Equal(Code(66), s.Handler.Codes(row, "datum_start_date"))
        row("datum_start_date") = "2024-01-01"
        Assert.Empty(s.Handler.Err.Entries)
    End Sub

    <Fact>
    Public Sub ExternalUrlMustAnswer200()
        ' Port 0 makes the system pick a free loopback port; stopping the probe frees it for the
        ' HttpListener.
        Dim probe As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        probe.Start()
        Dim port = CType(probe.LocalEndpoint, Net.IPEndPoint).Port
        probe.Stop()
        Dim s = Start()
        Using server As New Net.HttpListener()
            Dim url = "http://localhost:" & port & "/"
            server.Prefixes.Add(url)
            server.Start()
            ' Answers 200 for the path /ok and 404 for any other path.
            Dim serving = Task.Run(Sub()
                                       While server.IsListening
                                           Dim context = server.GetContext()
                                           context.Response.StatusCode = If(context.Request.Url.AbsolutePath = "/ok", 200, 404)
                                           context.Response.Close()
                                       End While
                                   End Sub)
            Dim row = Load(s.Efd.Tables("Files_v1"), "external_url=" & url & "ok")
            Assert.Empty(s.Handler.Err.Entries)
            row("external_url") = "proxy." & url & "ok"
            Assert.Empty(s.Handler.Err.Entries)
            ' Both a 404 answer and a string that isn't a URL draw code 18.
            For Each bad In {url & "missing", "not a url"}
                row("external_url") = bad
                Assert.Equal(Code(18), s.Handler.Codes(row, "external_url"))
            Next
        End Using
    End Sub

    <Fact>
    Public Sub TestBatchNeedsAMatchingQcResult()
        Dim s = Start()
        Load(s.Efd.Tables("TestResultsQC_v1"), "sys_sample_code=S1", "lab_anl_method_name=8260", "analysis_date=2024-01-02", "total_or_dissolved=T", "column_number=NA", "test_type=INITIAL")
        Dim batch = s.Efd.Tables("TestBatch_v1")
        Dim found = Load(batch, "sys_sample_code=S1", "lab_anl_method_name=8260", "analysis_date=2024-01-02", "total_or_dissolved=T", "column_number=NA", "test_type=INITIAL")
        ' Differs from the QC row only in method 8270, so it draws ERR_23_FK_NOT_FOUND until the
        ' method becomes 8260.
        Dim missing = Load(batch, "sys_sample_code=S1", "lab_anl_method_name=8270", "analysis_date=2024-01-02", "total_or_dissolved=T", "column_number=NA", "test_type=INITIAL")
        Assert.Empty(s.Handler.Codes(found))
        Assert.Equal({EddErrors.ERR_23_FK_NOT_FOUND}, s.Handler.Codes(missing))
        missing("lab_anl_method_name") = "8260"
        Assert.Empty(s.Handler.Codes(missing))
        ' A code with an apostrophe matches no QC result and gives ERR_23 again; the lookup
        ' doesn't fail.
        missing("sys_sample_code") = "O'NEIL"
        Assert.Equal({EddErrors.ERR_23_FK_NOT_FOUND}, s.Handler.Codes(missing))
    End Sub

    <Fact>
    Public Sub LabSampleRules()
        Dim s = Start()
        Dim lab = s.Efd.Tables("LabSample_v1")
        ' start_depth 2 with no end_depth fills end_depth with 2; changing it to 1, below the
        ' start, draws code 26.
        Dim untyped = Load(lab, "sample_source=LAB", "sample_date=2024-01-02", "sys_sample_code=S1", "matrix_code=WQ", "sample_type_code=ZZ", "start_depth=2", "depth_unit=ft")
        Assert.Equal("2", untyped("end_depth").ToString())
        ' Values starting with '#' mark a comment row: the bad date x raises nothing on load, and
        ' neither does the later edit to y.
        Dim comment = Load(lab, "sample_source=#LAB", "sample_date=x", "sys_sample_code=#")
        Assert.Empty(s.Handler.Err.Entries)
        Load(s.Efd.Tables("TestResultsQC_v1"), "sys_sample_code=S1")
        comment("sample_date") = "y"
        untyped("end_depth") = "1"
        Assert.Equal(Code(26), s.Handler.Codes(untyped, "end_depth"))
        Assert.Empty(s.Handler.Codes(comment))
    End Sub

    <Fact>
    Public Sub QcResultRules()
        Dim s = Start()
        Load(s.Efd.Tables("LabSample_v1"), "sample_source=LAB", "sample_date=2024-01-02 10:00", "sys_sample_code=S1", "matrix_code=WQ")
        ' Four of the five lab columns are given, so only dilution_factor draws code 11; J,X draws
        ' codes 21 and 22, making three entries in all.
        Dim row = Load(s.Efd.Tables("TestResultsQC_v1"), "sys_sample_code=S1", "lab_anl_method_name=8270", "analysis_date=2024-01-02 10:00", "column_number=NA", "analysis_location=FL", "lab_name_code=L",
                       "qc_level=1", "lab_sample_id=1", "lab_matrix_code=W", "prep_method=None", "reporting_detection_limit=1", "lab_qualifiers=EP", "interpreted_qualifiers=J,X", "reportable_result=Y")
        Assert.Equal(Code(11), s.Handler.Codes(row, "dilution_factor"))
        Assert.Equal({CType(21, EddErrors), CType(22, EddErrors)}, s.Handler.Codes(row, "interpreted_qualifiers"))
        Assert.Equal(3, s.Handler.Err.Entries.Count)
        row("lab_qualifiers") = "J,U"
        row("interpreted_qualifiers") = "J,U"
        row("dilution_factor") = "1"
        Assert.Empty(s.Handler.Err.Entries)
    End Sub

    <Fact>
    Public Sub LocationRules()
        Dim s = Start()
        ' rank makes coord_type_code required and depth_unit makes total_depth required; emptying
        ' both removes every entry.
        Dim row = Load(s.Efd.Tables("Location_v1"), "sys_loc_code=MW1", "rank=1", "depth_unit=ft")
        Assert.Equal({EddErrors.ERR_01_REQUIRED_FIELD}, s.Handler.Codes(row, "coord_type_code"))
        Assert.Equal({EddErrors.ERR_01_REQUIRED_FIELD}, s.Handler.Codes(row, "total_depth"))
        row("rank") = DBNull.Value
        row("depth_unit") = DBNull.Value
        Assert.Empty(s.Handler.Err.Entries)
    End Sub

    <Fact>
    Public Sub TestBatchRowWithAWildcardKeepsItsState()
        Dim s = Start()
        ' No QC result exists, and the row still reports ERR_23 after test_type becomes '#'.
        Dim batch = Load(s.Efd.Tables("TestBatch_v1"), "sys_sample_code=S1", "lab_anl_method_name=8260", "analysis_date=2024-01-02", "total_or_dissolved=T", "column_number=NA", "test_type=INITIAL")
        batch("test_type") = "#"
        Assert.Equal({EddErrors.ERR_23_FK_NOT_FOUND}, s.Handler.Codes(batch))
    End Sub
End Class

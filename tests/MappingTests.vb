''' <summary>
''' Runs handler methods on rows from the format definition's tables and checks both what they
''' return and what they write into a target DataSet built by NewTarget. Any target table the
''' handler reads or fills is added to the same DataSet as the target row passed in, so the handler
''' reaches those tables through that row. Rows made with NewRow are never added to their tables, so
''' only their column values matter.
''' </summary>
Public Class MappingTests
    <Theory>
    <InlineData("Populate_dt_measure_datum", "Location_v1", "datum_start_date")>
    <InlineData("Populate_dt_static_props", "GeoSample_v1", "specific_gravity")>
    <InlineData("Populate_dt_static_props", "GeoSample_v1", "geologic_unit_code")>
    <InlineData("Populate_dt_atterberg", "GeoSample_v1", "liquid_limit")>
    <InlineData("Populate_dt_atterberg", "GeoSample_v1", "activity")>
    <InlineData("Populate_dt_coordinate", "Location_v1", "coord_identifier coord_type_code rank")>
    <InlineData("Populate_dt_coordinate", "Location_v1", "x_coord coord_type_code coord_identifier")>
    <InlineData("Populate_dt_well", "Well_v1", "depth_to_bedrock")>
    <InlineData("HasSubfacilityCode", "Location_v1", "subfacility_code")>
    <InlineData("Populate_rt_company", "Location_v1", "subcontractor_name_code")>
    <InlineData("Populate_construct_contractor", "Well_v1", "construct_contractor")>
    <InlineData("Populate_lab_name_code", "TestResultsQC_v1", "lab_name_code")>
    <InlineData("Populate_dt_well_segment", "WellConstruction_v1", "depth_to_top_of_screen")>
    <InlineData("PopulateStaticProp", "GeoSample_v1", "geologic_unit_code")>
    <InlineData("HasTaskCode", "FieldSample_v1", "task_code")>
    <InlineData("HasChainOfCustody", "LabSample_v1", "chain_of_custody")>
    <InlineData("HasSampleDeliveryGroup", "LabSample_v1", "sample_delivery_group")>
    <InlineData("HasLabSdg", "TestResultsQC_v1", "lab_sdg")>
    Public Sub ConditionHoldsOnceTheRowHasItsValues(condition As String, section As String, columns As String)
        Dim s = Start()
        Dim row = s.Efd.Tables(section).NewRow()
        ' The condition is checked before each column is set, so it must hold only once every
        ' listed column has a value. For "coord_identifier coord_type_code rank" it is false with
        ' none, one and two of them filled, then true after rank.
        For Each column In columns.Split(" "c)
            Assert.False(CallByName(s.Handler, condition, CallType.Method, row))
            row(column) = "1"
        Next
        Assert.True(CallByName(s.Handler, condition, CallType.Method, row))
    End Sub

    <Fact>
    Public Sub ValuesAndTheTargetRowsTheyFill()
        Dim s = Start()
        Dim target = NewTarget()
        target.Tables.Add("rt_matrix_class").Columns.AddRange({New DataColumn("matrix_class"), New DataColumn("matrix_class_desc"), New DataColumn("status_flag"), New DataColumn("ebatch")})
        Dim detail = target.Tables.Add("rt_analyte_detail")
        For Each column In {"cas_rn", "a", "b", "c", "flag"}
            detail.Columns.Add(column)
        Next
        Dim mapped = target.Tables.Add("mapped")
        For Each column In {"ebatch", "file_type", "SIZE", "sample_id"}
            mapped.Columns.Add(column)
        Next
        mapped.Columns.Add("result_numeric", GetType(Double))
        ' Only the first column is filled, so ebatch is "9" and the other columns are DBNull.
        Dim t = mapped.Rows.Add("9")

        ' Each call runs twice, yet the assertion below expects one row per class, so a repeated
        ' class adds no second row.
        For i = 1 To 2
            Assert.Equal("FIELD", s.Handler.MatrixClass_FIELD(Nothing, t))
            Assert.Equal("LAB", s.Handler.MatrixClass_LAB(Nothing, t))
        Next
        ' Columns 0 and 3 are matrix_class and ebatch, so each new row carries the target row's
        ' ebatch "9".
        Assert.Equal({"FIELD|9", "LAB|9"}, target.Tables("rt_matrix_class").Rows.Cast(Of DataRow).Select(Function(r) $"{r(0)}|{r(3)}"))

        Dim file = s.Efd.Tables("Files_v1").NewRow()
        file("content") = "Y29udGVudA=="
        file("file_date") = "2024-01-02 14:35:59"
        Assert.Equal("Y29udGVudA==", CStr(s.Handler.GetFileContent(file, t)))
        ' The stored 14:35:59 compares equal to 14:35, so the seconds are dropped rather than
        ' rounded up to 14:36.
        Assert.Equal(#2024-01-02 14:35#, CDate(s.Handler.GetFileDate(file)))
        ' Once external_url is set, the content becomes the URL's bytes in the default encoding as
        ' Base64, and the target row's file_type becomes ".uri".
        file("external_url") = "http://localhost/a"
        Assert.Equal(Convert.ToBase64String(Text.Encoding.Default.GetBytes("http://localhost/a")), CStr(s.Handler.GetFileContent(file, t)))
        Assert.Equal(".uri", CStr(t("file_type")))

        Dim result = s.Efd.Tables("TestResultsQC_v1").NewRow()
        result("result_value") = "5.5"
        ' The text is returned unchanged while the parsed number lands in the Double column
        ' result_numeric.
        Assert.Equal("5.5", s.Handler.GetResultValue(result, t))
        Assert.Equal(5.5, CDbl(t("result_numeric")))

        Dim equipment = s.Efd.Tables("Equipment_v1").NewRow()
        equipment("size") = "2 in"
        ' The method returns an empty string and copies the size into the target's SIZE column.
        Assert.Equal("", s.Handler.dt_equipment_size(equipment, t))
        Assert.Equal("2 in", CStr(t("SIZE")))

        Dim geo = s.Efd.Tables("GeoSample_v1").NewRow()
        geo("sys_sample_code") = "MW1_S1"
        geo("liquid_limit") = "40"
        Assert.Equal("40", s.Handler.GetLiquidLimit(geo, t))
        ' 10 is the sample_id of the dt_sample row whose sys_sample_code is MW1_S1.
        Assert.Equal("10", CStr(t("sample_id")))
        geo("liquid_limit") = DBNull.Value
        geo("plastic_limit") = "20"
        ' With liquid_limit DBNull the result is empty, even though plastic_limit is set.
        Assert.Equal("", s.Handler.GetLiquidLimit(geo, t))

        Dim level = s.Efd.Tables("WaterLevel_v1").NewRow()
        level("lnapl_cas_rn") = "LNAPL"
        level("dnapl_cas_rn") = "DNAPL"
        For i = 1 To 2
            Assert.Equal("LNAPL", s.Handler.Populate_lnapl_analyte_detail(level, t))
            Assert.Equal("DNAPL", s.Handler.Populate_dnapl_analyte_detail(level, t))
        Next
        ' Two rounds of calls still leave one detail row per cas_rn, with column a empty and flag
        ' R.
        Assert.Equal({"LNAPL||R", "DNAPL||R"}, detail.Rows.Cast(Of DataRow).Select(Function(r) $"{r(0)}|{r(1)}|{r(4)}"))
    End Sub

    <Fact>
    Public Sub TestIdIsTheExistingTestWithTheSameAlternateKey()
        Dim s = Start()
        Dim target = NewTarget()
        Dim row = s.Efd.Tables("TestResultsQC_v1").NewRow()
        For Each value In {"sys_sample_code=MW1_S1", "lab_anl_method_name=8260B", "analysis_date=2024-01-03", "total_or_dissolved=T", "test_type=INITIAL", "column_number=NA"}
            row(value.Split("="c)(0)) = value.Split("="c)(1)
        Next
        Dim test = target.Tables("dt_test").NewRow()
        Assert.Equal(8, s.Handler.GetTestID(row, test))
        ' Rows(1) is test 8, the row that matched. The next call still returns 8, so the result
        ' does not depend on that row staying in dt_test.
        target.Tables("dt_test").Rows(1).Delete()
        Assert.Equal(8, s.Handler.GetTestID(row, test))
        row("column_number") = "1"
        ' Changing only column_number to "1" matches no test, and the handler returns -1.
        Assert.Equal(-1, s.Handler.GetTestID(row, test))
    End Sub
End Class

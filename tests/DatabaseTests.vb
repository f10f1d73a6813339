''' <summary>The jobs that query the host's database (tests/run makes it and sets EDP_CONNECTION).</summary>
Public Class DatabaseTests
    <Fact>
    Public Sub LabSampleMustMatchTheDatabaseSample()
        Dim s = Start(database:=True)
        Dim lab = s.Efd.Tables("LabSample_v1")
        ' Matches the database sample MW1_S1. moved keeps that code with location MW2 and another
        ' day, so sample_date and sys_loc_code each draw ERR_18_VALIDATE.
        Dim same = Load(lab, "sample_source=LAB", "sample_date=2024-01-02 16:00", "sys_loc_code=MW1", "sys_sample_code=MW1_S1", "sample_type_code=N")
        Dim moved = Load(lab, "sample_source=LAB", "sample_date=2024-01-03", "sys_loc_code=MW2", "sys_sample_code=MW1_S1", "sample_type_code=N")
        ' The unknown code draws ERR_31_REQUIRED_VALUE, while type LB and the unlisted type ZZ
        ' draw neither code, even with the unknown code NOPE.
        Dim unknown = Load(lab, "sample_source=LAB", "sample_date=2024-01-02", "sys_sample_code=MW9_S1", "sample_type_code=N")
        Dim exempt = Load(lab, "sample_source=LAB", "sample_date=2024-01-02", "sys_sample_code=NOPE", "sample_type_code=LB")
        Dim untyped = Load(lab, "sample_source=LAB", "sample_date=2024-01-02", "sys_sample_code=NOPE", "sample_type_code=ZZ")
        For Each row In {same, exempt, untyped}
            Assert.Empty(s.Handler.Err.Entries.Where(Function(x) x.Row Is row AndAlso {EddErrors.ERR_18_VALIDATE, EddErrors.ERR_31_REQUIRED_VALUE}.Contains(x.Code)))
        Next
        Assert.Equal({EddErrors.ERR_18_VALIDATE}, s.Handler.Codes(moved, "sample_date"))
        Assert.Equal({EddErrors.ERR_18_VALIDATE}, s.Handler.Codes(moved, "sys_loc_code"))
        Assert.Equal({EddErrors.ERR_31_REQUIRED_VALUE}, s.Handler.Codes(unknown, "sys_sample_code"))
        ' The bare date 2024-01-02 clears the sample_date code, just as same passed at 16:00 on
        ' that day.
        moved("sample_date") = "2024-01-02"
        Assert.Empty(s.Handler.Codes(moved, "sample_date"))
    End Sub

    <Fact>
    Public Sub DataProviderMayComeFromTheDatabaseButNotAsALab()
        Dim s = Start(database:=True)
        Dim location = s.Efd.Tables("Location_v1")
        ' Only ACME and DBCO are accepted; LABCO, DBLAB and NOBODY each leave a code on
        ' data_provider.
        For Each provider In {"ACME", "DBCO", "LABCO", "DBLAB", "NOBODY"}
            Dim row = Load(location, "sys_loc_code=" & provider, "data_provider=" & provider)
            Assert.Equal(provider = "ACME" OrElse provider = "DBCO", s.Handler.Codes(row, "data_provider").Length = 0)
        Next
    End Sub

    <Fact>
    Public Sub LocationMustBeInTheSectionOrTheFacility()
        Dim s = Start(database:=True)
        ' In each section, NEW1 from this EDD's Location_v1 and MW2, which that section doesn't
        ' hold, both pass; MW9 draws ERR_16_FK_NOT_FOUND.
        Load(s.Efd.Tables("Location_v1"), "sys_loc_code=NEW1")
        For Each section In {"FieldResults_v1", "LocationParameter_v1", "WaterTable_v1", "DownholePoint_v1", "DrillActivity_v1", "Lithology_v1", "WellConstruction_v1",
                             "ExtractionInjectionWells_v1", "Purge_v1", "BasicResults_v1", "GeoSample_v1", "Equipment_v1", "LabSample_v1", "FieldSample_v1", "WaterLevel_v1", "Well_v1"}
            For Each code In {"NEW1", "MW2", "MW9"}
                Dim row = Load(s.Efd.Tables(section), "sample_source=LAB", "sample_date=2024-01-02", "sys_sample_code=X", "sys_loc_code=" & code)
                Assert.Equal(If(code = "MW9", {EddErrors.ERR_16_FK_NOT_FOUND}, {}), s.Handler.Codes(row, "sys_loc_code"))
            Next
        Next
    End Sub

    <Fact>
    Public Sub AnEddInTheFormatsOrderFindsTheLocationsItHolds()
        Dim written As New EddFormatDefinition(IO.Path.Combine(AppContext.BaseDirectory, "LORBETIA.xsd"))
        For Each section In {"Location_v1", "LabSample_v1", "FieldSample_v1", "Well_v1"}
            ' Rows.Add() with no values returns the new row, whose sys_loc_code is then set.
            written.Tables(section).Rows.Add()("sys_loc_code") = "NEW1"
        Next
        ' GONE is held by no Location_v1 row, so after Open it is the only row expected to draw
        ' ERR_16.
        written.Tables("Well_v1").Rows.Add()("sys_loc_code") = "GONE"
        Dim file = IO.Path.ChangeExtension(IO.Path.GetTempFileName(), ".xml")
        written.WriteXml(file)
        Dim s = Start(database:=True)
        s.Handler.Open(file, s.Efd)
        Assert.Equal({"Well_v1 GONE"}, s.Handler.Err.Entries.Where(Function(x) x.Code = EddErrors.ERR_16_FK_NOT_FOUND).Select(Function(x) $"{x.Row.Table.TableName} {x.Row("sys_loc_code")}"))
    End Sub

    <Fact>
    Public Sub FieldResultTestTakesItsMethodFromTheConfiguration()
        Dim s = Start(database:=True)
        Dim target = NewTarget()
        Dim row = Load(s.Efd.Tables("FieldResults_v1"), "sys_sample_code=MW1_S1", "result_date=2024-01-02 10:30")
        ' For sample MW1_S1 at 2024-01-02 10:30, the test id expected from the configuration is 7.
        Assert.Equal(7, s.Handler.GetTestID(row, target.Tables("dt_test").NewRow()))
    End Sub

    <Fact>
    Public Sub PreSamplingEddIsFilledFromThePlannedSamplesOfTheTask()
        Dim s = Start(database:=True)
        ' The returned name starts with the task code and the kind; Single() requires that each
        ' filled section holds exactly one row.
        Assert.Equal("T1_field.F1.LORBETIA", s.Handler.PopulatePreSamplingEdd(s.Efd, s.Efd.Package, "T1", "field"))
        Assert.Equal("MW1_202401021030", s.Efd.Tables("FieldSample_v1").Rows.Cast(Of DataRow).Single()("sys_sample_code").ToString())
        Assert.Equal("pH", s.Efd.Tables("FieldResults_v1").Rows.Cast(Of DataRow).Single()("chemical_name").ToString())
        Assert.Equal("Spring sampling", s.Efd.Tables("Task_v1").Rows.Cast(Of DataRow).Single()("task_desc").ToString())
        Assert.Equal("LL", s.Efd.Tables("Location_v1").Rows.Cast(Of DataRow).Single()("coord_type_code").ToString())
        Assert.Equal("105.5", s.Efd.Tables("Well_v1").Rows.Cast(Of DataRow).Single()("top_casing_elev").ToString())
        Assert.Equal("Sand", s.Efd.Tables("Lithology_v1").Rows.Cast(Of DataRow).Single()("material_name").ToString())

        Assert.Equal("T1_lab.F1.LORBETIA", s.Handler.PopulatePreSamplingEdd(s.Efd, s.Efd.Package, "T1", "lab"))
        Assert.Equal("MW1_202401021030", s.Efd.Tables("LabSample_v1").Rows.Cast(Of DataRow).Single()("sys_sample_code").ToString())
        ' Sorting the method|chemical|lab strings keeps the check from depending on row order; the
        ' FIELD row has no lab_name_code.
        Assert.Equal({"8260B|Benzene|LABCO", "FIELD|pH|"}, s.Efd.Tables("TestResultsQC_v1").Rows.Cast(Of DataRow).Select(Function(r) $"{r("lab_anl_method_name")}|{r("chemical_name")}|{r("lab_name_code")}").OrderBy(Function(x) x))
    End Sub
End Class

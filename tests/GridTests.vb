Imports EarthSoft.EDP.Grid

Public Class GridTests
    ''' <summary>
    ''' Each case edits one cell in the first row of the section's default view and expects the host
    ''' to recheck the listed columns of that row in that order; an empty list means none.
    ''' </summary>
    <Theory>
    <InlineData("LabSample_v1", "sample_type_code", "parent_sample_code sys_sample_code sample_date sys_loc_code")>
    <InlineData("LabSample_v1", "matrix_code", "")>
    <InlineData("FieldSample_v1", "sample_date", "sys_sample_code")>
    <InlineData("TestResultsQC_v1", "analysis_location", "lab_name_code qc_level lab_sample_id lab_matrix_code dilution_factor")>
    <InlineData("Location_v1", "elev_accuracy_unit", "coord_type_code coord_identifier elev_accuracy_value elev_accuracy_unit")>
    <InlineData("Location_v1", "depth_unit", "total_depth depth_unit")>
    <InlineData("WaterLevel_v1", "water_level_depth", "water_level_elev")>
    <InlineData("Well_v1", "datum_desc", "datum_start_date")>
    <InlineData("FieldResults_v1", "sys_loc_code", "")>
    Public Sub AnEditRechecksTheDependentCellsOfItsRow(section As String, edited As String, rechecked As String)
        Dim s = Start()
        Load(s.Efd.Tables(section), "sample_source=LAB", "sample_date=2024-01-02", "sys_sample_code=S1")
        Dim edp As New Host()
        s.Handler.Grid_AfterCellUpdate(Nothing, New CellEventArgs(s.Efd.Tables(section).DefaultView(0), edited), edp)
        Assert.Equal(rechecked, String.Join(" ", edp.Rechecked.Select(Function(c) c.Column.Key)))
    End Sub

    <Fact>
    Public Sub ARecheckUpdatesTheRowsErrors()
        Dim s = Start()
        Dim row = Load(s.Efd.Tables("TestResultsQC_v1"), "sys_sample_code=S1", "reportable_result=Y")
        Dim e As New CellEventArgs(s.Efd.Tables("TestResultsQC_v1").DefaultView(0), "lab_qualifiers")
        ' The cell is written before the handler runs, and the host writes reportable_result back,
        ' so it is checked again and draws ERR_02.
        e.Cell.Value = "E"
        s.Handler.Grid_AfterCellUpdate(Nothing, e, New Host())
        Assert.Equal({EddErrors.ERR_02_INAPPROPRIATE_FILLIN}, s.Handler.Codes(row, "reportable_result"))
    End Sub

    <Fact>
    Public Sub FileFieldsComeFromTheFile()
        Dim s = Start()
        Dim file = IO.Path.ChangeExtension(IO.Path.GetTempFileName(), ".pdf")
        IO.File.WriteAllText(file, "x")
        Dim row = Load(s.Efd.Tables("Files_v1"), "file_name=report")
        Dim e As New CellEventArgs(s.Efd.Tables("Files_v1").DefaultView(0), "file_name")
        ' With no lookup, file_type is the extension; file_date is the creation time as text, and
        ' content is the Base64 of the UTF-16 text "edp.file::" followed by the path.
        s.Handler.PopulatedFileFields(e, file)
        Assert.Equal(".pdf", row("file_type").ToString())
        Assert.Equal(IO.File.GetCreationTime(file).ToString(), row("file_date").ToString())
        Assert.Equal("edp.file::" & file, Text.Encoding.Unicode.GetString(Convert.FromBase64String(row("content").ToString())))

        Dim types As New DataTable()
        types.Columns.Add("extension")
        types.Columns.Add("file_type")
        types.Rows.Add(".pdf", "PDF")
        ' A lookup view sorted on extension maps .pdf to PDF, which replaces the bare extension.
        CType(s.Efd.Tables("Files_v1").Columns("file_type"), EddColumn).Lookup = New DataView(types) With {.Sort = "extension"}
        s.Handler.PopulatedFileFields(e, file)
        Assert.Equal("PDF", row("file_type").ToString())

        ' For a path that doesn't exist, all three fields are set to DBNull.
        s.Handler.PopulatedFileFields(e, file & ".missing")
        Assert.True(row.IsNull("file_type") AndAlso row.IsNull("file_date") AndAlso row.IsNull("content"))
    End Sub
End Class

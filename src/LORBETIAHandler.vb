' Validates the tables of an EDD format by attaching event handlers to them once the format
' definition has loaded. AddDataHandlers must run first. It captures the tables, a cloned database
' connection and the LabSample-to-TestResultsQC relation. It then wires ColumnChanged and
' RowChanged events to per-table dispatch methods. Each dispatch method routes the changed column
' to one or more numbered checks, row-level events run whole-row checks and store a snapshot of
' key TestResultsQC values, ErrorMessage supplies the text for each custom code, and the Err
' setter marks several codes as warnings.
Imports System.Windows.Forms
Imports EarthSoft.EDP
Imports EarthSoft.Common.Extensions
Imports EarthSoft.EDP.Checks
Imports Result = EarthSoft.EDP.Checks.Result
Imports EarthSoft.Common.Data

Partial Public Class LORBETIAHandler
    Inherits EarthSoft.EDP.EddCustomHandler

#Region " Variables "

    ''' <summary>
    ''' Stays Nothing unless the package supplied a connection when AddDataHandlers ran; otherwise
    ''' it holds a clone of that connection rather than the package's own object.
    ''' </summary>
    Dim Connection As EarthSoft.Common.Data.Connection = Nothing
    ''' <summary>
    ''' Set in AddDataHandlers; it is Nothing before that call.
    ''' </summary>
    Private _formatDefinition As EarthSoft.EDP.EddFormatDefinition = Nothing

    Dim DataProvider As DataTable
    Dim LabSample As DataTable
    Dim FieldResults As DataTable
    Dim TestResults As DataTable
    Dim TestResultsQC As DataTable
    Dim Location As DataTable
    Dim Well As DataTable
    Dim FieldSample As EarthSoft.EDP.EddTable
    Dim WaterLevel As DataTable
    Dim WellConstruction As DataTable
    Dim Files As DataTable
    ''' <summary>
    ''' Parent relation from LabSample_v1 to TestResultsQC_v1, looked up by its full name at the end
    ''' of AddDataHandlers and passed to the date checks on TestResultsQC_v1.
    ''' </summary>
    Dim Smp_TrsQc As EarthSoft.EDP.EddRelation

    Dim sampleRow As DataRow
    Dim IsLoading As Boolean = False
    Dim _dbSamples As New DataTable
    Dim _dbLocations As New Dictionary(Of String, Boolean)
    Dim disableERR18 As Boolean = False

    Dim resultChecker As Result

#End Region

    ''' <summary>
    ''' Builds the in-memory sample table with its schema and key before any data arrives, and
    ''' creates the result checker bound to this handler.
    ''' </summary>
    Public Sub New()
        _dbSamples.Columns.Add("sys_sample_code", GetType(String))
        _dbSamples.Columns.Add("sample_date", GetType(DateTime))
        _dbSamples.Columns.Add("sys_loc_code", GetType(String))
        ' Keying on sys_sample_code lets Rows.Find look up a sample by code, and a second row with
        ' the same code is rejected with a ConstraintException.
        _dbSamples.PrimaryKey = New DataColumn() {_dbSamples.Columns("sys_sample_code")}
        resultChecker = New Result(Me)
    End Sub

    ''' <summary>
    ''' Reading falls through to the base class, but each assignment also resets the status of six
    ''' codes.
    ''' </summary>
    Public Overrides Property Err As EddError
        Get
            Return MyBase.Err
        End Get
        Set(value As EddError)
            ' The six status changes run on every assignment, so a newly assigned error collection
            ' always has ERR13, ERR14, ERR50, ERR51, ERR28 and ERR31 set to Warning status. The
            ' messages for four of these codes begin with "Warning:".
            _Err = value
            _Err.SetStatus(EddErrors.ERR13, EddError.ErrorStatus.Warning)
            _Err.SetStatus(EddErrors.ERR14, EddError.ErrorStatus.Warning)
            _Err.SetStatus(EddErrors.ERR50, EddError.ErrorStatus.Warning)
            _Err.SetStatus(EddErrors.ERR51, EddError.ErrorStatus.Warning)
            _Err.SetStatus(EddErrors.ERR28, EddError.ErrorStatus.Warning)
            _Err.SetStatus(EddErrors.ERR31, EddError.ErrorStatus.Warning)
        End Set
    End Property

#Region " Functions "


    ''' <summary>
    ''' Returns the Error Message
    ''' </summary>
    ''' <param name="err">Err.Num</param>
    ''' <returns>ErrorMessage</returns>
    ''' <remarks>
    ''' </remarks>
    Public Overrides Function ErrorMessage(ByVal err As EddErrors) As String
        ' Maps each custom code handled here to fixed message text; the text matches on the enum
        ' value only and does not depend on the row being checked.
        Select Case err
            Case EddErrors.ERR01
                Return "Reportable_result cannot be 'Yes' where organic_yn=Y and lab_qualifiers=B."
            Case EddErrors.ERR02
                Return "Reportable_result cannot be 'Yes' where lab_qualifiers=E, G, P, or R."
            Case EddErrors.ERR03
                Return "Measurement_date cannot precede calibration_date."
            Case EddErrors.ERR04
                Return "Sample must have related test/result."
            Case EddErrors.ERR05
                Return "Reporting_detection_limit cannot be null when detect_flag=N and result_type_code=TRG, TIC, or SC and method_detection_limit is null."
            Case EddErrors.ERR06
                Return "Result_value is required where detect_flag='Y' and result_type_code='TRG' or 'TIC'"
            Case EddErrors.ERR07
                Return "Cannot be less than the original concentration."
            Case EddErrors.ERR08
                Return "Data_provider must exist in the DataProvider section, package, or database where company_type is not 'LAB'."
            Case EddErrors.ERR09
                Return "Date cannot precede sample_date."
            Case EddErrors.ERR10
                Return "Parent sample code is required for the associated sample type."
            Case EddErrors.ERR11
                Return "If analysis_location = FL or LB, then lab_name_code, qc_level, lab_sample_id, lab_matrix_code and dilution_factor are required."
            Case EddErrors.ERR12
                Return "Total decimal digits cannot exceed 10 decimal places."
            Case EddErrors.ERR13
                Return "Warning: The result is outside the baseline range for this parameter."
            Case EddErrors.ERR14
                Return "Warning: field should be populated."
            Case EddErrors.ERR15
                'SECTION: TestResultsQC_v1     TABLEFIELD: result_value   MESSAGE: Result_value is required unless detect_flag='N', qualifier='<', and quantitation_limit is populated.
                'SECTION: TestResults_v1     TABLEFIELD: result_value   MESSAGE: Result_value is required unless detect_flag='N', qualifier='<', and quantitation_limit is populated.
                Return "Result_value is required unless detect_flag='N', qualifier='<', and quantitation_limit is populated."
            Case EddErrors.ERR16
                '  SECTION: FieldSample_v1     Tablefield: sys_loc_code           MESSAGE: Sys_loc_code must exist in the location section or database.
                '  SECTION: LabSample_v1     Tablefield: sys_loc_code           MESSAGE: Sys_loc_code must exist in the location section or database.
                Return "Sys_loc_code must exist in the location section or database."
            Case EddErrors.ERR18
                Return "External URL is invalid/inaccessible."
            Case EddErrors.ERR19
                Return "If sample_source = LAB then matrix_code must end in Q."
            Case EddErrors.ERR20
                Return "Parent sample code is required if sample_type_code = BD, FD, LR, MS, SD, or MSD."
            Case EddErrors.ERR21
                Return "Interpreted Qualifiers has an incorrect value in it."
            Case EddErrors.ERR22
                Return "If lab_qualifiers is populated then interpreted_qualifiers must equal lab_qualifiers."
            Case EddErrors.ERR23
                Return "validator_qualifiers has an incorrect value in it."
            Case EddErrors.ERR24
                Return "method_detection_limit and reporting_detection_limit cannot both be empty."
            Case EddErrors.ERR25
                Return "sample_name cannot be equal to TestResultQC_v1.lab_sample_id when sample_source = Field"
            Case EddErrors.ERR26
                Return "end_depth must be >= to start_depth."
            Case EddErrors.ERR27
                Return "If end_depth or start_depth is valued, then depth_unit must be valued."
            Case EddErrors.ERR28
                Return "If sample_type_code = FIELD then sys_sample_code must end with sample_date in the format yyyymmddhhmm, e.g. 201910020520 for a sample_date of 10/2/2019 5:20:00 AM"
            Case EddErrors.ERR29
                ' SECTION: TestResultsQC_v1     TABLEFIELD: prep_method     MESSAGE: if prep_method <> None, prep_date must be populated
                ' SECTION: TestResults_v1     TABLEFIELD: prep_method     MESSAGE: if prep_method <> None, prep_date must be populated
                Return " if prep_method <> None, prep_date must be populated"
            Case EddErrors.ERR30
                Return "result_value must be blank if detect_flag = N"
            Case EddErrors.ERR31
                Return "column_number cannot equal NA when lab_anl_method_name is like 8151* or 8082* or 8081*"
            Case EddErrors.ERR50
                Return "Warning: Sys_sample_code should exist in the database if rt_sample_type.sample_class is not 'LQ' based on sample_type_code."
            Case EddErrors.ERR51
                Return "Warning: Sample_date and sys_loc_code must be the same in the database if rt_sample_type.sample_class is not 'LQ'."
            ' Any code not listed here, including the base library's own codes, gets the base
            ' class message.
            Case Else
                Return MyBase.ErrorMessage(err)
        End Select
    End Function

    ''' <summary>
    ''' Add Data handlers and checkers AFTER XML has been imported
    ''' </summary>
    ''' <param name="Efd">Current Format Definition</param>
    ''' <remarks>
    ''' Data handlers can be set here
    ''' </remarks>
    Public Overrides Sub AddDataHandlers(ByRef Efd As EddFormatDefinition)
        ' Cloning happens only when the package has a connection, so code that uses Connection
        ' must allow for Nothing.
        If Efd.package.Connection IsNot Nothing Then Connection = Efd.package.Connection.Clone()
        _formatDefinition = Efd

        ' Tables are looked up by their exact section names. Each field keeps a reference to the
        ' live table, so later edits to these tables raise the events wired below.
        DataProvider = Efd.Tables("DataProvider_v1")
        LabSample = Efd.Tables("LabSample_v1")
        FieldResults = Efd.Tables("FieldResults_v1")
        TestResultsQC = Efd.Tables("TestResultsQC_v1")
        Location = Efd.Tables("Location_v1")
        FieldSample = Efd.Tables("FieldSample_v1")
        Well = Efd.Tables("Well_v1")
        WaterLevel = Efd.Tables("WaterLevel_v1")
        Files = Efd.Tables("Files_v1")

        ' ColumnChanged fires after a single column value has changed, so each check sees the new
        ' value in the event arguments and the rest of the row as it stands.
        AddHandler LabSample.ColumnChanged, AddressOf CheckLabSample_v1
        AddHandler FieldResults.ColumnChanged, AddressOf CheckFieldResults_v1
        AddHandler TestResultsQC.ColumnChanged, AddressOf CheckTestResultsQC_v1
        ' TestResultsQC_v1 gets both a column-level handler and a row-level handler; the row-level
        ' one refreshes the memorialization snapshot after each row change.
        AddHandler TestResultsQC.RowChanged, AddressOf TestResultsQC_RowChanged
        AddHandler WaterLevel.ColumnChanged, AddressOf CheckWaterLevel_v1
        AddHandler Files.ColumnChanged, AddressOf CheckFiles_v1
        AddHandler Location.ColumnChanged, AddressOf CheckLocation_v1
        AddHandler Well.ColumnChanged, AddressOf CheckWell_v1
        AddHandler FieldSample.ColumnChanged, AddressOf CheckFieldSample_v1
        AddHandler Efd.Tables("LocationParameter_v1").ColumnChanged, AddressOf CheckLocationParameter_v1
        AddHandler Efd.Tables("WaterTable_v1").ColumnChanged, AddressOf CheckWaterTable_v1
        AddHandler Efd.Tables("DownholePoint_v1").ColumnChanged, AddressOf CheckDownholePoint_v1
        AddHandler Efd.Tables("DrillActivity_v1").ColumnChanged, AddressOf CheckDrillActivity_v1
        AddHandler Efd.Tables("Lithology_v1").ColumnChanged, AddressOf CheckLithology_v1
        AddHandler Efd.Tables("WellConstruction_v1").ColumnChanged, AddressOf CheckWellConstruction_v1
        AddHandler Efd.Tables("ExtractionInjectionWells_v1").ColumnChanged, AddressOf CheckExtractionInjectionWells_v1
        AddHandler Efd.Tables("Purge_v1").ColumnChanged, AddressOf CheckPurge_v1
        AddHandler Efd.Tables("BasicResults_v1").ColumnChanged, AddressOf CheckBasicResults_v1
        AddHandler Efd.Tables("GeoSample_v1").ColumnChanged, AddressOf CheckGeoSample_v1
        AddHandler Efd.Tables("Equipment_v1").ColumnChanged, AddressOf CheckEquipment_v1
        ' TestBatch_v1 is checked only at row level, after a row is added, changed or committed,
        ' not column by column.
        AddHandler Efd.Tables("TestBatch_v1").RowChanged, AddressOf CheckTestBatch_v1
        ' LabSample_v1 also runs a row-level check, which suits a rule that spans several columns
        ' and is easier to judge on a finished row.
        AddHandler LabSample.RowChanged, AddressOf LabSample_RowChanged
        ' Fetched after the handlers are attached; it is only read when a TestResultsQC_v1 date
        ' column changes, which happens after this method has returned.
        Smp_TrsQc = TestResultsQC.ParentRelations("FK_TestResultsQC_v1_LabSample_v1.required")

    End Sub

#End Region

#Region " Error Checks "

    Private Sub CheckLabSample_v1(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)

        ' Lowercasing the column name makes the routing case-insensitive, so a column whose
        ' definition is spelled "Sys_Loc_Code" still reaches its checks.
        Select Case e.Column.ColumnName.ToLower
            Case "sample_type_code"
                'SECTION: LabSample_v1     TABLEFIELD: sample_type_code
                ERR18(e)
                ERR21(e)
                ERR29(e)
            Case "parent_sample_code"
                'SECTION: LabSample_v1     TABLEFIELD: parent_sample_code
                ERR21(e)
            Case "sample_date"
                'SECTION: LabSample_v1     TABLEFIELD: sample_date
                ERR18(e)
            Case "sys_loc_code"
                'SECTION: LabSample_v1     TABLEFIELD: sys_loc_code
                ERR18(e)
                ERR19(e)
            Case "sys_sample_code"
                ERR18(e)
                ERR38(e)
            ' matrix_code and sample_source share one check, so the pair is re-evaluated whichever
            ' of the two is edited.
            Case "matrix_code", "sample_source"
                ERR28(e)
            ' end_depth and start_depth run the same two checks, so the depth pair is rechecked
            ' when either side changes.
            Case "end_depth"
                ERR34(e)
                ERR36(e)
            Case "start_depth"
                ERR34(e)
                ERR36(e)
            Case "depth_unit"
                ERR37(e)
            Case "sample_name"
                ERR35(e)
        End Select

    End Sub

    ''' <summary>
    ''' Runs ERR20 against the whole row after each add, edit or commit, rather than on a single
    ''' column.
    ''' </summary>
    Private Sub LabSample_RowChanged(ByVal sender As Object, ByVal e As System.Data.DataRowChangeEventArgs)
        'SECTION: LabSample_v1     TABLEFIELD: NA
        ERR20(e.Row)
    End Sub

    Private Sub CheckFieldSample_v1(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        ' sample_date and sys_loc_code both run ERR04, so that check is repeated when either value
        ' changes.
        Select Case e.Column.ColumnName.ToLower()
            Case "parent_sample_code"
                'SECTION: FieldSample_v1       TABLEFIELD: parent_sample_code
                ERR21(e)
            Case "sample_date"
                'SECTION: FieldSample_v1       TABLEFIELD: sample_date
                ERR04(e)
            Case "sample_type_code"
                'SECTION: FieldSample_v1       TABLEFIELD: sample_type_code
                ERR21(e)
            Case "sys_loc_code"
                'SECTION: FieldSample_v1       TABLEFIELD: sys_loc_code
                ERR04(e)
                ERR19(e)
            Case "end_depth"
                'SECTION: FieldSample_v1       TABLEFIELD: end_depth
        End Select
    End Sub

    ''' <summary>
    ''' Only sys_loc_code is checked in this section; changes to other columns pass through without
    ''' a check.
    ''' </summary>
    Private Sub CheckFieldResults_v1(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower()
            Case "sys_loc_code"
                'SECTION: FieldResults_v1       TABLEFIELD: sys_loc_code
                ERR19(e)
        End Select
    End Sub

    ''' <summary>
    ''' Checks the column change in the Water Level table
    ''' </summary>
    ''' <param name="sender">Event Sender</param>
    ''' <param name="e">Event Args</param>
    ''' <remarks></remarks>
    Private Sub CheckWaterLevel_v1(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        ' water_level_depth and historical_reference_elev share ERR03, and sys_loc_code runs the
        ' same ERR19 used by the sample and field result sections.
        Select Case e.Column.ColumnName.ToLower
            Case "water_level_depth"
                ERR03(e)
            Case "historical_reference_elev"
                ERR03(e)
            Case "sys_loc_code"
                ERR19(e)
            Case Else
        End Select
    End Sub

    Private Sub TestResultsQC_RowChanged(ByVal sender As Object, ByVal e As DataRowChangeEventArgs)
        ' Rebuilds the snapshot in the memorialization column after every row change, so it tracks
        ' the row's values as of its latest change.
        MemorializeOriginalVals(e.Row, "memorialization")
    End Sub

    ''' <summary>
    ''' The row must contain the target column and all nine source columns; DataRow throws if any of
    ''' these names is absent.
    ''' </summary>
    Private Sub MemorializeOriginalVals(ByVal row As DataRow, col As String)
        ' Null cells format as empty text, so a null result_value with detect_flag N gives
        ' "...|result_value:|...|detect_flag:N", and the nine values always keep their fixed order
        ' and labels.
        Dim memorialized As String = String.Format("chemical_name:{0}|cas_rn:{1}|result_value:{2}|MDL:{3}|RDL:{4}|QL:{5}|result_unit:{6}|detection_limit_unit:{7}|detect_flag:{8}",
                                                   row("chemical_name"), row("cas_rn"), row("result_value"), row("method_detection_limit"), row("reporting_detection_limit"), row("quantitation_limit"), row("result_unit"), row("detection_limit_unit"), row("detect_flag"))
        ' Writing a cell outside BeginEdit raises RowChanged again and re-enters this method. On
        ' that second pass the stored text equals the new snapshot, so nothing is written and the
        ' recursion stops.
        If row.IsNull(col) OrElse row(col) <> memorialized Then
            row(col) = memorialized
        End If
    End Sub

    Private Sub CheckTestResultsQC_v1(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        ' Routes each changed TestResultsQC_v1 column to its checks. Several columns share a
        ' check, so a rule that depends on more than one of them is rerun whichever one changes.
        Select Case e.Column.ColumnName.ToLower()
            Case "interpreted_qualifiers"
                'SECTION: TestResultsQC_v1     TABLEFIELD: interpreted_qualifiers
                ERR30(e)
                ERR31(e)
            Case "reportable_result"
                'SECTION: TestResultsQC_v1     TABLEFIELD: reportable_result
                ERR02(e)
            Case "validator_qualifiers"
                'SECTION: TestResultsQC_v1     TABLEFIELD: validator_qualifiers
                ERR32(e)
            Case "organic_yn"
                'SECTION: TestResultsQC_v1     TABLEFIELD: organic_yn
            Case "analysis_date"
                'SECTION: TestResultsQC_v1     TABLEFIELD: analysis_date
                ERR08_09_10(e, e.Column.ColumnName, Smp_TrsQc)
            ' analysis_date, prep_date and leachate_date all pass their own column name and the
            ' LabSample relation, so one routine handles each date against its parent sample row.
            ' prep_date also runs ERR39.
            Case "prep_date"
                'SECTION: TestResultsQC_v1     TABLEFIELD: prep_date
                ERR08_09_10(e, e.Column.ColumnName, Smp_TrsQc)
                ERR39(e)
            Case "leachate_date"
                'SECTION: TestResultsQC_v1     TABLEFIELD: leachate_date
                ERR08_09_10(e, e.Column.ColumnName, Smp_TrsQc)
            ' result_value, detect_flag and result_type_code all run ERR22, so that check is
            ' repeated whenever any of the three is edited.
            Case "result_value"
                'SECTION: TestResultsQC_v1     TABLEFIELD: result_value
                ERR22(e)
                ERR40(e)
            Case "detect_flag"
                'SECTION: TestResultsQC_v1     TABLEFIELD: detect_flag
                ERR22(e)
                ERR23(e)
            Case "method_detection_limit"
                'SECTION: TestResultsQC_v1     TABLEFIELD: method_detection_limit
                ERR33(e)
            Case "reporting_detection_limit"
                'SECTION: TestResultsQC_v1     TABLEFIELD: reporting_detection_limit
                ERR33(e)
                ERR23(e)
            Case "result_type_code"
                'SECTION: TestResultsQC_v1     TABLEFIELD: result_type_code
                ERR22(e)
                ERR23(e)
            ' Any change to the six lab-related columns reruns ERR25, because that check depends
            ' on the columns as a group.
            Case "analysis_location", "lab_name_code", "qc_level", "lab_sample_id", "lab_matrix_code", "dilution_factor"
                ERR25(e)
            ' column_number and lab_anl_method_name both run ERR41, so the pair is rechecked
            ' whichever of the two changes.
            Case "column_number"
                ERR41(e)
            Case "lab_anl_method_name"
                ERR41(e)
        End Select
    End Sub

#End Region


End Class

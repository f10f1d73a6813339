' Supplies the callbacks that the EDP custom handler calls while loading this format. Cell-change
' hooks re-run the update handling of a dependent cell. Value functions take an EDD row and a
' target row, return one value, and sometimes write other target columns as a side effect. Boolean
' predicates use null checks to decide whether a target table gets a row. GetTestID and
' GetAnalyticMethod keep per-instance Static caches, so rows that repeat a key or a format reuse
' the earlier lookup. PopulatePreSamplingEdd works in the opposite direction: it fills the
' format's tables from planned-sample queries for one task and returns a package name.
Imports EarthSoft.EDP
Imports EarthSoft.Common.IO
Imports EarthSoft.EDP.Lookups
Imports EarthSoft.Common.Data
Imports System.Text
Imports System.Linq
Imports Earthsoft.Common.Logging

Partial Public Class LORBETIAHandler
    Inherits EarthSoft.EDP.EddCustomHandler

    Private Sub WaterLevel_Refresh(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
        ' The column key is lowered before comparing, so keys that differ only in case still match
        ' the literals below.
        Dim s = e.Cell.Column.Key.ToLower
        ' Either input to the water level elevation has changed, so that cell is handed to
        ' edp.AfterCellUpdate to run its update handling again. Edits to other columns are
        ' ignored.
        If s = "water_level_depth" OrElse s = "historical_reference_elev" Then
            ' The target cell is looked up by name in the same grid row as the edited cell, so
            ' that row must have a water_level_elev column.
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("water_level_elev"))
        End If
    End Sub

    Private Sub Well_Refresh(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
        ' Same pattern as WaterLevel_Refresh, but any of five datum columns re-triggers the
        ' datum_start_date cell in the edited row.
        Dim s = e.Cell.Column.Key.ToLower
        If s = "datum_value" OrElse s = "datum_unit" OrElse s = "step_or_linear" OrElse s = "datum_collection_method_code" OrElse s = "datum_desc" Then
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("datum_start_date"))
        End If
    End Sub

    ''' <summary> Fills the table of files based on the incoming EDD filename </summary>
    Public Sub PopulatedFileFields(ByVal e As Object, ByVal filename As String)
        ' The cell argument is late bound (Object), so the member names below are resolved at run
        ' time.
        With e.cell.row.cells
            ' A missing file clears all three file fields to DBNull instead of leaving stale
            ' values behind.
            If System.IO.File.Exists(filename) Then
                Dim fileColumn = CType(Files.Columns("file_type"), EddColumn)
                ' Without a lookup the raw extension is stored. GetExtension keeps the leading
                ' dot, so "report.pdf" gives ".pdf".
                If fileColumn.Lookup Is Nothing Then
                    .Item("file_type").value = System.IO.Path.GetExtension(filename)
                Else
                    ' FindRows searches on the view's sort key, so this depends on the lookup view
                    ' being sorted on the column that holds extensions. The first match supplies
                    ' the stored file_type.
                    Dim rows = CType(fileColumn.Lookup, System.Data.DataView).FindRows(System.IO.Path.GetExtension(filename))
                    If rows.Length > 0 Then
                        .Item("file_type").value = rows(0).Item("file_type")
                    Else
                        ' An extension with no match in the lookup falls back to the raw
                        ' extension, the same value as the no-lookup case.
                        .Item("file_type").value = System.IO.Path.GetExtension(filename)
                    End If
                End If

                ' Uses the file's creation time, not its last write time.
                .Item("file_date").value = System.IO.File.GetCreationTime(filename)
                Try
                    Dim enc As New System.Text.UnicodeEncoding()
                    ' Content holds the Base64 of the UTF-16 bytes of the marker "edp.file::" plus
                    ' the path, not the file's bytes. Any exception is swallowed and content keeps
                    ' its previous value.
                    .item("content").value = Convert.ToBase64String(enc.GetBytes("edp.file::" & filename))
                Catch ex As Exception

                End Try

            Else
                .Item("file_type").value = DBNull.Value
                .Item("file_date").value = DBNull.Value
                .Item("content").value = DBNull.Value
            End If
        End With
    End Sub

    ''' <summary>
    ''' Returns the dt_test test_id that matches the row's test alternate key, or -1 when no dt_test
    ''' row matches. The key and its result are cached between calls, so consecutive rows that share
    ''' a key skip the DataView filter.
    ''' </summary>
    Public Function GetTestID(eddRow As DataRow, targetRow As DataRow) As Integer

        ' Static locals in an instance method live as long as the handler instance, so this cache
        ' persists across rows of one load.
        Static _alternateKey As TestAlternateKey = New TestAlternateKey
        Static _alternateKeyVersion As Integer

        Dim newTAK As New TestAlternateKey
        'get values for dt_test alternate key from eddRow
        newTAK.sample_id = MyBase.GetSampleId(eddRow, targetRow)
        ' Field results have no method, fraction, test type or column columns, so fixed values are
        ' used: the configured analytic method, fraction "N", test type "INITIAL" and column "NA".
        If eddRow.Table.TableName = "FieldResults_v1" Then
            newTAK.analytic_method = GetAnalyticMethod(eddRow)
            ' The date column must hold text that CDate can parse. An empty value raises an
            ' exception before any lookup.
            newTAK.analysis_date = CDate(eddRow("result_date").ToString)
            newTAK.fraction = "N"
            newTAK.test_type = "INITIAL"
            newTAK.column_number = "NA"
        Else
            newTAK.analytic_method = eddRow("lab_anl_method_name").ToString
            newTAK.analysis_date = CDate(eddRow("analysis_date").ToString)
            newTAK.fraction = eddRow("total_or_dissolved").ToString
            newTAK.test_type = eddRow("test_type").ToString
            newTAK.column_number = eddRow("column_number").ToString
        End If

        ' Only a key that differs from the previous call triggers a new search. The previous
        ' result is returned unchanged when Equals reports the same key.
        If Not _alternateKey.Equals(newTAK) Then
            _alternateKey = newTAK
            'look for existing test
            Dim sb As New StringBuilder(255)
            'build the sql string based on dt_test alternate key
            sb.Append("sample_id = '" & CStr(newTAK.sample_id) & "' AND analytic_method = '" & newTAK.analytic_method.Replace("'", "''") & "' ")
            ' IsNull maps a null dt_test column to the same default the key uses, so nulls compare
            ' as that default. Dates are written as #yyyy-MM-dd HH:mm:ss# literals for the
            ' DataView expression syntax.
            sb.Append(String.Format(" and isnull(analysis_date, #0001-01-01 00:00:00#) = #{0}#", newTAK.analysis_date.ToString("yyyy-MM-dd HH:mm:ss")))
            ' Single quotes are doubled in each text value so a value such as O'Brien stays inside
            ' its string literal in the filter.
            sb.Append(String.Format(" and isnull(fraction, '') = '{0}'", newTAK.fraction.Replace("'", "''")))
            sb.Append(String.Format(" and isnull(test_type, '') = '{0}'", newTAK.test_type.Replace("'", "''")))
            sb.Append(String.Format(" and isnull(column_number, '') = '{0}'", newTAK.column_number.Replace("'", "''")))
            ' The search uses the shared DefaultView of dt_test, so its RowFilter is left set to
            ' this key after the call.
            Dim view As DataView = targetRow.Table.DataSet.Tables("dt_test").DefaultView
            view.RowFilter = sb.ToString
            If view.Count > 0 Then
                ' Only the first matching row is used when several rows share the key.
                _alternateKeyVersion = CInt(view(0)("test_id"))
            Else
                _alternateKeyVersion = -1
            End If
        End If
        Return _alternateKeyVersion
    End Function

    Public Function Populate_dt_measure_datum(ByVal eddRow As System.Data.DataRow) As Boolean
        ' A dt_measure_datum row is produced only when the EDD row has a datum start date.
        If Not eddRow.IsNull("datum_start_date") Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Function Populate_dt_static_props(ByVal eddRow As System.Data.DataRow) As Boolean
        ' Returns True when at least one of the listed property columns is non-null, or when
        ' geologic_unit_code is set. For example, a row with only k filled gives True, and a row
        ' with every listed column null and no geologic unit gives False.
        If Not (eddRow.Item("geo_sample_code") Is System.DBNull.Value AndAlso
        eddRow.Item("e") Is System.DBNull.Value AndAlso
        eddRow.Item("e_max") Is System.DBNull.Value AndAlso
        eddRow.Item("e_min") Is System.DBNull.Value AndAlso
        eddRow.Item("n") Is System.DBNull.Value AndAlso
        eddRow.Item("specific_gravity") Is System.DBNull.Value AndAlso
        eddRow.Item("w") Is System.DBNull.Value AndAlso
        eddRow.Item("opt_w") Is System.DBNull.Value AndAlso
        eddRow.Item("s") Is System.DBNull.Value AndAlso
        eddRow.Item("k") Is System.DBNull.Value AndAlso
        eddRow.Item("k_unit") Is System.DBNull.Value AndAlso
        eddRow.Item("unit_wt") Is System.DBNull.Value AndAlso
        eddRow.Item("sat_unit_wt") Is System.DBNull.Value AndAlso
        eddRow.Item("dry_unit_wt") Is System.DBNull.Value AndAlso
        eddRow.Item("dry_unit_wt_max") Is System.DBNull.Value AndAlso
        eddRow.Item("dry_unit_wt_min") Is System.DBNull.Value AndAlso
        eddRow.Item("density_unit") Is System.DBNull.Value AndAlso
        eddRow.Item("rel_density") Is System.DBNull.Value AndAlso
        eddRow.Item("rel_compaction") Is System.DBNull.Value AndAlso
        eddRow.Item("consistency") Is System.DBNull.Value AndAlso
        eddRow.Item("organic_carbon") Is System.DBNull.Value AndAlso
        eddRow.Item("organic_carbon_unit") Is System.DBNull.Value AndAlso
        eddRow.Item("material_type") Is System.DBNull.Value) OrElse
        eddRow.Item("geologic_unit_code") IsNot System.DBNull.Value Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Function Populate_dt_atterberg(ByVal eddRow As System.Data.DataRow) As Boolean
        ' Same rule as Populate_dt_static_props for Atterberg limits. Any non-null limit, index or
        ' sample code gives True, and a non-null activity gives True by itself.
        If Not (eddRow.Item("geo_sample_code") Is System.DBNull.Value AndAlso
            eddRow.Item("liquid_limit") Is System.DBNull.Value AndAlso
            eddRow.Item("plastic_limit") Is System.DBNull.Value AndAlso
            eddRow.Item("shrinkage_limit") Is System.DBNull.Value AndAlso
            eddRow.Item("flow_index") Is System.DBNull.Value AndAlso
            eddRow.Item("plasticity_index") Is System.DBNull.Value) OrElse
            eddRow.Item("activity") IsNot System.DBNull.Value Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Writes the sample link into whichever key column the target table has, trying sample_id
    ''' first. It then returns the liquid limit as text.
    ''' </summary>
    Public Function GetLiquidLimit(ByVal eddRow As System.Data.DataRow, ByVal targetRow As System.Data.DataRow) As String
        If targetRow.Table.Columns.Contains("sample_id") Then
            ' When both columns exist, only sample_id is set; sys_sample_code is written only for
            ' tables that lack sample_id.
            targetRow("sample_id") = MyBase.GetSampleId(eddRow, targetRow)
        ElseIf targetRow.Table.Columns.Contains("sys_sample_code") Then
            targetRow("sys_sample_code") = eddRow("geo_sample_code")
        End If
        ' A null liquid_limit returns an empty string.
        Return eddRow("liquid_limit").ToString
    End Function

    Public Function Populate_dt_coordinate(ByVal eddRow As System.Data.DataRow) As Boolean
        With eddRow
            ' Both identifier columns are required. Beyond them, a single non-null value from the
            ' remaining coordinate fields is enough to create a row.
            If Not .IsNull("coord_identifier") AndAlso
              Not .IsNull("coord_type_code") AndAlso
              (Not .IsNull("observation_date") OrElse
              Not .IsNull("x_coord") OrElse
              Not .IsNull("y_coord") OrElse
              Not .IsNull("surf_elev") OrElse
              Not .IsNull("elev_unit") OrElse
              Not .IsNull("source_scale") OrElse
              Not .IsNull("subcontractor_name_code") OrElse
              Not .IsNull("horz_accuracy_value") OrElse
              Not .IsNull("horz_accuracy_unit") OrElse
              Not .IsNull("horz_datum_code") OrElse
              Not .IsNull("horz_collect_method_code") OrElse
              Not .IsNull("elev_accuracy_value") OrElse
              Not .IsNull("elev_accuracy_unit") OrElse
              Not .IsNull("elev_datum_code") OrElse
              Not .IsNull("elev_collect_method_code") OrElse
              Not .IsNull("verification_code") OrElse
              Not .IsNull("reference_point") OrElse
              Not .IsNull("geometric_type_code") OrElse
              Not .IsNull("rank")) Then
                Return True
            Else
                Return False
            End If
        End With

    End Function

    Public Function Populate_dt_well(ByVal eddRow As System.Data.DataRow) As Boolean
        ' A well row is needed only when at least one of the two well-level values is present.
        If Not eddRow.IsNull("depth_to_bedrock") OrElse Not eddRow.IsNull("top_casing_elev") Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' This predicate and the ones that follow gate optional target rows on a single column being
    ''' non-null.
    ''' </summary>
    Public Function HasSubfacilityCode(eddRow As DataRow) As Boolean
        Return Not eddRow.IsNull("subfacility_code")
    End Function

    Public Function Populate_rt_company(ByVal eddRow As System.Data.DataRow) As Boolean
        If Not eddRow.IsNull("subcontractor_name_code") Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Function Populate_construct_contractor(ByVal eddRow As System.Data.DataRow) As Boolean
        If Not eddRow.IsNull("construct_contractor") Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Function Populate_lab_name_code(ByVal eddRow As System.Data.DataRow) As Boolean
        If Not eddRow.IsNull("lab_name_code") Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Function Populate_dt_well_segment(ByVal eddRow As DataRow) As Boolean
        If Not eddRow.IsNull("depth_to_top_of_screen") Then
            Return True
        Else
            Return False
        End If
    End Function


    ''' <summary>
    ''' Fills the format's tables from dt_planned_sample data for one task and returns a generated
    ''' package name. Any FieldOrLab value other than "field" or "lab" (case-insensitive) fills
    ''' nothing but still returns the name.
    ''' </summary>
    Public Overrides Function PopulatePreSamplingEdd(Efd As EddFormatDefinition, Pkg As EddPackage, TaskCode As String, FieldOrLab As String) As String
        Dim sql As String
        'get information needed to make dt_planned_sample, dt_planned_test, and field/ lab measurement
        sql = String.Format("select s.sys_sample_code, s.parent_sample_code, s.sample_name, s.matrix_code as matrix_code, s.sample_type_code, " &
                                    "s.sample_source, s.sample_date, s.sys_loc_code, s.sampler, s.sampling_company_code, s.task_code, null as ""comment"" " &
                                    "from dt_planned_sample s where s.facility_id = {0} and s.task_code = '{1}' ", Pkg.Connection.FacilityId, TaskCode.Replace("'", "''"))

        Select Case FieldOrLab.ToLower
            Case "field"

                Dim dtPlannedSamples = CType(Efd.Tables("FieldSample_v1"), EddTable)
                ' Every table load is bracketed by InitializeLoad and FinalizeLoad around
                ' Connection.Fill, which writes into the named table of Efd.
                dtPlannedSamples.InitializeLoad()
                Pkg.Connection.Fill(Efd, dtPlannedSamples.TableName, New SafeSqlString(sql))
                dtPlannedSamples.FinalizeLoad()

                'dt_field_measure
                sql = "select s.facility_id, s.task_code, s.sys_loc_code, s.parent_sample_code, s.sys_sample_code, s.sample_date as result_date, s.matrix_code as matrix_code, mag.cas_rn, a.chemical_name, s.sampling_company_code " &
                                        "from dt_planned_sample s inner join dt_planned_test pt on s.facility_id = pt.facility_id and s.sample_id = pt.sample_id " &
                                        "left outer join dt_sample_plan_contract_method spcm on pt.contract_method_id = spcm.contract_method_id " &
                                        "inner join rt_mth_anl_group_member mag on pt.mth_anl_group_code = mag.method_analyte_group_code " &
                                        "inner join rt_mth_anl_group gr on pt.mth_anl_group_code = gr.method_analyte_group_code " &
                                        "inner join rt_analyte a on mag.cas_rn = a.cas_rn " &
                                        "where s.facility_id = {0} and s.task_code = '{1}' and upper(gr.group_type) like '%FIELD%'" &
                                        "order by s.sys_loc_code, s.sys_sample_code"

                sql = String.Format(sql, Pkg.Connection.FacilityId, TaskCode.Replace("'", "''"))
                Dim dtFieldMeasure = CType(Efd.Tables("FieldResults_v1"), EddTable)
                dtFieldMeasure.InitializeLoad()
                Pkg.Connection.Fill(Efd, dtFieldMeasure.TableName, New SafeSqlString(sql))
                dtFieldMeasure.FinalizeLoad()

                'dt_task measure
                Dim dtTask = CType(Efd.Tables("Task_v1"), EddTable)
                dtTask.InitializeLoad()
                Pkg.Connection.Fill(Efd, dtTask.TableName, New SafeSqlString(String.Format("select * from dt_task where facility_id = {0} and task_code = '{1}'", Pkg.Connection.FacilityId, TaskCode.Replace("'", "''"))))
                dtTask.FinalizeLoad()


                'dt_location
                Dim dt_location = CType(Efd.Tables("Location_v1"), EddTable)
                dt_location.InitializeLoad()
                ' The inner join to dt_well keeps only those task locations that have a well row.
                ' DISTINCT removes duplicates caused by several planned samples at one location.
                Pkg.Connection.Fill(Efd, dt_location.TableName, New SafeSqlString(String.Format("select distinct(l.sys_loc_code), l.*, f.coord_type_code, " &
                                                                                "w.top_casing_elev " &
                                                                                "from vw_location l " &
                                                                                "inner join dt_well w on l.sys_loc_code = w.sys_loc_code " &
                                                                                "inner join dt_facility f on l.facility_id = f.facility_id " &
                                                                                "where l.sys_loc_code in " &
                                                                                "(select ps.sys_loc_code from dt_planned_sample ps " &
                                                                                "where ps.facility_id = {0} and ps.task_code = '{1}') " &
                                                                                "order by l.sys_loc_code", Pkg.Connection.FacilityId, TaskCode.Replace("'", "''"))))
                dt_location.FinalizeLoad()


                'dt_well
                Dim dt_well As EddTable = CType(Efd.Tables("Well_v1"), EddTable)
                dt_well.InitializeLoad()
                ' Loads only the top casing elevation for each well location that has planned
                ' samples in the task.
                Pkg.Connection.Fill(Efd, dt_well.TableName, New SafeSqlString(String.Format("select distinct(l.sys_loc_code), w.top_casing_elev from dt_location l " &
                                         "inner join dt_well w on w.sys_loc_code = l.sys_loc_code where l.sys_loc_code in " &
                                         "(select ps.sys_loc_code from dt_planned_sample ps " &
                                         "where ps.facility_id = {0} and ps.task_code = '{1}') order by l.sys_loc_code", Pkg.Connection.FacilityId, TaskCode.Replace("'", "''"))))
                dt_well.FinalizeLoad()

                'dt_lithology
                Dim dt_lithology As EddTable = CType(Efd.Tables("Lithology_v1"), EddTable)
                dt_lithology.InitializeLoad()
                ' Copies every existing lithology row for the task's sample locations so they
                ' appear in the pre-sampling package.
                Pkg.Connection.Fill(Efd, dt_lithology.TableName, New SafeSqlString(String.Format("select * from dt_lithology " &
                                   "where sys_loc_code in (select sys_loc_code from dt_planned_sample " &
                                   "where facility_id = {0} and task_code = '{1}')", Pkg.Connection.FacilityId, TaskCode.Replace("'", "''"))))
                dt_lithology.FinalizeLoad()

            Case "lab"

                'dt_lab_sample
                Dim dtPlannedSamples = CType(Efd.Tables("LabSample_v1"), EddTable)
                dtPlannedSamples.InitializeLoad()
                ' Reuses the base sample query built before the Select, since sql has not been
                ' overwritten in this branch.
                Pkg.Connection.Fill(Efd, dtPlannedSamples.TableName, New SafeSqlString(sql))
                dtPlannedSamples.FinalizeLoad()

                'dt_lab measure
                sql = "select s.sys_sample_code, spcm.analytic_method as lab_anl_method_name, s.sample_date as analysis_date, s.matrix_code as matrix_code, " &
                                        "'LB' as analysis_location, spcm.preservative, mag.cas_rn, a.chemical_name, spcm.contractor_code as lab_name_code " &
                                        "from dt_planned_sample s inner join dt_planned_test pt on s.facility_id = pt.facility_id and s.sample_id = pt.sample_id " &
                                        "left outer join dt_sample_plan_contract_method spcm on pt.contract_method_id = spcm.contract_method_id " &
                                        "inner join rt_mth_anl_group_member mag on pt.mth_anl_group_code = mag.method_analyte_group_code " &
                                        "inner join rt_analyte a on mag.cas_rn = a.cas_rn " &
                                        "where s.facility_id = {0} and s.task_code = '{1}' " &
                                        "order by s.sys_sample_code"
                sql = String.Format(sql, Pkg.Connection.FacilityId, TaskCode.Replace("'", "''"))
                Dim dtLabMeasure = CType(Efd.Tables("TestResultsQC_v1"), EddTable)
                dtLabMeasure.InitializeLoad()
                Pkg.Connection.Fill(Efd, dtLabMeasure.TableName, New SafeSqlString(sql))
                dtLabMeasure.FinalizeLoad()

        End Select
        ' The name is built as task_fieldOrLab.facility.format. For example, task "T1", "field",
        ' facility code "FAC" and format "X" give "T1_field.FAC.X".
        Return String.Format("{0}_{1}.{2}.{3}", TaskCode, FieldOrLab, Pkg.Connection.SelectedFacility.Code, Efd.Name)
    End Function

    ''' <summary>
    ''' Copies the EDD SIZE into whichever of SIZE or EQUIP_SIZE the target table has, then returns
    ''' the remark, or an empty string when the remark is null.
    ''' </summary>
    Public Function dt_equipment_size(eddRow As DataRow, targetRow As DataRow) As String
        If targetRow.Table.Columns.Contains("SIZE") Then
            targetRow("SIZE") = eddRow("SIZE")
        ElseIf targetRow.Table.Columns.Contains("EQUIP_SIZE") Then
            targetRow("EQUIP_SIZE") = eddRow("SIZE")
        End If

        If eddRow.IsNull("remark") Then
            Return String.Empty
        End If

        Return CStr(eddRow("remark"))
    End Function

    Public Function GetResultValue(eddRow As DataRow, targetRow As DataRow) As String
        ' The text is returned unchanged. When it also parses as a Double under the current
        ' culture, result_numeric is set, so "12.5" stores 12.5. A value such as "<0.5" leaves
        ' result_numeric untouched.
        Dim s = eddRow("result_value").ToString
        If s <> String.Empty Then
            Dim n As Double
            If Double.TryParse(s, n) Then
                targetRow("result_numeric") = n
            End If
        End If
        Return s
    End Function
    Public Function Populate_lnapl_analyte_detail(eddRow As DataRow, targetRow As DataRow) As String
        ' Columns are positional: cas_rn, three nulls, then "R". The row is added only when no row
        ' has that cas_rn yet.
        If targetRow.Table.DataSet.Tables("rt_analyte_detail").Select(String.Format("cas_rn='{0}'", eddRow("lnapl_cas_rn").ToString.Replace("'", "''"))).Length = 0 Then
            ' The positional values must match the column order of rt_analyte_detail. Quotes in
            ' the cas_rn are doubled for the Select filter above.
            targetRow.Table.DataSet.Tables("rt_analyte_detail").Rows.Add(eddRow("lnapl_cas_rn"), DBNull.Value, DBNull.Value, DBNull.Value, "R")
        End If
        ' The cas_rn is returned as the mapped value whether or not a detail row was added.
        Return eddRow("lnapl_cas_rn")
    End Function
    Public Function Populate_dnapl_analyte_detail(eddRow As DataRow, targetRow As DataRow) As String
        ' Same layout as the LNAPL row: cas_rn, three nulls, then "R", added once per cas_rn.
        If targetRow.Table.DataSet.Tables("rt_analyte_detail").Select(String.Format("cas_rn='{0}'", eddRow("dnapl_cas_rn").ToString.Replace("'", "''"))).Length = 0 Then
            targetRow.Table.DataSet.Tables("rt_analyte_detail").Rows.Add(eddRow("dnapl_cas_rn"), DBNull.Value, DBNull.Value, DBNull.Value, "R")
        End If
        Return eddRow("dnapl_cas_rn")
    End Function
    Public Function PopulateStaticProp(ByVal eddRow As System.Data.DataRow) As Boolean
        Return Not eddRow.IsNull("geologic_unit_code")
    End Function


    Public Function HasTaskCode(ByVal eddRow As System.Data.DataRow) As Boolean
        Return Not eddRow.IsNull("task_code")
    End Function
    Public Function HasChainOfCustody(ByVal eddRow As System.Data.DataRow) As Boolean
        Return Not eddRow.IsNull("chain_of_custody")
    End Function
    Public Function HasSampleDeliveryGroup(ByVal eddRow As System.Data.DataRow) As Boolean
        Return Not eddRow.IsNull("sample_delivery_group")
    End Function
    Public Function HasLabSdg(ByVal eddRow As System.Data.DataRow) As Boolean
        Return Not eddRow.IsNull("lab_sdg")
    End Function

    Function GetAnalyticMethod(ByVal eddrow As DataRow) As String
        ' Persists for the handler instance. Every path that sets it stores a non-empty value, so
        ' the lookups below run at most once per instance.
        Static _cachedAnalyticMethod As String = String.Empty

        If _cachedAnalyticMethod.Length = 0 Then
            Dim sql As String
            ' The provider is chosen by the connection's type name. Any type other than
            ' SqlConnection is queried through Oracle's user_tables.
            If Connection.GetType().Name = "SqlConnection" Then
                sql = "select table_name from INFORMATION_SCHEMA.TABLES where TABLE_NAME = 'st_config'"
            Else
                'Oracle
                sql = "select table_name from user_tables where table_name='ST_CONFIG'"
            End If
            ' When st_config does not exist, the default "FIELD MEASURE" is cached and returned
            ' without a config query.
            If Connection.ExecuteScalar(sql) Is Nothing Then
                _cachedAnalyticMethod = "FIELD MEASURE"
                Return _cachedAnalyticMethod
            End If

            ' Looks up the analytic_method column setting for this format, keyed by the lowered
            ' schema id. Comparisons use lower() so stored case does not matter.
            sql = String.Format("select string_value from st_config where lower(config_section)='earthsoft.edp.formats' and lower(config_key)='{0}' and lower(object_type)='column' and lower(object_value)='analytic_method'", _formatDefinition.Schema.Id.Replace("'", "''").ToLower)
            Dim value = Connection.ExecuteScalar(sql)
            ' A null or empty config value falls back to the same "FIELD MEASURE" default.
            If value IsNot Nothing AndAlso value.ToString.Length > 0 Then
                _cachedAnalyticMethod = value.ToString
            Else
                _cachedAnalyticMethod = "FIELD MEASURE"
            End If
            Return _cachedAnalyticMethod
        Else
            Return _cachedAnalyticMethod
        End If
    End Function


    Public Function GetFileDate(eddRow As DataRow) As Object
        If eddRow.IsNull("file_date") Then
            Return DBNull.Value
        Else
            ' Seconds and smaller parts are dropped, so a file time of 14:37:52.8 becomes
            ' 14:37:00.
            Dim d As DateTime = CDate(eddRow("file_date"))
            Return New DateTime(d.Year, d.Month, d.Day, d.Hour, d.Minute, 0)
        End If
    End Function

    Function MatrixClass_LAB(ByVal eddRow As DataRow, ByVal targetRow As DataRow) As String
        ' Ensures a LAB matrix class exists in the target data set before rows refer to it.
        Dim dt As DataTable = targetRow.Table.DataSet.Tables("rt_matrix_class")
        If Not dt Is Nothing Then
            If dt.Select(" matrix_class = 'LAB' ").Length = 0 Then
                ' Positional values follow rt_matrix_class column order. The target row's ebatch
                ' value is carried into the new reference row.
                dt.Rows.Add("LAB", "LAB", "A", targetRow("ebatch"))
            End If
        End If
        ' "LAB" is returned even when the data set has no rt_matrix_class table.
        Return "LAB"
    End Function

End Class

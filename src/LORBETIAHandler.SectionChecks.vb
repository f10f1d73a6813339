' Per-column and per-row checks for the sections of an EDD format, each handler routing a changed
' column, picked by its lowercased name, to shared ERR helpers that set or clear error flags on
' the row or cell through AddError and RemoveError. Every helper both adds and removes its own
' flag, so editing a value back to a valid state clears a flag set earlier. Lookups try in-memory
' tables first (Location, DataProvider, TestResultsQC, the package's rt_ tables), then the
' database through Connection. Location and sample lookups are cached in _dbLocations and
' _dbSamples so repeated codes are not queried twice. ERR03 and ERR04 write derived values into
' the row instead of flagging errors.
Imports EarthSoft.Common.Data
Imports EarthSoft.EDP
Imports EarthSoft.EDP.EddFormatDefinition
Imports EarthSoft.Common.Security

Partial Public Class LORBETIAHandler
    Inherits EddCustomHandler

#Region " Variables "

    ''' <summary>
    ''' Filled by position from the test batch row's ItemArray, so the batch table's first six
    ''' columns must be, in order, sys_sample_code, lab_anl_method_name, analysis_date,
    ''' total_or_dissolved, column_number and test_type; String.Format ignores further columns and
    ''' throws a FormatException if the row has fewer than six.
    ''' </summary>
    Private Const TEST_CRITERIA As String = "sys_sample_code = '{0}' AND lab_anl_method_name = '{1}' AND analysis_date = '{2}' AND total_or_dissolved = '{3}' AND column_number = '{4}' AND test_type = '{5}'"

#End Region

    ''' <summary>
    ''' Each value/unit pair re-runs ERR06 for the whole pair whichever side changed, so both cells
    ''' are judged together. Most coordinate columns also run ERR01, because filling any of them
    ''' makes coord_type_code and coord_identifier required; total_depth and depth_unit are outside
    ''' that list and get only the pair check.
    ''' </summary>
    Private Sub CheckLocation_v1(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)

        ' Lowercasing lets the Case labels match however the format spells the column names.
        Dim columnName As String = e.Column.ColumnName.ToLower()
        Select Case columnName
            Case "datum_start_date", "datum_value", "datum_unit", "step_or_linear",
                 "datum_collection_method_code", "datum_desc"
                ERR27(e)

            Case "coord_type_code", "coord_identifier", "observation_date", "source_scale",
                "subcontractor_name_code", "horz_datum_code", "horz_collect_method_code",
                "elev_datum_code", "elev_collect_method_code", "verification_code",
                "reference_point", "geometric_type_code", "rank"
                ERR01(e)

            Case "data_provider"
                ERR07(e)       ' Validate data provider

            Case "elev_accuracy_value", "elev_accuracy_unit"
                ERR01(e)
                ERR06(e, "elev_accuracy_value", "elev_accuracy_unit")

            Case "horz_accuracy_value", "horz_accuracy_unit"
                ERR01(e)
                ERR06(e, "horz_accuracy_value", "horz_accuracy_unit")

            Case "surf_elev", "elev_unit"
                ERR01(e)
                ERR06(e, "surf_elev", "elev_unit")

            Case "total_depth", "depth_unit"
                ERR06(e, "total_depth", "depth_unit")

            ' Coordinates feed both the coordinate-required rule and the rule that x and y come as
            ' a pair.
            Case "x_coord", "y_coord"
                ERR01(e)
                ERR05(e)

        End Select

    End Sub

    ''' <summary>
    ''' The sections below check only sys_loc_code, against known locations through ERR19; any other
    ''' column change is ignored.
    ''' </summary>
    Private Sub CheckLocationParameter_v1(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)

        Dim columnName As String = e.Column.ColumnName.ToLower()
        Select Case columnName
            Case "sys_loc_code" ' Field 1 from template (EQU_Location field 2)
                ERR19(e)
        End Select

    End Sub

    Private Sub CheckWaterTable_v1(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)

        Dim columnName As String = e.Column.ColumnName.ToLower()
        Select Case columnName
            Case "sys_loc_code" ' Field 1 from template (EQU_Location field 2)
                ERR19(e)
        End Select

    End Sub

    Private Sub CheckDownholePoint_v1(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)

        Dim columnName As String = e.Column.ColumnName.ToLower()
        Select Case columnName
            Case "sys_loc_code" ' Field 1 from template (EQU_Location field 2)
                ERR19(e)
        End Select

    End Sub

    Private Sub CheckDrillActivity_v1(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)

        Dim columnName As String = e.Column.ColumnName.ToLower()
        Select Case columnName
            Case "sys_loc_code" ' Field 1 from template (EQU_Location field 2)
                ERR19(e)
        End Select

    End Sub

    Private Sub CheckLithology_v1(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)

        Dim columnName As String = e.Column.ColumnName.ToLower()
        Select Case columnName
            Case "sys_loc_code" ' Field 1 from template (EQU_Location field 2)
                ERR19(e)
        End Select

    End Sub

    Private Sub CheckWellConstruction_v1(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)

        Dim columnName As String = e.Column.ColumnName.ToLower()
        Select Case columnName
            Case "sys_loc_code" ' Field 1 from template (EQU_Location field 2)
                ERR19(e)
        End Select

    End Sub

    Private Sub CheckExtractionInjectionWells_v1(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)

        Dim columnName As String = e.Column.ColumnName.ToLower()
        Select Case columnName
            Case "sys_loc_code" ' Field 1 from template (EQU_Location field 2)
                ERR19(e)
        End Select

    End Sub

    Private Sub CheckPurge_v1(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)

        Dim columnName As String = e.Column.ColumnName.ToLower()
        Select Case columnName
            Case "sys_loc_code" ' Field 1 from template (EQU_Location field 2)
                ERR19(e)
        End Select

    End Sub

    Private Sub CheckBasicResults_v1(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)

        Dim columnName As String = e.Column.ColumnName.ToLower()
        Select Case columnName
            Case "sys_loc_code" ' Field 1 from template (EQU_Location field 2)
                ERR19(e)
        End Select

    End Sub

    Private Sub CheckGeoSample_v1(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)

        Dim columnName As String = e.Column.ColumnName.ToLower()
        Select Case columnName
            Case "sys_loc_code" ' Field 1 from template (EQU_Location field 2)
                ERR19(e)
        End Select

    End Sub

    Private Sub CheckEquipment_v1(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)

        Dim columnName As String = e.Column.ColumnName.ToLower()
        Select Case columnName
            Case "sys_loc_code" ' Field 1 from template (EQU_Location field 2)
                ERR19(e)
        End Select

    End Sub

    ''' <summary>
    ''' Combines the datum checks used for locations with the location existence check.
    ''' </summary>
    Private Sub CheckWell_v1(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)

        Dim columnName As String = e.Column.ColumnName.ToLower()

        Select Case columnName
            Case "datum_start_date", "datum_value", "datum_unit", "step_or_linear",
                 "datum_collection_method_code", "datum_desc"
                ERR27(e)
            Case "sys_loc_code"
                ERR19(e)
        End Select

    End Sub

    ''' <summary>
    ''' Runs on row change rather than column change, so the foreign key flag is set on the whole
    ''' row.
    ''' </summary>
    Private Sub CheckTestBatch_v1(ByVal sender As Object, ByVal e As DataRowChangeEventArgs)

        ' A detached row is not yet in its table, so it is not judged.
        If e.Row.RowState = DataRowState.Detached Then Return

        ' generate test criteria
        Dim testCriteria As String = String.Format(TEST_CRITERIA, Array.ConvertAll(e.Row.ItemArray, Function(v) v.ToString.Replace("'", "''")))

        ' if batch_name has wild card characters, return
        If Not testCriteria.IndexOf("#") < 0 Then Return

        ' look for matches to the test criteria
        If TestResultsQC.Select(testCriteria).Length > 0 Then
            ' Any single matching QC row is enough to clear the flag.
            RemoveError(e.Row, EddErrors.ERR_23_FK_NOT_FOUND)
        Else
            AddError(e.Row, EddErrors.ERR_23_FK_NOT_FOUND)
        End If

    End Sub

    ''' <summary>
    ''' Only external_url is checked in this section.
    ''' </summary>
    Private Sub CheckFiles_v1(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)

        Dim columnName As String = e.Column.ColumnName.ToLower()
        Select Case columnName
            Case "external_url"
                ERR_InvalidExternalUrl(e)
        End Select

    End Sub

    ''' <summary>
    ''' Either coordinate identity field becomes required once any listed location-coordinate column
    ''' holds a value, or once rank does. The two fields are flagged independently: with only
    ''' x_coord set, coord_identifier filled and coord_type_code empty, only coord_type_code is
    ''' flagged. When every listed column and rank are null, both flags are cleared.
    ''' </summary>
    Private Sub ERR01(ByVal e As DataColumnChangeEventArgs)

        Dim row As DataRow = e.Row

        If Not (row.IsNull("observation_date") AndAlso row.IsNull("x_coord") AndAlso row.IsNull("y_coord") AndAlso row.IsNull("surf_elev") AndAlso row.IsNull("elev_unit") AndAlso row.IsNull("source_scale") AndAlso row.IsNull("subcontractor_name_code") AndAlso row.IsNull("horz_accuracy_value") AndAlso row.IsNull("horz_accuracy_unit") AndAlso row.IsNull("horz_datum_code") AndAlso row.IsNull("horz_collect_method_code") AndAlso row.IsNull("elev_accuracy_value") AndAlso row.IsNull("elev_accuracy_unit") AndAlso row.IsNull("elev_datum_code") AndAlso row.IsNull("elev_collect_method_code") AndAlso row.IsNull("verification_code") AndAlso row.IsNull("reference_point") AndAlso row.IsNull("geometric_type_code")) OrElse Not row.IsNull("rank") Then
            If row.IsNull("coord_type_code") Then
                AddError(e.Row, e.Row.Table.Columns("coord_type_code"), EddErrors.ERR_01_REQUIRED_FIELD)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("coord_type_code"), EddErrors.ERR_01_REQUIRED_FIELD)
            End If
            If row.IsNull("coord_identifier") Then
                AddError(e.Row, e.Row.Table.Columns("coord_identifier"), EddErrors.ERR_01_REQUIRED_FIELD)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("coord_identifier"), EddErrors.ERR_01_REQUIRED_FIELD)
            End If
        Else
            RemoveError(e.Row, e.Row.Table.Columns("coord_type_code"), EddErrors.ERR_01_REQUIRED_FIELD)
            RemoveError(e.Row, e.Row.Table.Columns("coord_identifier"), EddErrors.ERR_01_REQUIRED_FIELD)
        End If
        row = Nothing

    End Sub

    ''' <summary>
    ''' The pipes make the match whole-value: a qualifier of "p" becomes "|P|" and is found, while
    ''' "PE" becomes "|PE|" and is not, so a value holding several letters is never flagged.
    ''' </summary>
    Private Sub ERR02(ByVal e As DataColumnChangeEventArgs)

        Dim qualifiers As String = "|E|G|P|R|"
        Dim row As DataRow = e.Row

        ' Reportable_result must be 'N' if lab_qualifiers indicates a rejection or blank problem (P, E, G, R)
        If row("lab_qualifiers") IsNot DBNull.Value AndAlso qualifiers.IndexOf("|" & row("lab_qualifiers").ToUpper & "|") >= 0 AndAlso (row("reportable_result") IsNot DBNull.Value AndAlso row("reportable_result").ToUpper = "Y") Then
            AddError(e.Row, e.Row.Table.Columns("reportable_result"), EddErrors.ERR_02_INAPPROPRIATE_FILLIN)
        Else
            RemoveError(e.Row, e.Row.Table.Columns("reportable_result"), EddErrors.ERR_02_INAPPROPRIATE_FILLIN)
        End If
        row = Nothing

    End Sub

    ''' <summary>
    ''' Derives a value rather than flagging one: water_level_elev is historical_reference_elev
    ''' minus water_level_depth. It is recalculated whenever this runs and blanked when either input
    ''' is empty or does not parse as a Double. Comment rows are not touched.
    ''' </summary>
    Private Sub ERR03(ByVal e As DataColumnChangeEventArgs)

        Dim row As DataRow = e.Row
        If _formatDefinition.IsCommentRow(e.Row) = False Then
            Dim refElev As Double
            Dim depth As Double
            If row("water_level_depth").ToString().Length > 0 AndAlso _
               row("historical_reference_elev").ToString().Length > 0 AndAlso _
               Double.TryParse(row("historical_reference_elev").ToString(), refElev) AndAlso _
               Double.TryParse(row("water_level_depth").ToString(), depth) Then

                ' get column length
                Dim columnLength As Integer = CType(e.Row.Table.Columns("water_level_elev"), EddColumn).DefinedLength

                ' calculate water table elevation
                Dim wtElev As Double = refElev - depth

                ' water_level_elev
                row("water_level_elev") = Math.Round(wtElev, columnLength - Math.Truncate(wtElev).ToString().Length)

            Else
                row("water_level_elev") = String.Empty
            End If

        End If
        row = Nothing

    End Sub

    ''' <summary>
    ''' Builds sys_sample_code only when it is empty and both sys_loc_code and a parsable
    ''' sample_date exist; a code already present is never overwritten.
    ''' </summary>
    Private Sub ERR04(ByVal e As DataColumnChangeEventArgs)
        Dim row As DataRow = e.Row
        Dim s_dttm As DateTime

        If row("sys_sample_code").ToString.Length = 0 AndAlso row("sys_loc_code").ToString.Length > 0 AndAlso row("sample_date").ToString.Length > 0 _
            AndAlso DateTime.TryParse(row("sample_date").ToString(), s_dttm) Then
            ' The date is written as 12 digits of year, month, day, 24-hour hour and minute, so
            ' location MW1 sampled at 14:07 gives "MW1_", then the 8-digit date, then "1407".
            row("sys_sample_code") = String.Format("{0}_{1}", row("sys_loc_code"), s_dttm.ToString("yyyyMMddHHmm"))
        End If

        row = Nothing
    End Sub

    ''' <summary>
    ''' x_coord and y_coord must both be filled or both be empty; the empty one of a half-filled
    ''' pair is the cell flagged.
    ''' </summary>
    Private Sub ERR05(ByVal e As DataColumnChangeEventArgs)

        Dim row As DataRow = e.Row
        If Not row.IsNull("x_coord") AndAlso row.IsNull("y_coord") Then
            AddError(e.Row, e.Row.Table.Columns("y_coord"), EddErrors.ERR_01_REQUIRED_FIELD)
        ElseIf row.IsNull("x_coord") AndAlso Not row.IsNull("y_coord") Then
            AddError(e.Row, e.Row.Table.Columns("x_coord"), EddErrors.ERR_01_REQUIRED_FIELD)
        Else
            RemoveError(e.Row, e.Row.Table.Columns("x_coord"), EddErrors.ERR_01_REQUIRED_FIELD)
            RemoveError(e.Row, e.Row.Table.Columns("y_coord"), EddErrors.ERR_01_REQUIRED_FIELD)
        End If
        row = Nothing

    End Sub

    ''' <summary>
    ''' Shared value/unit rule: a value without a unit flags the unit, and a unit without a value
    ''' flags the value. For example, surf_elev 12.3 with elev_unit null flags elev_unit. Both
    ''' filled or both empty clears both.
    ''' </summary>
    Private Sub ERR06(ByVal e As DataColumnChangeEventArgs, ByVal valueColumn As String, ByVal unitColumn As String)

        Dim row As DataRow = e.Row
        If Not row.IsNull(valueColumn) AndAlso row.IsNull(unitColumn) Then
            AddError(e.Row, e.Row.Table.Columns(unitColumn), EddErrors.ERR_01_REQUIRED_FIELD)
        ElseIf row.IsNull(valueColumn) AndAlso Not row.IsNull(unitColumn) Then
            AddError(e.Row, e.Row.Table.Columns(valueColumn), EddErrors.ERR_01_REQUIRED_FIELD)
        Else
            RemoveError(e.Row, e.Row.Table.Columns(unitColumn), EddErrors.ERR_01_REQUIRED_FIELD)
            RemoveError(e.Row, e.Row.Table.Columns(valueColumn), EddErrors.ERR_01_REQUIRED_FIELD)
        End If
        row = Nothing

    End Sub

    ''' <summary>
    ''' Lookups stop at the first hit: the format's DataProvider table, then non-LAB companies in
    ''' the package's rt_company, then the database. Without a connection, a miss in the first table
    ''' is already an error. Database answers are not cached, so each change to an unknown code
    ''' queries again. An empty data_provider clears the flag.
    ''' </summary>
    Private Sub ERR07(ByVal e As DataColumnChangeEventArgs)

        If Not e.Row.IsNull("data_provider") Then
            Dim companyCode As String = e.Row("data_provider").ToString
            Dim defaultCompanies As DataRow() = DataProvider.Select(String.Format("data_provider='{0}'", companyCode.Replace("'", "''")))
            If defaultCompanies.Length > 0 Then
                RemoveError(e.Row, e.Column, EddErrors.ERR_07_VALIDATE_DATA_PROVIDER)
            ElseIf _formatDefinition.package.Connection Is Nothing Then
                AddError(e.Row, e.Column, EddErrors.ERR_07_VALIDATE_DATA_PROVIDER)
            Else
                ' verify data_provider from rt_company where company_code = data_provider and type is not LAB
                Dim packageCompanies As DataRow() = _formatDefinition.package.Tables("rt_company").Select(String.Format("company_code='{0}' and company_type <> 'LAB'", companyCode.Replace("'", "''")))
                If packageCompanies.Length > 0 Then
                    RemoveError(e.Row, e.Column, EddErrors.ERR_07_VALIDATE_DATA_PROVIDER)
                Else
                    ' query on DB
                    Dim result As Object = _formatDefinition.package.Connection.ExecuteScalar(String.Format("select company_code from rt_company where company_code='{0}' and company_type<>'LAB'", companyCode.Replace("'", "''")))
                    If result Is Nothing Then
                        AddError(e.Row, e.Column, EddErrors.ERR_07_VALIDATE_DATA_PROVIDER)
                    Else
                        RemoveError(e.Row, e.Column, EddErrors.ERR_07_VALIDATE_DATA_PROVIDER)
                    End If
                End If
            End If
        Else
            RemoveError(e.Row, e.Column, EddErrors.ERR_07_VALIDATE_DATA_PROVIDER)
        End If

    End Sub

    ''' <summary>
    ''' Flags date_field when it is earlier than the parent sample's sample_date. DateTime.Compare
    ''' includes the time, so an analysis one minute before sampling on the same day is flagged.
    ''' Only ERR_09 is ever set.
    ''' </summary>
    Private Sub ERR08_09_10(ByVal e As DataColumnChangeEventArgs, ByVal date_field As String, ByVal relation As EddRelation)

        ' With no lab samples loaded there is no parent to compare against, and existing flags are
        ' left unchanged.
        If LabSample.Rows.Count <= 0 Then Return

        Dim row As DataRow = e.Row
        Try
            ' sampleRow is kept between calls and fetched again through the relation only when it
            ' is missing, detached, deleted or belongs to another sys_sample_code. Consecutive
            ' rows of one sample therefore share one parent lookup; with no parent the flags are
            ' left as they are.
            If sampleRow Is Nothing OrElse sampleRow.RowState = DataRowState.Detached OrElse sampleRow.RowState = DataRowState.Deleted _
            OrElse Not sampleRow("sys_sample_code").ToString.Equals(row("sys_sample_code")) Then
                sampleRow = relation.GetParentRow(e.Row)
                If sampleRow Is Nothing Then Return
            End If
            If row(date_field) IsNot DBNull.Value AndAlso sampleRow("sample_date") IsNot DBNull.Value AndAlso DateTime.Compare(CDate(row(date_field)), CDate(sampleRow("sample_date"))) < 0 Then
                AddError(e.Row, row.Table.Columns(date_field), EddErrors.ERR_09_VALIDATE_DATE)
            Else
                RemoveError(e.Row, row.Table.Columns(date_field), EddErrors.ERR_09_VALIDATE_DATE)
            End If
        Catch ex As Exception
            ' A date that can't be read is not earlier than the sample's, as with an empty one.
            RemoveError(e.Row, row.Table.Columns(date_field), EddErrors.ERR_09_VALIDATE_DATE)
        End Try
        row = Nothing

    End Sub

    ''' <summary>
    ''' Checks a sample against what the database already holds for the same sys_sample_code at this
    ''' facility. All three flags are cleared when the check is disabled, there is no connection, or
    ''' the type, code or a parsable date is missing.
    ''' </summary>
    Friend Sub ERR18(ByVal e As DataColumnChangeEventArgs)

        Dim sampleDate As DateTime
        Dim row As DataRow = e.Row
        Dim sysSampleCode As String
        Dim sampleData As DataSet

        If Not disableERR18 AndAlso Not Connection Is Nothing AndAlso Not row.IsNull("sample_type_code") AndAlso Not row.IsNull("sys_sample_code") AndAlso Not row.IsNull("sample_date") AndAlso DateTime.TryParse(row("sample_date").ToString, sampleDate) Then

            ' need to check rt_sample_type and perform the validation only if sample_type_class is not 'LQ'
            Dim sampleTypeRows As DataRow() = _formatDefinition.package.Tables("rt_sample_type").Select(String.Format("sample_type_code='{0}'", row("sample_type_code").ToString().Replace("'", "''")))
            ' Sample types absent from rt_sample_type, or of class LQ in any case, are exempt.
            If sampleTypeRows.Length = 0 OrElse sampleTypeRows(0)("sample_type_class").ToString().ToUpper() = "LQ" Then
                RemoveError(e.Row, e.Row.Table.Columns("sys_sample_code"), EddErrors.ERR_31_REQUIRED_VALUE)
                RemoveError(e.Row, e.Row.Table.Columns("sample_date"), EddErrors.ERR_18_VALIDATE)
                RemoveError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors.ERR_18_VALIDATE)
                Return
            End If

            sysSampleCode = row("sys_sample_code").ToString
            ' Rows.Find relies on _dbSamples having sys_sample_code as its primary key; a hit
            ' there avoids a database query.
            Dim dbRow As DataRow = _dbSamples.Rows.Find(sysSampleCode)
            If Not dbRow Is Nothing Then

                RemoveError(e.Row, e.Row.Table.Columns("sys_sample_code"), EddErrors.ERR_31_REQUIRED_VALUE)
                ' Only the calendar date is compared, unlike the time-aware check in ERR08_09_10,
                ' so two times on the same day match.
                If Not dbRow("sample_date") Is DBNull.Value AndAlso sampleDate.Date.CompareTo(CDate(dbRow("sample_date").ToString).Date) = 0 Then
                    RemoveError(e.Row, e.Row.Table.Columns("sample_date"), EddErrors.ERR_18_VALIDATE)
                Else
                    AddError(e.Row, e.Row.Table.Columns("sample_date"), EddErrors.ERR_18_VALIDATE)
                End If

                ' The row's location is uppercased before comparing, because cached locations are
                ' stored uppercase.
                If Not row.IsNull("sys_loc_code") AndAlso row("sys_loc_code").ToString.ToUpper <> dbRow("sys_loc_code").ToString Then
                    AddError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors.ERR_18_VALIDATE)
                Else
                    RemoveError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors.ERR_18_VALIDATE)
                End If

                Return
            End If

            ' query db for sys_sample_code field
            Dim sqlStr As String = String.Format("select sys_sample_code, sample_date, sys_loc_code from dt_sample where facility_id={0} and sys_sample_code='{1}'", Connection.FacilityId, sysSampleCode.Replace("'", "''"))
            sampleData = New DataSet
            Connection.Fill(sampleData, "dt_sample", New SafeSqlString(sqlStr))
            If sampleData.Tables("dt_sample").Rows.Count > 0 Then

                RemoveError(e.Row, e.Row.Table.Columns("sys_sample_code"), EddErrors.ERR_31_REQUIRED_VALUE)

                Dim s_date As Object = sampleData.Tables("dt_sample").Rows(0)("sample_date")
                Dim s_loc As String = sampleData.Tables("dt_sample").Rows(0)("sys_loc_code").ToString.ToUpper

                ' add new row into db table
                _dbSamples.Rows.Add(sysSampleCode, s_date, s_loc)

                If Not s_date Is DBNull.Value AndAlso sampleDate.Date.CompareTo(CDate(s_date).Date) = 0 Then
                    RemoveError(e.Row, e.Row.Table.Columns("sample_date"), EddErrors.ERR_18_VALIDATE)
                Else
                    AddError(e.Row, e.Row.Table.Columns("sample_date"), EddErrors.ERR_18_VALIDATE)
                End If

                If Not row.IsNull("sys_loc_code") AndAlso row("sys_loc_code").ToString.ToUpper <> s_loc Then
                    AddError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors.ERR_18_VALIDATE)
                Else
                    RemoveError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors.ERR_18_VALIDATE)
                End If

            Else

                ' The sample is unknown, so there is nothing to compare its date or location
                ' against, and only the code is flagged.
                AddError(e.Row, e.Row.Table.Columns("sys_sample_code"), EddErrors.ERR_31_REQUIRED_VALUE)
                RemoveError(e.Row, e.Row.Table.Columns("sample_date"), EddErrors.ERR_18_VALIDATE)
                RemoveError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors.ERR_18_VALIDATE)

            End If

        Else

            RemoveError(e.Row, e.Row.Table.Columns("sys_sample_code"), EddErrors.ERR_31_REQUIRED_VALUE)
            RemoveError(e.Row, e.Row.Table.Columns("sample_date"), EddErrors.ERR_18_VALIDATE)
            RemoveError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors.ERR_18_VALIDATE)

        End If

        row = Nothing

    End Sub

    ''' <summary>
    ''' sys_loc_code must name a known location. The format's Location table is tried first, where a
    ''' hit is final; then the _dbLocations cache; then a count query. Both found and not-found
    ''' answers are cached. No connection or an empty code clears the flag.
    ''' </summary>
    Private Sub ERR19(ByVal e As DataColumnChangeEventArgs)
        Dim row As DataRow = e.Row
        If Not Connection Is Nothing AndAlso Not row.IsNull("sys_loc_code") AndAlso row("sys_loc_code").ToString().Length > 0 Then

            Dim sysLocCode As String = row("sys_loc_code").ToString()

            ' we have to check EDP cache first
            ' query on Location table that comes with the format
            If Location.Rows.Count > 0 Then
                ' Find relies on Location having sys_loc_code as its primary key; a miss here
                ' falls through to the database rather than flagging.
                Dim dbRow As DataRow = Location.Rows.Find(sysLocCode)
                If Not dbRow Is Nothing Then
                    RemoveError(e.Row, e.Column, EddErrors.ERR_16_FK_NOT_FOUND)
                    ' A row found. DONE
                    Return
                End If
            End If

            ' check cached DB table
            If _dbLocations.ContainsKey(sysLocCode) Then
                If _dbLocations(sysLocCode) Then
                    RemoveError(e.Row, e.Column, EddErrors.ERR_16_FK_NOT_FOUND)
                Else
                    AddError(e.Row, e.Column, EddErrors.ERR_16_FK_NOT_FOUND)
                End If
            Else
                ' query on DB
                Dim sqlStr As String = String.Format("select count(*) from dt_location where facility_id={0} and sys_loc_code='{1}'", Connection.FacilityId, sysLocCode.Replace("'", "''"))
                Dim result As Object = Connection.ExecuteScalar(sqlStr)
                If result IsNot Nothing AndAlso CInt(result) > 0 Then
                    RemoveError(e.Row, e.Column, EddErrors.ERR_16_FK_NOT_FOUND)
                    ' cache it
                    _dbLocations.Add(sysLocCode, True)
                Else
                    AddError(e.Row, e.Column, EddErrors.ERR_16_FK_NOT_FOUND)
                    ' cache it
                    _dbLocations.Add(sysLocCode, False)
                End If
            End If
        Else
            RemoveError(e.Row, e.Column, EddErrors.ERR_16_FK_NOT_FOUND)
        End If

        row = Nothing
    End Sub

    ''' <summary>
    ''' Takes a row instead of event args, and flags the whole row when it has no child row through
    ''' Smp_TrsQc. Nothing is judged while IsLoading is set or while the row is detached.
    ''' </summary>
    Private Sub ERR20(ByVal row As DataRow)

        If IsLoading OrElse row.RowState = DataRowState.Detached Then Return

        ' if comment row or test batch rows not loaded
        If _formatDefinition.IsCommentRow(row) OrElse TestResultsQC.Rows.Count = 0 Then
            RemoveError(row, EddErrors.ERR_04_PARENT_NOT_FOUND)
            Return
        End If

        If Smp_TrsQc.GetChildRows(row).Length > 0 Then
            RemoveError(row, EddErrors.ERR_04_PARENT_NOT_FOUND)
        Else
            AddError(row, EddErrors.ERR_04_PARENT_NOT_FOUND)
        End If

    End Sub

    ''' <summary>
    ''' parent_sample_code is required only when it is empty, the row has a sample_type_code, and
    ''' that type's rt_sample_type row, found by primary key, has needs_parent_sample set to Y in
    ''' any case. A missing table or unknown type clears the flag.
    ''' </summary>
    Friend Sub ERR21(ByVal e As DataColumnChangeEventArgs)
        ' PARENT_SAMPLE_CODE is a required field if sample_type requires it.
        Dim fIsRequired As Boolean = False
        Dim row As DataRow = e.Row
        If row.IsNull("parent_sample_code") AndAlso Not row.IsNull("sample_type_code") Then
            ' the value of rt_sample_type must be set in package.
            If _formatDefinition.package.Tables.Contains("rt_sample_type") Then
                Dim existRow As DataRow = _formatDefinition.package.Tables("rt_sample_type").Rows.Find(row("sample_type_code"))
                If Not existRow Is Nothing AndAlso existRow("needs_parent_sample").ToString.ToUpper = "Y" Then
                    fIsRequired = True
                End If
            End If
        End If
        If fIsRequired Then
            AddError(e.Row, e.Row.Table.Columns("parent_sample_code"), EddErrors.ERR_10_REQUIRED_VALUE)
        Else
            RemoveError(e.Row, e.Row.Table.Columns("parent_sample_code"), EddErrors.ERR_10_REQUIRED_VALUE)
        End If

        row = Nothing

    End Sub

End Class

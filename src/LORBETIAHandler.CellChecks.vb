Option Strict Off
Option Explicit On

Imports System.Collections.Generic
Imports EarthSoft.Common
Imports EarthSoft.EDP

Partial Public Class LORBETIAHandler
    Inherits EddCustomHandler

#Region " Error Checks "

    ''' <summary>
    ''' Each check either adds or removes its error code on the same cell, so running it again after
    ''' any edit leaves the error matching the row's current values. Here ERR06 marks detect_flag
    ''' when the flag is Y, result_value is null and result_type_code is TRG or TIC. The
    ''' upper-casing makes y and trg match too.
    ''' </summary>
    Friend Sub ERR22(ByVal e As System.Data.DataColumnChangeEventArgs)

        Dim row As DataRow = e.Row
        If (Not row.IsNull("detect_flag") AndAlso Utilities.String.ToUpper(row("detect_flag")) = "Y" AndAlso row.IsNull("result_value") AndAlso Not row.IsNull("result_type_code") AndAlso (Utilities.String.ToUpper(row("result_type_code")) = "TRG" Or Utilities.String.ToUpper(row("result_type_code")) = "TIC")) Then
            MyBase.AddError(e.Row, e.Row.Table.Columns("detect_flag"), EddErrors.ERR06)
        Else
            MyBase.RemoveError(e.Row, e.Row.Table.Columns("detect_flag"), EddErrors.ERR06)
        End If
        row = Nothing

    End Sub

    ''' <summary>
    ''' ERR05 marks reporting_detection_limit when both detection limits are null, detect_flag is N
    ''' and the result type is TRG, TIC or SC. A null result_type_code becomes an empty string and
    ''' never matches, so such rows are cleared.
    ''' </summary>
    Friend Sub ERR23(ByVal e As System.Data.DataColumnChangeEventArgs)

        Dim result_type_code As String = String.Empty
        Dim row As DataRow = e.Row

        If (Not row.IsNull("result_type_code")) Then result_type_code = Utilities.String.ToUpper(row("result_type_code").ToString)

        If (row.IsNull("reporting_detection_limit") AndAlso Utilities.String.ToUpper(row("detect_flag")) = "N" AndAlso (result_type_code = "TRG" OrElse result_type_code = "TIC" OrElse result_type_code = "SC") AndAlso row.IsNull("method_detection_limit")) Then
            MyBase.AddError(e.Row, e.Row.Table.Columns("reporting_detection_limit"), EddErrors.ERR05)
        Else
            MyBase.RemoveError(e.Row, e.Row.Table.Columns("reporting_detection_limit"), EddErrors.ERR05)
        End If

        row = Nothing


    End Sub


    ''' <summary>
    ''' The location test is case-sensitive, so only exactly LB or FL makes the five lab columns
    ''' required. Each column raises or clears ERR11 on its own cell. Any other location, lowercase
    ''' lb included, clears ERR11 from all five.
    ''' </summary>
    Friend Sub ERR25(ByVal e As System.Data.DataColumnChangeEventArgs)
        If (e.Row("analysis_location").ToString.Equals("LB") OrElse e.Row("analysis_location").ToString.Equals("FL")) Then
            If (e.Row.IsNull("lab_name_code")) Then
                MyBase.AddError(e.Row, e.Row.Table.Columns("lab_name_code"), EddErrors.ERR11)
            Else
                MyBase.RemoveError(e.Row, e.Row.Table.Columns("lab_name_code"), EddErrors.ERR11)
            End If
            If (e.Row.IsNull("qc_level")) Then
                MyBase.AddError(e.Row, e.Row.Table.Columns("qc_level"), EddErrors.ERR11)
            Else
                MyBase.RemoveError(e.Row, e.Row.Table.Columns("qc_level"), EddErrors.ERR11)
            End If
            If (e.Row.IsNull("lab_sample_id")) Then
                MyBase.AddError(e.Row, e.Row.Table.Columns("lab_sample_id"), EddErrors.ERR11)
            Else
                MyBase.RemoveError(e.Row, e.Row.Table.Columns("lab_sample_id"), EddErrors.ERR11)
            End If
            If (e.Row.IsNull("lab_matrix_code")) Then
                MyBase.AddError(e.Row, e.Row.Table.Columns("lab_matrix_code"), EddErrors.ERR11)
            Else
                MyBase.RemoveError(e.Row, e.Row.Table.Columns("lab_matrix_code"), EddErrors.ERR11)
            End If
            If (e.Row.IsNull("dilution_factor")) Then
                MyBase.AddError(e.Row, e.Row.Table.Columns("dilution_factor"), EddErrors.ERR11)
            Else
                MyBase.RemoveError(e.Row, e.Row.Table.Columns("dilution_factor"), EddErrors.ERR11)
            End If

        Else
            MyBase.RemoveError(e.Row, e.Row.Table.Columns("lab_name_code"), EddErrors.ERR11)
            MyBase.RemoveError(e.Row, e.Row.Table.Columns("qc_level"), EddErrors.ERR11)
            MyBase.RemoveError(e.Row, e.Row.Table.Columns("lab_sample_id"), EddErrors.ERR11)
            MyBase.RemoveError(e.Row, e.Row.Table.Columns("lab_matrix_code"), EddErrors.ERR11)
            MyBase.RemoveError(e.Row, e.Row.Table.Columns("dilution_factor"), EddErrors.ERR11)
        End If

    End Sub

    ''' <summary>
    ''' ERR66 requires datum_start_date once any of the five datum columns holds a value.
    ''' Location_Refresh and Well_Refresh re-check datum_start_date when one of those columns is
    ''' edited.
    ''' </summary>
    Friend Sub ERR27(ByVal e As System.Data.DataColumnChangeEventArgs)

        Dim row As DataRow = e.Row

        If ((row("datum_value") IsNot DBNull.Value OrElse row("datum_unit") IsNot DBNull.Value OrElse row("step_or_linear") IsNot DBNull.Value OrElse row("datum_collection_method_code") IsNot DBNull.Value OrElse row("datum_desc") IsNot DBNull.Value) AndAlso row("datum_start_date") Is DBNull.Value) Then
            MyBase.AddError(e.Row, row.Table.Columns("datum_start_date"), EddErrors.ERR66)
        Else
            MyBase.RemoveError(e.Row, row.Table.Columns("datum_start_date"), EddErrors.ERR66)
        End If
        row = Nothing

    End Sub

    Friend Sub ERR28(ByVal e As System.Data.DataColumnChangeEventArgs)

        Dim row As DataRow = e.Row
        ' For LAB samples the matrix code must end in Q, so WQ passes and WG fails. A null
        ' matrix_code reads as an empty string and fails. Both comparisons are case-sensitive.
        If (row("sample_source").ToString.Equals("LAB") AndAlso Not (row("matrix_code").ToString.EndsWith("Q"))) Then
            MyBase.AddError(e.Row, row.Table.Columns("matrix_code"), EddErrors.ERR19)
        Else
            MyBase.RemoveError(e.Row, row.Table.Columns("matrix_code"), EddErrors.ERR19)
        End If
        row = Nothing

    End Sub

    ''' <summary>
    ''' ERR20 flags rows whose sample type needs a parent sample but has none. The type list is
    ''' matched case-sensitively through Object.Equals, so a lowercase fd is not required to have a
    ''' parent.
    ''' </summary>
    Friend Sub ERR29(ByVal e As System.Data.DataColumnChangeEventArgs)

        Dim isConditionallyRequired As Boolean = False
        Dim row As DataRow = e.Row
        If (row.IsNull("parent_sample_code") AndAlso Not row.IsNull("sample_type_code")) Then
            If (row("sample_type_code").Equals("BD") OrElse row("sample_type_code").Equals("FD") OrElse row("sample_type_code").Equals("LR") OrElse row("sample_type_code").Equals("MS") OrElse row("sample_type_code").Equals("SD") OrElse row("sample_type_code").Equals("MSD")) Then
                isConditionallyRequired = True
            End If
        End If

        If (isConditionallyRequired) Then
            MyBase.AddError(e.Row, e.Row.Table.Columns("sample_type_code"), EddErrors.ERR20)
        Else
            MyBase.RemoveError(e.Row, e.Row.Table.Columns("sample_type_code"), EddErrors.ERR20)
        End If
        row = Nothing
    End Sub

    ''' <summary>
    ''' A blank or whitespace-only value clears ERR21. Otherwise the text is split on commas and
    ''' every piece must equal a qualifier in rt_qualifier. Pieces are not trimmed, so J, U looks up
    ''' " U" and fails unless such a code exists, and J,,U looks up an empty qualifier.
    ''' </summary>
    Private Sub ERR30(ByVal e As System.Data.DataColumnChangeEventArgs)

        Dim row As DataRow = e.Row

        If (row("interpreted_qualifiers") Is DBNull.Value OrElse row("interpreted_qualifiers").ToString.Trim.Length < 1) Then
            MyBase.RemoveError(e.Row, e.Row.Table.Columns("interpreted_qualifiers"), EddErrors.ERR21)
        Else
            Dim qualifiers As String = row("interpreted_qualifiers").ToString
            Dim values As List(Of String) = New List(Of String)

            values.AddRange(qualifiers.Split(New Char() {","c}).ToList)

            Dim bExists As Boolean = True
            If (values.Count > 0) Then
                For Each str As String In values
                    ' Quotes are doubled so that a qualifier containing ' stays inside the filter
                    ' literal. The first unknown piece ends the loop.
                    Dim rows As DataRow() = _formatDefinition.Package.Tables("rt_qualifier").Select(String.Format("qualifier='{0}'", str.Replace("'", "''")))
                    If (rows Is Nothing OrElse rows.Length = 0) Then
                        bExists = False
                        Exit For
                    End If
                Next
            End If

            If bExists Then
                MyBase.RemoveError(e.Row, e.Row.Table.Columns("interpreted_qualifiers"), EddErrors.ERR21)
            Else
                MyBase.AddError(e.Row, e.Row.Table.Columns("interpreted_qualifiers"), EddErrors.ERR21)
            End If

            row = Nothing

        End If

    End Sub

    ''' <summary>
    ''' ERR22 fires when lab_qualifiers is non-empty and differs from interpreted_qualifiers after
    ''' both are trimmed. The comparison is ordinal, so J,U against U,J or j,u is an error.
    ''' Whitespace-only lab_qualifiers trims to empty and passes when interpreted_qualifiers is
    ''' blank.
    ''' </summary>
    Private Sub ERR31(ByVal e As System.Data.DataColumnChangeEventArgs)

        Dim row As DataRow = e.Row

        Dim sLabQualifiers As String = row("lab_qualifiers").ToString
        Dim sInterpretedQualifiers As String = row("interpreted_qualifiers").ToString

        If (sLabQualifiers.Length > 0 AndAlso Not sLabQualifiers.Trim.Equals(sInterpretedQualifiers.Trim)) Then
            MyBase.AddError(e.Row, e.Row.Table.Columns("interpreted_qualifiers"), EddErrors.ERR22)
        Else
            MyBase.RemoveError(e.Row, e.Row.Table.Columns("interpreted_qualifiers"), EddErrors.ERR22)
        End If

        row = Nothing


    End Sub

    ''' <summary>
    ''' Same rule as ERR30, applied to validator_qualifiers with ERR23: every comma-separated piece,
    ''' untrimmed, must exist in rt_qualifier.
    ''' </summary>
    Private Sub ERR32(ByVal e As System.Data.DataColumnChangeEventArgs)

        Dim row As DataRow = e.Row

        If (row("validator_qualifiers") Is DBNull.Value OrElse row("validator_qualifiers").ToString.Trim.Length < 1) Then
            MyBase.RemoveError(e.Row, e.Row.Table.Columns("validator_qualifiers"), EddErrors.ERR23)
        Else
            Dim qualifiers As String = row("validator_qualifiers").ToString
            Dim values As List(Of String) = New List(Of String)

            values.AddRange(qualifiers.Split(New Char() {","c}).ToList)

            Dim bExists As Boolean = True
            If (values.Count > 0) Then
                For Each str As String In values
                    Dim rows As DataRow() = _formatDefinition.Package.Tables("rt_qualifier").Select(String.Format("qualifier='{0}'", str.Replace("'", "''")))
                    If (rows Is Nothing OrElse rows.Length = 0) Then
                        bExists = False
                        Exit For
                    End If
                Next
            End If

            If bExists Then
                MyBase.RemoveError(e.Row, e.Row.Table.Columns("validator_qualifiers"), EddErrors.ERR23)
            Else
                MyBase.AddError(e.Row, e.Row.Table.Columns("validator_qualifiers"), EddErrors.ERR23)
            End If

            row = Nothing

        End If


    End Sub

    ''' <summary>
    ''' ERR24 is set or cleared on both limit columns together. One non-blank limit clears both, and
    ''' only when both are blank or whitespace are both marked.
    ''' </summary>
    Private Sub ERR33(ByVal e As System.Data.DataColumnChangeEventArgs)

        Dim row As DataRow = e.Row

        Dim method_detection_limit As String = row("method_detection_limit").ToString
        Dim reporting_detection_limit As String = row("reporting_detection_limit").ToString

        If (method_detection_limit.Trim.Length > 0 OrElse reporting_detection_limit.Trim.Length > 0) Then
            MyBase.RemoveError(e.Row, e.Row.Table.Columns("method_detection_limit"), EddErrors.ERR24)
            MyBase.RemoveError(e.Row, e.Row.Table.Columns("reporting_detection_limit"), EddErrors.ERR24)
        Else
            MyBase.AddError(e.Row, e.Row.Table.Columns("method_detection_limit"), EddErrors.ERR24)
            MyBase.AddError(e.Row, e.Row.Table.Columns("reporting_detection_limit"), EddErrors.ERR24)
        End If

        row = Nothing


    End Sub


    ''' <summary>
    ''' No error is raised here; the row is changed instead. When only one depth is filled, the
    ''' other is copied from it, so start 5 with end blank becomes 5 to 5. When both or neither are
    ''' filled, nothing changes.
    ''' </summary>
    Private Sub ERR34(ByVal e As System.Data.DataColumnChangeEventArgs)


        Dim row As DataRow = e.Row

        If (row("end_depth").ToString.Trim.Length < 1 AndAlso row("start_depth").ToString.Trim.Length > 0) Then
            row("end_depth") = row("start_depth")
        ElseIf (row("start_depth").ToString.Trim.Length < 1 AndAlso row("end_depth").ToString.Trim.Length > 0) Then
            row("start_depth") = row("end_depth")

        End If

        row = Nothing

    End Sub

    ''' <summary>
    ''' The error is cleared first and only added back when found, so every path ends in a known
    ''' state. For field samples, matched in any case, the first TestResultsQC row with the same
    ''' sys_sample_code supplies lab_sample_id, and ERR25 is raised when sample_name equals it.
    ''' Further matching rows are not compared.
    ''' </summary>
    Private Sub ERR35(ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim row As DataRow = e.Row

        MyBase.RemoveError(e.Row, e.Row.Table.Columns("sample_name"), EddErrors.ERR25)

        If (row("sample_source").ToString.ToLower.Equals("field")) Then
            Dim sys_sample_code As String = row("sys_sample_code").ToString
            Dim sFilter As String = String.Format("sys_sample_code = '{0}'", sys_sample_code.Replace("'", "''"))
            Dim aRows As DataRow() = TestResultsQC.Select(sFilter)
            If (aRows IsNot Nothing AndAlso aRows.Count > 0) Then
                Dim lab_sample_id As String = aRows(0)("lab_sample_id").ToString
                If (row("sample_name").ToString.Equals(lab_sample_id)) Then
                    MyBase.AddError(e.Row, e.Row.Table.Columns("sample_name"), EddErrors.ERR25)
                End If
            End If

        End If
        row = Nothing

    End Sub


    ''' <summary>
    ''' Depths are parsed with NumberStyles.Any and the current culture, and text that does not
    ''' parse leaves 0. ERR26 needs both cells non-null and end below start: start 10 with end 5
    ''' raises it, while an unparseable start counts as 0 and end 5 passes.
    ''' </summary>
    Private Sub ERR36(ByVal e As System.Data.DataColumnChangeEventArgs)

        Dim start_depth As Double
        Dim end_depth As Double
        Dim provider As IFormatProvider = Nothing
        Dim row As DataRow = e.Row

        MyBase.RemoveError(e.Row, e.Row.Table.Columns("end_depth"), EddErrors.ERR26)
        If Not row("end_depth") Is System.DBNull.Value Then Double.TryParse(CStr(row("end_depth")), System.Globalization.NumberStyles.Any, provider, end_depth)
        If Not row("start_depth") Is System.DBNull.Value Then Double.TryParse(CStr(row("start_depth")), System.Globalization.NumberStyles.Any, provider, start_depth)
        If (Not row("start_depth") Is System.DBNull.Value AndAlso Not row("end_depth") Is System.DBNull.Value) Then
            If (end_depth < start_depth) Then
                MyBase.AddError(e.Row, e.Row.Table.Columns("end_depth"), EddErrors.ERR26)
            End If
        End If

        row = Nothing


    End Sub

    ''' <summary>
    ''' Either depth without depth_unit raises ERR27. The two branches add the same error, so
    ''' end_depth is only the first one tested. A unit with no depths is allowed.
    ''' </summary>
    Private Sub ERR37(ByVal e As System.Data.DataColumnChangeEventArgs)


        Dim row As DataRow = e.Row
        If (row("end_depth") IsNot DBNull.Value AndAlso row("depth_unit") Is DBNull.Value) Then
            MyBase.AddError(e.Row, e.Row.Table.Columns("depth_unit"), EddErrors.ERR27)
        ElseIf (row("start_depth") IsNot DBNull.Value AndAlso row("depth_unit") Is DBNull.Value) Then
            MyBase.AddError(e.Row, e.Row.Table.Columns("depth_unit"), EddErrors.ERR27)
        Else
            MyBase.RemoveError(e.Row, e.Row.Table.Columns("depth_unit"), EddErrors.ERR27)
        End If

        row = Nothing

    End Sub

    ''' <summary>
    ''' For FIELD samples, in any case, sys_sample_code must end with sample_date written as
    ''' yyyyMMddHHmm. Seconds are ignored, so a time of 09:05:30 supplies 0905 as the last four
    ''' digits.
    ''' </summary>
    Private Sub ERR38(ByVal e As System.Data.DataColumnChangeEventArgs)

        Dim row As DataRow = e.Row

        Dim sys_sample_code As String = row("sys_sample_code").ToString
        Dim sample_date As DateTime
        Dim sample_source As String = row("sample_source").ToString

        ' An unparseable or null sample_date leaves DateTime.MinValue, so the expected suffix
        ' becomes 000101010000.
        DateTime.TryParse(row("sample_date").ToString, sample_date)

        Dim year As String = sample_date.Year.ToString("0000")
        Dim month As String = sample_date.Month.ToString("00")
        Dim day As String = sample_date.Day.ToString("00")
        Dim hour As String = sample_date.Hour.ToString("00")
        Dim minute As String = sample_date.Minute.ToString("00")

        Dim tempSysSampleCode As String = year + month + day + hour + minute

        If (sample_source.ToUpper.Equals("FIELD") AndAlso Not sys_sample_code.EndsWith(tempSysSampleCode)) Then
            MyBase.AddError(e.Row, e.Row.Table.Columns("sys_sample_code"), EddErrors.ERR28)
        Else
            MyBase.RemoveError(e.Row, e.Row.Table.Columns("sys_sample_code"), EddErrors.ERR28)
        End If

        row = Nothing

    End Sub

    ''' <summary>
    ''' prep_date is required unless prep_method is none, in any case. A null prep_method reads as
    ''' empty and so still requires a date.
    ''' </summary>
    Private Sub ERR39(ByVal e As System.Data.DataColumnChangeEventArgs)


        Dim row As DataRow = e.Row
        If (row("prep_date") Is DBNull.Value AndAlso Not row("prep_method").ToString.ToLower.Equals("none")) Then
            MyBase.AddError(e.Row, e.Row.Table.Columns("prep_date"), EddErrors.ERR29)
        Else
            MyBase.RemoveError(e.Row, e.Row.Table.Columns("prep_date"), EddErrors.ERR29)
        End If

        row = Nothing

    End Sub


    ''' <summary>
    ''' A non-detect, meaning detect_flag N in any case, must not carry a result_value. ERR30 marks
    ''' the value when both are present.
    ''' </summary>
    Private Sub ERR40(ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim row As DataRow = e.Row

        If (row("detect_flag").ToString.ToUpper.Equals("N") AndAlso Not row("result_value") Is DBNull.Value) Then
            MyBase.AddError(e.Row, e.Row.Table.Columns("result_value"), EddErrors.ERR30)
        Else
            MyBase.RemoveError(e.Row, e.Row.Table.Columns("result_value"), EddErrors.ERR30)
        End If

        row = Nothing

    End Sub

    ''' <summary>
    ''' Method numbers are found by substring, so a name such as SW8082A also counts. With NA as
    ''' column_number, in any case, those methods raise ERR31.
    ''' </summary>
    Private Sub ERR41(ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim row As DataRow = e.Row


        Dim lab_anl_method_name As String = row("lab_anl_method_name").ToString
        Dim column_number As String = row("column_number").ToString

        If (column_number.ToUpper.Equals("NA") AndAlso (lab_anl_method_name.IndexOf("8151") >= 0 OrElse lab_anl_method_name.IndexOf("8082") >= 0 OrElse lab_anl_method_name.IndexOf("8081") >= 0)) Then
            MyBase.AddError(e.Row, e.Row.Table.Columns("column_number"), EddErrors.ERR31)
        Else
            MyBase.RemoveError(e.Row, e.Row.Table.Columns("column_number"), EddErrors.ERR31)
        End If
        row = Nothing


    End Sub

    ''' <summary>
    ''' The error sits on whichever column raised the event, not on a fixed one. A null external_url
    ''' clears it. Otherwise the URL must parse as absolute http or https and answer a HEAD request
    ''' with status 200.
    ''' </summary>
    Friend Sub ERR_InvalidExternalUrl(ByVal e As DataColumnChangeEventArgs)
        If e.Row.IsNull("external_url") Then
            MyBase.RemoveError(e.Row, e.Column, EddErrors.ERR18)
        Else
            Dim sSourceUrl As String = e.Row("external_url").ToString
            ' The prefix is matched in any case, and its six characters, proxy., are cut off
            ' before parsing.
            If (sSourceUrl.ToLower().StartsWith("proxy.")) Then
                sSourceUrl = sSourceUrl.Substring(6)
            End If

            Dim bIsValidUrl As Boolean = False
            Try
                Dim uriResult As Uri = Nothing
                bIsValidUrl = Uri.TryCreate(sSourceUrl, UriKind.Absolute, uriResult) AndAlso (uriResult.Scheme = Uri.UriSchemeHttp OrElse uriResult.Scheme = Uri.UriSchemeHttps)
                If (bIsValidUrl) Then
                    Dim request As System.Net.WebRequest = System.Net.WebRequest.Create(uriResult)
                    request.Method = "HEAD"
                    ' Intranet-zone addresses are sent the current user's default credentials.
                    ' Other addresses go without credentials.
                    If (System.Security.Policy.Zone.CreateFromUrl(uriResult.AbsoluteUri).SecurityZone = System.Security.SecurityZone.Intranet) Then
                        request.Credentials = System.Net.CredentialCache.DefaultCredentials
                    End If

                    ' This blocks on a network round trip each time the check runs. GetResponse
                    ' throws for error statuses and unreachable hosts, and the catch turns every
                    ' exception into an invalid result.
                    Dim response As System.Net.HttpWebResponse = DirectCast(request.GetResponse(), System.Net.HttpWebResponse)
                    ' Only 200 passes; another success status such as 204 still counts as invalid.
                    bIsValidUrl = (response.StatusCode = System.Net.HttpStatusCode.OK)
                    response.Close()
                End If
            Catch ex As Exception
                bIsValidUrl = False
            End Try

            If (bIsValidUrl) Then
                MyBase.RemoveError(e.Row, e.Column, EddErrors.ERR18)
            Else
                MyBase.AddError(e.Row, e.Column, EddErrors.ERR18)
            End If
        End If

    End Sub

#End Region

    ''' <summary>
    ''' e is late-bound under Option Strict Off. The edited cell's row must wrap a DataRowView,
    ''' whose table name picks the per-section refresh. At most one refresh runs, and tables not
    ''' listed do nothing. Any exception, including one from a row that is not a DataRowView, is
    ''' discarded.
    ''' </summary>
    Public Overrides Sub Grid_AfterCellUpdate(sender As Object, e As Object, edp As Object)
        Try
            Dim sTableName As String = CType(e.cell.row.listObject, DataRowView).DataView.Table.TableName

            If sTableName = FieldResults.TableName Then
                FieldResults_Refresh(sender, e, edp)
                Return
            End If

            If sTableName = FieldSample.TableName Then
                FieldSample_Refresh(sender, e, edp)
                Return
            End If

            If sTableName = LabSample.TableName Then
                LabSample_Refresh(sender, e, edp)
                Return
            End If

            If sTableName = Location.TableName Then
                Location_Refresh(sender, e, edp)
                Return
            End If

            If sTableName = TestResultsQC.TableName Then
                TestResultsQC_Refresh(sender, e, edp)
                Return
            End If

            If sTableName = WaterLevel.TableName Then
                WaterLevel_Refresh(sender, e, edp)
                Return
            End If

            If sTableName = Well.TableName Then
                Well_Refresh(sender, e, edp)
                Return
            End If

        Catch ex As Exception
        End Try
    End Sub

#Region "LIVE SHEET UPDATE PER SHEET"
    Private Sub FieldResults_Refresh(sender As Object, e As Object, edp As Object)

    End Sub

    ''' <summary>
    ''' Re-running checks on other cells keeps their errors in step with this edit. A sample type
    ''' change re-checks sys_loc_code and parent_sample_code. Edits to sample_date or sys_loc_code
    ''' re-check sys_sample_code, whose ERR28 check compares its ending with sample_date.
    ''' </summary>
    Private Sub FieldSample_Refresh(sender As Object, e As Object, edp As Object)
        Select Case e.Cell.Column.Key.ToLower()
            Case "sample_type_code"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sys_loc_code"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("parent_sample_code"))

            Case "sample_date", "sys_loc_code"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sys_sample_code"))
        End Select

    End Sub

#End Region

End Class

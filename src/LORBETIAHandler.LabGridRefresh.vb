' Passes a changed lab grid cell's row-mates back to edp.AfterCellUpdate, so cells that depend on
' the edited one are handled again after the change. The sender is passed through unchanged with
' each dependent cell. The parameters are typed Object, so Cell, Row, Cells and AfterCellUpdate
' are resolved at run time, and a missing member fails only when it is called.
Imports EarthSoft.EDP
Imports EarthSoft.Common
Imports EarthSoft.Common.Utilities
Imports EarthSoft.EDP.WebService
Imports EDDGlobal.EDD.Constants
Imports ModuleConstants
Imports ModuleDebug.Debug
Imports ModuleEDDUtils.EDDUtils
Imports ModuleUtils.Utils
Imports MessageHelper
Imports EarthSoft.Common.ExtensionMethods


Partial Public Class LORBETIAHandler
	Inherits EarthSoft.EDP.EddCustomHandler

    ''' <summary>
    ''' The edited column's key is lower-cased before matching, so its casing does not matter; a
    ''' column with no case here triggers nothing.
    ''' </summary>
    Private Sub LabSample_Refresh(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
        Select Case e.Cell.Column.Key.ToLower
            ' A sample type change sends parent_sample_code and sys_sample_code through, plus the
            ' two cells a sys_sample_code change sends.
            Case ("sample_type_code")
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("parent_sample_code"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sys_sample_code"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sample_date"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sys_loc_code"))
            Case ("sys_sample_code")
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sample_date"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sys_loc_code"))
        End Select
    End Sub

    Private Sub TestResultsQC_Refresh(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
        Select Case e.Cell.Column.Key.ToLower
            Case ("detect_flag")
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("reporting_detection_limit"))
            Case ("lab_qualifiers")
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("reportable_result"))
            ' Result value and result type both send only detect_flag through again.
            Case ("result_value")
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("detect_flag"))
            Case ("result_type_code")
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("detect_flag"))
            ' An analysis location change sends five lab cells through, one call each, in this
            ' order.
            Case ("analysis_location")
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("lab_name_code"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("qc_level"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("lab_sample_id"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("lab_matrix_code"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("dilution_factor"))
            Case ("lab_anl_method_name")
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("column_number"))
        End Select
    End Sub
End Class

' Handles an edit to one cell of a location grid row by calling the passed edp object's
' AfterCellUpdate on related cells in the same row, so that their checks run again. The edited
' column's key picks the branch. Most coordinate-related edits re-run the coord_type_code and
' coord_identifier checks, and a value/unit pair is always re-checked together. Columns not named
' in any branch cause no calls.
Imports EarthSoft.EDP

Partial Public Class LORBETIAHandler
    Inherits EarthSoft.EDP.EddCustomHandler

#Region "Event Handlers"

    ''' <summary>
    ''' The sender is passed through unchanged to each AfterCellUpdate call. Both e and edp are
    ''' untyped objects, so their members resolve only at run time.
    ''' </summary>
    Private Sub Location_Refresh(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)

        ' The key is lowercased, so "Y_Coord" and "y_coord" take the same branch. The later
        ' comparisons against col are late-bound string equality.
        Dim col As Object = e.Cell.Column.Key.ToLower

        ' Any datum field edit re-checks only datum_start_date.
        If col = "datum_value" OrElse col = "datum_unit" OrElse col = "step_or_linear" OrElse col = "datum_collection_method_code" OrElse col = "datum_desc" Then

            edp.AfterCellUpdate(sender, e.Cell.Row.Cells("datum_start_date"))

        Else

            ' The edited cell is re-checked along with its partner. For example, an edit to
            ' elev_accuracy_unit also re-runs elev_accuracy_value, so a mismatched pair is caught
            ' from either side.
            If col = "elev_accuracy_value" OrElse col = "elev_accuracy_unit" Then

                ' The coordinate type and identifier cells are re-checked before the changed pair.
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("coord_type_code"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("coord_identifier"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("elev_accuracy_value"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("elev_accuracy_unit"))

            Else

                If col = "horz_accuracy_value" OrElse col = "horz_accuracy_unit" Then

                    edp.AfterCellUpdate(sender, e.Cell.Row.Cells("coord_type_code"))
                    edp.AfterCellUpdate(sender, e.Cell.Row.Cells("coord_identifier"))
                    edp.AfterCellUpdate(sender, e.Cell.Row.Cells("horz_accuracy_value"))
                    edp.AfterCellUpdate(sender, e.Cell.Row.Cells("horz_accuracy_unit"))

                Else

                    ' For the other location attributes and rank, only the coordinate type and
                    ' identifier checks re-run.
                    If col = "observation_date" OrElse col = "source_scale" OrElse col = "subcontractor_name_code" OrElse col = "horz_datum_code" OrElse col = "horz_collect_method_code" OrElse col = "elev_datum_code" OrElse col = "elev_collect_method_code" OrElse col = "verification_code" OrElse col = "reference_point" OrElse col = "geometric_type_code" OrElse col = "rank" Then

                        edp.AfterCellUpdate(sender, e.Cell.Row.Cells("coord_type_code"))
                        edp.AfterCellUpdate(sender, e.Cell.Row.Cells("coord_identifier"))

                    Else

                        If col = "surf_elev" OrElse col = "elev_unit" Then

                            edp.AfterCellUpdate(sender, e.Cell.Row.Cells("coord_type_code"))
                            edp.AfterCellUpdate(sender, e.Cell.Row.Cells("coord_identifier"))
                            edp.AfterCellUpdate(sender, e.Cell.Row.Cells("surf_elev"))
                            edp.AfterCellUpdate(sender, e.Cell.Row.Cells("elev_unit"))

                        Else

                            ' Depth edits touch only the depth pair and skip the coordinate type
                            ' and identifier checks.
                            If col = "total_depth" OrElse col = "depth_unit" Then

                                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("total_depth"))
                                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("depth_unit"))

                            Else

                                ' An x_coord edit makes four calls: coord_type_code,
                                ' coord_identifier, x_coord and y_coord.
                                If col = "x_coord" OrElse col = "y_coord" Then

                                    edp.AfterCellUpdate(sender, e.Cell.Row.Cells("coord_type_code"))
                                    edp.AfterCellUpdate(sender, e.Cell.Row.Cells("coord_identifier"))
                                    edp.AfterCellUpdate(sender, e.Cell.Row.Cells("x_coord"))
                                    edp.AfterCellUpdate(sender, e.Cell.Row.Cells("y_coord"))

                                End If

                            End If

                        End If

                    End If

                End If

            End If

        End If

    End Sub

#End Region

End Class

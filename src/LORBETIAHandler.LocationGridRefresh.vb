Imports EarthSoft.EDP

Partial Public Class LORBETIAHandler
    Inherits EarthSoft.EDP.EddCustomHandler

#Region "Event Handlers"

    Private Sub Location_Refresh(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)

        ' The key is lowercased so that it matches the lowercase names below whatever case the
        ' grid uses. A column named in no group triggers no re-check.
        Dim col As Object = e.Cell.Column.Key.ToLower

        ' This is true when col is datum_value, datum_unit, step_or_linear,
        ' datum_collection_method_code or datum_desc. Any datum field edit re-checks only
        ' datum_start_date.
        Dim doFill As Boolean = (Not ((Not col = "datum_value") AndAlso (Not col = "datum_unit") AndAlso (Not col = "step_or_linear") AndAlso (Not col = "datum_collection_method_code"))) OrElse (col = "datum_desc")

        If doFill Then

            edp.AfterCellUpdate(sender, e.Cell.Row.Cells("datum_start_date"))

        Else

            ' The groups are tested in order and only the first match runs, so each edit re-checks
            ' at most one group.
            doFill = ((col = "elev_accuracy_value") OrElse (col = "elev_accuracy_unit"))

            If doFill Then

                ' The coordinate type and identifier are re-checked before the edited pair.
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("coord_type_code"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("coord_identifier"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("elev_accuracy_value"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("elev_accuracy_unit"))

            Else

                doFill = ((col = "horz_accuracy_value") OrElse (col = "horz_accuracy_unit"))

                If doFill Then

                    edp.AfterCellUpdate(sender, e.Cell.Row.Cells("coord_type_code"))
                    edp.AfterCellUpdate(sender, e.Cell.Row.Cells("coord_identifier"))
                    edp.AfterCellUpdate(sender, e.Cell.Row.Cells("horz_accuracy_value"))
                    edp.AfterCellUpdate(sender, e.Cell.Row.Cells("horz_accuracy_unit"))

                Else

                    ' This is true when col is one of the listed location attributes or rank. Only
                    ' the coordinate type and identifier checks re-run.
                    doFill = (Not ((Not col = "observation_date") AndAlso (Not col = "source_scale") AndAlso (Not col = "subcontractor_name_code") AndAlso (Not col = "horz_datum_code") AndAlso (Not col = "horz_collect_method_code") AndAlso (Not col = "elev_datum_code") AndAlso (Not col = "elev_collect_method_code") AndAlso (Not col = "elev_collect_method_code") AndAlso (Not col = "verification_code") AndAlso (Not col = "reference_point") AndAlso (Not col = "geometric_type_code"))) OrElse (col = "rank")

                    If doFill Then

                        edp.AfterCellUpdate(sender, e.Cell.Row.Cells("coord_type_code"))
                        edp.AfterCellUpdate(sender, e.Cell.Row.Cells("coord_identifier"))

                    Else

                        doFill = ((col = "surf_elev") OrElse (col = "elev_unit"))

                        If doFill Then

                            edp.AfterCellUpdate(sender, e.Cell.Row.Cells("coord_type_code"))
                            edp.AfterCellUpdate(sender, e.Cell.Row.Cells("coord_identifier"))
                            edp.AfterCellUpdate(sender, e.Cell.Row.Cells("surf_elev"))
                            edp.AfterCellUpdate(sender, e.Cell.Row.Cells("elev_unit"))

                        Else

                            doFill = ((col = "total_depth") OrElse (col = "depth_unit"))

                            If doFill Then

                                ' Depth edits re-check only the depth pair, not the coordinate
                                ' fields.
                                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("total_depth"))
                                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("depth_unit"))

                            Else

                                doFill = ((col = "x_coord") OrElse (col = "y_coord"))

                                If doFill Then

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

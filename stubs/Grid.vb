' Stand-in for the host program's sheet grid (its cells, columns, rows and cell-event arguments) and
' for the host's AfterCellUpdate, which the handler reaches late-bound; the host can't be had here.
Namespace EarthSoft.EDP.Grid

    Public Class CellEventArgs
        Public ReadOnly Property Cell As Cell

        Public Sub New(row As DataRowView, key As String)
            Cell = New Row(row).Cells(key)
        End Sub
    End Class

    Public Class Row
        Public ReadOnly Property ListObject As DataRowView
        Public ReadOnly Property Cells As Cells

        Public Sub New(listObject As DataRowView)
            Me.ListObject = listObject
            Cells = New Cells(Me)
        End Sub
    End Class

    Public Class Cells
        Private ReadOnly _row As Row

        Public Sub New(row As Row)
            _row = row
        End Sub

        Default Public ReadOnly Property Item(key As String) As Cell
            Get
                Return New Cell(_row, New Column With {.Key = key})
            End Get
        End Property
    End Class

    Public Class Column
        Public Property Key As String
    End Class

    ''' <summary>A cell's Value reads and writes its column of the row.</summary>
    Public Class Cell
        Public ReadOnly Property Row As Row
        Public ReadOnly Property Column As Column

        Public Sub New(row As Row, column As Column)
            Me.Row = row
            Me.Column = column
        End Sub

        Public Property Value As Object
            Get
                Return Row.ListObject.Row(Column.Key)
            End Get
            Set(value As Object)
                Row.ListObject.Row(Column.Key) = value
            End Set
        End Property
    End Class

    ''' <summary>The host's part: re-checks a cell by writing its value back, and keeps the cells it re-checked.</summary>
    Public Class Host
        Public ReadOnly Property Rechecked As New List(Of Cell)

        Public Sub AfterCellUpdate(sender As Object, cell As Cell)
            Rechecked.Add(cell)
            cell.Value = cell.Value
        End Sub
    End Class

End Namespace

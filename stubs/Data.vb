' Stand-in for the host program's database access (EarthSoft.Common.Data), served by PostgreSQL
' through Npgsql; the host itself can't be had here.
Imports Npgsql

Namespace EarthSoft.Common.Data

    Public Class SafeSqlString
        Private ReadOnly _sql As String

        Public Sub New(sql As String)
            _sql = sql
        End Sub

        Public Overrides Function ToString() As String
            Return _sql
        End Function
    End Class

    Public Class Facility
        Public Property Code As String
    End Class

    ''' <summary>The host's connection to its database, for one facility.</summary>
    Public MustInherit Class Connection
        Private ReadOnly _db As NpgsqlDataSource
        Public ReadOnly Property FacilityId As Integer

        Protected Sub New(connectionString As String, facilityId As Integer)
            _db = NpgsqlDataSource.Create(connectionString)
            Me.FacilityId = facilityId
        End Sub

        Public ReadOnly Property SelectedFacility As Facility
            Get
                Using cmd = _db.CreateCommand("select facility_code from dt_facility where facility_id = @id")
                    cmd.Parameters.AddWithValue("id", FacilityId)
                    Return New Facility With {.Code = CStr(cmd.ExecuteScalar())}
                End Using
            End Get
        End Property

        Public Function Clone() As Connection
            Return CType(MemberwiseClone(), Connection)
        End Function

        ''' <summary>The first value of the first row, or Nothing.</summary>
        Public Function ExecuteScalar(sql As String) As Object
            Using cmd = _db.CreateCommand(sql)
                Return cmd.ExecuteScalar()
            End Using
        End Function

        ''' <summary>Fills a new table, or only the columns an existing table has.</summary>
        Public Sub Fill(dataSet As DataSet, table As String, sql As SafeSqlString)
            Using cmd = _db.CreateCommand(sql.ToString()), reader = cmd.ExecuteReader()
                If Not dataSet.Tables.Contains(table) Then
                    dataSet.Tables.Add(table).Load(reader)
                    Return
                End If
                Dim target = dataSet.Tables(table)
                Dim names = Enumerable.Range(0, reader.FieldCount).Select(Function(i) reader.GetName(i)).ToList()
                While reader.Read()
                    Dim row = target.NewRow()
                    For Each c As DataColumn In target.Columns
                        Dim i = names.FindIndex(Function(n) n.Equals(c.ColumnName, StringComparison.OrdinalIgnoreCase))
                        If i >= 0 Then row(c) = reader.GetValue(i)
                    Next
                    target.Rows.Add(row)
                End While
            End Using
        End Sub
    End Class

    ''' <summary>The SQL Server connection that the handler tests for; PostgreSQL serves it here.</summary>
    Public Class SqlConnection
        Inherits Connection

        Public Sub New(connectionString As String, facilityId As Integer)
            MyBase.New(connectionString, facilityId)
        End Sub
    End Class

End Namespace

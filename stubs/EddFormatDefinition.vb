' Stand-in for the host program's format definition, its sections, columns and relations, and the
' reference-value package (EarthSoft.EDP); the host itself can't be had here.
Imports System.Xml
Imports System.Xml.Schema

Namespace EarthSoft.EDP

    ''' <summary>The format definition, read from its file (a DataSet schema).</summary>
    Public Class EddFormatDefinition
        Inherits DataSet

        Public Property Package As EddPackage
        Public ReadOnly Property Schema As XmlSchema

        Public ReadOnly Property Name As String
            Get
                Return DataSetName
            End Get
        End Property

        Public Sub New(file As String)
            Using reader = XmlReader.Create(file)
                Schema = XmlSchema.Read(reader, Nothing)
            End Using
            Dim source As New DataSet()
            source.ReadXmlSchema(file)
            DataSetName = source.DataSetName
            ' A duplicate key in an EDD must not stop a load.
            EnforceConstraints = False
            For Each sourceTable As DataTable In source.Tables
                Dim table As New EddTable(sourceTable.TableName)
                For Each c As DataColumn In sourceTable.Columns
                    table.Columns.Add(New EddColumn(c.ColumnName, c.DataType) With {.DefinedLength = c.MaxLength})
                Next
                table.PrimaryKey = sourceTable.PrimaryKey.Select(Function(c) table.Columns(c.ColumnName)).ToArray()
                Tables.Add(table)
            Next
            For Each r As DataRelation In source.Relations
                Relations.Add(New EddRelation(r.RelationName,
                    r.ParentColumns.Select(Function(c) Tables(c.Table.TableName).Columns(c.ColumnName)).ToArray(),
                    r.ChildColumns.Select(Function(c) Tables(c.Table.TableName).Columns(c.ColumnName)).ToArray(), False))
            Next
        End Sub

        Public Function GetTable(name As String) As EddTable
            Return CType(Tables(name), EddTable)
        End Function

        ''' <summary>A row whose first value starts with '#'.</summary>
        Public Function IsCommentRow(row As DataRow) As Boolean
            Return row(0).ToString().StartsWith("#")
        End Function
    End Class

    Public Class EddTable
        Inherits DataTable

        Public Sub New(name As String)
            MyBase.New(name)
        End Sub

        Public Sub InitializeLoad()
            BeginLoadData()
        End Sub

        Public Sub FinalizeLoad()
            EndLoadData()
        End Sub
    End Class

    Public Class EddColumn
        Inherits DataColumn

        ''' <summary>The format's maxLength for the column; not enforced.</summary>
        Public Property DefinedLength As Integer
        ''' <summary>The column's valid values, when the host has set them.</summary>
        Public Property Lookup As DataView

        Public Sub New(name As String, type As Type)
            MyBase.New(name, type)
        End Sub
    End Class

    Public Class EddRelation
        Inherits DataRelation

        Public Sub New(name As String, parentColumns As DataColumn(), childColumns As DataColumn(), createConstraints As Boolean)
            MyBase.New(name, parentColumns, childColumns, createConstraints)
        End Sub

        Public Function GetParentRow(row As DataRow) As DataRow
            Return row.GetParentRow(Me)
        End Function

        Public Function GetChildRows(row As DataRow) As DataRow()
            Return row.GetChildRows(Me)
        End Function
    End Class

    ''' <summary>The reference values, and the database connection or Nothing.</summary>
    Public Class EddPackage
        Inherits DataSet

        Public Property Connection As EarthSoft.Common.Data.Connection
    End Class

End Namespace

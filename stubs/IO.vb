' Stand-in for the host program's EDD file loaders (EarthSoft.EDP.IO); the host itself can't be had
' here. Every loader fills a new row column by column, in the section's column order, then adds it.
Imports System.Text
Imports System.Xml.Linq
Imports ExcelDataReader

Namespace EarthSoft.EDP.IO

    Friend Module Loader
        ''' <summary>Fills a new row of the section column by column, empty values as DBNull, then adds it.</summary>
        Friend Sub AddRow(table As DataTable, value As Func(Of DataColumn, Object))
            Dim row = table.NewRow()
            For Each column As DataColumn In table.Columns
                Dim v = value(column)
                row(column) = If(v Is Nothing OrElse v.ToString() = "", DBNull.Value, v)
            Next
            table.Rows.Add(row)
        End Sub
    End Module

    Public Class TextFile
        ''' <summary>One line a row, values by position; the quote character wraps values that hold the delimiter.</summary>
        Public Shared Function LoadFile(file As String, table As DataTable, Optional delimiter As Char = ControlChars.Tab, Optional quote As Char = """"c) As Boolean
            For Each line In Global.System.IO.File.ReadAllLines(file).Where(Function(l) l.Length > 0)
                Dim values As New List(Of String)
                Dim value As New StringBuilder()
                Dim quoted = False
                For Each c In line
                    If c = quote Then
                        quoted = Not quoted
                    ElseIf c = delimiter AndAlso Not quoted Then
                        values.Add(value.ToString())
                        value.Clear()
                    Else
                        value.Append(c)
                    End If
                Next
                values.Add(value.ToString())
                AddRow(table, Function(column) values.ElementAtOrDefault(column.Ordinal))
            Next
            Return True
        End Function
    End Class

    Public Class XmlFile
        ''' <summary>Elements named as sections, their children named as columns.</summary>
        Public Shared Function LoadFile(file As String, Efd As EddFormatDefinition) As Boolean
            Return Load(XDocument.Load(file), Efd)
        End Function

        Friend Shared Function Load(document As XDocument, Efd As EddFormatDefinition) As Boolean
            For Each element In document.Root.Elements().Where(Function(x) Efd.Tables.Contains(x.Name.LocalName))
                AddRow(Efd.Tables(element.Name.LocalName), Function(column) element.Element(column.ColumnName)?.Value)
            Next
            Return True
        End Function
    End Class

    Public Class ZipFile
        ''' <summary>The XML EDD inside the archive.</summary>
        Public Shared Function LoadFile(file As String, Efd As EddFormatDefinition) As Boolean
            Using archive = Global.System.IO.Compression.ZipFile.OpenRead(file)
                Using stream = archive.Entries.First(Function(x) x.Name.ToLower().EndsWith(".xml")).Open()
                    Return XmlFile.Load(XDocument.Load(stream), Efd)
                End Using
            End Using
        End Function
    End Class

    Public Class ExcelFile
        ''' <summary>One sheet a section, named as it, its first row the column names.</summary>
        Public Shared Function LoadWorkbook(file As String, Efd As EddFormatDefinition) As Boolean
            Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
            Using stream = Global.System.IO.File.OpenRead(file), reader = ExcelReaderFactory.CreateReader(stream)
                Do
                    If Efd.Tables.Contains(reader.Name) AndAlso reader.Read() Then
                        Dim names = Enumerable.Range(0, reader.FieldCount).Select(Function(i) Convert.ToString(reader.GetValue(i))).ToList()
                        While reader.Read()
                            AddRow(Efd.Tables(reader.Name), Function(column) If(names.Contains(column.ColumnName), reader.GetValue(names.IndexOf(column.ColumnName)), Nothing))
                        End While
                    End If
                Loop While reader.NextResult()
            End Using
            Return True
        End Function
    End Class

    Public Class MdbFile
        Public Shared Function LoadDatabase(file As String, Efd As EddFormatDefinition) As Boolean
            Throw New NotSupportedException("No reader for Access databases (.mdb) on this machine: save the EDD as .txt, .csv, .xml, .zip or .xlsx.")
        End Function
    End Class

End Namespace

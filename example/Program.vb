' Plays the host's part: loads the format definition, the reference values and, when EDP_CONNECTION
' is set, the database connection; creates the handler as the host does; then opens an EDD and prints
' its errors, or builds a pre-sampling EDD and writes it out.
Imports EarthSoft.Common.Data
Imports EarthSoft.EDP
Imports System.IO

Module Program
    Function Main(args As String()) As Integer
        ' Exit code 2 marks a usage error. presample needs both a task code and field or lab after
        ' it, while opening needs only the file.
        If args.Length = 0 OrElse (args(0) = "presample" AndAlso args.Length < 3) Then
            Console.Error.WriteLine("usage: Example <edd file> [section]" & vbLf & "       Example presample <task_code> field|lab")
            Return 2
        End If
        Dim package As New EddPackage()
        ' EDP_REFERENCE, when set, overrides the reference.xml that sits beside the executable.
        package.ReadXml(If(Environment.GetEnvironmentVariable("EDP_REFERENCE"), Path.Combine(AppContext.BaseDirectory, "reference.xml")))
        ' A primary key on sample_type_code lets rows be found by code. Setting it throws if the
        ' loaded reference holds duplicate codes.
        package.Tables("rt_sample_type").PrimaryKey = {package.Tables("rt_sample_type").Columns("sample_type_code")}
        Dim connection = Environment.GetEnvironmentVariable("EDP_CONNECTION")
        If args(0) = "presample" AndAlso String.IsNullOrEmpty(connection) Then Console.Error.WriteLine("presample needs EDP_CONNECTION (an Npgsql connection string)") : Return 2
        If Not String.IsNullOrEmpty(connection) Then
            ' The facility id comes from EDP_FACILITY and defaults to 1. A non-numeric value makes
            ' CInt throw.
            package.Connection = New SqlConnection(connection, CInt(If(Environment.GetEnvironmentVariable("EDP_FACILITY"), "1")))
        End If
        Dim efd As New EddFormatDefinition(Path.Combine(AppContext.BaseDirectory, "LORBETIA.xsd")) With {.Package = package}
        Dim handler As New LORBETIAHandler()
        ' The error collection is assigned before the handlers are attached and the file is
        ' opened, and its entries are read after Open.
        handler.Err = New EddError()
        handler.AddDataHandlers(efd)

        If args(0) = "presample" Then
            Dim name = handler.PopulatePreSamplingEdd(efd, package, args(1), args(2))
            Console.WriteLine(name)
            PrintRows(efd)
            efd.WriteXml(name)
            Console.WriteLine("written to " & Path.GetFullPath(name))
        Else
            ' Without a section argument, an empty string is passed.
            handler.Open(args(0), efd, If(args.Length > 1, args(1), ""))
            PrintRows(efd)
            For Each entry In handler.Err.Entries
                ' Rows are numbered from 1 within their own table, and an entry with no column
                ' prints (row).
                Console.WriteLine(String.Join(vbTab, entry.Row.Table.TableName, "row " & (entry.Row.Table.Rows.IndexOf(entry.Row) + 1),
                    If(entry.Column?.ColumnName, "(row)"), entry.Code, handler.Err.GetStatus(entry.Code), handler.ErrorMessage(entry.Code)))
            Next
        End If
        Return 0
    End Function

    ''' <summary>Prints each section that holds rows, and its rows.</summary>
    Private Sub PrintRows(efd As EddFormatDefinition)
        For Each table As DataTable In efd.Tables
            If table.Rows.Count = 0 Then Continue For
            Console.WriteLine($"{table.TableName}: {table.Rows.Count} rows")
            For Each row As DataRow In table.Rows
                ' Null cells are left out, so each line lists only the columns that hold values.
                Console.WriteLine("  " & String.Join(" | ", table.Columns.Cast(Of DataColumn).Where(Function(c) Not row.IsNull(c)).Select(Function(c) $"{c.ColumnName}={row(c)}")))
            Next
        Next
    End Sub
End Module

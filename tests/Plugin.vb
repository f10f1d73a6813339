Imports System.Runtime.CompilerServices
Imports EarthSoft.Common.Data

''' <summary>Joins the handler as the host does: format definition, package, Err, AddDataHandlers.</summary>
Friend Module Plugin
    ''' <summary>
    ''' Builds the lookup tables the handler reads. There are two companies and three sample types
    ''' keyed on sample_type_code, so Rows.Find works by code and a duplicate code throws; FD is the
    ''' only type that needs a parent. The qualifiers are J and U.
    ''' </summary>
    Public Function NewPackage(database As Boolean) As EddPackage
        Dim pkg As New EddPackage()
        Dim company = pkg.Tables.Add("rt_company")
        company.Columns.Add("company_code")
        company.Columns.Add("company_type")
        company.Rows.Add("ACME", "CONSULTANT")
        company.Rows.Add("LABCO", "LAB")
        Dim types = pkg.Tables.Add("rt_sample_type")
        types.Columns.Add("sample_type_code")
        types.Columns.Add("needs_parent_sample")
        types.Columns.Add("sample_type_class")
        types.PrimaryKey = {types.Columns(0)}
        types.Rows.Add("N", "N", "NF")
        types.Rows.Add("FD", "Y", "FQ")
        types.Rows.Add("LB", "N", "LQ")
        pkg.Tables.Add("rt_qualifier").Columns.Add("qualifier")
        pkg.Tables("rt_qualifier").Rows.Add("J")
        pkg.Tables("rt_qualifier").Rows.Add("U")
        ' Only with database True does the package get a connection, whose string comes from the
        ' EDP_CONNECTION environment variable.
        If database Then pkg.Connection = New SqlConnection(Environment.GetEnvironmentVariable("EDP_CONNECTION"), 1)
        Return pkg
    End Function

    Public Function Start(Optional database As Boolean = False) As (Handler As LORBETIAHandler, Efd As EddFormatDefinition)
        ' The schema is read from LORBETIA.xsd beside the test binaries, and Err is set before
        ' AddDataHandlers runs.
        Dim efd As New EddFormatDefinition(IO.Path.Combine(AppContext.BaseDirectory, "LORBETIA.xsd")) With {.Package = NewPackage(database)}
        Dim handler As New LORBETIAHandler()
        handler.Err = New EddError()
        handler.AddDataHandlers(efd)
        Return (handler, efd)
    End Function

    ''' <summary>Fills a new row column by column ("column=value", the rest DBNull), as the host loads, then adds it.</summary>
    Public Function Load(table As DataTable, ParamArray values() As String) As DataRow
        ' The key is the text before the first "=" and the value is everything after it, so
        ' "a=b=c" gives column a the value "b=c". A repeated column name makes ToDictionary throw,
        ' and names missing from the table are ignored.
        Dim given = values.ToDictionary(Function(v) v.Split("="c)(0), Function(v) v.Substring(v.IndexOf("="c) + 1))
        Dim row = table.NewRow()
        For Each c As DataColumn In table.Columns
            row(c) = If(given.ContainsKey(c.ColumnName), CObj(given(c.ColumnName)), DBNull.Value)
        Next
        table.Rows.Add(row)
        Return row
    End Function

    ''' <summary>The codes that Err holds for the row's column (or for the row, with no column).</summary>
    <Extension>
    Public Function Codes(handler As LORBETIAHandler, row As DataRow, Optional column As String = Nothing) As EddErrors()
        ' Rows are matched by reference, and a missing column on either side counts as the empty
        ' name, so with no column given only row-level entries are returned.
        Return handler.Err.Entries.Where(Function(x) x.Row Is row AndAlso If(x.Column?.ColumnName, "") = If(column, "")).Select(Function(x) x.Code).ToArray()
    End Function
End Module

''' <summary>A DataSet of the host's target tables, as the host maps EDD rows into them.</summary>
Friend Module Target
    ''' <summary>
    ''' Sample 10 (MW1_S1) owns two tests. Test 8 holds the method, date, fraction, test type and
    ''' column number that GetTestID is expected to match.
    ''' </summary>
    Public Function NewTarget() As DataSet
        Dim target As New DataSet()
        Dim sample = target.Tables.Add("dt_sample")
        sample.Columns.Add("sample_id", GetType(Integer))
        sample.Columns.Add("sys_sample_code")
        sample.Rows.Add(10, "MW1_S1")
        Dim test = target.Tables.Add("dt_test")
        test.Columns.Add("test_id", GetType(Integer))
        test.Columns.Add("sample_id", GetType(Integer))
        test.Columns.Add("analytic_method")
        test.Columns.Add("analysis_date", GetType(DateTime))
        For Each column In {"fraction", "test_type", "column_number"}
            test.Columns.Add(column)
        Next
        ' Values follow column order: test_id, sample_id, analytic_method, analysis_date,
        ' fraction, test_type, column_number.
        test.Rows.Add(7, 10, "FIELD PARAMS", #2024-01-02 10:30#, "N", "INITIAL", "NA")
        test.Rows.Add(8, 10, "8260B", #2024-01-03#, "T", "INITIAL", "NA")
        Return target
    End Function
End Module

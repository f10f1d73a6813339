' Provides the load entry point and two field helpers for this EDD handler. Open picks a loader by
' file extension and sets IsLoading only while that loader runs. Afterwards it runs ERR20 on every
' LabSample row, even if loading threw. MatrixClass_FIELD makes sure a FIELD lookup row exists.
' GetFileContent chooses between a stored URL and raw content.
Imports EarthSoft.EDP
Imports EarthSoft.EDP.IO
Imports System.IO
Imports System.Text

Partial Public Class LORBETIAHandler
    Inherits EarthSoft.EDP.EddCustomHandler

    Public Function MatrixClass_FIELD(eddRow As DataRow, targetRow As DataRow) As String

        Dim tbl As DataTable = targetRow.Table.DataSet.Tables("rt_matrix_class")
        ' The Select check means the FIELD row is added only once per dataset; a missing lookup
        ' table skips it.
        If (tbl IsNot Nothing AndAlso tbl.Select(" matrix_class = 'FIELD' ").Length = 0) Then
            tbl.Rows.Add("FIELD", "FIELD", "A", targetRow("ebatch"))
        End If
        Return "FIELD"

    End Function

    Public Function GetFileContent(eddRow As DataRow, targetRow As DataRow) As Object
        If eddRow.IsNull("external_url") = False AndAlso String.IsNullOrEmpty(eddRow("external_url").ToString()) = False Then
            ' Marking the type as .uri tells later steps the payload is an encoded link.
            targetRow.Item("file_type") = ".uri"
            Return Convert.ToBase64String(System.Text.Encoding.Default.GetBytes(eddRow("external_url").ToString))
        Else
            Return eddRow("content")
        End If
    End Function

    Public Overrides Function Open(filename As String, ByRef Efd As EarthSoft.EDP.EddFormatDefinition, Optional tablename As String = "") As Boolean
        Dim ret As Boolean = False

        Me.IsLoading = True
        Try
            ' Lower-casing makes the match case-insensitive; a name with no extension falls to
            ' Case Else.
            Select Case Path.GetExtension(filename).ToLower
                Case ".xls", ".xlsx"   ' Excel files
                    ret = ExcelFile.LoadWorkbook(filename, Efd)
                Case ".xml"            ' XML file
                    ret = XmlFile.LoadFile(filename, Efd)
                Case ".csv"
                    ' CSV uses a comma delimiter and a double-quote qualifier; other text files
                    ' use the loader's defaults.
                    ret = TextFile.LoadFile(filename, Efd.GetTable(tablename), ","c, """"c)
                Case ".zip", ".edd"    ' ZIP archive (with XML file inside)
                    ret = ZipFile.LoadFile(filename, Efd)
                Case ".mdb"            ' Ms Access file
                    ret = MdbFile.LoadDatabase(filename, Efd)
                Case Else              ' Default to text file
                    ret = TextFile.LoadFile(filename, Efd.GetTable(tablename))
            End Select
        Finally
            Me.IsLoading = False
            For Each rrow As DataRow In LabSample.Rows
                ERR20(rrow)
            Next
        End Try

        Return ret
    End Function

End Class

' Stand-in for the host program's handler base class, its error codes and error collection
' (EarthSoft.EDP), written from the handler's calls; the host itself can't be had here.
Namespace EarthSoft.EDP

    Public Class EddCustomHandler
        Protected _Err As EddError

        Public Overridable Property Err As EddError
            Get
                Return _Err
            End Get
            Set(value As EddError)
                _Err = value
            End Set
        End Property

        ''' <summary>The host's text for a code: its name.</summary>
        Public Overridable Function ErrorMessage(ByVal err As EddErrors) As String
            Return err.ToString()
        End Function

        Public Overridable Sub AddDataHandlers(ByRef Efd As EddFormatDefinition)
        End Sub

        Public Overridable Function Open(filename As String, ByRef Efd As EddFormatDefinition, Optional tablename As String = "") As Boolean
            Return False
        End Function

        Public Overridable Sub Grid_AfterCellUpdate(sender As Object, e As Object, edp As Object)
        End Sub

        Public Overridable Function PopulatePreSamplingEdd(Efd As EddFormatDefinition, Pkg As EddPackage, TaskCode As String, FieldOrLab As String) As String
            Return Nothing
        End Function

        Public Sub AddError(row As DataRow, code As EddErrors)
            AddError(row, Nothing, code)
        End Sub

        Public Sub AddError(row As DataRow, column As DataColumn, code As EddErrors)
            If Not _Err.Entries.Contains((row, column, code)) Then _Err.Entries.Add((row, column, code))
        End Sub

        Public Sub RemoveError(row As DataRow, code As EddErrors)
            RemoveError(row, Nothing, code)
        End Sub

        Public Sub RemoveError(row As DataRow, column As DataColumn, code As EddErrors)
            _Err.Entries.Remove((row, column, code))
        End Sub

        ''' <summary>sample_id of the target DataSet's dt_sample row with the EDD row's sys_sample_code, else -1.</summary>
        Public Function GetSampleId(eddRow As DataRow, targetRow As DataRow) As Integer
            Dim rows = targetRow.Table.DataSet.Tables("dt_sample").Select(String.Format("sys_sample_code = '{0}'", eddRow("sys_sample_code").ToString().Replace("'", "''")))
            Return If(rows.Length > 0, CInt(rows(0)("sample_id")), -1)
        End Function
    End Class

    ''' <summary>The error collection: its entries, and a status per code.</summary>
    Public Class EddError
        Public Enum ErrorStatus
            [Error]
            Warning
        End Enum

        Public ReadOnly Property Entries As New List(Of (Row As DataRow, Column As DataColumn, Code As EddErrors))
        Private ReadOnly _status As New Dictionary(Of EddErrors, ErrorStatus)

        Public Sub SetStatus(code As EddErrors, status As ErrorStatus)
            _status(code) = status
        End Sub

        Public Function GetStatus(code As EddErrors) As ErrorStatus
            Return If(_status.ContainsKey(code), _status(code), ErrorStatus.Error)
        End Function
    End Class

    Public Enum EddErrors
        ERR01 = 1
        ERR02
        ERR03
        ERR04
        ERR05
        ERR06
        ERR07
        ERR08
        ERR09
        ERR10
        ERR11
        ERR12
        ERR13
        ERR14
        ERR15
        ERR16
        ERR17
        ERR18
        ERR19
        ERR20
        ERR21
        ERR22
        ERR23
        ERR24
        ERR25
        ERR26
        ERR27
        ERR28
        ERR29
        ERR30
        ERR31
        ERR32
        ERR33
        ERR34
        ERR35
        ERR36
        ERR37
        ERR38
        ERR39
        ERR40
        ERR41
        ERR42
        ERR43
        ERR44
        ERR45
        ERR46
        ERR47
        ERR48
        ERR49
        ERR50
        ERR51
        ERR52
        ERR53
        ERR54
        ERR55
        ERR56
        ERR57
        ERR58
        ERR59
        ERR60
        ERR61
        ERR62
        ERR63
        ERR64
        ERR65
        ERR66
        ERR67
        ERR68
        ERR69
        ERR70
        ERR71
        ERR72
        ERR73
        ERR74
        ERR75
        ERR76
        ERR77
        ERR78
        ERR79
        ERR80
        ERR81
        ERR82
        ERR83
        ERR84
        ERR85
        ERR86
        ERR87
        ERR88
        ERR89
        ERR90
        ERR91
        ERR92
        ERR93
        ERR94
        ERR95
        ERR96
        ERR97
        ERR98
        ERR99
        ERR_01_REQUIRED_FIELD = 1001
        ERR_02_INAPPROPRIATE_FILLIN = 1002
        ERR_04_PARENT_NOT_FOUND = 1004
        ERR_07_VALIDATE_DATA_PROVIDER = 1007
        ERR_09_VALIDATE_DATE = 1009
        ERR_10_REQUIRED_VALUE = 1010
        ERR_16_FK_NOT_FOUND = 1016
        ERR_18_VALIDATE = 1018
        ERR_23_FK_NOT_FOUND = 1023
        ERR_31_REQUIRED_VALUE = 1031
    End Enum

End Namespace

Namespace EarthSoft.EDP.Checks
    ''' <summary>The host's result checker: it keeps the handler it checks for.</summary>
    Public Class Result
        Public ReadOnly Property Handler As EddCustomHandler

        Public Sub New(handler As EddCustomHandler)
            Me.Handler = handler
        End Sub
    End Class
End Namespace

Namespace EarthSoft.Common.Utilities
    Public Class [String]
        ''' <summary>"" for Nothing or DBNull, else the text upper-cased.</summary>
        Public Shared Function ToUpper(value As Object) As String
            If value Is Nothing OrElse TypeOf value Is DBNull Then Return ""
            Return value.ToString().ToUpper()
        End Function
    End Class
End Namespace

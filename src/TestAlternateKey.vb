''' <summary>
''' The alternate key of a dt_test row. Two keys are equal when all six fields are equal.
''' </summary>
Public Structure TestAlternateKey
    Public sample_id As Integer
    Public analytic_method As String
    Public analysis_date As DateTime
    Public fraction As String
    Public test_type As String
    Public column_number As String
End Structure

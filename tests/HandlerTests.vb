''' <summary>
''' Checks, on two fresh EddError objects in turn, that codes 1 to 99 all report Error except 13,
''' 14, 28, 31, 50 and 51, which report Warning, and that ErrorMessage gives ERR22 its text but
''' gives code 66 the plain "ERR66".
''' </summary>
Public Class HandlerTests
    <Fact>
    Public Sub ReportsItsChecksWithTheirStatusAndText()
        Dim handler As New LORBETIAHandler()
        For Each collection In {New EddError(), New EddError()}
            handler.Err = collection
            For code = 1 To 99
                Dim warning = {13, 14, 28, 31, 50, 51}.Contains(code)
                Assert.Equal(If(warning, EddError.ErrorStatus.Warning, EddError.ErrorStatus.Error), handler.Err.GetStatus(CType(code, EddErrors)))
            Next
        Next
        Assert.Equal("If lab_qualifiers is populated then interpreted_qualifiers must equal lab_qualifiers.", handler.ErrorMessage(EddErrors.ERR22))
        Assert.Equal("ERR66", handler.ErrorMessage(CType(66, EddErrors)))
    End Sub
End Class

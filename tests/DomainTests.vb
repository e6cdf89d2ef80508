''' <summary>The Domain's rules, against a fresh database of their own.</summary>
Public Class DomainTests
    Private ReadOnly db As New TestDatabase(IO.Path.Combine(IO.Path.GetTempPath(), "physio-domain-test.db"))
    Private ReadOnly bll As New PhysiotherapyScheduleBLL

    Public Sub New()
        db.Reset()
        DataAccess.ConnectionString = db.ConnectionString
    End Sub

    <Fact>
    Public Sub SettingsAreReadAndEmptyWhenUnset()
        Assert.Equal("P002", bll.getdefaultphysiodoc())
        Assert.Equal("", bll.getparameterAUTOSCHEDULEIPDEFAULT())
    End Sub
End Class

Imports System.Text.RegularExpressions

''' <summary>The page's jobs, through HTTP against the site as site.sh starts it.</summary>
<Collection("site")>
Public Class PageTests
    Private ReadOnly site As SiteFixture
    Private ReadOnly b As New Browser()

    Public Sub New(ByVal site As SiteFixture)
        Me.site = site
        site.Db.Reset()
    End Sub

    <Fact>
    Public Sub OpeningWithoutSignInLandsOnTheSignInPage()
        b.Get("/EMR_Physiotherapy.aspx?" & Browser.OpQuery)
        Assert.StartsWith("/SignIn.aspx?ReturnUrl=", b.LastUrl)
    End Sub

    <Fact>
    Public Sub OpenOutpatientShowsTherapistsDiagnosesAndReference()
        b.Open(Browser.OpQuery)
        Assert.Contains("<option value=""P001"">Anil Thomas</option>", b.Html)
        Assert.Contains("<option selected=""selected"" value=""P002"">Meera Nair</option>", b.Html)
        Assert.Equal("Low back pain(M54.5), Knee pain(M25.56)", b.Value("txtDiagnosis"))
        Assert.Equal("Ravi Kumar", b.Value("txtrefdoc"))
        Assert.Equal("D002", b.Value("hidDocCode"))
        Assert.Contains("checked", b.Tag("rbinternal"))
    End Sub
End Class

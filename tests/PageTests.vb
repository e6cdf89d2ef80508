Imports System.Text.RegularExpressions

''' <summary>The page's jobs, through HTTP against the site as site.sh starts it.</summary>
<Collection("site")>
Public Class PageTests
    ''' <summary>
    ''' Post-back names of the tick boxes in the ctl01 item of the procedure and diagnosis
    ''' repeaters. Posting "on" under such a name ticks the box, the same value Fields gives a
    ''' checked box that has no value attribute.
    ''' </summary>
    Private Const Ultrasound As String = "rptProcSelection$ctl01$chkProc"
    Private Const LumbarSpondylosis As String = "rptrdiagnosis$ctl01$chkSelect"
    Private ReadOnly site As SiteFixture
    ''' <summary>
    ''' xUnit builds a new PageTests for every test, so each test gets its own Browser with an empty
    ''' cookie jar, while site is one fixture shared across the "site" collection.
    ''' </summary>
    Private ReadOnly b As New Browser()

    Public Sub New(ByVal site As SiteFixture)
        Me.site = site
        ' Every test starts from the sample rows, whatever earlier tests saved through the page.
        site.Db.Reset()
    End Sub

    ''' <summary>
    ''' Reads its arguments as name, value, name, value. A repeated name keeps its last value, and
    ''' an odd count throws when pairs(i + 1) runs past the end.
    ''' </summary>
    Private Shared Function Changes(ByVal ParamArray pairs() As String) As Dictionary(Of String, String)
        Dim d As New Dictionary(Of String, String)
        For i As Integer = 0 To pairs.Length - 1 Step 2
            d(pairs(i)) = pairs(i + 1)
        Next
        Return d
    End Function

    ''' <summary>Generates 14/12/2026 to 16/12/2026, every day, with the first listed procedure (OP: Ultrasound therapy) ticked.</summary>
    Private Sub Generate()
        ' The daily type over a three-day span gives the three schedule rows that several tests
        ' count.
        b.PostBack("btnGenerate", Changes("txtSDate", "14/12/2026", "txtEDate", "16/12/2026", "cmbSchType", "D", Ultrasound, "on", "txtProcRemark", ""))
    End Sub

    ''' <summary>
    ''' Opens the page, generates, and saves with three days, the first diagnosis ticked and
    ''' treatment in txtTreatments; the success script in the answer shows the save went through.
    ''' </summary>
    Private Function SaveNew(ByVal query As String, Optional ByVal treatment As String = "Hot pack") As Long
        b.Open(query)
        Generate()
        b.PostBack("btSave", Changes("txtEndDate", "3", LumbarSpondylosis, "on", "txtTreatments", treatment))
        Assert.Contains("ShowSuccess('Updated Physiotherapy.')", b.Html)
        ' The largest PHYSIOCODE is taken as the code of the request just saved.
        Return site.Db.Query("SELECT MAX(PHYSIOCODE) FROM PHY_REQUEST").Rows(0)(0)
    End Function

    Private Sub AddRequest(ByVal code As Integer, ByVal doCode As String, ByVal visitNo As String, ByVal fromDate As String, ByVal toDate As String)
        ' Writes a request for PT001 straight into the table so that a test can set up an earlier
        ' or clashing request. Dates come as yyyy-MM-dd, and midnight is appended to them.
        site.Db.Execute("INSERT INTO PHY_REQUEST (PHYSIOCODE, PT_NO, DOCODE, VSC_SLNO, PHY_STARTDATE, PHY_ENDDATE, PHN_DURATION, TREATMENT) VALUES (" &
                        code & ", 'PT001', '" & doCode & "', '" & visitNo & "', '" & fromDate & " 00:00:00', '" & toDate & " 00:00:00', 2, 'Earlier')")
    End Sub

    <Fact>
    Public Sub OpeningWithoutSignInLandsOnTheSignInPage()
        ' HttpClient follows the redirect, so LastUrl holds where the request ended up.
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
        Assert.Contains("Interferential therapy", b.Html)
        Assert.DoesNotContain("Gait training", b.Html)
    End Sub

    <Fact>
    Public Sub OpenOutpatientWarnsOfAnotherDoctorsRequestAndAHoliday()
        ' A request by D002 under another visit makes the page warn that a different doctor
        ' already asked for physiotherapy.
        AddRequest(50, "D002", "V000", "2026-11-30", "2026-12-05")
        ' Dating the holiday today keeps the warning true on whatever day the tests run.
        site.Db.Execute("INSERT INTO HOLIDAY VALUES ('H01', '" & Date.Today.ToString("yyyy-MM-dd") & " 00:00:00')")
        b.Open(Browser.OpQuery)
        Assert.Contains("Physiotherapy Request Already Given By Dr.Ravi Kumar", b.Html)
        Assert.Contains("is marked as holiday", b.Html)
        Assert.Equal("1", b.Value("hdnHospHoliday"))
    End Sub

    <Fact>
    Public Sub OpenInpatientFillsTheReferenceAndTicksAutoGenerate()
        b.Open(Browser.IpQuery)
        Assert.Equal("Ravi Kumar", b.Value("txtrefdoc"))
        Assert.Equal("Post-operative mobilisation", b.Value("txtrefremark"))
        Assert.Contains("checked", b.Tag("rbinternal"))
        Assert.Contains("checked", b.Tag("chkautogenerate"))
        Assert.Contains("Gait training", b.Html)
        ' Tag gives an empty string when no element has that id, so the new-request button is
        ' absent before a save; the later inpatient test sees it appear.
        Assert.Equal("", b.Tag("btnNewReq"))
    End Sub

    <Fact>
    Public Sub GenerateFollowsTheScheduleTypeAndCarriesTheTickedProcedures()
        b.Open(Browser.OpQuery)
        ' The week type keeps only the days whose boxes are ticked, here two over seven days. The
        ' procedure's remark and the session are carried into the generated rows.
        Dim week As Dictionary(Of String, String) = Changes("txtSDate", "14/12/2026", "txtEDate", "20/12/2026", "cmbSchType", "W", "chkWDay02", "on", "chkWDay05", "on",
                                                           Ultrasound, "on", "rptProcSelection$ctl01$txtProcRemark", "gentle", "hidSession", "2")
        b.PostBack("btnGenerate", week)
        Assert.Equal({"14/12/2026", "17/12/2026"}, b.ScheduleDates())
        ' hdnplist holds each procedure as code, then remark, each followed by a tilde.
        Assert.Equal("PR01~gentle~", b.Value("rptr_load_ctl00_hdnplist"))
        Assert.Equal("2", b.Value("rptr_load_ctl01_hdnSessionCode"))
        Assert.Contains("Ultrasound therapy", Regex.Match(b.Html, "id=""rptr_load_ctl00_divprlist[^>]*>(.*?)</div></td>").Value)

        ' Only changed fields are posted, and the dates come back from the current page through
        ' Fields. Every third day, twice, gives the first day and the day three later, which are
        ' the same two dates as the week case.
        b.PostBack("btnGenerate", Changes("cmbSchType", "I", "txtIntervalDays", "3", "txtNooftimes", "2"))
        Assert.Equal({"14/12/2026", "17/12/2026"}, b.ScheduleDates())
        b.PostBack("btnGenerate", Changes("cmbSchType", "D", "txtNooftimes", ""))
        ' Daily with the count cleared gives a row for each of the seven days.
        Assert.Equal(7, b.ScheduleDates().Length)
    End Sub

    <Fact>
    Public Sub ClearEmptiesTheGeneratedSchedule()
        b.Open(Browser.OpQuery)
        Generate()
        Assert.Equal(3, b.ScheduleDates().Length)
        b.PostBack("btnClear")
        Assert.Empty(b.ScheduleDates())
    End Sub

    <Fact>
    Public Sub SaveNewRequestStoresItsDiagnosesAndProcedureRows()
        Dim code As Long = SaveNew(Browser.OpQuery)
        Dim request As DataRow = site.Db.Query("SELECT * FROM PHY_REQUEST").Rows(0)
        ' Joining the columns makes a failed check show them all at once. The three comes from
        ' txtEndDate, IN from the internal referral, and D002 from hidDocCode.
        Assert.Equal("V001|D001|P002|3|Hot pack|Lumbar spondylosis|IN|D002|N", String.Join("|", {"VSC_SLNO", "DOCODE", "PHYSIO_DOCODE", "PHN_DURATION", "TREATMENT", "DIAGNOSIS", "PHC_REFEREDFROM", "PHY_REFDOCODE", "RESULTSTATUS"}.Select(Function(c) request(c).ToString())))
        ' The end date is the last generated day, two days after the start.
        Assert.Equal(New Date(2026, 12, 16), request("PHY_ENDDATE"))
        Assert.Equal(3, site.Db.Query("SELECT COUNT(*) FROM PHY_SCHEDULE WHERE PD_CODE = 'PR01' AND PHYSIOCODE = " & code).Rows(0)(0))
        Assert.Equal("PD01", site.Db.Query("SELECT DIAG_CODE FROM PHY_REQUEST_DIAGNOSIS").Rows(0)(0))
        Assert.Equal(code.ToString(), b.Value("hidPhysioCode"))
        Assert.Equal(3, b.ScheduleDates().Length)
    End Sub

    <Fact>
    Public Sub SaveRequestOnlyGeneratesItselfAndRecordsTheWalkInConsultation()
        ' With RequestOnly=Y the save needs no Generate click and builds the two-day schedule
        ' itself. For Cmodule WE it also writes an OP_CONSULT row.
        b.Open(Browser.OpQuery & "&RequestOnly=Y&Cmodule=WE")
        b.PostBack("btSave", Changes("txtSDate", "14/12/2026", "txtEDate", "15/12/2026", Ultrasound, "on", "txtEndDate", "2"))
        Assert.Equal("R", site.Db.Query("SELECT RESULTSTATUS FROM PHY_REQUEST").Rows(0)(0))
        Assert.Equal(2, site.Db.Count("PHY_SCHEDULE"))
        Assert.Equal("45", site.Db.Query("SELECT OPN_YEARAGE FROM OP_CONSULT WHERE OPN_MODULE = 'WE'").Rows(0)(0).ToString())
    End Sub

    <Fact>
    Public Sub SaveChecksLeaveTheDatabaseUnchanged()
        b.Open(Browser.OpQuery)
        b.PostBack("btSave", Changes("txtEndDate", "3"))
        Assert.Contains("ShowError('Warning','No data to save')", b.Html)
        Generate()
        Dim generated As String = b.Html
        b.PostBack("btSave", Changes("txtEndDate", ""))
        Assert.Contains("ShowError('Warning','Enter No of days.')", b.Html)
        ' Each attempt starts again from the generated page rather than from the previous error
        ' answer.
        b.Html = generated
        b.PostBack("btSave", Changes("txtEndDate", "3", "rbref", "rbexternal", "txtrefdoc", ""))
        Assert.Contains("ShowError('Warning','Enter Reference Doctor')", b.Html)
        ' A request by the same doctor whose period covers the generated days makes the save
        ' clash.
        AddRequest(50, "D001", "V000", "2026-12-13", "2026-12-20")
        b.Html = generated
        b.PostBack("btSave", Changes("txtEndDate", "3"))
        Assert.Contains("ShowError('Warning','Schedule already done for the period')", b.Html)
        ' The one request is the row inserted above; none of the refused saves wrote anything.
        Assert.Equal(1, site.Db.Count("PHY_REQUEST"))
        Assert.Equal(0, site.Db.Count("PHY_SCHEDULE"))
    End Sub

    <Fact>
    Public Sub UpdateAndRescheduleASavedRequest()
        Dim code As Long = SaveNew(Browser.OpQuery)
        ' Markup and a quote in the description check that the reopened page does not show the raw
        ' tag.
        site.Db.Execute("UPDATE PHY_PROCEDURE SET PDC_DESC = 'Ultrasound <i>''deep''</i>' WHERE PD_CODE = 'PR01'")
        b.Open(Browser.OpQuery)
        Assert.Equal("Hot pack", b.Value("txtTreatments"))
        Assert.DoesNotContain("<i>", b.Html)
        ' Saving twice checks that a repeated update still succeeds and, as the counts below show,
        ' leaves three schedule rows.
        For attempt As Integer = 1 To 2
            ' Each value carries an apostrophe. Post-back names use $ where the matching ids use
            ' _.
            b.PostBack("btSave", Changes("txtTreatments", "Stretching exercises", "rptrdiagnosis$ctl01$txtdiagremark", "patient's own", "rptr_load$ctl00$hdnplist", "PR01~don't rush~"))
            Assert.Contains("ShowSuccess('Updated Physiotherapy.')", b.Html)
        Next
        Assert.Equal("Stretching exercises", site.Db.Query("SELECT TREATMENT FROM PHY_REQUEST WHERE PHYSIOCODE = " & code).Rows(0)(0))
        Assert.Equal("patient's own", site.Db.Query("SELECT DIAG_REMARK FROM PHY_REQUEST_DIAGNOSIS").Rows(0)(0))
        Assert.Equal("don't rush", site.Db.Query("SELECT PHY_REMARKS FROM PHY_SCHEDULE WHERE date(PHY_DATE) = '2026-12-14'").Rows(0)(0))
        Assert.Equal(3, site.Db.Query("SELECT COUNT(*) FROM PHY_SCHEDULE WHERE PD_CODE = 'PR01'").Rows(0)(0))

        ' With CallFrom=RE and hdnchange 1, the save fills both reschedule columns with D001 and
        ' keeps a single request.
        b.Open(Browser.OpQuery & "&CallFrom=RE")
        b.PostBack("btSave", Changes("hdnchange", "1"))
        Dim request As DataRow = site.Db.Query("SELECT RESCH_REQDOCODE, RESCH_DOCODE FROM PHY_REQUEST").Rows(0)
        Assert.Equal("D001 D001", request(0) & " " & request(1))
        Assert.Equal(1, site.Db.Count("PHY_REQUEST"))
    End Sub

    <Fact>
    Public Sub NewRequestForAnInpatientAsksThenStartsAnother()
        SaveNew(Browser.IpQuery)
        ' For an inpatient the request keeps the admission date from the query's AdmitDate.
        Assert.Equal("2026-12-10", CDate(site.Db.Query("SELECT ADMISSION_DATE FROM PHY_REQUEST").Rows(0)(0)).ToString("yyyy-MM-dd"))
        b.Open(Browser.IpQuery)
        Assert.NotEqual("", b.Tag("btnNewReq"))
        ' Dates that overlap the saved schedule make the page ask first by calling ShowDialog,
        ' with confirm_value left at N.
        b.PostBack("btnNewReq", Changes("txtSDate", "13/12/2026", "txtEDate", "17/12/2026"))
        Assert.Contains("ShowDialog();", b.Html)
        Assert.Contains("Already schedule in the selected date. Do you want to continue?", b.Html)
        Assert.Equal("N", b.Value("confirm_value"))
        ' Answering Yes starts a fresh request. hidPhysioCode is emptied, and the five days of the
        ' span, both ends included, are generated.
        b.PostBack("btnNewReq", Changes("confirm_value", "Yes"))
        Assert.Equal("", b.Value("hidPhysioCode"))
        Assert.Equal({"13/12/2026", "14/12/2026", "15/12/2026", "16/12/2026", "17/12/2026"}, b.ScheduleDates())
        b.PostBack("btSave", Changes("txtEndDate", "3"))
        Assert.Equal(2, site.Db.Count("PHY_REQUEST"))
    End Sub

    <Fact>
    Public Sub LoadDetailsShowsAnEarlierRequestsDatesAndProcedures()
        Dim code As Long = SaveNew(Browser.OpQuery)
        site.Db.Execute("UPDATE PHY_SCHEDULE SET PHY_REMARKS = 'slow'")
        ' Another visit of the same patient opens an earlier request by its code through
        ' hidphyDetCode.
        b.Open(Browser.OpQuery.Replace("V001", "V002"))
        b.PostBack("btnLoadDetails", Changes("hidphyDetCode", code.ToString()))
        Assert.Matches("slow\s*</td>", b.Html)
        Assert.Contains("LoadPhyDetails();", b.Html)
        Assert.Equal("14/12/2026", b.Value("rptr_loadDet_ctl00_txtphydate"))
        Assert.Equal("PR01~", b.Value("rptr_loadDet_ctl02_hdnplist"))
        Assert.Contains("Ultrasound therapy", Regex.Match(b.Html, "id=""rptr_loadDet_ctl00_divprlist[^>]*>(.*?)</div></td>", RegexOptions.Singleline).Value)
    End Sub

    <Fact>
    Public Sub LoadDataOpensTheChosenVisitsRequest()
        SaveNew(Browser.OpQuery.Replace("V001", "V002"), "Stretching exercises")
        b.Open(Browser.OpQuery)
        Assert.Equal("", b.Value("txtTreatments"))
        ' The earlier visit number is taken from the script that sets hdnPrevVscSlno after the
        ' first rptr_ipload row, then posted with btnLoaddata.
        Dim visit As String = Regex.Match(b.Html, "id=""rptr_ipload_ctl00_txtphydate.*?hdnPrevVscSlno'\)\.val\('([^']*)'", RegexOptions.Singleline).Groups(1).Value
        b.PostBack("btnLoaddata", Changes("hdnPrevVscSlno", visit))
        Assert.Equal("Stretching exercises", b.Value("txtTreatments"))
        Assert.Equal(3, b.ScheduleDates().Length)
    End Sub

    <Fact>
    Public Sub LoadListGivesOneRowADay()
        b.Open(Browser.OpQuery)
        ' One RwData row for each of the noofday days. An unreadable date gives the empty-table
        ' text instead of an error.
        Assert.Equal(3, Regex.Matches(b.PageMethod("LoadList", Changes("sdate", "14/12/2026", "noofday", "3")), "class='RwData'").Count)
        Assert.Contains("No data available in table", b.PageMethod("LoadList", Changes("sdate", "bad", "noofday", "")))
    End Sub

    <Fact>
    Public Sub LoadProcedureListsByVisitForOutpatientsAndByDoctorForInpatients()
        b.Open(Browser.OpQuery)
        ' Outpatient procedures follow the visit and come without a search box. Inpatient ones
        ' follow docode and carry txtSearchTab, and too few parameters give an empty string.
        Dim op As String = b.PageMethod("LoadProcedure", Changes("OPIP", "OP", "visitslno", "V001", "ptno", "PT001", "docode", "D001"))
        Assert.Equal(2, Regex.Matches(op, "class='RwData'").Count)
        Assert.DoesNotContain("txtSearchTab", op)
        Dim ip As String = b.PageMethod("LoadProcedure", Changes("OPIP", "IP", "visitslno", "", "ptno", "PT002", "docode", "D001"))
        Assert.Contains("Gait training", ip)
        Assert.Contains("txtSearchTab", ip)
        Assert.Equal(2, Regex.Matches(b.PageMethod("LoadProcedure", Changes("OPIP", "IP", "visitslno", "", "ptno", "PT002", "docode", "D002")), "class='RwData'").Count)
        Assert.Equal("", b.PageMethod("LoadProcedure", Changes("OPIP", "OP")))
    End Sub

    <Fact>
    Public Sub CreateProcedureTableShowsSavedStatesOrTheMix()
        Dim code As Long = SaveNew(Browser.OpQuery)
        ' Item 0 is the table markup and item 1 the codes. A pending day shows imgdel, while a day
        ' with a result shows imgcompleted.
        Dim saved As Object() = b.PageMethod("CreateProcedureTable", Changes("pcode", code.ToString(), "pdate", "14/12/2026", "type", "OP"))
        Assert.Contains("Ultrasound therapy", saved(0))
        Assert.Contains("imgdel", saved(0))
        Assert.Equal("PR01", saved(1))
        site.Db.Execute("UPDATE PHY_SCHEDULE SET PHY_RESULTSTATUS = 'Y', PRC_CANCEL = 'N', RESULT_ENTERED = '2026-12-14 10:00:00' WHERE date(PHY_DATE) = '2026-12-14'")
        Assert.Contains("imgcompleted", b.PageMethod("CreateProcedureTable", Changes("pcode", code.ToString(), "pdate", "14/12/2026", "type", "IP"))(0))
        ' The mix is read as code~remark~description groups, so two groups give two hidcode
        ' inputs.
        Dim mix As Object() = b.PageMethod("CreateProcedureTable", Changes("pcode", "", "pdate", "14/12/2026", "type", "mix", "mix", "PR01~r1~Ultrasound therapy~PR02~~Interferential therapy~"))
        Assert.Equal(2, Regex.Matches(mix(0), "id='hidcode'").Count)
        Assert.Equal("PR01~r1~PR02", mix(1))
        ' A date in yyyy-MM-dd form gives three Nothing items instead of a table.
        Assert.Equal({Nothing, Nothing, Nothing}, b.PageMethod("CreateProcedureTable", Changes("pcode", code.ToString(), "pdate", "2026-12-14", "type", "OP")))
    End Sub

    <Fact>
    Public Sub AllRequestsAreListedWithResultedDatesLocked()
        AddRequest(50, "D002", "V000", "2026-11-20", "2026-11-21")
        AddRequest(51, "D002", "V009", "2026-11-25", "2026-11-26")
        ' Request 50 has one resulted day and one open day; request 51 has only an open day.
        site.Db.Execute("INSERT INTO PHY_SCHEDULE (PHYSIOCODE, PHY_DATE, PD_CODE, PHY_RESULTSTATUS) VALUES (50, '2026-11-20 00:00:00', 'PR01', 'Y'), (50, '2026-11-21 00:00:00', 'PR01', 'N'), (51, '2026-11-25 00:00:00', 'PR01', 'N')")
        b.Open(Browser.OpQuery)
        ' The later request is listed first, and each row shows its request's first day. Only
        ' request 50's row, which has a result, is disabled.
        Assert.Equal("25/11/2026", b.Value("rptr_ipload_ctl00_txtphydate"))
        Assert.DoesNotContain("disabled", b.Tag("rptr_ipload_ctl00_txtphydate"))
        Assert.Equal("20/11/2026", b.Value("rptr_ipload_ctl01_txtphydate"))
        Assert.Contains("disabled", b.Tag("rptr_ipload_ctl01_txtphydate"))
    End Sub
End Class

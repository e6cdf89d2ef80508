''' <summary>The Domain's rules, against a fresh database of their own.</summary>
Public Class DomainTests
    ''' <summary>
    ''' xUnit builds a new instance for each Fact, so the constructor's Reset gives every test an
    ''' empty database at this path.
    ''' </summary>
    Private ReadOnly db As New TestDatabase(IO.Path.Combine(IO.Path.GetTempPath(), "physio-domain-test.db"))
    Private ReadOnly bll As New PhysiotherapyScheduleBLL

    Public Sub New()
        db.Reset()
        ' The BLL reads its connection from this shared setting, which must point at the test file
        ' before any call.
        DataAccess.ConnectionString = db.ConnectionString
    End Sub

    ''' <summary>
    ''' Every test date is a day of the one month fixed here.
    ''' </summary>
    Private Shared Function Dec(ByVal day As Integer) As Date
        Return New Date(2026, 12, day)
    End Function

    ''' <summary>
    ''' Each procedure uses session 1 and times 1, and defaults to an empty remark.
    ''' </summary>
    Private Shared Function Proc(ByVal code As String, ByVal day As Integer, Optional ByVal remark As String = "") As PhysiotherapyprocedureDto
        Return New PhysiotherapyprocedureDto With {.pd_code = code, .ph_remark = remark, .phydate = Dec(day), .times = 1, .psn_slno = 1}
    End Function

    ''' <summary>
    ''' Patient type follows ipNo, and the duration counts both ends, so days 14 to 16 give 3. The
    ''' new request code is read back as the highest PHYSIOCODE, which assumes each insert gets a
    ''' larger code.
    ''' </summary>
    Private Function Insert(ByVal doCode As String, ByVal visitNo As String, ByVal ipNo As String, ByVal fromDay As Integer, ByVal toDay As Integer,
                            ByVal procs As List(Of PhysiotherapyprocedureDto), Optional ByVal diags As List(Of PhysiotherapyScheduleDiagnosisDto) = Nothing,
                            Optional ByVal moduleCode As String = "") As Long
        Dim dto As New PhysiotherapyScheduleDto With {.PtNo = "PT001", .DocCode = doCode, .VisitSlno = visitNo, .IpNo = ipNo, .PatientType = If(ipNo = "", "O", "I"),
            .PhysioStartDate = Dec(fromDay), .PhysioEndDate = Dec(toDay), .phyduration = toDay - fromDay + 1, .PhysioDoCode = "P001", .Treatment = "Hot pack",
            .DiagnosisDescript = "Lumbar spondylosis", .refdocode = "D002", .reffrom = "IN", .autogenschedule = "N", .Status = "Y", .ReqStatus = "Y", .PhyResultStatus = "N", .UserCode = "U001"}
        Dim opDto As New OpConsultDto With {.DoctorCode = doCode, .VisitSlNo = visitNo, .PatientNo = "PT001", .VisitDate = Dec(1), .UserCode = "U001", .MultiHospitalCode = "H01", .YearAge = 45}
        Assert.True(bll.PhysiotherapyInsert(dto, If(diags, New List(Of PhysiotherapyScheduleDiagnosisDto)), procs, "OP", opDto, moduleCode))
        Return db.Query("SELECT MAX(PHYSIOCODE) FROM PHY_REQUEST").Rows(0)(0)
    End Function

    <Fact>
    Public Sub InsertedRequestIsReadBackWithItsDatesProceduresAndDiagnoses()
        Dim diags As New List(Of PhysiotherapyScheduleDiagnosisDto) From {New PhysiotherapyScheduleDiagnosisDto With {.diagcode = "PD01", .diagdesc = "Lumbar spondylosis", .diagremark = "chronic"}}
        ' The "." row on day 15 makes that date part of the schedule without adding a procedure.
        ' The end date of 16 is stored even though no row has that date.
        Dim code As Long = Insert("D001", "V001", "", 14, 16, New List(Of PhysiotherapyprocedureDto) From {Proc("PR01", 14, "r1"), Proc("PR02", 14), Proc(".", 15)}, diags, "WE")

        Dim details As DataRow = bll.LoadDetails("PT001", "D001", "V001", "", "N", "").Rows(0)
        Assert.Equal(code, CLng(details("PHYSIOCODE")))
        Assert.Equal("Ravi Kumar", details("DOCNAME"))
        Assert.Equal(3L, details("PHN_DURATION"))
        Assert.Equal(Dec(16), details("PHY_ENDDATE"))
        ' Details are looked up per doctor, so D002 sees none of D001's requests.
        Assert.Equal(0, bll.LoadDetails("PT001", "D002", "V001", "", "N", "").Rows.Count)

        Dim dates As DataTable = bll.GetprevScheduledates("PT001", code.ToString())
        Assert.Equal({"14/12/2026", "15/12/2026"}, dates.Rows.Cast(Of DataRow).Select(Function(r) r("PHYDATE").ToString()))
        Assert.Equal("14/12/2026", dates.Rows(0)("STARTDATE"))
        Assert.Equal("16/12/2026", dates.Rows(0)("ENDDATE"))
        Assert.Equal(0, bll.GetprevScheduledates("PT001", "").Rows.Count)

        Dim procs As DataTable = bll.getprevprocedures(code.ToString(), Dec(14), "")
        ' PHYSIOTHERAPY_PROCEDURE joins code and remark with "~", so an empty remark leaves a
        ' trailing "~".
        Assert.Equal({"PR01~r1", "PR02~"}, procs.Rows.Cast(Of DataRow).Select(Function(r) r("PHYSIOTHERAPY_PROCEDURE").ToString()))
        Assert.Equal("Ultrasound therapy", procs.Rows(0)("pdc_desc"))

        Dim choices As DataTable = bll.LoadDiagnosis("D001", code.ToString())
        ' A diagnosis saved with the request comes back with SELECTED 1 and its remark. Others
        ' come back with 0, as does every row when no request code is given.
        Assert.Equal("1 chronic", choices.Select("DIAG_CODE = 'PD01'")(0)("SELECTED") & " " & choices.Select("DIAG_CODE = 'PD01'")(0)("DIAG_REMARK"))
        Assert.Equal(0L, choices.Select("DIAG_CODE = 'PD02'")(0)("SELECTED"))
        Assert.True(bll.LoadDiagnosis("D001", "").Rows.Cast(Of DataRow).All(Function(r) CLng(r("SELECTED")) = 0))

        ' Module WE writes one OP_CONSULT row carrying the visit and the age from the consult dto.
        Assert.Equal(1, db.Query("SELECT COUNT(*) FROM OP_CONSULT WHERE OPN_MODULE = 'WE' AND OPN_VISITNO = 'V001' AND OPN_YEARAGE = 45").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub FailingInsertLeavesNothingBehind()
        Dim dto As New PhysiotherapyScheduleDto With {.PtNo = "PT001", .DocCode = "D001", .VisitSlno = "V001", .PhysioStartDate = Dec(14), .PhysioEndDate = Dec(14)}
        Dim diags As New List(Of PhysiotherapyScheduleDiagnosisDto) From {New PhysiotherapyScheduleDiagnosisDto With {.diagcode = "PD01"}}
        ' The procedure with no code makes the insert fail after earlier rows. The asserts show
        ' the request, diagnosis and schedule rows all rolled back, while the consult row remains.
        Dim procs As New List(Of PhysiotherapyprocedureDto) From {Proc("PR01", 14), Proc(Nothing, 14)}
        Assert.False(bll.PhysiotherapyInsert(dto, diags, procs, "OP", New OpConsultDto, "WE"))
        Assert.Equal(0, db.Count("PHY_REQUEST"))
        Assert.Equal(0, db.Count("PHY_REQUEST_DIAGNOSIS"))
        Assert.Equal(0, db.Count("PHY_SCHEDULE"))
        Assert.Equal(1, db.Count("OP_CONSULT"))
    End Sub

    <Fact>
    Public Sub UpdateKeepsResultedRowsReplacesTheRestAndRecordsTheReschedule()
        Dim code As Long = Insert("D001", "V001", "", 14, 15, New List(Of PhysiotherapyprocedureDto) From {Proc("PR01", 14), Proc("PR01", 15)})
        ' Day 14 is marked as resulted before the update.
        db.Execute("UPDATE PHY_SCHEDULE SET PHY_RESULTSTATUS = 'Y' WHERE date(PHY_DATE) = '2026-12-14'")
        Dim dto As New PhysiotherapyScheduleDto With {.PhysioTherapyCode = code, .PhysioStartDate = Dec(14), .PhysioEndDate = Dec(16), .phyduration = 3, .Treatment = "Stretching exercises",
            .PhyResultStatus = "N", .reschedulereqdoccode = "D001", .rescheduledoccode = "D002"}
        Assert.True(bll.PhysiotherapyUpdate(dto, New List(Of PhysiotherapyScheduleDiagnosisDto), New List(Of PhysiotherapyprocedureDto) From {Proc("PR02", 14), Proc("PR02", 16)}, "OP", "RE"))

        Dim rows As DataTable = db.Query("SELECT strftime('%d', PHY_DATE) || PD_CODE || PHY_RESULTSTATUS FROM PHY_SCHEDULE ORDER BY PHY_DATE")
        ' The resulted day 14 keeps PR01 and its Y status despite the new list. Day 15 is dropped,
        ' and day 16 is added from the new list.
        Assert.Equal({"14PR01Y", "16PR02N"}, rows.Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString()))
        Dim request As DataRow = db.Query("SELECT TREATMENT, RESCH_REQDOCODE, RESCH_DOCODE, RESCH_DATE FROM PHY_REQUEST").Rows(0)
        Assert.Equal("Stretching exercises|D001|D002", request("TREATMENT") & "|" & request("RESCH_REQDOCODE") & "|" & request("RESCH_DOCODE"))
        Assert.False(IsDBNull(request("RESCH_DATE")))

        ' Updating a request code that does not exist returns False.
        dto.PhysioTherapyCode = code + 1
        Assert.False(bll.PhysiotherapyUpdate(dto, New List(Of PhysiotherapyScheduleDiagnosisDto), New List(Of PhysiotherapyprocedureDto), "OP", ""))
    End Sub

    <Fact>
    Public Sub CoveringRequestsAreToldApartByDoctorAndPeriod()
        Insert("D001", "V001", "", 14, 16, New List(Of PhysiotherapyprocedureDto) From {Proc("PR01", 14)})
        ' The request covers days 14 to 16, so day 16 counts as inside and day 17 as outside.
        Assert.Equal(1, bll.CheckPhysioRequestDuplication("PT001", Dec(16), "D001"))
        Assert.Equal(0, bll.CheckPhysioRequestDuplication("PT001", Dec(17), "D001"))
        Assert.Equal(0, bll.CheckPhysioRequestDuplication("PT001", Dec(15), "D002"))
        ' CheckScheduleStatus reports a covering request by another doctor, here the one seeded
        ' for D001. It returns nothing for the requesting doctor or for a date outside the period.
        Assert.Equal("Asha Menon", bll.CheckScheduleStatus("PT001", Dec(14), "D002").Rows(0)("DOC_NAME"))
        Assert.Equal(0, bll.CheckScheduleStatus("PT001", Dec(14), "D001").Rows.Count)
        Assert.Equal(0, bll.CheckScheduleStatus("PT001", Dec(13), "D002").Rows.Count)
        db.Execute("UPDATE PHY_REQUEST SET CANCEL = 'Y'")
        ' A cancelled request no longer counts as a duplicate.
        Assert.Equal(0, bll.CheckPhysioRequestDuplication("PT001", Dec(15), "D001"))
    End Sub

    <Fact>
    Public Sub RequestsAreFilteredByVisitAdmissionAndCancelFlag()
        Insert("D001", "V001", "", 1, 2, New List(Of PhysiotherapyprocedureDto))
        Dim cancelled As Long = Insert("D002", "V002", "", 3, 4, New List(Of PhysiotherapyprocedureDto))
        Insert("D001", "", "IP009", 5, 6, New List(Of PhysiotherapyprocedureDto))
        db.Execute("UPDATE PHY_REQUEST SET CANCEL = 'Y' WHERE PHYSIOCODE = " & cancelled)
        ' Asking as D002 still finds D001's V001 request, so the doctor code does not filter.
        Assert.Equal(1, bll.GetPhysiotherapyRequest("PT001", "D002", "O", "V001", "N").Rows.Count)
        Assert.Equal(0, bll.GetPhysiotherapyRequest("PT001", "D001", "O", "V002", "N").Rows.Count)
        ' With the flag Y, the cancelled V002 request is returned.
        Assert.Equal("Ravi Kumar", bll.GetPhysiotherapyRequest("PT001", "D001", "O", "V002", "Y").Rows(0)("DOC_NAME"))
        Assert.Equal(1, bll.GetPhysiotherapyRequest("PT001", "D001", "I", "IP009", "N").Rows.Count)
        ' An empty visit number returns two of the three requests.
        Assert.Equal(2, bll.GetPhysiotherapyRequest("PT001", "D001", "O", "", "N").Rows.Count)
    End Sub
End Class

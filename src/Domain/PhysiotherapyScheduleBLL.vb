Imports Mono.Data.Sqlite

Namespace Cylaza.Mediware.CAS.Domain
    ''' <summary>Physiotherapy requests, their diagnoses and their dated procedure rows.</summary>
    Public Class PhysiotherapyScheduleBLL

        ''' <summary>
        ''' SQLite strftime template; String.Format puts a column or expression into {0}. For
        ''' example, "s.PHY_DATE" yields strftime('%d/%m/%Y', s.PHY_DATE), the same day/month/year
        ''' text that the page parses with "dd/MM/yyyy".
        ''' </summary>
        Private Const DayMonthYear As String = "strftime('%d/%m/%Y', {0})"

        ''' <summary>
        ''' Reads one named value from SETTINGS. A missing row or a null VALUE comes back as "",
        ''' because Convert.ToString turns Nothing and DBNull into an empty string.
        ''' </summary>
        Private Function Setting(ByVal name As String) As String
            Return Convert.ToString(DataAccess.Scalar("SELECT VALUE FROM SETTINGS WHERE NAME = @p0", name))
        End Function

        Public Function getdefaultphysiodoc() As String
            Return Setting("DEFAULTPHYSIODOC")
        End Function

        Public Function getparameterAUTOSCHEDULEIPDEFAULT() As String
            ' The page treats "N" as auto-generate off and any other value, "" included, as on.
            Return Setting("AUTOSCHEDULEIPDEFAULT")
        End Function

        ''' <summary>The reference remarks of a visit or admission, with the requesting doctor's name.</summary>
        Public Function getreferenceremark(ByVal visitNo As String) As DataTable
            ' The LEFT JOIN keeps a remark whose requesting doctor has no DOCTOR row; DOC_NAME is
            ' then null.
            Return DataAccess.Query("SELECT v.VRC_REMARKS, v.VRC_REQBY, d.DOC_NAME FROM VISIT_REFERENCE v LEFT JOIN DOCTOR d ON d.DO_CODE = v.VRC_REQBY WHERE v.VRC_VISITNO = @p0", visitNo)
        End Function

        ''' <summary>The requests of a visit (type O) or admission (type I) by any doctor; an empty number means all the patient's requests.</summary>
        Public Function GetPhysiotherapyRequest(ByVal ptNo As String, ByVal doCode As String, ByVal type As String, ByVal visitOrIpNo As String, ByVal cancel As String) As DataTable
            ' Values bind as ptNo @p0, type @p1, number @p2 and cancel @p3. The type chooses which
            ' column the number is matched against: "O" with number V matches VSC_SLNO = V, and
            ' "I" matches IP_NO = V. Any other type with a non-empty number matches nothing. The
            ' newest request code comes first.
            Return DataAccess.Query("SELECT r.PHYSIOCODE, r.VSC_SLNO, r.PHY_STARTDATE, r.PHN_DURATION, d.DOC_NAME, r.DIAGNOSIS FROM PHY_REQUEST r LEFT JOIN DOCTOR d ON d.DO_CODE = r.DOCODE " &
                                    "WHERE r.PT_NO = @p0 AND r.CANCEL = @p3 AND (@p2 = '' OR (@p1 = 'O' AND r.VSC_SLNO = @p2) OR (@p1 = 'I' AND r.IP_NO = @p2)) ORDER BY r.PHYSIOCODE DESC",
                                    ptNo, type, If(visitOrIpNo, ""), cancel)
        End Function

        ''' <summary>This doctor's saved request for the visit or admission, newest first, or the one named by physioCode.</summary>
        Public Function LoadDetails(ByVal ptNo As String, ByVal doCode As String, ByVal visitNo As String, ByVal ipNo As String, ByVal cancel As String, ByVal physioCode As String) As DataTable
            ' When physioCode is non-empty, the CASE tests only PHYSIOCODE and ignores doctor and
            ' visit. Otherwise the row must belong to doCode and match either the non-empty visit
            ' number or the non-empty IP number. Example: physioCode "", visitNo "V1" and ipNo ""
            ' find doCode's requests on V1. DOCNAME is the name of the referring doctor
            ' (PHY_REFDOCODE).
            Return DataAccess.Query("SELECT r.DIAGNOSIS, r.TREATMENT, r.PHY_STARTDATE, r.PHY_ENDDATE, r.PHN_DURATION, r.PHYSIOCODE, r.PHYSIO_DOCODE, d.DOC_NAME AS DOCNAME, " &
                                    "r.PHY_REFDOCODE AS phy_refdocode, r.PHC_AUTOGENSCHEDULEIP, r.PHC_REFEREDFROM AS phc_referedfrom FROM PHY_REQUEST r LEFT JOIN DOCTOR d ON d.DO_CODE = r.PHY_REFDOCODE " &
                                    "WHERE r.PT_NO = @p0 AND r.CANCEL = @p4 AND CASE WHEN @p5 <> '' THEN r.PHYSIOCODE = @p5 " &
                                    "ELSE r.DOCODE = @p1 AND ((@p2 <> '' AND r.VSC_SLNO = @p2) OR (@p3 <> '' AND r.IP_NO = @p3)) END ORDER BY r.PHYSIOCODE DESC",
                                    ptNo, doCode, If(visitNo, ""), If(ipNo, ""), cancel, If(physioCode, ""))
        End Function

        Public Function Loadtreatment() As DataTable
            Return DataAccess.Query("SELECT TRT_CODE, TRT_DESC FROM PHY_TREATMENT ORDER BY TRT_DESC")
        End Function

        Public Function Loadsessionlist(ByVal filter As String) As DataTable
            ' The '%' on both sides makes an empty filter match every session, which is how
            ' Page_Load calls it. A Nothing filter binds as null, the concatenation becomes null,
            ' and no row matches.
            Return DataAccess.Query("SELECT PSN_SLNO, PSN_NAME FROM PHY_SESSION WHERE PSN_NAME LIKE '%' || @p0 || '%' ORDER BY PSN_SLNO", filter)
        End Function

        ''' <summary>The doctor's diagnosis choices, with the remark and selection saved under physioCode.</summary>
        Public Function LoadDiagnosis(ByVal doCode As String, ByVal physioCode As String) As DataTable
            ' Every diagnosis defined for the doctor is listed. The LEFT JOIN on physioCode marks
            ' the ones saved under that request with SELECTED 1 and their remark; the others get 0
            ' and "". An unknown or empty physioCode therefore gives all zeros.
            Return DataAccess.Query("SELECT m.DIAG_CODE, m.DIAG_DESC, COALESCE(d.DIAG_REMARK, '') AS DIAG_REMARK, CASE WHEN d.DIAG_CODE IS NULL THEN 0 ELSE 1 END AS SELECTED " &
                                    "FROM PHY_DIAGNOSIS m LEFT JOIN PHY_REQUEST_DIAGNOSIS d ON d.PHYSIOCODE = @p1 AND d.DIAG_CODE = m.DIAG_CODE WHERE m.DIAG_DOCODE = @p0 ORDER BY m.DIAG_DESC",
                                    doCode, physioCode)
        End Function

        ''' <summary>The procedures ordered for an outpatient visit.</summary>
        Public Function Loadprocedures(ByVal ptNo As String, ByVal visitNo As String) As DataTable
            ' DISTINCT keeps one row for a procedure that was ordered more than once on the visit.
            Return DataAccess.Query("SELECT DISTINCT p.PD_CODE AS pd_code, p.PDC_DESC FROM PROCEDURE_ORDER o JOIN PHY_PROCEDURE p ON p.PD_CODE = o.PD_CODE " &
                                    "WHERE o.PT_NO = @p0 AND o.VISIT_NO = @p1 ORDER BY p.PDC_DESC", ptNo, visitNo)
        End Function

        ''' <summary>The procedure list for inpatients: those of every doctor and the doctor's own.</summary>
        Public Function Loadproceduresip(ByVal doCode As String, ByVal filter As String) As DataTable
            ' A procedure whose PDC_DOCODE is null is offered to every doctor, next to the
            ' doctor's own procedures.
            Return DataAccess.Query("SELECT PD_CODE AS pd_code, PDC_DESC FROM PHY_PROCEDURE WHERE (PDC_DOCODE IS NULL OR PDC_DOCODE = @p0) " &
                                    "AND PDC_DESC LIKE '%' || @p1 || '%' ORDER BY PDC_DESC", doCode, filter)
        End Function

        ''' <summary>How many of the patient's live requests by this doctor cover the date.</summary>
        Public Function CheckPhysioRequestDuplication(ByVal ptNo As String, ByVal [date] As Date, ByVal doCode As String) As Integer
            ' date() on both sides compares by day, and BETWEEN is inclusive. A request running
            ' from day D to day D+4 counts for both D and D+4. Only uncancelled ('N') requests
            ' count.
            Return Convert.ToInt32(DataAccess.Scalar("SELECT COUNT(*) FROM PHY_REQUEST WHERE PT_NO = @p0 AND DOCODE = @p2 AND CANCEL = 'N' " &
                                                     "AND date(@p1) BETWEEN date(PHY_STARTDATE) AND date(PHY_ENDDATE)", ptNo, [date].Date, doCode))
        End Function

        ''' <summary>The patient's live requests by another doctor that cover the date.</summary>
        Public Function CheckScheduleStatus(ByVal ptNo As String, ByVal [date] As Date, ByVal doCode As String) As DataTable
            ' Mirrors the duplicate check for the same date and live rows, but keeps only other
            ' doctors' requests. The inner join drops a request whose doctor is missing from
            ' DOCTOR. Page_Load shows the first DOC_NAME.
            Return DataAccess.Query("SELECT r.PHYSIOCODE, d.DOC_NAME FROM PHY_REQUEST r JOIN DOCTOR d ON d.DO_CODE = r.DOCODE WHERE r.PT_NO = @p0 AND r.DOCODE <> @p2 " &
                                    "AND r.CANCEL = 'N' AND date(@p1) BETWEEN date(r.PHY_STARTDATE) AND date(r.PHY_ENDDATE)", ptNo, [date].Date, doCode)
        End Function

        ''' <summary>One row a scheduled date of the request, in date order, as the schedule repeaters bind it.</summary>
        Public Function GetprevScheduledates(ByVal ptNo As String, ByVal physioCode As String) As DataTable
            ' Rows are grouped per calendar day. A day booked in sessions 1 and 3 gives one row
            ' with PSN_SLNO 3 and the highest result status of that day. SAVED is a constant 1
            ' that marks the rows as already stored. A null stop date comes back as "".
            Return DataAccess.Query("SELECT " & String.Format(DayMonthYear, "s.PHY_DATE") & " AS PHYDATE, MAX(s.PSN_SLNO) AS PSN_SLNO, 1 AS SAVED, " &
                                    String.Format(DayMonthYear, "r.PHY_STARTDATE") & " AS STARTDATE, " & String.Format(DayMonthYear, "r.PHY_ENDDATE") & " AS ENDDATE, " &
                                    "MAX(s.PHY_RESULTSTATUS) AS PHY_RESULTSTATUS, COALESCE(" & String.Format(DayMonthYear, "MAX(s.PHY_STOPDATE)") & ", '') AS PHY_STOPDATE " &
                                    "FROM PHY_SCHEDULE s JOIN PHY_REQUEST r ON r.PHYSIOCODE = s.PHYSIOCODE WHERE r.PT_NO = @p0 AND s.PHYSIOCODE = @p1 " &
                                    "GROUP BY date(s.PHY_DATE) ORDER BY date(s.PHY_DATE)", ptNo, physioCode)
        End Function

        ''' <summary>A date's procedure rows of the request; an empty session means all sessions.</summary>
        Public Function getprevprocedures(ByVal physioCode As String, ByVal [date] As Date, ByVal session As String) As DataTable
            ' PHYSIOTHERAPY_PROCEDURE joins code and remark with '~', so code P1 with no remark
            ' gives "P1~". A null result status reads as 'N'. An empty session satisfies @p2 = ''
            ' and returns every session of the day, ordered by PHS_SLNO.
            Return DataAccess.Query("SELECT s.PD_CODE AS pd_code, p.PDC_DESC AS pdc_desc, s.PHY_REMARKS AS phy_remarks, s.PD_CODE || '~' || COALESCE(s.PHY_REMARKS, '') AS PHYSIOTHERAPY_PROCEDURE, " &
                                    "COALESCE(s.PHY_RESULTSTATUS, 'N') AS PHY_RESULTSTATUS, s.PRC_CANCEL, s.RESULT_ENTERED AS ResultEntered, s.PHY_STOPDATE, s.PHY_CONTINUEDATE " &
                                    "FROM PHY_SCHEDULE s LEFT JOIN PHY_PROCEDURE p ON p.PD_CODE = s.PD_CODE WHERE s.PHYSIOCODE = @p0 AND date(s.PHY_DATE) = date(@p1) " &
                                    "AND (@p2 = '' OR s.PSN_SLNO = @p2) ORDER BY s.PHS_SLNO", physioCode, [date].Date, If(session, ""))
        End Function

        ''' <summary>Saves a new request with its diagnoses and procedure rows in one transaction; module WE/WI also records the walk-in consultation.</summary>
        Public Function PhysiotherapyInsert(ByVal dto As PhysiotherapyScheduleDto, ByVal diagnoses As List(Of PhysiotherapyScheduleDiagnosisDto), ByVal procedures As List(Of PhysiotherapyprocedureDto),
                                            ByVal opip As String, ByVal opDto As OpConsultDto, ByVal moduleCode As String) As Boolean
            ' The request, its diagnoses, its schedule rows and the optional consultation share
            ' one transaction. A failure in any step leaves none of them saved, and the method
            ' returns False.
            Return InTransaction(Sub(cn, tx)
                                     ' Start and end dates are stored by day only. DateOrNull
                                     ' turns an unset visit or admission date into null.
                                     DataAccess.Execute(cn, tx, "INSERT INTO PHY_REQUEST (PT_NO, DOCODE, VSC_SLNO, VISIT_DATE, PATIENT_TYPE, IP_NO, ADMISSION_DATE, PHY_STARTDATE, PHY_ENDDATE, " &
                                                        "PHN_DURATION, PHYSIO_DOCODE, TREATMENT, DIAGNOSIS, PHY_REFDOCODE, PHC_REFEREDFROM, PHC_AUTOGENSCHEDULEIP, CVSLNO, STATUS, REQSTATUS, RESULTSTATUS, USERCODE) " &
                                                        "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, @p11, @p12, @p13, @p14, @p15, @p16, @p17, @p18, @p19, @p20)",
                                                        dto.PtNo, dto.DocCode, dto.VisitSlno, DateOrNull(dto.VisitDate), dto.PatientType, dto.IpNo, DateOrNull(dto.AdmissionDate),
                                                        dto.PhysioStartDate.Date, dto.PhysioEndDate.Date, dto.phyduration, dto.PhysioDoCode, dto.Treatment, dto.DiagnosisDescript,
                                                        dto.refdocode, dto.reffrom, dto.autogenschedule, dto.cvslo, dto.Status, dto.ReqStatus, dto.PhyResultStatus, dto.UserCode)
                                     ' last_insert_rowid() on the same connection gives the rowid
                                     ' of the request just inserted. That value becomes the
                                     ' request code written on every child row.
                                     Dim code As Long = DataAccess.ExecuteScalar(cn, tx, "SELECT last_insert_rowid()")
                                     SaveRows(cn, tx, code, dto, diagnoses, procedures)
                                     ' Only modules WE and WI write a consultation. opDto is read
                                     ' only in that branch, so the other modules may pass Nothing.
                                     If moduleCode = "WE" OrElse moduleCode = "WI" Then
                                         DataAccess.Execute(cn, tx, "INSERT INTO OP_CONSULT (OPN_VISITNO, OPN_PTNO, OPN_DOCODE, OPN_VISITDATE, OPN_USERCODE, OPN_HOCODE, OPN_DAYAGE, OPN_MONTHAGE, " &
                                                            "OPN_YEARAGE, OPN_MODULE, OPN_CVSLNO, OPN_TRSLNO) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, @p11)",
                                                            opDto.VisitSlNo, opDto.PatientNo, opDto.DoctorCode, opDto.VisitDate.Date, opDto.UserCode, opDto.MultiHospitalCode,
                                                            opDto.DayAge, opDto.MonthAge, opDto.YearAge, moduleCode, opDto.CvSlno, opDto.TrSlno)
                                     End If
                                 End Sub)
        End Function

        ''' <summary>Updates the request dto.PhysioTherapyCode in one transaction: its diagnoses and its rows without a result are replaced; approve "RE" records the reschedule.</summary>
        Public Function PhysiotherapyUpdate(ByVal dto As PhysiotherapyScheduleDto, ByVal diagnoses As List(Of PhysiotherapyScheduleDiagnosisDto), ByVal procedures As List(Of PhysiotherapyprocedureDto),
                                            ByVal opip As String, ByVal approve As String) As Boolean
            Return InTransaction(Sub(cn, tx)
                                     ' PhysioTherapyCode is bound first as @p0 to match the WHERE
                                     ' clause. Patient, visit, admission and status fields other
                                     ' than REQSTATUS are left unchanged.
                                     Dim count As Integer = DataAccess.Execute(cn, tx, "UPDATE PHY_REQUEST SET PHY_STARTDATE = @p1, PHY_ENDDATE = @p2, PHN_DURATION = @p3, PHYSIO_DOCODE = @p4, " &
                                                        "TREATMENT = @p5, DIAGNOSIS = @p6, PHY_REFDOCODE = @p7, PHC_REFEREDFROM = @p8, PHC_AUTOGENSCHEDULEIP = @p9, REQSTATUS = @p10, USERCODE = @p11 " &
                                                        "WHERE PHYSIOCODE = @p0", dto.PhysioTherapyCode, dto.PhysioStartDate.Date, dto.PhysioEndDate.Date, dto.phyduration, dto.PhysioDoCode,
                                                        dto.Treatment, dto.DiagnosisDescript, dto.refdocode, dto.reffrom, dto.autogenschedule, dto.ReqStatus, dto.UserCode)
                                     ' If no row matches, the throw makes InTransaction roll back
                                     ' and return False.
                                     If count <> 1 Then Throw New InvalidOperationException("No request " & dto.PhysioTherapyCode)
                                     ' Only approve "RE" stamps the reschedule doctors and the
                                     ' current time on the request.
                                     If approve = "RE" Then
                                         DataAccess.Execute(cn, tx, "UPDATE PHY_REQUEST SET RESCH_REQDOCODE = @p1, RESCH_DOCODE = @p2, RESCH_DATE = @p3 WHERE PHYSIOCODE = @p0",
                                                            dto.PhysioTherapyCode, dto.reschedulereqdoccode, dto.rescheduledoccode, Date.Now)
                                     End If
                                     ' Diagnoses are replaced as a whole: all old rows are
                                     ' deleted, then SaveRows writes the new list.
                                     DataAccess.Execute(cn, tx, "DELETE FROM PHY_REQUEST_DIAGNOSIS WHERE PHYSIOCODE = @p0", dto.PhysioTherapyCode)
                                     ' Rows already resulted ('Y') are kept. Rows with any other
                                     ' status or none are dropped and rewritten from the list.
                                     DataAccess.Execute(cn, tx, "DELETE FROM PHY_SCHEDULE WHERE PHYSIOCODE = @p0 AND COALESCE(PHY_RESULTSTATUS, '') <> 'Y'", dto.PhysioTherapyCode)
                                     ' Because resulted rows survive, SaveRows skips every listed
                                     ' row for a day that still holds one. Example: day D has one
                                     ' resulted row and the list brings two rows for D; both are
                                     ' skipped, and only the resulted row remains.
                                     SaveRows(cn, tx, dto.PhysioTherapyCode, dto, diagnoses, procedures)
                                 End Sub)
        End Function

        ''' <summary>Writes the diagnoses and the procedure rows; a date that still holds resulted rows takes no new ones.</summary>
        Private Sub SaveRows(ByVal cn As SqliteConnection, ByVal tx As SqliteTransaction, ByVal code As Long, ByVal dto As PhysiotherapyScheduleDto,
                             ByVal diagnoses As List(Of PhysiotherapyScheduleDiagnosisDto), ByVal procedures As List(Of PhysiotherapyprocedureDto))
            ' Diagnoses are inserted in list order; an empty list writes none, while a Nothing
            ' list cannot be iterated and fails the transaction.
            For Each diag As PhysiotherapyScheduleDiagnosisDto In diagnoses
                DataAccess.Execute(cn, tx, "INSERT INTO PHY_REQUEST_DIAGNOSIS (PHYSIOCODE, DIAG_CODE, DIAG_DESC, DIAG_REMARK) VALUES (@p0, @p1, @p2, @p3)",
                                   code, diag.diagcode, diag.diagdesc, diag.diagremark)
            Next
            For Each proc As PhysiotherapyprocedureDto In procedures
                ' The NOT EXISTS guard makes the INSERT write nothing when the request already has
                ' a resulted row on the same day. Every new row takes the request's
                ' PhyResultStatus.
                DataAccess.Execute(cn, tx, "INSERT INTO PHY_SCHEDULE (PHYSIOCODE, PHY_DATE, PSN_SLNO, PD_CODE, PHY_REMARKS, PHY_TIMES, PHY_RESULTSTATUS) " &
                                   "SELECT @p0, @p1, @p2, @p3, @p4, @p5, @p6 WHERE NOT EXISTS (SELECT 1 FROM PHY_SCHEDULE WHERE PHYSIOCODE = @p0 AND date(PHY_DATE) = date(@p1) AND PHY_RESULTSTATUS = 'Y')",
                                   code, proc.phydate.Date, proc.psn_slno, proc.pd_code, proc.ph_remark, proc.times, dto.PhyResultStatus)
            Next
        End Sub

        ''' <summary>
        ''' Date.MinValue marks an unset date. The Nothing returned for it becomes DBNull when
        ''' NewCommand binds it.
        ''' </summary>
        Private Shared Function DateOrNull(ByVal value As Date) As Object
            If value = Date.MinValue Then Return Nothing
            Return value.Date
        End Function

        ''' <summary>
        ''' Runs the work on a fresh connection and transaction. It commits and returns True when
        ''' the work finishes; on any exception it rolls back and returns False. Callers therefore
        ''' see a failure only as the Boolean.
        ''' </summary>
        Private Shared Function InTransaction(ByVal work As Action(Of SqliteConnection, SqliteTransaction)) As Boolean
            Using cn As SqliteConnection = DataAccess.Open(), tx As SqliteTransaction = cn.BeginTransaction()
                Try
                    work(cn, tx)
                    tx.Commit()
                    Return True
                Catch ex As Exception
                    ' The exception is neither rethrown nor logged here, so its detail is lost to
                    ' the caller.
                    tx.Rollback()
                    Return False
                End Try
            End Using
        End Function
    End Class
End Namespace

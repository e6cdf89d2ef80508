#Region " Imports "

Imports System.Data
Imports Cylaza.Mediware.CAS
Imports Cylaza.Mediware.CAS.Core
Imports Cylaza.Mediware.CAS.Domain
#End Region
Partial Class EMR_Physiotherapy

    Inherits System.Web.UI.Page
#Region " Controls "
   
    Protected WithEvents hdnchange As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents chksendrequest As System.Web.UI.HtmlControls.HtmlInputCheckBox
#End Region
#Region " Functions "

    ''' <summary>
    ''' Builds one PhysiotherapyScheduleDto from the form, a diagnosis list from the ticked
    ''' rptrdiagnosis rows and a procedure list from the rptr_load rows. It then calls
    ''' PhysiotherapyUpdate when hidPhysioCode holds a request code, or PhysiotherapyInsert when it
    ''' is empty. It returns False on an unparsable required date, an empty day count, a BLL failure
    ''' or any exception, which is logged.
    ''' </summary>
    Public Function Save() As Boolean
        Dim objGF As New GenFunction
        Dim objphyBLL As New Domain.PhysiotherapyScheduleBLL

        Dim objphyDto As New Core.PhysiotherapyScheduleDto
        Dim phydiagnosislist As New List(Of PhysiotherapyScheduleDiagnosisDto)
        Dim phyproclist As New List(Of PhysiotherapyprocedureDto)
        Dim objRefBLL As New Domain.ReferenceBLL
        Dim objipconsult As New Domain.IPConsultBLL
        Dim frmdate As Date
        Dim tdate As Date
        Dim datestatus As Date

        Try

            objphyDto.Treatment = txtTreatments.Value.Trim
            Dim StartDt As Date
            ' Editing an existing request takes the start date from txtStartDate, while a new
            ' request takes it from txtSDate. Either date failing to parse returns False before
            ' anything is sent to the BLL.
            If hidPhysioCode.Value <> "" Then
                If objGF.ConvertToDate(txtStartDate.Value.Trim, StartDt, "dd/MM/yyyy") Then
                    objphyDto.PhysioStartDate = StartDt
                Else
                    Return False
                End If
            Else
                If objGF.ConvertToDate(txtSDate.Value.Trim, StartDt, "dd/MM/yyyy") Then
                    objphyDto.PhysioStartDate = StartDt
                Else
                    Return False
                End If
            End If
            Dim retdt As String
            Dim endDt As Date

            ' The provisional end date is the hdndate of the last rptr_load row, so the rows are
            ' expected in date order. The procedure loop below can still move it later.
            ' btSave_ServerClick refuses an empty rptr_load before calling Save, because
            ' Items(Count - 1) would throw here and end in the Catch.
            If txtEndDate.Value <> "" Then
                objGF.ConvertToDate(DirectCast(rptr_load.Items(rptr_load.Items.Count - 1).FindControl("hdndate"), HtmlControls.HtmlInputHidden).Value.Trim, objphyDto.PhysioEndDate, "dd/MM/yyyy")

                endDt = objphyDto.PhysioEndDate

                ' txtEndDate holds the number of days, not a date. Text that Convert.ToInt32
                ' cannot read throws, which lands in the Catch and returns False.
                objphyDto.phyduration = Convert.ToInt32(txtEndDate.Value)

            Else
                RunScript("ShowError('Warning','Enter no of days.');", True)
                txtEndDate.Focus()
                Return False
            End If
            objphyDto.PhysioDoCode = dpPhysioTherapist.SelectedValue
            objphyDto.UserCode = Session("UserCode")
            objphyDto.DocCode = Request("DoCode")
            objphyDto.PtNo = Request("PT_NO")
            ' OP requests use the previously chosen visit in hdnPrevVscSlno when one is set,
            ' otherwise the VisitNo query value. IP requests use the admission instead. Any other
            ' OPIP value leaves PatientType unset.
            If Request("OPIP") = "OP" Then
                If hdnPrevVscSlno.Value <> "" Then
                    objphyDto.VisitSlno = hdnPrevVscSlno.Value
                Else
                    objphyDto.VisitSlno = Request("VisitNo")
                End If
                objGF.ConvertToDate(Request("VisitDate"), objphyDto.VisitDate, "dd/MM/yyyy")
                objphyDto.PatientType = "O"

            ElseIf Request("OPIP") = "IP" Then
                objphyDto.IpNo = Request("IpNo")

                Dim ds_admissdate As DataTable
                ds_admissdate = objipconsult.Get_IPAdmissDetails(Request("IPNo"))

                ' An IP number with no admission row makes Rows(0) throw, ending in the Catch with
                ' False. Formatting to dd/MM/yyyy and parsing back keeps only the calendar day of
                ' IPD_DATE.
                retdt = CDate(ds_admissdate.Rows(0).Item("IPD_DATE")).ToString("dd/MM/yyyy")
                objGF.ConvertToDate(retdt.Trim, objphyDto.AdmissionDate, "dd/MM/yyyy")
                objphyDto.PatientType = "I"
            End If
            ' Val gives 0 for an empty hidPhysioCode, so a new request carries code 0 until the
            ' insert assigns one.
            objphyDto.PhysioTherapyCode = Val(hidPhysioCode.Value)
            objphyDto.cvslo = Request("cvslno")
            objphyDto.Status = "Y"
            objphyDto.autogenschedule = "N"
            objphyDto.psnslno = 0

            If chksendrequest.Checked Then
                objphyDto.ReqStatus = "Y"
            Else
                objphyDto.ReqStatus = "N"
            End If
            ' RequestOnly=Y marks the request with result status R, and every other call marks it
            ' N.
            If Request("RequestOnly") = "Y" Then
                objphyDto.PhyResultStatus = "R"
            Else
                objphyDto.PhyResultStatus = "N"
            End If
            If chkautogenerate.Checked = True Then
                objphyDto.autogenschedule = "Y"
            Else
                objphyDto.autogenschedule = "N"
            End If

            ' Treatment is assigned again here with the raw text, and this is the value that
            ' reaches the BLL.
            objphyDto.Treatment = txtTreatments.Value
            ' The referral source is OUT for external and IN for internal. It stays empty when
            ' neither radio button is ticked.
            If rbexternal.Checked = True Then
                objphyDto.reffrom = "OUT"
            ElseIf rbinternal.Checked = True Then
                objphyDto.reffrom = "IN"
            Else
                objphyDto.reffrom = ""
            End If
            objphyDto.refdocode = hidDocCode.Value
            Dim dicnt As Integer
            Dim diadesc As String = ""
            ' Only ticked rows become diagnoses. DiagnosisDescript is the running comma-joined
            ' list, so ticking "A" then "B" gives "A,B". When nothing is ticked, the list stays
            ' empty and DiagnosisDescript is never assigned.
            For dicnt = 0 To rptrdiagnosis.Items.Count - 1
                If DirectCast(rptrdiagnosis.Items(dicnt).FindControl("chkSelect"), HtmlControls.HtmlInputCheckBox).Checked = True Then
                    Dim objdiagDto As New PhysiotherapyScheduleDiagnosisDto

                    objdiagDto.diagcode = DirectCast(rptrdiagnosis.Items(dicnt).FindControl("hiddiagc"), HtmlControls.HtmlInputHidden).Value
                    objdiagDto.diagdesc = DirectCast(rptrdiagnosis.Items(dicnt).FindControl("hiddiagDesc"), HtmlControls.HtmlInputHidden).Value
                    If diadesc = String.Empty Then
                        diadesc = objdiagDto.diagdesc
                    Else
                        diadesc = diadesc + "," + objdiagDto.diagdesc
                    End If
                    objphyDto.DiagnosisDescript = diadesc
                    objdiagDto.diagremark = DirectCast(rptrdiagnosis.Items(dicnt).FindControl("txtdiagremark"), HtmlControls.HtmlInputText).Value
                    phydiagnosislist.Add(objdiagDto)
                End If
            Next
            Dim m As Integer
            ' Each rptr_load row yields either one dto per code/remark pair, when hdnmix is
            ' non-empty, or one placeholder dto with code ".". The placeholder keeps a date with
            ' no procedures in the schedule.
            For m = 0 To rptr_load.Items.Count - 1
                If DirectCast(rptr_load.Items(m).FindControl("hdnmix"), HtmlControls.HtmlInputHidden).Value <> "" Then
                    Dim pro As String
                    Dim proarr() As String
                    pro = DirectCast(rptr_load.Items(m).FindControl("hdnplist"), HtmlControls.HtmlInputHidden).Value
                    If objGF.ConvertToDate(DirectCast(rptr_load.Items(m).FindControl("hdndate"), HtmlControls.HtmlInputHidden).Value.Trim(), frmdate, "dd/MM/yyyy") Then

                    End If
                    ' endDt only ever moves later, so the saved end date is the latest of the last
                    ' row's date and any row that has procedures.
                    If frmdate > endDt Then
                        endDt = frmdate
                    End If
                    ' hdnplist holds code~remark pairs. For "PR01~r1~PR02~~", TrimEnd strips every
                    ' trailing "~", giving "PR01~r1~PR02", which splits into three parts. The
                    ' pairs are then (PR01, r1) and (PR02, ""), with the If on the remark covering
                    ' the odd length.
                    pro = pro.TrimEnd("~")
                    proarr = pro.Split("~")
                    Dim i As Integer
                    For i = 0 To proarr.Length - 1 Step 2
                        Dim prodto As New PhysiotherapyprocedureDto
                        prodto.pd_code = proarr(i)
                        prodto.ph_remark = If(i + 1 < proarr.Length, proarr(i + 1), "")
                        prodto.phydate = frmdate
                        prodto.times = 1
                        ' Val reads the session code leniently, so an empty or non-numeric
                        ' hdnSessionCode becomes 0.
                        prodto.psn_slno = Val(DirectCast(rptr_load.Items(m).FindControl("hdnSessionCode"), HtmlControls.HtmlInputHidden).Value)
                        phyproclist.Add(prodto)
                    Next
                Else
                    ' Both branches add the same "." placeholder for the row's date. They differ
                    ' only in which date variable receives the parsed value.
                    If Val(DirectCast(rptr_load.Items(m).FindControl("hdnsaved"), HtmlControls.HtmlInputHidden).Value) = 0 And hidPhysioCode.Value = "" Then
                        Dim prodto As New PhysiotherapyprocedureDto
                        objGF.ConvertToDate(DirectCast(rptr_load.Items(m).FindControl("hdndate"), HtmlControls.HtmlInputHidden).Value.Trim(), tdate, "dd/MM/yyyy")
                        prodto.pd_code = "."
                        prodto.ph_remark = ""
                        prodto.phydate = tdate
                        prodto.times = 1
                        prodto.psn_slno = Val(DirectCast(rptr_load.Items(m).FindControl("hdnSessionCode"), HtmlControls.HtmlInputHidden).Value)
                        phyproclist.Add(prodto)
                    Else

                        Dim prodto As New PhysiotherapyprocedureDto
                        objGF.ConvertToDate(DirectCast(rptr_load.Items(m).FindControl("hdndate"), HtmlControls.HtmlInputHidden).Value.Trim(), datestatus, "dd/MM/yyyy")
                        prodto.pd_code = "."
                        prodto.ph_remark = ""
                        prodto.phydate = datestatus
                        prodto.times = 1
                        prodto.psn_slno = Val(DirectCast(rptr_load.Items(m).FindControl("hdnSessionCode"), HtmlControls.HtmlInputHidden).Value)
                        phyproclist.Add(prodto)
                    End If

                End If
            Next
            ' This overwrites the last-row date read earlier with the widened value computed in
            ' the loop.
            objphyDto.PhysioEndDate = endDt

            Dim ModuleCode As String = ""
            Dim opd_fromTime As Date
            Dim objOPDto As Core.OpConsultDto = New Core.OpConsultDto()
            Dim objOpconsultData As DataTable = New DataTable()
            ' Cmodule WE prepares an OP consult record dated by VisitDate and carrying the
            ' patient's age. WI prepares one dated by admitdate, with the IP number as the visit
            ' number. Any other value leaves objOPDto empty and ModuleCode "". Only the insert
            ' path passes these on.
            If Request("Cmodule") = "WE" Then
                ModuleCode = Request("Cmodule")
                If Not objGF.ConvertToDate(Request("VisitDate"), opd_fromTime, "dd/MM/yyyy") Then
                    Return False
                End If
                objOPDto.DoctorCode = Request("DoCode")
                objOPDto.VisitSlNo = Request("VisitNo")
                objOPDto.PatientNo = Request("pt_no")
                objOPDto.VisitDate = opd_fromTime
                objOPDto.UserCode = Session("Usercode")
                objOPDto.MultiHospitalCode = Session("HoCode").ToString()
                objOpconsultData = objRefBLL.GetPatAge(Request("pt_no"))
                ' The age fields are filled only when GetPatAge finds the patient, and are
                ' otherwise left at their defaults.
                If objOpconsultData.Rows.Count > 0 Then

                    objOPDto.DayAge = objOpconsultData.Rows(0).Item("PTN_DAYAGE")
                    objOPDto.MonthAge = objOpconsultData.Rows(0).Item("PTN_MONTHAGE")
                    objOPDto.YearAge = objOpconsultData.Rows(0).Item("PTN_YEARAGE")

                End If

            ElseIf Request("Cmodule") = "WI" Then
                ModuleCode = Request("Cmodule")
                If Not objGF.ConvertToDate(Request("admitdate"), opd_fromTime, "dd/MM/yyyy") Then
                    Return False
                End If
                objOPDto.DoctorCode = Request("DoCode")
                objOPDto.VisitSlNo = Request("ipno")
                objOPDto.PatientNo = Request("pt_no")
                objOPDto.VisitDate = opd_fromTime
                objOPDto.CvSlno = Request("CVSlno")
                objOPDto.TrSlno = Request("TrSlno")
            End If

            ' A non-empty hidPhysioCode means the form shows a saved request, so the request is
            ' updated rather than inserted.
            If hidPhysioCode.Value <> "" Then


                Dim ApproveDet As String = ""

                ' On a reschedule call (Callfrom=RE), a changed schedule (hdnchange non-empty)
                ' sends approval flag RE. It also records the requesting doctor from the query and
                ' the rescheduling doctor from the session. The tests show that an RE update
                ' stores both codes and a reschedule date.
                If Request("Callfrom") = "RE" Then
                    If hdnchange.Value <> "" Then
                        ApproveDet = "RE"
                        objphyDto.reschedulereqdoccode = Request("DoCode")
                        objphyDto.rescheduledoccode = Session("DoCode")
                    Else
                        ApproveDet = ""
                    End If

                    objphyDto.DocCode = Request("DoCode")
                End If

                If objphyBLL.PhysiotherapyUpdate(objphyDto, phydiagnosislist, phyproclist, Request("OPIP"), ApproveDet) Then
                    Return True

                Else
                    Return False
                End If

            Else
                If objphyBLL.PhysiotherapyInsert(objphyDto, phydiagnosislist, phyproclist, Request("OPIP"), objOPDto, ModuleCode) Then
                    Return True
                Else
                    Return False
                End If
            End If

        Catch ex As Exception
            ' The log entry records the method name, the exception message and the raw URL, and
            ' passes the exception itself.
            objGF.AddToLogFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")

            Return False
        Finally
            ' Finally also runs after each Return, so the save button is re-enabled on success, on
            ' early False and after an exception.
            RunScript("$('#btSave').removeAttr('disabled');", False)

        End Try
    End Function
    ''' <summary>
    ''' Validates the form, saves through Save, and then reloads the request and its schedule grid
    ''' whatever the outcome.
    ''' </summary>
    Protected Sub btSave_ServerClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles btSave.ServerClick
        Dim objGF As New GenFunction
        Dim objphyBLL As New Domain.PhysiotherapyScheduleBLL()
        Dim dtScheduledate As Date
        Dim retno As Integer
        Try
            ' For a request-only page, the rows are regenerated from the schedule fields first, so
            ' the checks and Save see the current dates.
            If Request("RequestOnly") = "Y" Then
                Loaddate()
            End If
            ' dtScheduledate is used only by the OP duplicate check. If it cannot be parsed, it
            ' keeps its default value.
            objGF.ConvertToDate(txtSDate.Value.Trim, dtScheduledate, "dd/MM/yyyy")
            ' Stopping on an empty grid is required because Save reads the last rptr_load item.
            If rptr_load.Items.Count = 0 Then
                RunScript("ShowError('Warning','No data to save');", True)
                Exit Sub
            End If
            If txtEndDate.Value.Trim <> String.Empty Then

            Else
                RunScript("ShowError('Warning','Enter No of days.');", True)
                Exit Sub
            End If
            ' A referral of either kind needs a doctor. Since the page returns without saving, the
            ' scripts redraw the table, and the previous-request grid and auto-generate state are
            ' restored.
            If rbexternal.Checked Or rbinternal.Checked Then
                If txtrefdoc.Value = String.Empty Then
                    RunScript("ShowError('Warning','Enter Reference Doctor');", True)
                    RunScript("$('#txtrefdoc').addClass('Mandatory');", True)
                    RunScript("$('#txtrefdoc').focus();", True)
                    If Request("OPIP") = "IP" Then
                        RunScript("drawtableiponchange();", True)
                    Else
                        RunScript("drawtableiponchange();", True)
                    End If
                    If (hdnPrevDetails.Value = 1) Then
                        loadPrevReq()
                    End If

                    If chkautogenerate.Checked Then
                        ipEnableAutoGenerated()
                    End If
                    Exit Sub
                End If
            End If
            ' Only new OP requests are checked for duplicates. The tests show
            ' CheckPhysioRequestDuplication gives 1 when an uncancelled request by the same doctor
            ' covers the start date, and 0 for another doctor or a date past its end.
            If Request("OPIP") = "OP" Then
                retno = objphyBLL.CheckPhysioRequestDuplication(Request("Pt_No"), dtScheduledate, Request("DoCode"))
                If retno <> 0 And hidPhysioCode.Value = String.Empty Then
                    RunScript("ShowError('Warning','Schedule already done for the period');", True)
                    If Request("OPIP") = "IP" Then
                        RunScript("drawtableiponchange();", True)
                    Else
                        RunScript("drawtableiponchange();", True)
                    End If
                    Exit Sub
                End If

            End If
            If Save() Then

                RunScript("ShowSuccess('Updated Physiotherapy.');", True)
                LoadPhysioTherapy()
                loadPrevReq()
                If chkautogenerate.Checked Then
                    ipEnableAutoGenerated()
                End If
            Else
                RunScript("ShowError('Error','Failed to update Physiotherapy.');", True)
                LoadPhysioTherapy()
                loadPrevReq()
            End If
        Catch ex As Exception
            objGF.AddToLogFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            ' Exceptions reach here only from the checks or the reloads, since Save catches its
            ' own.
            RunScript("ShowError('Error','Failed to Save Physiotherapy.');", False)
        Finally
            RunScript("$('#btSave').removeAttr('disabled');", False)

        End Try
    End Sub
    ''' <summary>
    ''' Rebinds rptr_load with the saved dates of the request in hidPhysioCode. For each row it
    ''' rebuilds hdnplist, hdnmix and the divprlist HTML from the stored procedures, so Save can
    ''' read them back in the same format. It always returns True.
    ''' </summary>
    Public Function loadPrevReq() As Boolean

        Dim objphyBLL As New Domain.PhysiotherapyScheduleBLL()
        Dim dsprevReq As DataTable = New DataTable()
        Dim dsproc As DataTable = New DataTable()
        Dim objGF As New GenFunction
        Dim datestatus As Date
        ' With an empty hidPhysioCode the tests show no rows come back, so the Else branch binds
        ' an empty table and clears the grid.
        dsprevReq = objphyBLL.GetprevScheduledates(Request("Pt_No"), hidPhysioCode.Value)
        If dsprevReq.Rows.Count > 0 Then
            rptr_load.DataSource = dsprevReq
            rptr_load.DataBind()
            ' btSave_ServerClick reads hdnPrevDetails = 1 to call this again after a validation
            ' stop.
            hdnPrevDetails.Value = 1
            RunScript("$('#btnPreview').show();", True)

            Dim m As Integer
            Dim comb As String
            Dim tabe As String
            For m = 0 To rptr_load.Items.Count - 1
                comb = ""
                tabe = ""
                ' Each row's procedures are fetched by the date shown in its txtphydate box. A
                ' date that fails to parse leaves datestatus unchanged.
                objGF.ConvertToDate(DirectCast(rptr_load.Items(m).FindControl("txtphydate"), HtmlControls.HtmlInputText).Value, datestatus, "dd/MM/yyyy")
                dsproc = objphyBLL.getprevprocedures(hidPhysioCode.Value, datestatus, "")

                If dsproc.Rows.Count > 0 Then
                    For Each row As DataRow In dsproc.Rows
                        If comb <> "" Then
                            comb = comb & "~"
                        End If
                        ' The remark slot is always left empty. Codes PR01 then PR02 give
                        ' "PR01~~PR02~", which Save reads as (PR01, "") and (PR02, ""). The stored
                        ' remarks appear only in the txtproremark inputs built below.
                        comb = comb & row("pd_code") & "~" & ""
                        'remarks put in a table here..
                        tabe = tabe + "<table id='temptable' class='temp' cellspacing='0' cellpadding='0' style='width: 100%;'>" '' begin of table
                        tabe = tabe + "<tbody>" ''begin of table body
                        tabe = tabe & "  <tr>"
                        tabe = tabe & "    <td style='width: 40%;'>"
                        tabe = tabe & Enc(row("pdc_desc")) & ""

                        ' Database values placed in attributes go through HtmlAttributeEncode, so
                        ' quotes in a description or remark cannot end the value early.
                        tabe = tabe & "         <input type='hidden' id='hiddesc' value='" & HttpUtility.HtmlAttributeEncode(Convert.ToString(row("pdc_desc"))) & "'>"

                        tabe = tabe & "         <input type='hidden' id='hidcode' value='" & HttpUtility.HtmlAttributeEncode(Convert.ToString(row("pd_code"))) & "'>"
                        tabe = tabe & "     </td>"
                        tabe = tabe & "     <td style='width: 55%;'>"
                        tabe = tabe & "         <input type='text' maxlength='250' id='txtproremark' value='" & HttpUtility.HtmlAttributeEncode(Convert.ToString(row("phy_remarks"))) & "'>"
                        tabe = tabe & "     </td>"
                        tabe = tabe & "     <td style='width: 5%;'>"
                        tabe = tabe & "         <div id='deldiv'>"
                        tabe = tabe & "             <img id='imgdel' src='../Img/Clear.png' alt='Delete' title='Delete'></div>"
                        tabe = tabe & "     </td>"
                        tabe = tabe & " </tr>" ''end of row
                        tabe = tabe & "</tbody>" '' end of table body
                        tabe = tabe & "</table>" '' end of table
                    Next

                End If
                ' hdnplist and hdnmix get the same string, as Loaddate does. Save uses hdnmix to
                ' decide whether a row has procedures and hdnplist for the list itself.
                DirectCast(rptr_load.Items(m).FindControl("hdnplist"), HtmlControls.HtmlInputHidden).Value = comb
                DirectCast(rptr_load.Items(m).FindControl("hdnmix"), HtmlControls.HtmlInputHidden).Value = comb
                DirectCast(rptr_load.Items(m).FindControl("divprlist"), HtmlControls.HtmlGenericControl).InnerHtml = tabe
            Next


        Else
            rptr_load.DataSource = dsprevReq
            rptr_load.DataBind()
        End If
        ' Both branches end by redrawing the table on the client.
        RunScript("drawtable();hidecopyall();", True)
      
        Return True
    End Function
#End Region
End Class

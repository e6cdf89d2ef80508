' Fills a physiotherapy request form for an outpatient (OP) or inpatient (IP) visit, and locks
' schedule date inputs that already have results or stop dates. LoadPhysioTherapy first binds the
' therapist dropdown, then branches on the OPIP query value. The OP branch builds diagnosis text
' from the consultation, applies referral remarks, binds existing requests and overlays any saved
' physiotherapy record; the IP branch does the same lookup keyed by the admission number. Both
' branches then bind the treatment and diagnosis repeaters, and the diagnosis lookup uses
' hidPhysioCode, so each branch must set that field first. Both functions log any exception and
' return False instead of rethrowing.
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports Cylaza.Mediware.CAS.Domain
Imports Cylaza.Mediware.CAS.Core
Imports System.Web
Imports System.Web.Services
Imports System.Web.Script.Services
Imports System.Web.UI

Partial Public Class EMR_Physiotherapy
    Inherits System.Web.UI.Page

#Region "Load Physiotherapy"
    ''' <summary>
    ''' Returns True only when every step completes; on an exception the controls stay partly filled
    ''' and the result is False.
    ''' </summary>
    Private Function LoadPhysioTherapy() As Boolean
        Dim objPhysioTherapyBLL As New PhysiotherapyBLL
        Dim objphysioscheduleBLL As New PhysiotherapyScheduleBLL
        Dim objDocDataTable As New DataTable
        Dim objDiagBLL As New DiagnosisBLL
        Dim objRowDiagnosis() As DataRow
        Dim rowCounter As Integer
        Dim GenFunction As New GenFunction
        Dim objOpConsult As New OpConsultBLL
        Dim ObjOpconsultDTO As New OpConsultDto
        Dim VisDate As New DateTime
        Dim strVscslno As String = ""
        Try
            ' A posted previous-visit serial number takes precedence over the VisitNo query value,
            ' so the same loader can show an earlier visit.
            If hdnPrevVscSlno.Value <> "" Then
                strVscslno = hdnPrevVscSlno.Value
            Else
                strVscslno = Request("VisitNo")
            End If

            ' Lists therapists by DOC_NAME with DO_CODE as the item value; the default chosen next
            ' can later be replaced by the saved record's therapist.
            objDocDataTable = objPhysioTherapyBLL.PhysioTherapyDoctors("", "")
            Me.dpPhysioTherapist.DataSource = objDocDataTable
            Me.dpPhysioTherapist.DataTextField = "DOC_NAME"
            Me.dpPhysioTherapist.DataValueField = "DO_CODE"
            Me.dpPhysioTherapist.DataBind()

            Dim pCode As String
            pCode = objphysioscheduleBLL.getdefaultphysiodoc()
            If pCode <> "" Then
                Me.dpPhysioTherapist.SelectedValue = pCode
            End If
            ' The New Request button starts hidden and is shown only in the IP branch, when a
            ' saved record exists and CallFrom is not RE.
            Me.btnNewReq.Visible = False
            If Request("OPIP") = "OP" Then
                ' VisitDate must parse as dd/MM/yyyy; otherwise the thrown exception is caught
                ' below and the method returns False.
                If GenFunction.ConvertToDate(Request("VisitDate"), VisDate, "dd/MM/yyyy") = False Then
                    Throw New Exception("Invalid Visit Date")
                End If
                ' The consultation's OpnKey links it to its diagnoses; when OpnKey is not
                ' positive, no diagnosis text is built.
                ObjOpconsultDTO = objOpConsult.GetOpConsultation(strVscslno, Request("pt_no"), Request("DoCode"), "N")

                objDocDataTable = objDiagBLL.LoadDiagnosis(Request("pt_no"), 0L, "", "")
                If ObjOpconsultDTO.OpnKey > 0 Then
                    ' Filters the patient's diagnoses in memory to this consultation, ordered by
                    ' ICD_LEVEL. For example, rows ("Back pain", " M54 ") and ("Sprain", "S13")
                    ' produce "Back pain(M54), Sprain(S13)". A row with a null ICD_DESC adds empty
                    ' text, but the ", " separator is still appended.
                    objRowDiagnosis = objDocDataTable.Select("OPN_KEY=" & ObjOpconsultDTO.OpnKey, "ICD_LEVEL asc")
                    rowCounter = 0
                    For rowCounter = 0 To objRowDiagnosis.Length - 1
                        ' The separator depends on the box's current value, so any text it already
                        ' holds is extended rather than replaced.
                        If Me.txtDiagnosis.Value <> "" Then
                            Me.txtDiagnosis.Value = Me.txtDiagnosis.Value & ", " & IIf(IsDBNull(objRowDiagnosis(rowCounter).Item("ICD_DESC")), "", objRowDiagnosis(rowCounter).Item("ICD_DESC") & "(" & objRowDiagnosis(rowCounter).Item("ICD_CODE").ToString.Trim & ")")
                        Else
                            Me.txtDiagnosis.Value = IIf(IsDBNull(objRowDiagnosis(rowCounter).Item("ICD_DESC")), "", objRowDiagnosis(rowCounter).Item("ICD_DESC") & "(" & objRowDiagnosis(rowCounter).Item("ICD_CODE").ToString.Trim & ")")
                        End If
                    Next rowCounter
                End If
                Dim objreferenceremarks As New DataTable
                objreferenceremarks = objphysioscheduleBLL.getreferenceremark(strVscslno)
                ' Only the first remark row is used; finding one forces the Internal referral
                ' radio and fills the referring doctor's name and code.
                If objreferenceremarks.Rows.Count > 0 Then
                    Me.txtrefremark.Value = objreferenceremarks.Rows(0).Item("VRC_REMARKS").ToString()
                    Me.rbinternal.Checked = True
                    Me.rbexternal.Checked = False
                    Me.rbnone.Checked = False
                    Me.txtrefdoc.Value = objreferenceremarks.Rows(0).Item("DOc_name").ToString()
                    Me.hidDocCode.Value = objreferenceremarks.Rows(0).Item("VRC_REQBY").ToString()
                End If
                ' Inside this branch OPIP is always OP, so visitip is always "O".
                Dim visitip As String = ""
                If Request("OPIP") = "OP" Then
                    visitip = "O"
                Else
                    visitip = "I"
                End If
                Dim objReferralTble As New DataTable()
                ' Binds the requests already raised for this visit into rptPhysioData.
                objReferralTble = objphysioscheduleBLL.GetPhysiotherapyRequest(Request("Pt_No"), Request("DoCode"), visitip, strVscslno, "N")
                rptPhysioData.DataSource = objReferralTble
                rptPhysioData.DataBind()

                ' A saved record for the visit replaces the diagnosis text built above and the
                ' referral fields taken from the remarks.
                objDocDataTable = objphysioscheduleBLL.LoadDetails(Request("Pt_No"), Request("DoCode"), strVscslno, "", "N", "")
                If objDocDataTable.Rows.Count > 0 Then
                    Me.txtDiagnosis.Value = IIf(IsDBNull(objDocDataTable.Rows(0)("DIAGNOSIS")) = True, "", objDocDataTable.Rows(0)("DIAGNOSIS"))
                    Me.txtTreatments.Value = IIf(IsDBNull(objDocDataTable.Rows(0)("TREATMENT")) = True, "", objDocDataTable.Rows(0)("TREATMENT"))
                    If IsDBNull(objDocDataTable.Rows(0)("PHY_STARTDATE")) = False Then
                        Me.txtStartDate.Value = GenFunction.GetDateString(objDocDataTable.Rows(0)("PHY_STARTDATE"), "dd/MM/yyyy")
                    End If
                    If IsDBNull(objDocDataTable.Rows(0)("PHY_ENDDATE")) = False Then
                    End If
                    ' The end-date box is filled from PHN_DURATION.
                    Me.txtEndDate.Value = IIf(IsDBNull(objDocDataTable.Rows(0)("PHN_DURATION")) = True, "", objDocDataTable.Rows(0)("PHN_DURATION"))
                    Me.hidPhysioCode.Value = IIf(IsDBNull(objDocDataTable.Rows(0)("PHYSIOCODE")) = True, "", objDocDataTable.Rows(0)("PHYSIOCODE"))
                    Me.dpPhysioTherapist.SelectedValue = IIf(IsDBNull(objDocDataTable.Rows(0)("PHYSIO_DOCODE")) = True, "", objDocDataTable.Rows(0)("PHYSIO_DOCODE"))
                    Me.txtrefdoc.Value = IIf(IsDBNull(objDocDataTable.Rows(0)("DOCNAME")) = True, "", objDocDataTable.Rows(0)("DOCNAME"))
                    Me.hidDocCode.Value = IIf(IsDBNull(objDocDataTable.Rows(0)("phy_refdocode")) = True, "", objDocDataTable.Rows(0)("phy_refdocode"))
                    ' The auto-generate box is checked only for an exact "Y"; a null value is
                    ' treated as "N".
                    If IIf(IsDBNull(objDocDataTable.Rows(0)("PHC_AUTOGENSCHEDULEIP")) = True, "N", objDocDataTable.Rows(0)("PHC_AUTOGENSCHEDULEIP")) = "Y" Then
                        Me.chkautogenerate.Checked = True
                    Else
                        Me.chkautogenerate.Checked = False
                    End If
                    ' Referral source: null or empty selects None, "IN" selects Internal, "OUT"
                    ' selects External; any other value leaves the radios as they were.
                    If IIf(IsDBNull(objDocDataTable.Rows(0)("phc_referedfrom")) = True, "", objDocDataTable.Rows(0)("phc_referedfrom")) = "" Then
                        Me.rbnone.Checked = True
                    ElseIf objDocDataTable.Rows(0)("phc_referedfrom").ToString() = "IN" Then
                        Me.rbinternal.Checked = True
                        Me.rbnone.Checked = False
                        Me.rbexternal.Checked = False
                    ElseIf objDocDataTable.Rows(0)("phc_referedfrom").ToString() = "OUT" Then
                        Me.rbexternal.Checked = True
                        Me.rbinternal.Checked = False
                        Me.rbnone.Checked = False
                    End If
                Else
                    ' With no saved record, the physio code is cleared before the later diagnosis
                    ' lookup, and the preview button is hidden on the client.
                    Me.hidPhysioCode.Value = ""
                    LoadAllRequest()
                    RunScript("$('#btnPreview').hide();", True)
                End If
            ElseIf Request("OPIP") = "IP" Then
                ' The IP lookup passes an empty visit serial and keys on IpNo.
                objDocDataTable = objphysioscheduleBLL.LoadDetails(Request("Pt_No"), Request("DoCode"), "", Request("IpNo"), "N", "")
                If objDocDataTable.Rows.Count > 0 Then
                    If Request("CallFrom") <> "RE" Then
                        Me.btnNewReq.Visible = True
                    End If
                    Me.txtDiagnosis.Value = IIf(IsDBNull(objDocDataTable.Rows(0)("DIAGNOSIS")) = True, "", objDocDataTable.Rows(0)("DIAGNOSIS"))
                    Me.txtTreatments.Value = IIf(IsDBNull(objDocDataTable.Rows(0)("TREATMENT")) = True, "", objDocDataTable.Rows(0)("TREATMENT"))
                    ' The start date is formatted with the invariant culture; CDate throws if the
                    ' column holds something that is not a date.
                    Me.txtStartDate.Value = If(IsDBNull(objDocDataTable.Rows(0)("PHY_STARTDATE")) = True, "", CDate(objDocDataTable.Rows(0)("PHY_STARTDATE")).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))
                    Me.txtEndDate.Value = IIf(IsDBNull(objDocDataTable.Rows(0)("PHN_DURATION")) = True, "", objDocDataTable.Rows(0)("PHN_DURATION"))
                    Me.hidPhysioCode.Value = IIf(IsDBNull(objDocDataTable.Rows(0)("PHYSIOCODE")) = True, "", objDocDataTable.Rows(0)("PHYSIOCODE"))
                    Me.dpPhysioTherapist.SelectedValue = IIf(IsDBNull(objDocDataTable.Rows(0)("PHYSIO_DOCODE")) = True, "", objDocDataTable.Rows(0)("PHYSIO_DOCODE"))
                    Me.txtrefdoc.Value = IIf(IsDBNull(objDocDataTable.Rows(0)("DOCNAME")) = True, "", objDocDataTable.Rows(0)("DOCNAME"))
                    Me.hidDocCode.Value = IIf(IsDBNull(objDocDataTable.Rows(0)("phy_refdocode")) = True, "", objDocDataTable.Rows(0)("phy_refdocode"))
                    If IIf(IsDBNull(objDocDataTable.Rows(0)("PHC_AUTOGENSCHEDULEIP")) = True, "N", objDocDataTable.Rows(0)("PHC_AUTOGENSCHEDULEIP")) = "Y" Then
                        Me.chkautogenerate.Checked = True
                    Else
                        Me.chkautogenerate.Checked = False
                    End If
                    If IIf(IsDBNull(objDocDataTable.Rows(0)("phc_referedfrom")) = True, "", objDocDataTable.Rows(0)("phc_referedfrom")) = "" Then
                        Me.rbnone.Checked = True
                    ElseIf objDocDataTable.Rows(0)("phc_referedfrom").ToString() = "IN" Then
                        Me.rbinternal.Checked = True
                        Me.rbnone.Checked = False
                        Me.rbexternal.Checked = False
                    ElseIf objDocDataTable.Rows(0)("phc_referedfrom").ToString() = "OUT" Then
                        Me.rbexternal.Checked = True
                        Me.rbinternal.Checked = False
                        Me.rbnone.Checked = False
                    End If
                    ' In the IP branch OPIP is IP, so visitip is always "I".
                    Dim visitip As String = ""
                    If Request("OPIP") = "OP" Then
                        visitip = "O"
                    Else
                        visitip = "I"
                    End If
                    Dim objReferralTble As New DataTable()
                    objReferralTble = objphysioscheduleBLL.GetPhysiotherapyRequest(Request("Pt_No"), Request("DoCode"), visitip, Request("IpNo"), "N")
                    rptPhysioData.DataSource = objReferralTble
                    rptPhysioData.DataBind()

                Else
                    ' Without a saved record, existing requests are still bound, and then the code
                    ' is cleared and preview hidden, as in the OP branch.
                    Dim visitip As String = ""
                    If Request("OPIP") = "OP" Then
                        visitip = "O"
                    Else
                        visitip = "I"
                    End If
                    Dim objReferralTble As New DataTable()
                    objReferralTble = objphysioscheduleBLL.GetPhysiotherapyRequest(Request("Pt_No"), Request("DoCode"), visitip, Request("IpNo"), "N")
                    rptPhysioData.DataSource = objReferralTble
                    rptPhysioData.DataBind()
                    Me.hidPhysioCode.Value = ""
                    LoadAllRequest()
                    RunScript("$('#btnPreview').hide();", True)
                End If

            End If
            ' When the treatment list is empty, the view button is hidden and the repeater is
            ' bound to Nothing, so it renders no items.
            objDocDataTable = objphysioscheduleBLL.Loadtreatment()
            If objDocDataTable.Rows.Count > 0 Then
                Me.rptTreatment.DataSource = objDocDataTable
                Me.rptTreatment.DataBind()

            Else
                Me.btnTreatmentsView.Visible = False
                Me.rptTreatment.DataSource = Nothing
                Me.rptTreatment.DataBind()

            End If
            ' Keyed by the referring DoCode and the hidPhysioCode set above. When rows exist, the
            ' script clicks the add and close buttons on the client so the loaded diagnoses are
            ' applied.
            objDocDataTable = objphysioscheduleBLL.LoadDiagnosis(Request("DoCode"), Me.hidPhysioCode.Value)
            If objDocDataTable.Rows.Count > 0 Then
                Me.rptrdiagnosis.DataSource = objDocDataTable
                Me.rptrdiagnosis.DataBind()
                RunScript("$('#btnadddiagnosis').click();$('#btndiagclose').click();", True)
            Else
                Me.rptrdiagnosis.DataSource = Nothing
                Me.rptrdiagnosis.DataBind()
            End If
            loadPrevReq()
            ' Request lookups ignore key case, so Callfrom matches the CallFrom checked earlier;
            ' RE shows the close button and hides Previous and Skip.
            If Request("Callfrom") = "RE" Then
                RunScript("$('#btclosers').show();$('#btnPrev').hide();$('#btnSkip').hide();", True)

            End If
            LoadPhysioTherapy = True
        Catch ex As Exception
            ' Logs the method name, message and raw URL together with the exception object.
            GenFunction.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
            LoadPhysioTherapy = False
        End Try
    End Function
#End Region
    ''' <summary>
    ''' For each item of rptr_ipload, counts the inner schedule rows whose result status is "Y" or
    ''' whose stop date is non-blank, and disables that item's date box if the count is at least
    ''' one. For example, statuses N, N, Y give a count of 1, so the box is disabled.
    ''' </summary>
    Public Function disabledate() As Boolean
        Dim rpt As Repeater
        Dim txt As HtmlInputText
        Dim rowCounter As Integer
        Dim prowCounter As Integer
        Dim rowcount As Integer
        Dim resultstatus As String
        Dim stoptxt As String
        Try
            For rowCounter = 0 To rptr_ipload.Items.Count - 1
                ' If FindControl finds no control, the later member access throws, and the method
                ' logs the error and returns False.
                rpt = rptr_ipload.Items(rowCounter).FindControl("rptr_ipschedule")
                txt = rptr_ipload.Items(rowCounter).FindControl("txtphydate")

                rowcount = 0

                For prowCounter = 0 To rpt.Items.Count - 1
                    resultstatus = CType(rpt.Items.Item(prowCounter).FindControl("hdnresultstatus"), HtmlInputHidden).Value
                    stoptxt = CType(rpt.Items.Item(prowCounter).FindControl("hdnstopdate"), HtmlInputHidden).Value

                    ' Or evaluates both sides, so every schedule row needs both hidden fields,
                    ' even when the status is already "Y".
                    If (resultstatus.Trim = "Y" Or stoptxt.Trim <> "") Then
                        rowcount = rowcount + 1
                    End If

                Next prowCounter
                ' The box is only ever disabled here, never re-enabled, so any earlier disabled
                ' state persists.
                If rowcount > 0 Then
                    txt.Disabled = True
                End If

            Next rowCounter

            disabledate = True
        Catch ex As Exception
            ' A GenFunction instance is created here because none exists earlier in this method.
            Dim GenFunction As New GenFunction
            GenFunction.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
            disabledate = False
        End Try
    End Function

End Class

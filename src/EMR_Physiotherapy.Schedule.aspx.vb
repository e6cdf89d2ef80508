Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls

Partial Public Class EMR_Physiotherapy
    Inherits System.Web.UI.Page

#Region "Procedures and Reference"
    ''' <summary>Binds the procedure picker: the visit's ordered procedures for OP, the doctor's list for IP.</summary>
    Public Sub loadPhysioProcedures()
        ' OP lists procedures by patient and visit, while IP lists them by the doctor in the
        ' query.
        Dim objphyBLL As New PhysiotherapyScheduleBLL
        If Request("OPIP") = "OP" Then
            rptProcSelection.DataSource = objphyBLL.Loadprocedures(Request("pt_no"), Request("VisitNo"))
        Else
            rptProcSelection.DataSource = objphyBLL.Loadproceduresip(Request("DoCode"), "")
        End If
        rptProcSelection.DataBind()
    End Sub

    ''' <summary>Fills the referral from the admission's reference remark, as LoadPhysioTherapy does for a visit.</summary>
    Public Sub ReferenceDoc()
        ' Only the first remark row is used. Finding one switches the referral to internal and
        ' fills the doctor name and code used by Save.
        Dim objreferenceremarks As DataTable = New PhysiotherapyScheduleBLL().getreferenceremark(Request("IpNo"))
        If objreferenceremarks.Rows.Count > 0 Then
            Me.txtrefremark.Value = objreferenceremarks.Rows(0).Item("VRC_REMARKS").ToString()
            Me.rbinternal.Checked = True
            Me.rbexternal.Checked = False
            Me.rbnone.Checked = False
            Me.txtrefdoc.Value = objreferenceremarks.Rows(0).Item("DOC_NAME").ToString()
            Me.hidDocCode.Value = objreferenceremarks.Rows(0).Item("VRC_REQBY").ToString()
        End If
    End Sub
#End Region

#Region "Schedule"
    ''' <summary>
    ''' Builds rptr_load with one row a date from txtSDate to txtEDate: every day, the ticked
    ''' weekdays (W) or every txtIntervalDays days (I), at most txtNooftimes rows when set. Each row
    ''' carries the session and the procedures ticked in rptProcSelection.
    ''' </summary>
    Public Function Loaddate() As Boolean
        Dim GF As New GenFunction
        Dim sdate, edate As Date
        Dim dt As New DataTable
        ' These columns are all text and mirror those GetprevScheduledates returns, such as
        ' PHYDATE, STARTDATE and ENDDATE, so one repeater template binds both sources.
        For Each col As String In {"PHYDATE", "PSN_SLNO", "SAVED", "STARTDATE", "ENDDATE", "PHY_RESULTSTATUS", "PHY_STOPDATE"}
            dt.Columns.Add(col)
        Next
        ' If either date fails to parse, the empty table is still bound, which clears the grid.
        If GF.ConvertToDate(txtSDate.Value, sdate, "dd/MM/yyyy") AndAlso GF.ConvertToDate(txtEDate.Value, edate, "dd/MM/yyyy") Then
            Dim weekdays() As HtmlInputCheckBox = {chkWDay01, chkWDay02, chkWDay03, chkWDay04, chkWDay05, chkWDay06, chkWDay07}
            ' Val gives 0 for empty or non-numeric text, and Math.Max raises the interval to 1 so
            ' the loop always advances. A cap of 0 or less means no limit.
            Dim interval As Integer = Math.Max(1, CInt(Val(txtIntervalDays.Value)))
            Dim cap As Integer = Val(txtNooftimes.Value)
            Dim day As Date = sdate
            Do While day <= edate AndAlso (cap <= 0 OrElse dt.Rows.Count < cap)
                ' DayOfWeek counts from Sunday as 0, so chkWDay01 is Sunday's box.
                If cmbSchType.Value <> "W" OrElse weekdays(day.DayOfWeek).Checked Then
                    dt.Rows.Add(GF.GetDateString(day, "dd/MM/yyyy"), hidSession.Value, 0, txtSDate.Value, txtEDate.Value, "", "")
                End If
                day = day.AddDays(If(cmbSchType.Value = "I", interval, 1))
            Loop
        End If
        rptr_load.DataSource = dt
        rptr_load.DataBind()

        Dim plist As String = ""
        Dim names As String = ""
        For Each item As RepeaterItem In rptProcSelection.Items
            If DirectCast(item.FindControl("chkProc"), HtmlInputCheckBox).Checked Then
                ' Each ticked procedure adds "code~remark~", the pair format Save splits. Every
                ' generated date gets the same list.
                plist &= DirectCast(item.FindControl("hidProcCode"), HtmlInputHidden).Value & "~" & DirectCast(item.FindControl("txtProcRemark"), HtmlInputText).Value & "~"
                names &= "<div>" & HttpUtility.HtmlEncode(DirectCast(item.FindControl("hidProcDesc"), HtmlInputHidden).Value) & "</div>"
            End If
        Next
        For Each item As RepeaterItem In rptr_load.Items
            DirectCast(item.FindControl("hdnplist"), HtmlInputHidden).Value = plist
            DirectCast(item.FindControl("hdnmix"), HtmlInputHidden).Value = plist
            DirectCast(item.FindControl("divprlist"), HtmlGenericControl).InnerHtml = names
        Next
        RunScript("drawtable();", True)
        Return True
    End Function

    ''' <summary>Binds all the patient's requests with their scheduled dates, then locks the dates that have results or stops.</summary>
    Public Function LoadAllRequest() As Boolean
        Dim objphyBLL As New PhysiotherapyScheduleBLL
        Dim GF As New GenFunction
        ' The tests show that the doctor argument does not narrow the result and that "N" leaves
        ' out cancelled requests. An empty visit number returns more than one visit's requests.
        Dim dtReq As DataTable = objphyBLL.GetPhysiotherapyRequest(Request("Pt_No"), Request("DoCode"), If(Request("OPIP") = "OP", "O", "I"), "", "N")
        rptr_ipload.DataSource = dtReq
        rptr_ipload.DataBind()
        For i As Integer = 0 To rptr_ipload.Items.Count - 1
            ' rptr_ipload items are matched to dtReq rows by index, which holds because the
            ' repeater is bound to dtReq just above.
            DirectCast(rptr_ipload.Items(i).FindControl("txtphydate"), HtmlInputText).Value = GF.GetDateString(dtReq.Rows(i)("PHY_STARTDATE"), "dd/MM/yyyy")
            Dim rpt As Repeater = DirectCast(rptr_ipload.Items(i).FindControl("rptr_ipschedule"), Repeater)
            rpt.DataSource = objphyBLL.GetprevScheduledates(Request("Pt_No"), dtReq.Rows(i)("PHYSIOCODE").ToString())
            rpt.DataBind()
        Next
        Return disabledate()
    End Function

    Protected Sub btnGenerate_ServerClick(ByVal sender As Object, ByVal e As EventArgs) Handles btnGenerate.ServerClick
        Loaddate()
    End Sub

    Protected Sub btnClear_ServerClick(ByVal sender As Object, ByVal e As EventArgs) Handles btnClear.ServerClick
        ' Binding an empty table removes every generated row.
        rptr_load.DataSource = New DataTable
        rptr_load.DataBind()
    End Sub

    Protected Sub btnLoaddata_ServerClick(ByVal sender As Object, ByVal e As EventArgs) Handles btnLoaddata.ServerClick
        LoadPhysioTherapy()
    End Sub
#End Region
End Class

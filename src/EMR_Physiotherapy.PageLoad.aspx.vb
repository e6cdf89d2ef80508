Imports Cylaza.Mediware.CAS.Domain
Imports System.Web.Services
Imports System.IO
Imports System.Web.UI.HtmlControls
Imports System.Web.UI
Partial Class EMR_Physiotherapy
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

    Protected WithEvents Hidden1 As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    ''' <summary>
    ''' Set to "1" when the OP start date is a hospital holiday or a Sunday, and to "0" when the
    ''' check finds it free. It is left as it was when the check does not run.
    ''' </summary>
    Protected WithEvents hdnHospHoliday As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents divdiagnosis As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents upperslide As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents txtSDate As Global.System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtEDate As Global.System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents cmbSchType As Global.System.Web.UI.HtmlControls.HtmlSelect
    Protected WithEvents chkWDay01 As Global.System.Web.UI.HtmlControls.HtmlInputCheckBox
    Protected WithEvents chkWDay02 As Global.System.Web.UI.HtmlControls.HtmlInputCheckBox
    Protected WithEvents chkWDay03 As Global.System.Web.UI.HtmlControls.HtmlInputCheckBox
    Protected WithEvents chkWDay04 As Global.System.Web.UI.HtmlControls.HtmlInputCheckBox
    Protected WithEvents chkWDay05 As Global.System.Web.UI.HtmlControls.HtmlInputCheckBox
    Protected WithEvents chkWDay06 As Global.System.Web.UI.HtmlControls.HtmlInputCheckBox
    Protected WithEvents chkWDay07 As Global.System.Web.UI.HtmlControls.HtmlInputCheckBox
    Protected WithEvents txtsessionSelect As Global.System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents hidSession As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents txtIntervalDays As Global.System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtNooftimes As Global.System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents rptSession As Global.System.Web.UI.WebControls.Repeater
    Protected WithEvents rptProcSelection As Global.System.Web.UI.WebControls.Repeater
    Protected WithEvents btnGenerate As Global.System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents btnClear As Global.System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents rptr_load As Global.System.Web.UI.WebControls.Repeater
    Protected WithEvents divload As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents rptr_loadDet As Global.System.Web.UI.WebControls.Repeater
    Protected WithEvents Repeater2 As Global.System.Web.UI.WebControls.Repeater
    Protected WithEvents divLoadDetails As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents btloaddate As Global.System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents btnLoadDetails As Global.System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents UpdatePanel1 As Global.System.Web.UI.UpdatePanel
    Protected WithEvents imgselectalliplegend As Global.System.Web.UI.HtmlControls.HtmlImage
    Protected WithEvents imgentered As Global.System.Web.UI.HtmlControls.HtmlImage
    Protected WithEvents imgstopped As Global.System.Web.UI.HtmlControls.HtmlImage
    Protected WithEvents imgContinued As Global.System.Web.UI.HtmlControls.HtmlImage
    Protected WithEvents imgCancelled As Global.System.Web.UI.HtmlControls.HtmlImage
    Protected WithEvents btSave As Global.System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents btnLoaddata As Global.System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents hdnapplyall As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hidphyDetCode As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents updatepanel As Global.System.Web.UI.UpdatePanel
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    Protected ReadOnly Property Profile() As Global.System.Web.Profile.DefaultProfile
        Get
            Return CType(Me.Context.Profile, Global.System.Web.Profile.DefaultProfile)
        End Get
    End Property

    Protected ReadOnly Property ApplicationInstance() As Global.ASP.global_asax
        Get
            Return CType(Me.Context.ApplicationInstance, Global.ASP.global_asax)
        End Get
    End Property

    ''' <summary>
    ''' Runs on every request. The two checks before IsPostBack re-register their client scripts
    ''' each time, because a registered script is emitted into one response only.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs)

        ' With the "none" referral option chosen, the referring-doctor box is disabled on the
        ' client.
        If rbnone.Checked = True Then
            RunScript("$('#txtrefdoc').attr('disabled', 'disabled');", True)
        End If
        ' A non-empty hidPhysioCode means a saved request is shown, so the copy-all control is
        ' hidden.
        If hidPhysioCode.Value.Trim() = "" Then
        Else
            RunScript("hidecopyall();", True)
        End If

        If Not IsPostBack Then
            Dim oGenFunctions As New Cylaza.Mediware.CAS.Core.GenFunction
            ' Redirects to sign-in when the session has no UserCode. Response.Redirect ends the
            ' response by default, so the rest of the load does not run then.
            oGenFunctions.CheckSession()
            chksendrequest.Checked = True
            Dim objPhysioschedule As New PhysiotherapyScheduleBLL
            Dim dtResultcheck As New DataTable
            Dim dtHospHoliday As New DataTable
            Dim sdate As DateTime = Nothing
            Dim oGenFunction As New Cylaza.Mediware.CAS.Core.GenFunction
            ' Both date boxes default to today in dd/MM/yyyy with the invariant culture, the
            ' format ConvertToDate is given throughout the page.
            txtSDate.Value = DateTime.Today.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)
            txtEDate.Value = txtSDate.Value
            loadPhysioProcedures()
            Dim dtsessionmaster As New DataTable
            dtsessionmaster = objPhysioschedule.Loadsessionlist("")
            rptSession.DataSource = dtsessionmaster
            rptSession.DataBind()
            ' Callfrom "RE" opens the page for rescheduling. It shows the close button, hides the
            ' previous and skip buttons, and skips the other-doctor check and the IP auto-generate
            ' default.
            If Request("Callfrom") = "RE" Then
                RunScript("$('#btclosers').show();$('#btnPrev').hide();$('#btnSkip').hide();", True)
            Else
                Try
                    rptPhysioData.DataSource = New DataTable
                    rptPhysioData.DataBind()
                    If Request("OPIP") = "OP" Then
                        chkautogenerate.Checked = False
                        Dim dateconvert As New DateTime
                        ' The result of ConvertToDate is ignored. If VisitDate is missing or not
                        ' in dd/MM/yyyy form, dateconvert keeps its default value and that value
                        ' is the date checked.
                        oGenFunctions.ConvertToDate(Request("VisitDate"), dateconvert, "dd/MM/yyyy")
                        ' Looks for live requests by other doctors that cover the visit date.
                        dtResultcheck = objPhysioschedule.CheckScheduleStatus(Request("pt_no"), dateconvert, Request("DoCode"))
                        If dtResultcheck.Rows.Count > 0 Then
                            Dim Docname As String
                            Docname = dtResultcheck.Rows(0).Item("DOC_NAME")
                            ' Quotes are removed because the name is placed inside a single-quoted
                            ' JavaScript string.
                            Docname = Docname.Replace("'", "")
                            RunScript("$('#divOverlaymsg').show();", True)
                            ' Outpatients get an overlay as well as the message, which says that
                            ' only rescheduling is possible.
                            RunScript("ShowError('Inform','Physiotherapy Request Already Given By Dr." & Docname & " , Only Reschedule Available.');", True)
                        End If
                    Else
                        Dim dateconvert As New DateTime
                        ' Inpatients are checked against the admission date instead and get a
                        ' plain message with no overlay.
                        oGenFunctions.ConvertToDate(Request("AdmitDate"), dateconvert, "dd/MM/yyyy")
                        dtResultcheck = objPhysioschedule.CheckScheduleStatus(Request("pt_no"), dateconvert, Request("DoCode"))
                        If dtResultcheck.Rows.Count > 0 Then
                            Dim Docname As String
                            Docname = dtResultcheck.Rows(0).Item("DOC_NAME")
                            Docname = Docname.Replace("'", "")
                            RunScript("ShowError('Info','Physiotherapy Request Already Given By Dr." & Docname & ".');", True)
                        End If
                        ' Sets the auto-generate box from the AUTOSCHEDULEIPDEFAULT setting, for
                        ' inpatients only.
                        ipautogeneratedefaultsetting()
                    End If
                Catch ex As Exception
                    ' Errors in the checks are logged, and the load carries on with the remaining
                    ' steps.
                    oGenFunction.AddToLogFile("Method : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
                End Try
            End If

            txtStartDate.Value = DateTime.Now.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)

            If Request("OPIP") = "IP" Then
                ReferenceDoc()
            End If
            LoadPhysioTherapy()
            ' sdate is today's date taken back from txtStartDate; it drives the holiday check
            ' below.
            oGenFunction.ConvertToDate(txtStartDate.Value.Trim(), sdate, "dd/MM/yyyy")
            '' If Op then Check holiday

            If Request("OPIP") = "OP" Then
                Dim oAppointmentBLL As New Cylaza.Mediware.CAS.Domain.AppointmentBLL
                dtHospHoliday = oAppointmentBLL.GetHospitalHolidays(Session("HoCode"))
                ' The block is entered when the hospital has any holiday row or the date is a
                ' Sunday. With no holidays on a weekday, hdnHospHoliday keeps its value.
                If IsNothing(dtHospHoliday) = False AndAlso (dtHospHoliday.Rows.Count > 0 _
                    Or sdate.DayOfWeek = DayOfWeek.Sunday) Then
                    ' Picks the holiday rows whose HOD_DATE equals sdate as written by VB's
                    ' date-to-text conversion.
                    Dim foundRows() As DataRow = dtHospHoliday.Select("[HOD_DATE]='" & sdate & "'")
                    ' Example: a Sunday with no matching holiday row still sets "1" and shows the
                    ' warning.
                    If foundRows.Count > 0 Or sdate.DayOfWeek = DayOfWeek.Sunday Then
                        hdnHospHoliday.Value = "1"
                        RunScript("ShowError('Warning',' " & txtSDate.Value & " is marked as holiday.Please select another date');", True)
                        ' Exit Sub skips the auto-generate scripts, the referral box script and
                        ' loadPrevReq for this load.
                        Exit Sub
                    Else
                        hdnHospHoliday.Value = "0"
                    End If
                End If
            End If
            ' With auto-generate on and the previous-details value at 0, the end box is fixed at 1
            ' and made read-only on the client.
            If chkautogenerate.Checked AndAlso hdnPrevDetails.Value = 0 Then
                RunScript("$('#txtEndDate').val(1);", True)
                RunScript("$('#txtEndDate').prop('readonly', true);", True)
            End If

            ' An internal or external referral re-enables the referring-doctor box that the "none"
            ' option disables.
            If rbexternal.Checked = True Or rbinternal.Checked = True Then
                RunScript("$('#txtrefdoc').removeAttr('disabled');", True)
            End If
            loadPrevReq()
        End If
    End Sub
    ''' <summary>
    ''' An AUTOSCHEDULEIPDEFAULT of "N" unchecks auto-generate. Any other value, including a missing
    ''' one read as "", checks it and calls ipEnableAutoGenerated. Returns False only when an
    ''' exception was logged.
    ''' </summary>
    Public Function ipautogeneratedefaultsetting() As Boolean
        Dim objPhysioschedule As New PhysiotherapyScheduleBLL
        Dim oGenFunction As New Cylaza.Mediware.CAS.Core.GenFunction
        Try
            Dim autoSetting As String = objPhysioschedule.getparameterAUTOSCHEDULEIPDEFAULT()
            If autoSetting.Trim = "N" Then
                chkautogenerate.Checked = False
            Else
                chkautogenerate.Checked = True
                ipEnableAutoGenerated()
            End If
            Return True
        Catch ex As Exception
            oGenFunction.AddToLogFile("Method : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
            Return False
        End Try
    End Function
    Public Function ipEnableAutoGenerated() As Boolean
        Dim oGenFunction As New Cylaza.Mediware.CAS.Core.GenFunction
        Try
            If chkautogenerate.Checked = True Then
                ' Only while the IP repeater has no rows does it fire the end box's change event
                ' on the client.
                If rptr_ipload.Items.Count = 0 Then
                    RunScript("$('#txtEndDate').change();", True)
                End If
            End If
        Catch ex As Exception
            oGenFunction.AddToLogFile("Method : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
            Return False
        End Try
    End Function

#Region "Functions & Events"
    ''' <summary>
    ''' Queues Script for the response; with addScriptTag it is wrapped so that it runs once the
    ''' document is ready.
    ''' </summary>
    Private Sub RunScript(ByVal Script As String, Optional ByVal addScriptTag As Boolean = False)
        If addScriptTag = True Then
            Script = "$(document).ready(function() {   " + Script + "});"
        End If
        ' ScriptManager ignores a second block with the same key. The key therefore mixes the time
        ' to the second with a random number, so that several scripts in one request all register.
        ScriptManager.RegisterClientScriptBlock(Me, Me.GetType(), DateTime.Now.ToString("yyyyMMddHHmmss") + CStr(Rnd(1500)), Script, True)
    End Sub

    ''' <summary>
    ''' Page method that returns the HTML table of a schedule of noofday consecutive days starting
    ''' at sdate, one row per day with a procedure button, a remark box and a delete image.
    ''' </summary>
    <WebMethod()>
    Public Shared Function LoadList(ByVal paramData As Dictionary(Of String, String)) As String
        Dim CRUD_HTML As String = ""
        Dim oGenFunctions As New Cylaza.Mediware.CAS.Core.GenFunction
        Dim datefrom As New Date
        Dim dateto As New Date
        Dim [cdate] As New Date
        Dim noofday As Integer = 0
        Dim slno As Integer = 0
        Try
            ' An sdate that fails to parse leaves cdate at its default Date value, and the rows
            ' start from there.
            If oGenFunctions.ConvertToDate(paramData("sdate"), datefrom, "dd/MM/yyyy") Then
                [cdate] = datefrom
            End If

            ' An empty noofday stays 0 and yields the single "No data available" row. Non-numeric
            ' text throws, and the method returns "".
            If paramData("noofday") <> "" Then
                noofday = Convert.ToInt32(paramData("noofday"))
            End If

            CRUD_HTML = "<table id='tblphysiotherapylist' class='CommonTable dataTable' width='100%' border='0' cellspacing='0' >"
            If noofday > 0 Then
                ' dateto is exclusive. Day D with noofday 3 gives rows D, D+1 and D+2, numbered 1
                ' to 3.
                dateto = [cdate].AddDays(noofday)
                CRUD_HTML = CRUD_HTML & "<thead><tr><th style='width: 10%;'>Sl#</th><th style='width: 20%;'>Date</th><th style='width: 20%;'>Procedure</th><th style='width: 20%;'>Remarks</th><th style='width: 20%;'></th>"
                CRUD_HTML = CRUD_HTML & "<th style='display:none;'>HiidenFields</th></tr></thead>"
                CRUD_HTML = CRUD_HTML & "<tbody>"
                Do While [cdate] < dateto
                    slno = slno + 1
                    CRUD_HTML = CRUD_HTML & "<tr  class='RwData'><td id='thsl' class='tblRwIndx'>" & slno & "</td>"
                    ' The date cell uses the current culture's default Date text, not dd/MM/yyyy.
                    CRUD_HTML = CRUD_HTML & "<td>" & [cdate] & "</td>"
                    CRUD_HTML = CRUD_HTML & "<td><input type='button' id='btnprocedure'  value='SELECT PROCEDURE' /></td>"
                    CRUD_HTML = CRUD_HTML & "<td><input type='text' id='txtremark' /></td>"
                    CRUD_HTML = CRUD_HTML & "<td><div> <img id='imgdel' src='../Img/Clear.png' alt='Delete' title='Delete'></div></td>"
                    ' This hidden last cell lines up with the hidden header column.
                    CRUD_HTML = CRUD_HTML & "<td style='display:none;'>hidden</td>"
                    CRUD_HTML = CRUD_HTML & "</tr>"
                    [cdate] = [cdate].AddDays(1)
                Loop
                CRUD_HTML = CRUD_HTML & "</tbody>"
            Else
                CRUD_HTML = CRUD_HTML & "<tr><td colspan=8>No data available in table</td></tr>"
            End If
            CRUD_HTML = CRUD_HTML & "</table>"
            LoadList = CRUD_HTML
        Catch ex As Exception
            ' Any error, including a missing sdate or noofday key, is logged here, and "" is
            ' returned.
            oGenFunctions.AddToLogFile("Method : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
            Return ""
        End Try
    End Function
#End Region
End Class

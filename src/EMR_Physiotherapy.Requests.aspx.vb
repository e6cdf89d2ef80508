' Handles two postbacks on a physiotherapy scheduling page: starting a new request and reloading
' previously scheduled sessions. The new-request path reads the entered start and end dates and
' compares them with the first row of the loaded repeater. It uses the hidden confirm_value field
' as a two-postback handshake: the first click shows a dialog and stores "N", and the form is
' cleared and Loaddate called only when a later postback arrives holding "Yes". The load path
' fetches earlier schedule dates for the request's Pt_No value and the detail code. It then fills
' each bound row's hidden fields and HTML block with that date's procedures.
Imports System.Data
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Cylaza.Sysatro.CAS.Domain

Partial Public Class EMR_Physiotherapy
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Set to 1 by LoadPhyDetails when earlier schedule rows are found; nothing here resets it when
    ''' none are found.
    ''' </summary>
    Protected WithEvents hdnPrevDetails As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    ''' <summary>
    ''' Carries the confirmation state across postbacks: empty means no dialog has been raised yet,
    ''' "N" means one was just raised, and "Yes" lets btnNewReq_ServerClick go on to clear the form.
    ''' </summary>
    Protected WithEvents confirm_value As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    ''' <summary>
    ''' Holds the question shown in the confirmation dialog; its text is set both on the server and
    ''' through script.
    ''' </summary>
    Protected WithEvents divNewRequest As Global.System.Web.UI.HtmlControls.HtmlGenericControl

#Region "New Request"

    Protected Sub btnNewReq_ServerClick(ByVal sender As Object, ByVal e As EventArgs) Handles btnNewReq.ServerClick
        Dim GF As New GenFunction
        Try
            Dim oRptr As Repeater = rptr_load
            Dim edate As Date
            Dim ssdate As Date
            ' Both entered dates are read as day/month/year, so 08/03 means the eighth day of the
            ' third month.
            GF.ConvertToDate(txtEDate.Value, edate, "dd/MM/yyyy")
            GF.ConvertToDate(txtSDate.Value, ssdate, "dd/MM/yyyy")
            Dim scriptmesg As String
            scriptmesg = ""
            Dim hdnsaved As Double
            ' The overlap test needs at least two repeater rows (Count - 1 > 0); with zero or one
            ' row the code goes straight to the plain confirmation in the outer Else.
            If oRptr.Items.Count - 1 > 0 Then
                ' Only the first row, index 0, is compared with the new dates.
                For i As Integer = 0 To 0
                    Dim ed As Date
                    Dim sd As Date
                    GF.ConvertToDate(DirectCast(oRptr.Items(i).FindControl("hdnEnddate"), System.Web.UI.HtmlControls.HtmlInputHidden).Value, ed, "dd/MM/yyyy")
                    GF.ConvertToDate(DirectCast(oRptr.Items(i).FindControl("hdnStartDate"), System.Web.UI.HtmlControls.HtmlInputHidden).Value, sd, "dd/MM/yyyy")
                    ' Val yields 0 for an empty or non-numeric flag, which keeps that row out of
                    ' the overlap test.
                    hdnsaved = Val(DirectCast(oRptr.Items(i).FindControl("hdnsaved"), System.Web.UI.HtmlControls.HtmlInputHidden).Value)
                    ' A new request counts as overlapping when its start or end date falls inside
                    ' the saved range, ends included, or encloses it. For example, saved 05/03–10/03 and new
                    ' 08/03–15/03 overlap because 08/03 is inside. Rows whose saved flag is zero
                    ' are never treated as overlapping.
                    If (((ssdate >= sd And ssdate <= ed) Or (edate >= sd And edate <= ed) Or (ssdate < sd And edate > ed))) And hdnsaved > 0 Then
                        ' First pass: with no answer recorded, the dialog is raised and the field
                        ' is set to "N" in the browser and on the server, so the "Yes" check below
                        ' fails and the handler exits.
                        If confirm_value.Value = "" Then
                            scriptmesg = "Already schedule in the selected date. Do you want to continue?"
                            'open Dialod
                            divNewRequest.InnerText = scriptmesg
                            RunScript("$('#divNewRequest').text('" + scriptmesg + "');", False)
                            RunScript("ShowDialog();", False)
                            RunScript("$('#confirm_value').val('N');", False)
                            confirm_value.Value = "N"
                        End If
                        ' Only an incoming "Yes" lets execution continue; the field is then
                        ' emptied so that the next click starts the handshake again.
                        If confirm_value.Value = "Yes" Then
                            If confirm_value.Value <> "N" Then
                                RunScript("$('#confirm_value').val('');", False)
                                confirm_value.Value = ""
                            End If
                        Else
                            Exit Sub
                        End If
                    Else
                        ' A row with no overlap goes through the same handshake with a plain
                        ' question.
                        If confirm_value.Value = "" Then
                            scriptmesg = "Do you want to add new Request ?"
                            'open Dialod
                            divNewRequest.InnerText = scriptmesg
                            RunScript("$('#divNewRequest').text('" + scriptmesg + "');", False)
                            RunScript("ShowDialog();", False)
                            RunScript("$('#confirm_value').val('N');", False)
                            confirm_value.Value = "N"
                        End If
                        If confirm_value.Value = "Yes" Then
                            If confirm_value.Value <> "N" Then
                                RunScript("$('#confirm_value').val('');", False)
                                confirm_value.Value = ""
                            End If
                        Else
                            Exit Sub
                        End If
                    End If
                Next
            Else
                ' With zero or one row, the same handshake runs without any overlap test.
                If confirm_value.Value = "" Then
                    scriptmesg = "Do you want to add new Request ?"
                    'open Dialod
                    divNewRequest.InnerText = scriptmesg
                    RunScript("$('#divNewRequest').text('" + scriptmesg + "');", False)
                    RunScript("ShowDialog();", False)
                    RunScript("$('#confirm_value').val('N');", False)
                    confirm_value.Value = "N"
                End If
                If confirm_value.Value = "Yes" Then
                    If confirm_value.Value <> "N" Then
                        RunScript("$('#confirm_value').val('');", False)
                        confirm_value.Value = ""
                    End If
                Else
                    Exit Sub
                End If
            End If
            ' Reached only after confirmation. The code and treatment fields are emptied, and an
            ' empty DataTable is bound so the repeater renders no rows before Loaddate runs.
            oRptr = Nothing
            hidPhysioCode.Value = ""
            txtTreatments.Value = ""
            rptr_load.DataSource = New DataTable
            rptr_load.DataBind()
            Loaddate()
        Catch ex As Exception
            ' Any exception is logged with the method name and raw request URL and then swallowed,
            ' so the postback completes without an error page.
            GF.AddToLogFile("Method : " & Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

#End Region

#Region "Load Requests"

    ''' <summary>
    ''' Always returns True; callers see the outcome only through the rebound repeater and the
    ''' scripts it registers.
    ''' </summary>
    Public Function LoadPhyDetails() As Boolean
        Dim dt As New DataTable
        Dim dtprv As New DataTable
        Dim GF As New GenFunction
        Dim PhyScheduleBll As New PhysiotherapyScheduleBLL
        Dim valdate As Date

        dt = PhyScheduleBll.GetprevScheduledates(Request("Pt_No"), hidphyDetCode.Value)
        If dt.Rows.Count > 0 Then

            rptr_loadDet.DataSource = dt
            rptr_loadDet.DataBind()

            hdnPrevDetails.Value = 1
            RunScript("$('#btnPreview').show();", True)
            With rptr_loadDet
                Dim temp As String
                Dim htmltemp As String
                For i As Integer = 0 To .Items.Count - 1
                    temp = ""
                    htmltemp = ""
                    ' Each row's txtphydate text is parsed as day/month/year, and that date is
                    ' used to fetch the procedures for the row.
                    GF.ConvertToDate(DirectCast(.Items(i).FindControl("txtphydate"), System.Web.UI.HtmlControls.HtmlInputText).Value, valdate, "dd/MM/yyyy")
                    ' Procedures are looked up by the same detail code and that row's date.
                    dtprv = PhyScheduleBll.getprevprocedures(hidphyDetCode.Value, valdate, "")

                    If dtprv.Rows.Count > 0 Then

                        For Each row As DataRow In dtprv.Rows
                            ' Builds a tilde-joined code list. Codes A then B give "A~", then
                            ' "A~~B~", so entries are separated by a double tilde and the list
                            ' ends with a single one.
                            If (temp <> "") Then
                                temp = temp + "~"
                            End If

                            temp = temp & row("pd_code") & "~" & ""
                            ' Adds one small table per procedure with its description, its code in
                            ' hidden inputs and its remarks, each HTML-encoded before insertion.
                            htmltemp += "<table id='temptable' class='temp' cellspacing='0' cellpadding='0' border='0' style='width: 100%;'>"
                            htmltemp += "<tbody>"
                            htmltemp += "  <tr>"
                            htmltemp += "    <td style='width: 40%;'>" & HttpUtility.HtmlEncode(Convert.ToString(row("pdc_desc"))) & ""
                            htmltemp += "         <input type='hidden' id='hiddesc' value='" & HttpUtility.HtmlEncode(Convert.ToString(row("pdc_desc"))) & "'>"
                            htmltemp += "         <input type='hidden' id='hidcode' value='" & HttpUtility.HtmlEncode(Convert.ToString(row("pd_code"))) & "'>"
                            htmltemp += "     </td>"
                            htmltemp += "     <td style='width: 55%;'>"
                            htmltemp += "         " & HttpUtility.HtmlEncode(Convert.ToString(row("phy_remarks")))
                            htmltemp += "     </td>"
                            htmltemp += "     <td style='width: 5%;'>"
                            htmltemp += "     </td>"
                            htmltemp += " </tr>"
                            htmltemp += "</tbody>"
                            htmltemp += "</table>"
                        Next
                    End If
                    ' The same code list goes into both hdnplist and hdnmix, and divprlist
                    ' receives the generated tables; a row with no procedures gets empty values.
                    DirectCast(.Items(i).FindControl("hdnplist"), System.Web.UI.HtmlControls.HtmlInputHidden).Value = temp
                    DirectCast(.Items(i).FindControl("hdnmix"), System.Web.UI.HtmlControls.HtmlInputHidden).Value = temp
                    DirectCast(.Items(i).FindControl("divprlist"), System.Web.UI.HtmlControls.HtmlGenericControl).InnerHtml = htmltemp
                Next
            End With

        Else
            ' The empty result is still bound so that earlier rows are cleared from the repeater.
            rptr_loadDet.DataSource = dt
            rptr_loadDet.DataBind()
        End If
        ' These client functions are registered on both paths, after the repeater has been
        ' rebound.
        RunScript("drawtable();hidecopyall();LoadPhyDetails();", True)
        Return True
    End Function

    ''' <summary>
    ''' Reloads the detail repeater on demand; the Boolean result is not used.
    ''' </summary>
    Protected Sub btnLoadDetails_ServerClick(ByVal sender As Object, ByVal e As EventArgs) Handles btnLoadDetails.ServerClick
        LoadPhyDetails()
    End Sub

#End Region

End Class

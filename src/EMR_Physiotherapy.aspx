<%@ Page Language="C#" AutoEventWireup="true" Inherits="EMR_Physiotherapy" %>
<!DOCTYPE html>
<html>
<head runat="server">
<title>Physiotherapy</title>
<script src="/javascript/jquery/jquery.min.js"></script>
<script>
var q = {}; location.search.substring(1).split('&').forEach(function (p) { var kv = p.split('='); q[decodeURIComponent(kv[0]).toLowerCase()] = decodeURIComponent(kv[1] || ''); });
function ShowError(title, msg) { $(function () { $('#divmsg').text(title + ': ' + msg).show(); }); }
function ShowSuccess(msg) { $(function () { $('#divmsg').text(msg).show(); }); }
function ShowDialog() { $(function () { $('#divDialog').show(); }); }
function dialogYes() { $('#confirm_value').val('Yes'); $('#divDialog').hide(); $('#btnNewReq').click(); }
function changed() { $('#hdnchange').val('1'); }
function readplist(row) {
    var plist = '';
    $('.divprlist tr', row).each(function () { if ($('#hidcode', this).length) plist += $('#hidcode', this).val() + '~' + $('#txtproremark', this).val() + '~'; });
    $('.hdnplist,.hdnmix', row).val(plist); changed();
}
function hidecopyall() { $('.copyall').hide(); }
function drawtable() {
    $('.schedrow').each(function (i) {
        var row = $(this); $('.slno', row).text(i + 1);
        if ($('.hdnsaved', row).val() != '1' || $('#hidPhysioCode').val() == '') return;
        PageMethods.CreateProcedureTable({ pcode: $('#hidPhysioCode').val(), pdate: $('.hdndate', row).val(), type: q.opip || '' }, function (r) {
            if (r && r[0] !== undefined && r[0] !== null) { $('.divprlist', row).html(r[0]); $('.hdnplist,.hdnmix', row).val(r[1] ? r[1] + '~' : ''); }
        });
    });
}
function drawtableiponchange() { drawtable(); }
function LoadPhyDetails() { $(function () { $('#divLoadDetails').show(); }); }
function pickProcedures(btn) {
    var row = $(btn).closest('.schedrow');
    PageMethods.LoadProcedure({ OPIP: q.opip || '', visitslno: q.visitno || '', ptno: q.pt_no || '', docode: q.docode || '' }, function (html) {
        $('#divProcPicker').html(html).show();
        $('#btncancel').click(function () { $('#divProcPicker').hide(); });
        $('#btnaddprocedure').click(function () {
            var mix = '', plist = '';
            $('#tblprocedurelist tr.RwData').each(function () {
                if (!$('#chkpSelect', this).is(':checked')) return;
                var code = $('#hidprocode', this).val();
                mix += code + '~~' + $('#hidproc', this).val() + '~'; plist += code + '~~';
            });
            PageMethods.CreateProcedureTable({ pcode: '', pdate: $('.hdndate', row).val(), type: 'mix', mix: mix }, function (r) {
                $('.divprlist', row).html(r && r[0] ? r[0] : ''); $('.hdnplist,.hdnmix', row).val(plist); changed();
            });
            $('#divProcPicker').hide();
        });
    });
}
$(function () {
    $('#txtEndDate').change(function () {
        PageMethods.LoadList({ sdate: $('#txtStartDate').val(), noofday: $('#txtEndDate').val() }, function (html) { $('#divList').html(html); });
    });
    $('#btnadddiagnosis').click(function () { $('#divdiagnosis').show(); });
    $('#btndiagclose').click(function () { $('#divdiagnosis').hide(); });
    $('.treatment').click(function () { $('#txtTreatments').val(($('#txtTreatments').val() + ' ' + $(this).text()).trim()); });
    $('input[name=rbref]').change(function () { $('#txtrefdoc').prop('disabled', $('#rbnone').is(':checked')); });
    $(document).on('change', '.schedrow #txtproremark', function () { readplist($(this).closest('.schedrow')); });
    $(document).on('click', '.schedrow #imgdel', function () { var row = $(this).closest('.schedrow'); $(this).closest('tr').remove(); readplist(row); });
});
</script>
</head>
<body>
<form id="form1" runat="server">
<asp:ScriptManager ID="ScriptManager1" runat="server" EnablePageMethods="true" />
<div id="divmsg" style="display:none;border:1px solid #c00;padding:4px;"></div>
<div id="divOverlaymsg" style="display:none;">A request by another doctor covers this visit.</div>
<div id="divDialog" style="display:none;border:1px solid #888;padding:4px;">
  <div id="divNewRequest" runat="server"></div>
  <input type="button" value="Yes" onclick="dialogYes();" /> <input type="button" value="No" onclick="$('#divDialog').hide(); $('#confirm_value').val('');" />
</div>
<input type="hidden" id="confirm_value" runat="server" />
<input type="hidden" id="hidDocCode" runat="server" />
<input type="hidden" id="hdnPrevVscSlno" runat="server" />
<input type="hidden" id="hidPhysioCode" runat="server" />
<input type="hidden" id="hidphyDetCode" runat="server" />
<input type="hidden" id="hdnPrevDetails" runat="server" value="0" />
<input type="hidden" id="hdnHospHoliday" runat="server" />
<input type="hidden" id="hdnchange" runat="server" />

<fieldset><legend>Request</legend>
  Therapist <asp:DropDownList ID="dpPhysioTherapist" runat="server" />
  <label><input type="checkbox" id="chksendrequest" runat="server" /> Send request</label>
  <label><input type="checkbox" id="chkautogenerate" runat="server" /> Auto generate schedule</label><br />
  Referral <label><input type="radio" id="rbinternal" name="rbref" runat="server" /> Internal</label>
  <label><input type="radio" id="rbexternal" name="rbref" runat="server" /> External</label>
  <label><input type="radio" id="rbnone" name="rbref" runat="server" /> None</label>
  Doctor <input type="text" id="txtrefdoc" runat="server" /><br />
  Reference remark <textarea id="txtrefremark" runat="server" rows="2" cols="60"></textarea><br />
  Diagnosis <textarea id="txtDiagnosis" runat="server" rows="2" cols="60"></textarea>
  <input type="button" id="btnadddiagnosis" value="Diagnoses" />
  <div id="divdiagnosis" runat="server" style="display:none;">
    <table>
    <asp:Repeater ID="rptrdiagnosis" runat="server"><ItemTemplate>
      <tr><td><input type="checkbox" id="chkSelect" runat="server" checked='<%# Convert.ToString(Eval("SELECTED")) == "1" %>' /></td>
        <td><%# HttpUtility.HtmlEncode(Convert.ToString(Eval("DIAG_DESC"))) %>
          <input type="hidden" id="hiddiagc" runat="server" value='<%# Eval("DIAG_CODE") %>' />
          <input type="hidden" id="hiddiagDesc" runat="server" value='<%# Eval("DIAG_DESC") %>' /></td>
        <td><input type="text" id="txtdiagremark" runat="server" value='<%# Eval("DIAG_REMARK") %>' /></td></tr>
    </ItemTemplate></asp:Repeater>
    </table>
    <input type="button" id="btndiagclose" runat="server" value="Close" />
  </div><br />
  Treatment <textarea id="txtTreatments" runat="server" rows="2" cols="60"></textarea>
  <span id="btnTreatmentsView" runat="server">
    <asp:Repeater ID="rptTreatment" runat="server"><ItemTemplate><a href="javascript:void(0)" class="treatment"><%# HttpUtility.HtmlEncode(Convert.ToString(Eval("TRT_DESC"))) %></a> </ItemTemplate></asp:Repeater>
  </span><br />
  Start date <input type="text" id="txtStartDate" runat="server" />
  No of days <input type="text" id="txtEndDate" runat="server" />
  <div id="divList"></div>
</fieldset>

<fieldset><legend>Schedule</legend>
  From <input type="text" id="txtSDate" runat="server" /> To <input type="text" id="txtEDate" runat="server" />
  <select id="cmbSchType" runat="server"><option value="D">Daily</option><option value="W">Weekdays</option><option value="I">Interval</option></select>
  <label><input type="checkbox" id="chkWDay01" runat="server" />Sun</label><label><input type="checkbox" id="chkWDay02" runat="server" />Mon</label>
  <label><input type="checkbox" id="chkWDay03" runat="server" />Tue</label><label><input type="checkbox" id="chkWDay04" runat="server" />Wed</label>
  <label><input type="checkbox" id="chkWDay05" runat="server" />Thu</label><label><input type="checkbox" id="chkWDay06" runat="server" />Fri</label>
  <label><input type="checkbox" id="chkWDay07" runat="server" />Sat</label><br />
  Every <input type="text" id="txtIntervalDays" runat="server" size="3" /> days, at most <input type="text" id="txtNooftimes" runat="server" size="3" /> times.
  Session <select onchange="$('#hidSession').val(this.value);"><option value=""></option>
    <asp:Repeater ID="rptSession" runat="server"><ItemTemplate><option value='<%# Eval("PSN_SLNO") %>'><%# HttpUtility.HtmlEncode(Convert.ToString(Eval("PSN_NAME"))) %></option></ItemTemplate></asp:Repeater>
  </select><input type="hidden" id="hidSession" runat="server" />
  <table>
  <asp:Repeater ID="rptProcSelection" runat="server"><ItemTemplate>
    <tr><td><input type="checkbox" id="chkProc" runat="server" /></td><td><%# HttpUtility.HtmlEncode(Convert.ToString(Eval("PDC_DESC"))) %>
      <input type="hidden" id="hidProcCode" runat="server" value='<%# Eval("pd_code") %>' /><input type="hidden" id="hidProcDesc" runat="server" value='<%# Eval("PDC_DESC") %>' /></td>
      <td><input type="text" id="txtProcRemark" runat="server" /></td></tr>
  </ItemTemplate></asp:Repeater>
  </table>
  <input type="button" id="btnGenerate" runat="server" value="Generate" onclick="changed();" />
  <input type="button" id="btnClear" runat="server" value="Clear" onclick="changed();" />
  <input type="button" class="copyall" value="Copy to all" onclick="changed(); var r = $('.schedrow').first(); $('.schedrow').each(function () { $('.hdnplist,.hdnmix', this).val($('.hdnplist', r).val()); $('.divprlist', this).html($('.divprlist', r).html()); });" />
  <table id="tblschedule">
  <asp:Repeater ID="rptr_load" runat="server"><ItemTemplate>
    <tr class="schedrow"><td class="slno"></td>
      <td><input type="text" id="txtphydate" runat="server" readonly="readonly" value='<%# Eval("PHYDATE") %>' />
        <input type="hidden" id="hdndate" class="hdndate" runat="server" value='<%# Eval("PHYDATE") %>' />
        <input type="hidden" id="hdnSessionCode" runat="server" value='<%# Eval("PSN_SLNO") %>' />
        <input type="hidden" id="hdnsaved" class="hdnsaved" runat="server" value='<%# Eval("SAVED") %>' />
        <input type="hidden" id="hdnStartDate" runat="server" value='<%# Eval("STARTDATE") %>' />
        <input type="hidden" id="hdnEnddate" runat="server" value='<%# Eval("ENDDATE") %>' />
        <input type="hidden" id="hdnplist" class="hdnplist" runat="server" /><input type="hidden" id="hdnmix" class="hdnmix" runat="server" /></td>
      <td><div id="divprlist" class="divprlist" runat="server"></div></td>
      <td><input type="button" value="Procedures" onclick="pickProcedures(this);" /></td></tr>
  </ItemTemplate></asp:Repeater>
  </table>
  <div id="divProcPicker" style="display:none;border:1px solid #888;"></div>
</fieldset>

<fieldset><legend>Requests</legend>
  <table>
  <asp:Repeater ID="rptPhysioData" runat="server"><ItemTemplate>
    <tr><td><%# Eval("PHYSIOCODE") %></td><td><%# Eval("PHY_STARTDATE", "{0:dd/MM/yyyy}") %></td><td><%# Eval("PHN_DURATION") %> days</td>
      <td><%# HttpUtility.HtmlEncode(Convert.ToString(Eval("DOC_NAME"))) %></td><td><%# HttpUtility.HtmlEncode(Convert.ToString(Eval("DIAGNOSIS"))) %></td>
      <td><input type="button" value="Details" onclick="$('#hidphyDetCode').val('<%# Eval("PHYSIOCODE") %>'); $('#btnLoadDetails').click();" />
        <input type="button" value="Load visit" onclick="$('#hdnPrevVscSlno').val('<%# Eval("VSC_SLNO") %>'); $('#btnLoaddata').click();" /></td></tr>
  </ItemTemplate></asp:Repeater>
  </table>
  <input type="button" id="btnLoadDetails" runat="server" value="Load details" style="display:none;" />
  <input type="button" id="btnLoaddata" runat="server" value="Load data" style="display:none;" />
  <input type="button" id="btnPreview" value="Preview" style="display:none;" onclick="$('#divLoadDetails').toggle();" />
  <div id="divLoadDetails" style="display:none;">
    <table>
    <asp:Repeater ID="rptr_loadDet" runat="server"><ItemTemplate>
      <tr><td><input type="text" id="txtphydate" runat="server" readonly="readonly" value='<%# Eval("PHYDATE") %>' />
        <input type="hidden" id="hdnplist" runat="server" /><input type="hidden" id="hdnmix" runat="server" /></td>
        <td><div id="divprlist" runat="server"></div></td></tr>
    </ItemTemplate></asp:Repeater>
    </table>
  </div>
  <table>
  <asp:Repeater ID="rptr_ipload" runat="server"><ItemTemplate>
    <tr><td><%# Eval("PHYSIOCODE") %></td><td><input type="text" id="txtphydate" runat="server" /></td>
      <td><input type="button" value="Load visit" onclick="$('#hdnPrevVscSlno').val('<%# Eval("VSC_SLNO") %>'); $('#btnLoaddata').click();" /></td>
      <td><asp:Repeater ID="rptr_ipschedule" runat="server"><ItemTemplate>
        <span><%# Eval("PHYDATE") %></span><input type="hidden" id="hdnresultstatus" runat="server" value='<%# Eval("PHY_RESULTSTATUS") %>' />
        <input type="hidden" id="hdnstopdate" runat="server" value='<%# Eval("PHY_STOPDATE") %>' />
      </ItemTemplate></asp:Repeater></td></tr>
  </ItemTemplate></asp:Repeater>
  </table>
</fieldset>

<input type="button" id="btSave" runat="server" value="Save" />
<input type="button" id="btnNewReq" runat="server" value="New Request" />
<input type="button" id="btnPrev" value="Previous" onclick="history.back();" />
<input type="button" id="btnSkip" value="Skip" onclick="history.back();" />
<input type="button" id="btclosers" value="Close" style="display:none;" onclick="window.close();" />
</form>
</body>
</html>

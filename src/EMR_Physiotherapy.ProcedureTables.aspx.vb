' Builds HTML fragments for a physiotherapy scheduling page through two page web methods that the
' browser calls with a dictionary of string parameters. LoadProcedure returns a pickable procedure
' list, fetched either by patient and visit or by doctor code depending on "OPIP". Each row
' carries a checkbox and hidden inputs holding the procedure code and description.
' CreateProcedureTable renders scheduled procedures for a physiotherapist and date, or rows parsed
' from a tilde-joined "mix" string, as a table with status icons, and also returns the
' tilde-joined procedure keys. Both methods pass row text through Enc and log any exception.
Imports System.Web
Imports System.Web.Services
Imports Cylaza.Mediware.CAS.Domain
Imports System.Web.UI
Partial Class EMR_Physiotherapy
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Convert.ToString turns Nothing and DBNull into an empty string before encoding, so null
    ''' database fields render as empty text instead of failing.
    ''' </summary>
    Private Shared Function Enc(ByVal value As Object) As String
        Return HttpUtility.HtmlEncode(Convert.ToString(value))
    End Function

    ''' <summary>
    ''' Reads the keys "OPIP", "visitslno", "ptno" and "docode" with the dictionary indexer, so a
    ''' missing key throws KeyNotFoundException, which is logged, and the method returns "".
    ''' </summary>
    <WebMethod()>
    Public Shared Function LoadProcedure(ByVal paramData As Dictionary(Of String, String)) As String
        Dim objPhysiotherapySchBLL As New PhysiotherapyScheduleBLL
        Dim str As String
        Dim strmain As String = ""
        Dim dtprevresult As New DataTable
        Dim genclass As New GenFunction
        Dim prvvno As String = ""
        Dim ptno As String = ""
        Dim docode As String = ""
        Dim slno As Integer = 0
        Try
            ' This test does not trim, but the one below does, so an "OPIP" of " IP" loads the
            ' doctor's list without the search box.
            If paramData("OPIP") = "IP" Then
                strmain &= "<div id='DivSearch' runat='server' style='background-color:rgba(180, 180, 180,0.95);'>"
                strmain &= "<input type='text' runat='server' id='txtSearchTab' style='width:50%;margin-top:1px;margin-bottom:2px;margin-left:47%;' placeholder='Search...'/>"
                strmain &= "</div>"
            End If
            strmain &= "<div id='DivContainer' runat='server' style='height:auto;'>"
            strmain &= "<table id='tblprocedurelist' class='CommonTable dataTable' width='100%' border='0' cellspacing='0'  style='width: 100%; padding:0px;margin-top:1px;' >"
            strmain &= "<tr><th style='width: 5%;'>Sl#</th><th style='width: 20%;'>Procedure</th><th style='width: 10%;'>Select</th>"
            strmain &= "<th style='display:none;'>HiidenFields</th></tr>"
            ' A blank or Nothing value compares equal to "" in VB, so the variable keeps its ""
            ' default and Trim is never called on Nothing.
            If Not paramData("visitslno") = "" Then
                prvvno = paramData("visitslno").Trim
            End If
            If Not paramData("ptno") = "" Then
                ptno = paramData("ptno").Trim
            End If
            If Not paramData("docode") = "" Then
                docode = paramData("docode").Trim
            End If
            ' Any "OPIP" other than "OP" or "IP" leaves dtprevresult as the empty table created
            ' above, so only the header and buttons are returned.
            If paramData("OPIP").Trim = "OP" Then
                dtprevresult = objPhysiotherapySchBLL.Loadprocedures(ptno, prvvno)
            ElseIf paramData("OPIP").Trim = "IP" Then
                ' Only docode is passed on this path; ptno and prvvno are read but unused.
                dtprevresult = objPhysiotherapySchBLL.Loadproceduresip(docode, "")

            End If
            If dtprevresult.Rows.Count > 0 Then

                ' slno numbers the rendered rows from 1, so three result rows show 1, 2 and 3
                ' regardless of any order or key in the data.
                For Each dr1 As DataRow In dtprevresult.Rows
                    slno = slno + 1
                    strmain &= "<tr  class='RwData'><td id='thsl' class='tblRwIndx'>" & slno & "</td>"
                    strmain &= "<td>" & Enc(dr1("PDC_DESC")) & "</td>"
                    strmain &= "<td><input type='checkbox'   runat='server' id='chkpSelect'  /></td>"
                    strmain &= "<td style='display:none;'><input type='hidden' id='hidprocode' runat='server' value='" & Enc(dr1("pd_code")) & "'/><input type='hidden' id='hidproc' runat='server' value='" & Enc(dr1("PDC_DESC")) & "'/></td>"
                    strmain &= "</tr>"
                Next
            End If
            ' The Cancel and Ok buttons are appended even when no rows came back.
            strmain &= "   <tr><td colspan='4'><input type='button' style='float:right;width:50px;' id='btncancel' value='Cancel' title='Cancel' class='NewButton' runat='server'/>"
            strmain &= "  <input type='button' style='float:right;margin-right:3px;width:50px;' id='btnaddprocedure' value='Ok' title='Add Procedure' class='NewButton proclist' /></td></tr>"
            strmain &= "</table>"
            strmain &= "</div>"
            str = strmain

        Catch ex As Exception
            ' On failure the caller receives "" instead of partial markup.
            genclass.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            str = ""
        End Try
        Return str
    End Function

    ''' <summary>
    ''' Returns an Object: normally a three-slot array with markup in slot 0 and joined keys in slot
    ''' 1, but the string "" after an exception. Callers have to handle both shapes.
    ''' </summary>
    <WebMethod()>
    Public Shared Function CreateProcedureTable(ByVal paramData As Dictionary(Of String, String))
        Dim objPhysiotherapySchBLL As New PhysiotherapyScheduleBLL
        Dim strmain As String = ""
        Dim dtprevresult As New DataTable
        Dim genclass As New GenFunction
        Dim procdate As DateTime
        Dim physiocode As String = ""
        Dim nm As String = ""
        Dim str1 As Object
        Dim slno As Integer = 0
        Dim blnskip As Boolean = False
        Dim str As Object()
        ' New Object(2) gives indexes 0 to 2. Only 0 and 1 are filled, and if the date check below
        ' fails, all three stay Nothing.
        str = New Object(2) {}

        Try
            If Not paramData("pcode") = "" Then
                physiocode = paramData("pcode").Trim
            End If
            ' Nothing is built unless ConvertToDate reports success for "pdate" with the
            ' dd/MM/yyyy pattern.
            If genclass.ConvertToDate(paramData("pdate"), procdate, "dd/MM/yyyy") Then
                ' "OP" and "IP" make the identical getprevprocedures call. Any other "type" builds
                ' the rows from "mix" instead of the database.
                If paramData("type") = "OP" Then
                    dtprevresult = objPhysiotherapySchBLL.getprevprocedures(physiocode, procdate, "")
                ElseIf paramData("type") = "IP" Then
                    dtprevresult = objPhysiotherapySchBLL.getprevprocedures(physiocode, procdate, "")
                Else
                    ' DataRow lookups by name ignore case, so these lower-case columns satisfy
                    ' reads such as dr1("PDC_DESC") and dr1("PD_CODE") below.
                    dtprevresult.Columns.Add("physiotherapy_procedure")
                    dtprevresult.Columns.Add("pdc_desc")
                    dtprevresult.Columns.Add("pd_code")
                    dtprevresult.Columns.Add("phy_remarks")
                    dtprevresult.Columns.Add("PHY_RESULTSTATUS")
                    dtprevresult.Columns.Add("PHY_STOPDATE")
                    dtprevresult.Columns.Add("PHY_CONTINUEDATE")
                    ' A missing "mix" key throws in the indexer, and a Nothing value throws on
                    ' TrimStart. Either way the exception is logged and "" is returned.
                    Dim mix As String = paramData("mix")
                    Dim data() As String
                    ' Stripping the outer tildes keeps Split from producing empty first and last
                    ' fields: "~P1~r1~D1~" becomes "P1~r1~D1", which splits into 3 fields. An
                    ' empty mix still splits into one field and fails on data(x + 1).
                    mix = mix.TrimStart("~")
                    mix = mix.TrimEnd("~")
                    data = mix.Split("~")
                    Dim drmix As DataRow
                    ' Each procedure takes three consecutive fields: code, remarks and description.
                    ' "P1~r1~D1~P2~r2~D2" gives 6 fields and rows at x = 0 and 3. A count that is
                    ' not a multiple of three throws IndexOutOfRangeException on data(x + 1) or
                    ' data(x + 2), and the whole call returns "".
                    For x As Integer = 0 To data.Length - 1 Step 3
                        drmix = dtprevresult.NewRow
                        ' The key joins code and remarks, so "P1", "r1" gives "P1~r1". These keys
                        ' are later concatenated into slot 1.
                        drmix("physiotherapy_procedure") = data(x) & "~" & data(x + 1)
                        drmix("pd_code") = data(x)
                        drmix("phy_remarks") = data(x + 1)
                        drmix("pdc_desc") = data(x + 2)
                        ' Status "P" matches none of the "Y", "C" or "N" branches, so parsed rows
                        ' take the final Else branch. That also means the PRC_CANCEL and
                        ' ResultEntered columns, which this table lacks, are never read.
                        drmix("PHY_RESULTSTATUS") = "P"
                        drmix("PHY_STOPDATE") = System.DBNull.Value
                        drmix("PHY_CONTINUEDATE") = System.DBNull.Value
                        dtprevresult.Rows.Add(drmix)
                        dtprevresult.AcceptChanges()
                    Next
                End If
                If dtprevresult.Rows.Count > 0 Then
                    strmain = "<table id='temptable' runat='server' cellspacing='0' cellpadding='0' class='temp' style='width:100%;'>"
                    For Each dr1 As DataRow In dtprevresult.Rows
                        ' A row whose code is "." discards all markup built so far and stops the
                        ' loop. The closing tag is then skipped, so slot 0 is "". Keys from
                        ' earlier rows stay in nm: rows "A~r", "." give slot 1 "A~r".
                        If dr1("PD_CODE").ToString.Trim = "." Then
                            strmain = ""
                            blnskip = True
                            Exit For
                        End If
                        ' The checks are ordered. Within status "Y", a PRC_CANCEL of "Y" is
                        ' tested before ResultEntered, then a continue date. Only after that come
                        ' stopped ("C" with a stop date), continued ("N" with a continue date),
                        ' plain "N", and everything else.
                        If dr1("PHY_RESULTSTATUS") = "Y" Then

                            ' PRC_CANCEL and ResultEntered are read only for status "Y" rows, so
                            ' the table from getprevprocedures must have those columns. Otherwise
                            ' DataRow throws, and the whole call returns "".
                            If Not IsDBNull(dr1("PRC_CANCEL")) AndAlso dr1("PRC_CANCEL") = "Y" Then
                                ' Cancelled and result-entered rows render the remark box
                                ' disabled; every other branch leaves it editable. Apostrophes are
                                ' removed from remarks before encoding.
                                strmain = strmain & "<tr><td style='width:40%;'>" & Enc(dr1("PDC_DESC")) & "<input type='hidden' id='hiddesc' value='" & Enc(dr1("PDC_DESC")) & "'/><input type='hidden' id='hidcode' runat='server' value='" & Enc(dr1("PD_CODE")) & "'/></td><td style='width:50%;'><input type='text' runat='server' maxlength='250' disabled id='txtproremark' value='" & Enc(dr1("phy_remarks").ToString.Replace("'", "")) & "'/></td>"
                                strmain &= "<td><div id='deldiv'><img id='imgcancelled' src='../img/Rejected.png' alt='Result entered' title='Result Cancelled'></div></td>"
                            ElseIf Not IsDBNull(dr1("ResultEntered")) Then
                                strmain = strmain & "<tr><td style='width:40%;'>" & Enc(dr1("PDC_DESC")) & "<input type='hidden' id='hiddesc' value='" & Enc(dr1("PDC_DESC")) & "'/><input type='hidden' id='hidcode' runat='server' value='" & Enc(dr1("PD_CODE")) & "'/></td><td style='width:50%;'><input type='text' runat='server' maxlength='250' disabled id='txtproremark' value='" & Enc(dr1("phy_remarks").ToString.Replace("'", "")) & "'/></td>"
                                strmain &= "<td><div id='deldiv'><img id='imgcompleted' src='../img/ConfirmGreen.png' alt='Result entered' title='Result entered'></div></td>"
                            ElseIf (IsDBNull(dr1("ResultEntered")) And Not IsDBNull(dr1("PHY_CONTINUEDATE"))) Then
                                strmain = strmain & "<tr><td style='width:40%;'>" & Enc(dr1("PDC_DESC")) & "<input type='hidden' id='hiddesc' value='" & Enc(dr1("PDC_DESC")) & "'/><input type='hidden' id='hidcode' runat='server' value='" & Enc(dr1("PD_CODE")) & "'/></td><td style='width:50%;'><input type='text' runat='server' maxlength='250' id='txtproremark' value='" & Enc(dr1("phy_remarks").ToString.Replace("'", "")) & "'/></td>"
                                strmain &= "<td><div id='deldiv'><img id='imgcontinued' src='../img/continue.png' alt='Continued schedule' title='Continued schedule' runat='server' style='height:15px;width:15px;'></div></td>"
                            Else
                                strmain = strmain & "<tr><td style='width:40%;'>" & Enc(dr1("PDC_DESC")) & "<input type='hidden' id='hiddesc' value='" & Enc(dr1("PDC_DESC")) & "'/><input type='hidden' id='hidcode' runat='server' value='" & Enc(dr1("PD_CODE")) & "'/></td><td style='width:50%;'><input type='text' runat='server' maxlength='250' id='txtproremark' value='" & Enc(dr1("phy_remarks").ToString.Replace("'", "")) & "'/></td>"
                                strmain &= "<td style='width:10%;'></td>"
                            End If

                        ElseIf Not IsDBNull(dr1("PHY_STOPDATE")) And dr1("PHY_RESULTSTATUS") = "C" Then
                            strmain = strmain & "<tr><td style='width:40%;'>" & Enc(dr1("PDC_DESC")) & "<input type='hidden' id='hiddesc' value='" & Enc(dr1("PDC_DESC")) & "'/><input type='hidden' id='hidcode' runat='server' value='" & Enc(dr1("PD_CODE")) & "'/></td>"
                            strmain = strmain & "<td style='width:50%;'><input type='text' runat='server' maxlength='250' id='txtproremark' value='" & Enc(dr1("phy_remarks").ToString.Replace("'", "")) & "'/></td>"
                            strmain &= "<td  style='width:10%;'><div id='deldiv'><img id='imgstopped' src='../img/stopprocess.png' alt='Stopped schedule' title='Stopped schedule' runat='server'></div></td>"
                        ElseIf Not IsDBNull(dr1("PHY_CONTINUEDATE")) And dr1("PHY_RESULTSTATUS") = "N" Then
                            strmain = strmain & "<tr><td style='width:40%;'>" & Enc(dr1("PDC_DESC")) & "<input type='hidden' id='hiddesc' value='" & Enc(dr1("PDC_DESC")) & "'/><input type='hidden' id='hidcode' runat='server' value='" & Enc(dr1("PD_CODE")) & "'/></td>"
                            strmain = strmain & "<td style='width:50%;'><input type='text' runat='server' maxlength='250' id='txtproremark' value='" & Enc(dr1("phy_remarks").ToString.Replace("'", "")) & "'/></td>"
                            strmain &= "<td  style='width:10%;'><div id='deldiv'><img id='imgcontinued' src='../img/continue.png' alt='Continued schedule' title='Continued schedule' runat='server' style='height:15px;width:15px;'></div></td>"
                        ElseIf dr1("PHY_RESULTSTATUS") = "N" Then

                            strmain = strmain & "<tr><td style='width:40%;'>" & Enc(dr1("PDC_DESC")) & "<input type='hidden' id='hiddesc' value='" & Enc(dr1("PDC_DESC")) & "'/><input type='hidden' id='hidcode' runat='server' value='" & Enc(dr1("PD_CODE")) & "'/></td>"
                            strmain = strmain & "<td style='width:50%;'><input type='text' runat='server' maxlength='250' id='txtproremark' value='" & Enc(dr1("phy_remarks").ToString.Replace("'", "")) & "'/></td>"
                            ' Plain "N" rows get an extra empty fourth cell that the other
                            ' branches do not add.
                            strmain &= "<td  style='width:10%;'><div id='deldiv' style=''><img id='imgdel' src='../Img/Clear.png' alt='Delete' title='Delete' ></div></td><td style='width:10%;'></td>"
                        Else
                            strmain = strmain & "<tr><td style='width:40%;'>" & Enc(dr1("PDC_DESC")) & "<input type='hidden' id='hiddesc' value='" & Enc(dr1("PDC_DESC")) & "'/><input type='hidden' id='hidcode' runat='server' value='" & Enc(dr1("PD_CODE")) & "'/></td>"
                            strmain = strmain & "<td style='width:50%;'><input type='text' runat='server' maxlength='250' id='txtproremark' value='" & Enc(dr1("phy_remarks").ToString.Replace("'", "")) & "'/></td>"
                            strmain &= "<td  style='width:10%;'><div id='deldiv'><img id='imgdel' src='../Img/Clear.png' alt='Delete' title='Delete'></div></td>"
                        End If
                        strmain &= "</tr>"
                        ' Keys are appended only for rows that reach this point, each followed by
                        ' "~".
                        nm = nm & dr1("PHYSIOTHERAPY_PROCEDURE") & "~"
                    Next
                End If
                ' When the "." row emptied the markup, no orphan closing tag is appended.
                If Not blnskip Then
                    strmain = strmain & "</table>"
                End If
                ' Removes the trailing separator: "A~r1~B~r2~" becomes "A~r1~B~r2".
                nm = nm.TrimEnd("~")
                str(0) = strmain
                str(1) = nm
            End If

            str1 = str
        Catch ex As Exception
            ' Returning "" instead of the array is the only failure signal the caller gets; the
            ' details go only to the log.
            genclass.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            str1 = ""
        End Try
        Return str1
    End Function


End Class

' The hospital's own records the page reads: physiotherapists, consultations and their
' diagnoses, patients' ages, admissions and holidays.
Namespace Cylaza.Mediware.CAS.Domain
    Public Class PhysiotherapyBLL
        ''' <summary>The physiotherapists; a non-empty code or name narrows the list.</summary>
        Public Function PhysioTherapyDoctors(ByVal code As String, ByVal name As String) As DataTable
            ' A null code or name becomes "", which makes the matching "= ''" test true and drops
            ' that filter. A name matches as a substring, so "an" finds every name containing it.
            Return DataAccess.Query("SELECT DO_CODE, DOC_NAME FROM DOCTOR WHERE DOC_PHYSIO = 'Y' AND (@p0 = '' OR DO_CODE = @p0) " &
                                    "AND (@p1 = '' OR DOC_NAME LIKE '%' || @p1 || '%') ORDER BY DOC_NAME", If(code, ""), If(name, ""))
        End Function
    End Class

    Public Class DiagnosisBLL
        ''' <summary>The patient's consultation diagnoses; opnKey 0 means every consultation.</summary>
        Public Function LoadDiagnosis(ByVal ptNo As String, ByVal opnKey As Long, ByVal filter1 As String, ByVal filter2 As String) As DataTable
            ' Only ptNo and opnKey are bound. An opnKey of 0 satisfies @p1 = 0 and keeps all of
            ' the patient's consultations.
            Return DataAccess.Query("SELECT d.OPN_KEY, d.ICD_CODE, d.ICD_DESC, d.ICD_LEVEL FROM OP_DIAGNOSIS d JOIN OP_CONSULT c ON c.OPN_KEY = d.OPN_KEY " &
                                    "WHERE c.OPN_PTNO = @p0 AND (@p1 = 0 OR d.OPN_KEY = @p1)", ptNo, opnKey)
        End Function
    End Class

    Public Class OpConsultBLL
        ''' <summary>The doctor's consultation of that visit; OpnKey 0 when there is none.</summary>
        Public Function GetOpConsultation(ByVal visitNo As String, ByVal ptNo As String, ByVal doCode As String, ByVal flag As String) As OpConsultDto
            Dim dto As New OpConsultDto
            ' When several consultations match, ordering by key with LIMIT 1 takes the lowest
            ' OPN_KEY.
            Dim dt As DataTable = DataAccess.Query("SELECT OPN_KEY, OPN_VISITDATE FROM OP_CONSULT WHERE OPN_VISITNO = @p0 AND OPN_PTNO = @p1 AND OPN_DOCODE = @p2 ORDER BY OPN_KEY LIMIT 1", visitNo, ptNo, doCode)
            If dt.Rows.Count > 0 Then
                ' With no matching row the fields keep their defaults: OpnKey 0 and the strings
                ' Nothing.
                dto.OpnKey = dt.Rows(0)("OPN_KEY")
                dto.VisitSlNo = visitNo
                dto.PatientNo = ptNo
                dto.DoctorCode = doCode
                ' A null visit date leaves VisitDate at Date.MinValue.
                If Not IsDBNull(dt.Rows(0)("OPN_VISITDATE")) Then dto.VisitDate = dt.Rows(0)("OPN_VISITDATE")
            End If
            Return dto
        End Function
    End Class

    Public Class ReferenceBLL
        Public Function GetPatAge(ByVal ptNo As String) As DataTable
            Return DataAccess.Query("SELECT PTN_DAYAGE, PTN_MONTHAGE, PTN_YEARAGE FROM PATIENT WHERE PT_NO = @p0", ptNo)
        End Function
    End Class

    Public Class IPConsultBLL
        Public Function Get_IPAdmissDetails(ByVal ipNo As String) As DataTable
            Return DataAccess.Query("SELECT IP_NO, PT_NO, IPD_DATE FROM ADMISSION WHERE IP_NO = @p0", ipNo)
        End Function
    End Class

    Public Class AppointmentBLL
        Public Function GetHospitalHolidays(ByVal hoCode As String) As DataTable
            ' Page_Load searches these rows for the start date to decide whether it is a holiday.
            Return DataAccess.Query("SELECT HOD_DATE FROM HOLIDAY WHERE HO_CODE = @p0", hoCode)
        End Function
    End Class
End Namespace

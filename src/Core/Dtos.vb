Namespace Cylaza.Mediware.CAS.Core
    ''' <summary>
    ''' Carries one outpatient consultation between two methods. OpConsultBLL.GetOpConsultation
    ''' fills only the key, visit, patient, doctor and visit date. PhysiotherapyInsert writes every
    ''' field except OpnKey into OP_CONSULT, and it does so only for modules WE and WI.
    ''' </summary>
    Public Class OpConsultDto
        Public Property OpnKey As Long
        Public Property DoctorCode As String
        Public Property VisitSlNo As String
        Public Property PatientNo As String
        Public Property VisitDate As Date
        Public Property UserCode As String
        Public Property MultiHospitalCode As String
        Public Property DayAge As Integer
        Public Property MonthAge As Integer
        Public Property YearAge As Integer
        Public Property CvSlno As String
        Public Property TrSlno As String
    End Class

    ''' <summary>
    ''' Carries one physiotherapy request to PhysiotherapyInsert and PhysiotherapyUpdate. On insert,
    ''' a VisitDate or AdmissionDate left at Date.MinValue is stored as null. On update,
    ''' PhysioTherapyCode picks the row that is rewritten.
    ''' </summary>
    Public Class PhysiotherapyScheduleDto
        Public Property Treatment As String
        Public Property PhysioStartDate As Date
        Public Property PhysioEndDate As Date
        Public Property phyduration As Integer
        Public Property PhysioDoCode As String
        Public Property UserCode As String
        Public Property DocCode As String
        Public Property PtNo As String
        Public Property VisitSlno As String
        Public Property VisitDate As Date
        Public Property PatientType As String
        Public Property IpNo As String
        Public Property AdmissionDate As Date
        Public Property PhysioTherapyCode As Long
        Public Property cvslo As String
        Public Property Status As String
        Public Property autogenschedule As String
        Public Property psnslno As Integer
        Public Property ReqStatus As String
        Public Property PhyResultStatus As String
        Public Property reffrom As String
        Public Property refdocode As String
        Public Property DiagnosisDescript As String
        Public Property reschedulereqdoccode As String
        Public Property rescheduledoccode As String
    End Class

    ''' <summary>
    ''' One diagnosis saved against a request in PHY_REQUEST_DIAGNOSIS, in the order of the list
    ''' passed to SaveRows.
    ''' </summary>
    Public Class PhysiotherapyScheduleDiagnosisDto
        Public Property diagcode As String
        Public Property diagdesc As String
        Public Property diagremark As String
    End Class

    ''' <summary>
    ''' One schedule row of a request. phydate is stored by day only, psn_slno is the session, and
    ''' times goes to PHY_TIMES.
    ''' </summary>
    Public Class PhysiotherapyprocedureDto
        Public Property pd_code As String
        Public Property ph_remark As String
        Public Property phydate As Date
        Public Property times As Integer
        Public Property psn_slno As Integer
    End Class
End Namespace

''' <summary>The rows one test needs, each under its own keys.</summary>
Public Class OpVisit
    ''' <summary>
    ''' Field initializers run before the constructor body, so every key exists when New inserts the
    ''' rows. The random keys keep tests apart in the shared database.
    ''' </summary>
    Public ReadOnly PtNo As String = Site.NewKey("P")
    Public ReadOnly DoCode As String = Site.NewKey("D")
    Public ReadOnly OpnKey As Long = CLng(Site.Scalar("SELECT (random() * 1e12)::bigint"))
    Public ReadOnly VisitNo As String = Site.NewKey("V")

    ''' <summary>A patient, a doctor with his settings and one outpatient visit on 01/12/2026.</summary>
    Public Sub New(Optional ByVal patientName As String = "john smith")
        ' The name is stored in lower case, and pages are expected to show it title-cased.
        Site.Sql("INSERT INTO PATIENT (PT_NO, PTC_PTNAME, PTC_LOADD1, PTC_LOADD2, PTC_SEX, PTD_DOB, PTC_DESC, PTD_DATE) VALUES (@p0, @p1, '1 Elm', 'Springfield', 'F', '1980-05-01', 'General', '2020-01-01')", PtNo, patientName)
        Site.Sql("INSERT INTO DOCTOR (DO_CODE, SALUTATION, DOC_NAME, DOC_QUAL, DEPT_NAME, SPECIALITY, DOC_REGNO) VALUES (@p0, 'Dr.', 'alice brown', 'MBBS', 'medicine', 'Cardiology', 'REG-77')", DoCode)
        Site.Sql("INSERT INTO DOCTOR_SETTINGS (DO_CODE) VALUES (@p0)", DoCode)
        Site.Sql("INSERT INTO OP_CONSULT (OPN_KEY, PT_NO, VISIT_NO, DoctorCode, VisitDateTime) VALUES (@p0, @p1, @p2, @p3, '2026-12-01 10:00')", OpnKey, PtNo, VisitNo, DoCode)
    End Sub

    Public Function Url(Optional ByVal extra As String = "") As String
        ' VisitDate matches the day of the consult row. extra is appended as it is, so it must
        ' start with '&'.
        Return "/EMR/TeatmentSummaryPrint.aspx?PT_NO=" & PtNo & "&opn_key=" & OpnKey & "&DoCode=" & DoCode & "&VisitDate=01/12/2026&VisitNo=" & VisitNo & extra
    End Function
End Class

''' <summary>A patient admitted under a doctor, with the admission's consultation on 02/12/2026.</summary>
Public Class IpAdmission
    ''' <summary>
    ''' Building the admission first builds a whole outpatient visit. The admission's OpnKey is
    ''' separate from Visit.OpnKey and keys its own IP_CONSULT row.
    ''' </summary>
    Public ReadOnly Visit As New OpVisit("mary jones")
    Public ReadOnly IpNo As String = Site.NewKey("IP")
    Public ReadOnly OpnKey As Long = CLng(Site.Scalar("SELECT (random() * 1e12)::bigint"))

    Public Sub New()
        Site.Sql("INSERT INTO ADMISSION VALUES (@p0, @p1, '2026-12-01 08:00', 'B-12', @p0)", IpNo, Visit.PtNo)
        Site.Sql("INSERT INTO IP_CONSULT (OPN_KEY, PT_NO, IP_NO, DO_CODE, VisitDate, IPOthrDiagnosis, IPOthrAdvice) VALUES (@p0, @p1, @p2, @p3, '2026-12-02 09:00', 'suspected sepsis', 'keep nil by mouth')", OpnKey, Visit.PtNo, IpNo, Visit.DoCode)
    End Sub

    Public Function Url(Optional ByVal extra As String = "") As String
        ' Tests edit this URL as text, e.g. by replacing '&printfrom=IP', so the exact parameter
        ' text matters to them.
        Return "/EMR/TeatmentSummaryPrint.aspx?Mode=IP&PT_NO=" & Visit.PtNo & "&IpNo=" & IpNo & "&opn_key=" & OpnKey & "&DoCode=" & Visit.DoCode & "&printfrom=IP" & extra
    End Function
End Class

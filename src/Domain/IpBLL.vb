Imports System.Web.UI.HtmlControls

Namespace Cylaza.Sysatro.CAS.Domain

    Public Class IPConsultBLL
        Inherits BLLBase

        Public Function GetIPConsultation(ByVal opnKey As Object) As IPConsultDto
            ' Key turns opnKey into a Long, so "" or Nothing looks up key 0; when no row matches,
            ' a default DTO comes back.
            Return Db.GetDto(Of IPConsultDto)("SELECT A.*, A.OPN_KEY AS OpnKey, A.PT_NO AS PatientNo, A.IP_NO AS VisitSlNo, A.DO_CODE AS DoctorCode FROM IP_CONSULT A WHERE A.OPN_KEY = @p0", Key(opnKey))
        End Function
    End Class

    Public Class InPatientBLL
        Inherits BLLBase

        Public Function GetPatientAdmissonsListForPrint(ByVal ptNo As String, ByVal a As String) As DataTable
            ' Returns the patient's admissions, oldest first.
            Return Query("SELECT A.* FROM ADMISSION A WHERE A.PT_NO = @p0 ORDER BY A.AdmitDate", ptNo & "")
        End Function

        Public Function GetPatientDataForAdmissionPrint(ByVal ipNo As String) As DataTable
            ' The three age parts are measured at the admission date and are not totals: a patient
            ' admitted 2 years, 3 months and 10 days after birth gets 2, 3 and 10.
            Return Query("SELECT A.*, P.PTC_PTNAME AS PatientName, P.PTC_SEX, P.PTD_DOB, date_part('year', age(A.AdmitDate, P.PTD_DOB))::int AS ptn_YearAge, " &
                "date_part('month', age(A.AdmitDate, P.PTD_DOB))::int AS ptn_MonthAge, date_part('day', age(A.AdmitDate, P.PTD_DOB))::int AS ptn_Dayage " &
                "FROM ADMISSION A JOIN PATIENT P ON P.PT_NO = A.PT_NO WHERE A.IP_NO = @p0", ipNo & "")
        End Function

        Public Function GetInPatientInfo(ByVal ipNo As String) As DataTable
            ' concat_ws skips NULL parts, so a missing second address line yields just the first
            ' line, without a trailing ", ".
            Return Query("SELECT A.*, concat_ws(', ', P.PTC_LOADD1, P.PTC_LOADD2) AS address1, concat_ws(', ', P.PTC_LOADD3, P.PTC_LOADD4) AS address2 " &
                "FROM ADMISSION A JOIN PATIENT P ON P.PT_NO = A.PT_NO WHERE A.IP_NO = @p0", ipNo & "")
        End Function
    End Class

    Public Class IpDiagnosisBLL
        Inherits BLLBase

        Public Function LoadDiagnosis(ByVal ptNo As String, ByVal opnKey As Long, ByVal a As Object, ByVal b As String, ByVal c As String, ByVal order As String) As DataTable
            ' Rows of the consultation come back ordered by ICD_LEVEL.
            Return Query("SELECT A.* FROM DIAGNOSIS A WHERE A.PT_NO = @p0 AND A.OPN_KEY = @p1 ORDER BY A.ICD_LEVEL", ptNo & "", opnKey)
        End Function
    End Class

    Public Class EMRIPDynamicPageDisplayBLL
        Inherits BLLBase

        ''' <summary>The admission's dynamic pages of the day, in one div.</summary>
        Public Function GetHTMLDataForDynamicDisplay(ByVal ipNo As String, ByVal hospitalCode As String, ByVal day As DateTime, ByVal userCode As String, ByVal ptNo As String, ByVal a As String, ByVal b As String, ByVal c As String) As HtmlGenericControl
            Dim div As New HtmlGenericControl("div")
            ' Only the date part of day is compared, so any time of that day selects the same
            ' pages, taken in time order.
            For Each row As DataRow In Query("SELECT A.* FROM DYNAMIC_PAGE A WHERE A.IP_NO = @p0 AND A.DPD_DATE::date = @p1::date ORDER BY A.DPD_DATE", ipNo & "", day).Rows
                ' Each page's stored HTML is appended as is; a NULL adds nothing.
                div.InnerHtml &= row("DPC_HTML").ToString()
            Next
            Return div
        End Function
    End Class

    Public Class EMRIPDynamicPageGenerationBLL
        Inherits BLLBase

        ''' <summary>The patient's saved dynamic forms of the admission (of the day, when one is given).</summary>
        Public Function GetEdnTypeofSavedData(ByVal ptNo As String, ByVal a As String, ByVal b As String, ByVal loginCode As String, ByVal ipNo As String, ByVal action As String, ByVal day As Date, ByVal c As String, ByVal opip As String, ByVal d As String, ByVal e As String) As DataTable
            ' When day is sent as 0001-01-01 (Date.MinValue) the day test is true for every row,
            ' so the admission's forms from all days come back.
            Return Query("SELECT A.* FROM EDN_SAVED A WHERE A.PT_NO = @p0 AND A.IP_NO = @p1 AND (@p2 = '0001-01-01'::date OR A.EDD_DATE::date = @p2::date) ORDER BY A.EDD_DATE", ptNo & "", ipNo & "", day)
        End Function

        Public Function LoadHTMLForDynamicPagePrint(ByVal dto As EMRIPDynamicPageGenerationDto, ByVal a As Object, ByVal b As Boolean, ByVal c As String) As String
            Dim html As String = ""
            For Each row As DataRow In Query("SELECT A.EDC_HTML FROM EDN_SAVED A WHERE A.PT_NO = @p0 AND A.IP_NO = @p1 AND A.EDN_TYPE = @p2 AND COALESCE(A.ICN_SLNO::text, '') = @p3", dto.PtNo, dto.IpNo, dto.EdnType, dto.IcnSlno).Rows
                ' The stored HTML of every matching form is joined without separators.
                html &= row(0).ToString()
            Next
            Return html
        End Function
    End Class

    Public Class IpPatientRoundsBLL
        Inherits BLLBase

        ''' <summary>Doctor's rounds notes: "A" the admission notes of the IP number, "S" every note of the consultation.</summary>
        Public Function GetRoundsofDoctor(ByVal opnKey As String, ByVal ptNo As String, ByVal n As Integer, ByVal mode As String, ByVal ipNo As String) As DataTable
            ' Mode "A" returns the admission notes of the IP number, and "S" returns every note of
            ' the consultation key. Any other mode, including Nothing sent as NULL, matches no
            ' row.
            Return Query("SELECT A.*, D.DOC_NAME FROM ROUNDS A LEFT JOIN DOCTOR D ON D.DO_CODE = A.DO_CODE WHERE A.PT_NO = @p0 " &
                "AND ((@p1 = 'A' AND A.IRC_NOTETYPE = 'A' AND A.IP_NO = @p2) OR (@p1 = 'S' AND A.OPN_KEY = @p3)) ORDER BY A.IRD_ROUNDSDATE", ptNo & "", mode, ipNo & "", Key(opnKey))
        End Function
    End Class

    Public Class TheaterBLL
        Inherits BLLBase

        Public Function GetMasterData(ByVal ipNo As String, ByVal ptNo As String, ByVal a As String, ByVal b As String, ByVal c As String) As DataTable
            ' A request is returned only when both the IP number and the patient number match.
            Return Query("SELECT A.* FROM SURGERY_REQUEST A WHERE A.IP_NO = @p0 AND A.PT_NO = @p1 ORDER BY A.SurgeryDate", ipNo & "", ptNo & "")
        End Function
    End Class

    Public Class IPMedicineRequestBLL
        Inherits BLLBase

        Public Function GetMedicineRequest(ByVal opnKey As Long, ByVal a As String, ByVal b As Boolean) As DataTable
            ' VON_SLNO IS NULL leaves out medicine lines that belong to a verbal order;
            ' LoadPrescription fetches those by their VON_SLNO.
            Return Query("SELECT A.*, D.DOC_NAME AS docname, U.USC_NAME AS username FROM IP_MEDICINE_REQUEST A LEFT JOIN DOCTOR D ON D.DO_CODE = A.DO_CODE " &
                "LEFT JOIN USERS U ON U.US_CODE = A.US_CODE WHERE A.OPN_KEY = @p0 AND A.VON_SLNO IS NULL ORDER BY A.REQDATE", opnKey)
        End Function

        Public Function GetApprovedPrescriptions(ByVal opnKey As Long) As DataTable
            Return Query("SELECT A.* FROM PRESC_APPROVAL A WHERE A.OPN_KEY = @p0 ORDER BY A.EDT_DATE", opnKey)
        End Function
    End Class

    Public Class IPPrescriptionBLL
        Inherits BLLBase

        ''' <summary>Multiple frequencies; read by position: 3 period, 5 period type, 7 frequency; the dose by name.</summary>
        Public Function LoadMultiDosage(ByVal opnKey As Long, ByVal a As String) As DataTable
            ' The SELECT list fixes column positions: 3 is PERIOD, 5 PERIODTYPEDESC and 7
            ' FREQUENCY. Inserting or reordering columns would shift the positions callers read.
            Return Query("SELECT A.OPN_KEY, A.ITEMCODE, A.MDD_SLNO, A.PERIOD, A.VSNORDER, A.PERIODTYPEDESC, A.REMARKS, A.FREQUENCY, A.DOSE FROM MULTI_DOSAGE A WHERE A.OPN_KEY = @p0 ORDER BY A.MDD_SLNO", opnKey)
        End Function

        ''' <summary>The medicines of a verbal order.</summary>
        Public Function LoadPrescription(ByVal opnKey As Long, ByVal ipNo As String, ByVal a As String, ByVal b As String, ByVal vonSlno As Long, ByVal c As String, ByVal d As String) As DataTable
            Return Query("SELECT A.* FROM IP_MEDICINE_REQUEST A WHERE A.IP_NO = @p0 AND A.VON_SLNO = @p1 ORDER BY A.REQDATE", ipNo & "", vonSlno)
        End Function
    End Class

    Public Class IPInvestigationBLL
        Inherits BLLBase

        ''' <summary>
        ''' REQ_DATE becomes 12-hour text, so 14:05:09 reads "02:05:09 PM". The trailing space lets
        ''' each method append its WHERE clause directly.
        ''' </summary>
        Private Const Columns As String = "SELECT A.*, to_char(A.REQ_DATE, 'DD/MM/YYYY HH12:MI:SS AM') AS ReqDate, D.DOC_NAME AS DocName, U.USC_NAME AS UserName FROM INVESTIGATION A " &
            "LEFT JOIN DOCTOR D ON D.DO_CODE = A.DO_CODE LEFT JOIN USERS U ON U.US_CODE = A.US_CODE "

        Public Function LoadInvestigations(ByVal opnKey As Long, ByVal a As Object, ByVal b As Object, ByVal c As Object, ByVal d As Object, ByVal doCode As String) As DataTable
            ' Returns the consultation's own investigations, leaving out those of verbal orders.
            Return Query(Columns & "WHERE A.OPN_KEY = @p0 AND A.VON_SLNO IS NULL ORDER BY A.INV_SLNO", opnKey)
        End Function

        Public Function LoadInvestigationsForVerbalOrder(ByVal vonSlno As Long, ByVal ipNo As String, ByVal a As String) As DataTable
            ' Returns the investigations of a single verbal order within the admission.
            Return Query(Columns & "WHERE A.VON_SLNO = @p0 AND A.IP_NO = @p1 ORDER BY A.INV_SLNO", vonSlno, ipNo & "")
        End Function
    End Class

    Public Class IPVitalSignsBLL
        Inherits BLLBase

        Public Function GetIPPatientVitals(ByVal ipNo As String, ByVal day As Date, ByVal a As String) As DataTable
            ' Matches on the calendar day of day, ignoring its time.
            Return Query("SELECT A.* FROM IP_VITALS A WHERE A.IP_NO = @p0 AND A.VTD_DATE::date = @p1::date ORDER BY A.VTD_DATE", ipNo & "", day)
        End Function
    End Class

    Public Class IPNursingNotesBLL
        Inherits BLLBase

        Public Function GetNursingNotes(ByVal ipNo As String, ByVal day As DateTime, ByVal a As String) As DataTable
            Return Query("SELECT A.*, U.USC_NAME AS UseName FROM NURSING_NOTE A LEFT JOIN USERS U ON U.US_CODE = A.US_CODE WHERE A.IP_NO = @p0 AND A.NTD_DATE::date = @p1::date ORDER BY A.NTD_DATE", ipNo & "", day)
        End Function
    End Class

    Public Class SpecialCareInstructionsBLL
        Inherits BLLBase

        Public Function GetSpecialCareRequest(ByVal dto As SpecialCareInstructionsDto) As DataTable
            ' The date part of ScdDate selects the day, and IpNo goes in unchanged.
            Return Query("SELECT A.*, D.DOC_NAME AS DocName FROM SPECIAL_CARE A LEFT JOIN DOCTOR D ON D.DO_CODE = A.DO_CODE WHERE A.IP_NO = @p0 AND A.ScdDate::date = @p1::date", dto.IpNo, dto.ScdDate)
        End Function
    End Class

    Public Class IPVerbalOrderBLL
        Inherits BLLBase

        ''' <summary>The admission's verbal orders: all with call type "ALL", else those of the day.</summary>
        Public Function Load_VerbalOrder(ByVal doCode As String, ByVal n As Integer, ByVal ipNo As String, ByVal day As Date, ByVal callType As String) As DataTable
            ' callType & "" turns Nothing into "", which keeps the day filter; only "ALL" removes
            ' it.
            Return Query("SELECT A.*, D.DOC_NAME AS ApprDr FROM VERBAL_ORDER A LEFT JOIN DOCTOR D ON D.DO_CODE = A.APPR_DOCODE WHERE A.IP_NO = @p0 AND (@p1 = 'ALL' OR A.VOD_CALLDATE::date = @p2::date) ORDER BY A.VOD_CALLDATE", ipNo & "", callType & "", day)
        End Function

        Public Function GetPatientOutlet(ByVal ipNo As String) As String
            Dim dt As DataTable = Query("SELECT A.OUTLET_ID FROM ADMISSION A WHERE A.IP_NO = @p0", ipNo & "")
            ' Returns the first OUTLET_ID as text; no admission row or a NULL outlet gives "".
            Return If(dt.Rows.Count > 0, dt.Rows(0)(0) & "", "")
        End Function
    End Class

    Public Class NurseStationBLL
        Inherits BLLBase

        Public Function GetNurseParam(ByVal outletId As String) As NurseStationDto
            ' The outlet id usually comes from GetPatientOutlet; when no row matches, the DTO's
            ' flag stays False.
            Return Db.GetDto(Of NurseStationDto)("SELECT A.* FROM NURSE_STATION A WHERE A.OUTLET_ID = @p0", outletId)
        End Function
    End Class

End Namespace

Namespace Cylaza.Sysatro.CAS.Domain

    Public Class OpConsultBLL
        Inherits BLLBase

        ''' <summary>
        ''' Returns one consultation by its key. The ::date cast strips the time, so VisitDate
        ''' carries only the day of VisitDateTime. PT_NO and VISIT_NO are returned again under the
        ''' aliases PatientNo and VisitNo, next to the original columns that A.* brings.
        ''' </summary>
        Public Function GetOpConsultation(ByVal opnKey As Object) As OpConsultDto
            Return Db.GetDto(Of OpConsultDto)("SELECT A.*, A.VisitDateTime::date AS VisitDate, A.PT_NO AS PatientNo, A.VISIT_NO AS VisitNo FROM OP_CONSULT A WHERE A.OPN_KEY = @p0", Key(opnKey))
        End Function

        ''' <summary>The patient's outpatient visits, oldest first.</summary>
        Public Function GetOpVisits(ByVal ptNo As String, ByVal doCode As String, ByVal n As Integer) As DataTable
            ' The timestamp is aliased VisitDate without a date cast, so callers get the time as
            ' well. A Nothing patient number becomes "" through the & "" concatenation, which
            ' matches only rows whose PT_NO is empty.
            Return Query("SELECT A.OPN_KEY, A.VisitDateTime AS VisitDate FROM OP_CONSULT A WHERE A.PT_NO = @p0 ORDER BY A.VisitDateTime", ptNo & "")
        End Function
    End Class

    Public Class EMRItemBLL
        Inherits BLLBase

        ''' <summary>The visit's examination items of one COMPEXAMTYPE, or of all types when none is given.</summary>
        Public Function LoadCompExam(ByVal opnKey As String, Optional ByVal examType As String = "", Optional ByVal a As String = "", Optional ByVal b As String = "", Optional ByVal c As String = "", Optional ByVal d As String = "", Optional ByVal n As Integer = 0) As DataTable
            ' examType & "" turns Nothing into "", which takes the @p1 = '' branch and returns
            ' every type. COMPEXAMTYPE is cast to text before it is compared with the string
            ' argument, and rows come back in CEX_SLNO order.
            Return Query("SELECT A.* FROM EMR_COMPEXAM A WHERE A.OPN_KEY = @p0 AND (@p1 = '' OR A.COMPEXAMTYPE::text = @p1) ORDER BY A.CEX_SLNO", Key(opnKey), examType & "")
        End Function

        ''' <summary>
        ''' Rows are matched by patient number rather than by visit key, so items from all of the
        ''' patient's visits come back. There is no '' branch here, so an empty examType matches
        ''' only rows whose type text is empty.
        ''' </summary>
        Public Function LoadCompExamByPatientNo(ByVal opnKey As Long, ByVal ptNo As String, ByVal examType As String) As DataTable
            Return Query("SELECT A.* FROM EMR_COMPEXAM A WHERE A.PT_NO = @p0 AND A.COMPEXAMTYPE::text = @p1 ORDER BY A.CEX_SLNO", ptNo & "", examType & "")
        End Function
    End Class

    Public Class DiagnosisBLL
        Inherits BLLBase

        Public Function LoadDiagnosis(ByVal ptNo As String, ByVal opnKey As String, Optional ByVal a As String = "", Optional ByVal b As String = "") As DataTable
            ' Both the patient number and the visit key must match. With no ORDER BY, the rows
            ' come back in whatever order the database returns them.
            Return Query("SELECT A.* FROM DIAGNOSIS A WHERE A.PT_NO = @p0 AND A.OPN_KEY = @p1", ptNo & "", Key(opnKey))
        End Function
    End Class

    Public Class VitalsBLL
        Inherits BLLBase

        ''' <summary>The patient's vitals of the visit's day (of the visit number when given), latest first.</summary>
        Public Function RetrieveByVisitDate(ByVal ptNo As String, ByVal count As Integer, ByVal visitDate As Date, ByVal visitNo As String, ByVal multiVitals As String) As DataTable
            ' ENT_DATE and the bound date are both cast to date, so a reading taken at any time on
            ' that day matches. An empty or Nothing visitNo drops the visit filter. count feeds
            ' LIMIT: with eight readings that day, count 5 returns the latest five and count 0
            ' returns none.
            Return Query("SELECT A.* FROM VITALS A WHERE A.PT_NO = @p0 AND A.ENT_DATE::date = @p1::date AND (@p2 = '' OR A.VISIT_NO = @p2) ORDER BY A.ENT_DATE DESC LIMIT @p3", ptNo & "", visitDate, visitNo & "", count)
        End Function
    End Class

    Public Class InvestigationBLL
        Inherits BLLBase

        Public Function LoadInvestigations(ByVal opnKey As Long, ByVal investigationType As Integer, ByVal doCode As String, Optional ByVal a As String = "") As DataTable
            ' Rows for the consultation key, in INV_SLNO order.
            Return Query("SELECT A.* FROM INVESTIGATION A WHERE A.OPN_KEY = @p0 ORDER BY A.INV_SLNO", opnKey)
        End Function
    End Class

    Public Class GraphicalRadiologyBLL
        Inherits BLLBase

        Public Function GetSavedData(ByVal ptNo As String, ByVal visitNo As String, ByVal doCode As String) As DataTable
            ' Rows must match both the patient and the visit number; no ordering is applied.
            Return Query("SELECT A.* FROM GR_ORDER A WHERE A.PT_NO = @p0 AND A.VISIT_NO = @p1", ptNo & "", visitNo & "")
        End Function
    End Class

    Public Class PrescriptionBLL
        Inherits BLLBase

        Public Function LoadPrescription(ByVal opnKey As Long, ByVal a As String, Optional ByVal b As String = "", Optional ByVal c As String = "", Optional ByVal pendingApproval As String = "") As DataTable
            ' The consultation's prescription lines, in SLNO order.
            Return Query("SELECT A.* FROM PRESCRIPTION A WHERE A.OPN_KEY = @p0 ORDER BY A.SLNO", opnKey)
        End Function

        ''' <summary>The frequencies of multiple-frequency medicines; read by position: 3 dose, 4 period, 7 frequency, 8 period type, 12 remarks.</summary>
        Public Function LoadMultiDosage(ByVal opnKey As Long, ByVal a As String, ByVal b As String, ByVal c As String) As DataTable
            ' The column list is spelled out so that positions stay fixed. Inserting or reordering
            ' a column here shifts the positions named in the summary above and breaks any caller
            ' that reads by index.
            Return Query("SELECT A.OPN_KEY, A.ITEMCODE, A.EXTMEDCODE, A.DOSE, A.PERIOD, A.VSNORDER, A.ROUTE, A.FREQUENCY, A.PERIODTYPEDESC, A.MDD_SLNO, A.UOM, A.TIMING, A.REMARKS FROM MULTI_DOSAGE A WHERE A.OPN_KEY = @p0 ORDER BY A.MDD_SLNO", opnKey)
        End Function

        Public Function LoadERMedications(ByVal opnKey As Long) As DataTable
            ' ER medications of the consultation, ordered by EDITTIME.
            Return Query("SELECT A.* FROM ER_MEDICATION A WHERE A.OPN_KEY = @p0 ORDER BY A.EDITTIME", opnKey)
        End Function

        Public Function LoadERInfusions(ByVal opnKey As Long) As DataTable
            ' ER infusions of the consultation, ordered by ORDERDATE.
            Return Query("SELECT A.* FROM ER_INFUSION A WHERE A.OPN_KEY = @p0 ORDER BY A.ORDERDATE", opnKey)
        End Function
    End Class

    Public Class AllergiesBLL
        Inherits BLLBase

        ''' <summary>The patient's allergies: "D" drugs, "X" the other types (ALGYTYPE names the type), "" all.</summary>
        Public Function RetrieveAsDt(ByVal ptNo As String, Optional ByVal count As Integer = 50, Optional ByVal allergyType As String = "") As DataTable
            ' The CASE turns the one-letter type into a label; 'D', NULL and any letter not listed
            ' all fall to 'Drug'. "X" keeps only non-D types, and rows with a NULL type drop out
            ' because NULL <> 'D' is not true in SQL. Any filter other than "", "D" or "X", such
            ' as "E", matches no branch and returns no rows. count caps the rows, lowest ALG_SLNO
            ' first.
            Return Query("SELECT A.*, CASE A.ALLERGYTYPE WHEN 'E' THEN 'Environmental' WHEN 'F' THEN 'Food' WHEN 'P' THEN 'Plant' WHEN 'S' THEN 'Skin' WHEN 'O' THEN 'Others' ELSE 'Drug' END AS ALGYTYPE " &
                "FROM ALLERGY A WHERE A.PT_NO = @p0 AND (@p1 = '' OR (@p1 = 'D' AND A.ALLERGYTYPE = 'D') OR (@p1 = 'X' AND A.ALLERGYTYPE <> 'D')) ORDER BY A.ALG_SLNO LIMIT @p2", ptNo & "", allergyType & "", count)
        End Function
    End Class

    Public Class ReferenceBLL
        Inherits BLLBase

        Public Function GetReferenceItems(ByVal ptNo As String, ByVal doCode As String, ByVal visitDate As Date, Optional ByVal a As String = "", Optional ByVal b As String = "", Optional ByVal c As String = "") As DataTable
            ' The bound date is cast to date, so VISIT_DATE must hold that exact day. The patient
            ' and the doctor code must match too.
            Return Query("SELECT A.* FROM REFERENCE A WHERE A.PT_NO = @p0 AND A.DO_CODE = @p1 AND A.VISIT_DATE = @p2::date", ptNo & "", doCode & "", visitDate)
        End Function
    End Class

    Public Class ObservationNotesBLL
        Inherits BLLBase

        Public Function LoadObservationNotesForPrint(ByVal ptNo As String, ByVal visitNo As String) As DataTable
            ' The LEFT JOIN keeps notes whose DO_CODE has no DOCTOR row; for those, DOC_NAME comes
            ' back NULL. Notes are listed in OND_TIME order.
            Return Query("SELECT A.*, D.DOC_NAME FROM OBSERVATION_NOTE A LEFT JOIN DOCTOR D ON D.DO_CODE = A.DO_CODE WHERE A.PT_NO = @p0 AND A.VISIT_NO = @p1 ORDER BY A.OND_TIME", ptNo & "", visitNo & "")
        End Function
    End Class

    Public Class CAObservationBLL
        Inherits BLLBase

        Public Function GetDischarge(ByVal ptNo As String, ByVal visitNo As String, ByVal doCode As String) As DataTable
            ' Discharge rows must match both the patient and the visit number.
            Return Query("SELECT A.* FROM DISCHARGE A WHERE A.PT_NO = @p0 AND A.VISIT_NO = @p1", ptNo & "", visitNo & "")
        End Function
    End Class

    Public Class DialysisBLL
        Inherits BLLBase

        Public Function GetPrescriptions(ByVal opnKey As String) As DataTable
            ' The string key goes through Key before it is bound, as in the other key-based reads.
            Return Query("SELECT A.* FROM DIALYSIS_PRESCRIPTION A WHERE A.OPN_KEY = @p0", Key(opnKey))
        End Function

        Public Function GetDialysisTypes() As DataTable
            ' Returns the whole type table, unordered.
            Return Query("SELECT A.* FROM DIALYSIS_TYPE A")
        End Function

        Public Function GetPatientCommorbidities(ByVal ptNo As String) As DataTable
            ' The patient's comorbidity rows, unordered.
            Return Query("SELECT A.* FROM PATIENT_COMMORBIDITY A WHERE A.PT_NO = @p0", ptNo & "")
        End Function

        Public Function GetCommorbidities() As DataTable
            ' Returns the whole comorbidity master table, unordered.
            Return Query("SELECT A.* FROM COMMORBIDITY A")
        End Function
    End Class

End Namespace

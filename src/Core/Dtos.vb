Namespace Cylaza.Sysatro.CAS.Core

    Public Class OpConsultDto
        Public Property PatientNo As String = ""
        Public Property VisitNo As String = ""
        Public Property DoctorCode As String = ""
        Public Property VisitDateTime As Date
        Public Property VisitDate As Date
        Public Property MLC As String = ""
        Public Property MedicationHistory As String = ""
        Public Property Complaints As String = ""
        Public Property HistoryOfComplaints As String = ""
        Public Property GeneralExam As String = ""
        Public Property LocalExam As String = ""
        Public Property SpecialComments As String = ""
        Public Property HideSplComment As String = ""
        Public Property OtherDiagnosis As String = ""
        Public Property OtherAllergy As String = ""
        Public Property TreatmentSurgeryOtherReports As String = ""
        Public Property TreatmentSurgeryPlan As String = ""
        Public Property TreatmentSurgeryProcedure As String = ""
        Public Property TreatmentSurgeryObservationNotes As String = ""
        Public Property TreatmentSurgeryHandout As String = ""
        Public Property TreatmentSurgeryAnaesthesiaNotes As String = ""
        Public Property Disposal As String = ""
        Public Property DisposalTime As String = ""
        Public Property DisposalRemarks As String = ""
        Public Property OtherPrescriptionAdvices As String = ""
        Public Property PastMedicalHistory As String = ""
    End Class

    Public Class IPConsultDto
        Public Property VisitDate As Date
        Public Property DoctorCode As String = ""
        Public Property IPOthrDiagnosis As String = ""
        ''' <summary>
        ''' IPConsultBLL.GetIPConsultation fills this through ClassDbFunctions.ToDto, which matches
        ''' property names to result columns; the query aliases OPN_KEY, PT_NO, IP_NO and DO_CODE to
        ''' OpnKey, PatientNo, VisitSlNo and DoctorCode so those columns land here.
        ''' </summary>
        Public Property PatientNo As String = ""
        ''' <summary>
        ''' Filled by Convert.ChangeType, so a numeric key column converts to Long, while a value
        ''' that cannot convert throws inside ToDto.
        ''' </summary>
        Public Property OpnKey As Long
        Public Property IPOthrAdvice As String = ""
        Public Property VisitSlNo As String = ""
        Public Property IPOthrInvestigation As String = ""
    End Class

    ''' <summary>
    ''' DoctorBLL.Retrieve builds one of these per row of its doctor view. Salutation and Speciality
    ''' match the DOCTOR table's own SALUTATION and SPECIALITY columns through D.*, while the other
    ''' names come from the view's aliases.
    ''' </summary>
    Public Class DoctorDto
        Public Property Salutation As String = ""
        Public Property DocName As String = ""
        Public Property DoCode As String = ""
        Public Property DocQualification As String = ""
        Public Property DepartmentName As String = ""
        Public Property Speciality As String = ""
        Public Property DocRegNo As String = ""
        Public Property DocPhone As String = ""
    End Class

    ''' <summary>
    ''' SettingsBLL.GetHospitalSettings fills this from a single HOSPITAL_SETTINGS row; with no row
    ''' every property stays an empty string.
    ''' </summary>
    Public Class HospitalSettingsDto
        Public Property DefaultUnitOfTemp As String = ""
        Public Property FtpImagePath As String = ""
        Public Property FtpUserName As String = ""
        Public Property FtpPassword As String = ""
        Public Property EmergencyPhoneNumber As String = ""
        Public Property HospitalSlogan As String = ""
    End Class

    ''' <summary>
    ''' Filled by GetDoctorSettings through Convert.ChangeType, so the Boolean properties need
    ''' columns that convert to Boolean. A doctor with no settings row gets False for every flag and
    ''' empty strings elsewhere.
    ''' </summary>
    Public Class DoctorSettingsDto
        Public Property HidePrescriptionColumns As Boolean
        Public Property EnableTextSelection As Boolean
        Public Property DefaultDocLabel As String = ""
        ''' <summary>
        ''' These Hide flags are strings, not Booleans, and hold the column's text as stored.
        ''' </summary>
        Public Property HideTreatmentSummHospitalHead As String = ""
        Public Property HideTreatmentSummDrHead As String = ""
        Public Property DrConsultType As String = ""
        Public Property HideLabresultsInSummary As String = ""
        Public Property EnableDuplicatePrescription As Boolean
    End Class

    ''' <summary>
    ''' GetSpecialCareRequest compares only the date part of ScdDate, so any time of day selects the
    ''' same rows.
    ''' </summary>
    Public Class SpecialCareInstructionsDto
        Public Property IpNo As String = ""
        Public Property ScdDate As DateTime
    End Class

    ''' <summary>
    ''' PatientFileBLL.SaveNSCaseSheet writes each property to its own column in a fixed order.
    ''' Empty strings are stored as empty strings, not NULL, because only Nothing becomes DBNull in
    ''' GetDataTable.
    ''' </summary>
    Public Class PatientFileDto
        Public Property DocCode As String = ""
        Public Property DocumentDate As Date
        Public Property PtNo As String = ""
        Public Property PatientDescription As String = ""
        Public Property PatientFileName As String = ""
        Public Property PatientFileType As String = ""
        Public Property PatientFileSize As String = ""
        Public Property UserCode As String = ""
        Public Property IpNo As String = ""
        Public Property ftpFileName As String = ""
    End Class

    ''' <summary>
    ''' LoadHTMLForDynamicPagePrint reads PtNo, IpNo, EdnType and IcnSlno from this. An empty
    ''' IcnSlno matches rows whose ICN_SLNO is NULL, since the query compares
    ''' COALESCE(ICN_SLNO::text, '').
    ''' </summary>
    Public Class EMRIPDynamicPageGenerationDto
        Public Property EdnType As String = ""
        Public Property IpNo As String = ""
        Public Property OPIP As String = ""
        Public Property VisitSlNo As String = ""
        Public Property DoctorCode As String = ""
        Public Property PtNo As String = ""
        Public Property IcnSlno As String = ""
        Public Property DFC_SLNO As String = ""
        Public Property OpnKey As String = ""
        Public Property FormAction As String = ""
    End Class

    Public Class NurseStationDto
        ''' <summary>
        ''' NurseStationBLL.GetNurseParam fills this; when an outlet has no nurse-station row it
        ''' stays False.
        ''' </summary>
        Public Property VERBALORDEREYEWITNESS As Boolean
    End Class

    Public Class EMRItemDto
        ''' <summary>Codes of the PERIODTYPE column.</summary>
        Public Enum PeriodTypes
            ''' <summary>
            ''' The explicit values are the stored codes, so reordering or renumbering the members
            ''' would misread existing rows; for example, 4 reads as Annual.
            ''' </summary>
            Day = 1
            Week = 2
            Month = 3
            Annual = 4
            Hourly = 5
        End Enum
    End Class

    Public Class InvestigationDto
        Public Enum InvestigationType
            ''' <summary>
            ''' Because it is 0, an InvestigationType variable that has never been assigned already
            ''' equals ClinicalNote.
            ''' </summary>
            ClinicalNote = 0
        End Enum
    End Class

End Namespace

Namespace Cylaza.Sysatro.CAS.Domain

    ''' <summary>What every BLL shares: its queries run through ClassDbFunctions with parameters.</summary>
    Public MustInherit Class BLLBase
        ''' <summary>
        ''' This holds no connection of its own; each Query opens and closes one inside
        ''' GetDataTable.
        ''' </summary>
        Protected ReadOnly Db As New ClassDbFunctions

        Protected Function Query(ByVal sql As String, ParamArray values() As Object) As DataTable
            ' values goes on as the same array, so the @p0, @p1 positions match the arguments.
            Return Db.GetDataTable(sql, values)
        End Function

        Protected Shared Function Key(ByVal value As Object) As Long
            ' Val reads only the leading number and CLng rounds it: "123abc" gives 123, "" or
            ' Nothing gives 0, and "12.7" gives 13.
            Return CLng(Val(value & ""))
        End Function
    End Class

    Public Class PatientBLL
        Inherits BLLBase

        Public Function GetPatientById(ByVal ptNo As String, ByVal a As String, ByVal b As String, ByVal c As String, ByVal d As String) As DataTable
            ' PtAge counts whole years from the date of birth to today; a NULL date of birth gives
            ' a NULL age.
            Return Query("SELECT A.*, date_part('year', age(A.PTD_DOB))::int AS PtAge FROM PATIENT A WHERE A.PT_NO = @p0", ptNo & "")
        End Function
    End Class

    Public Class PortalUserBLL
        Inherits BLLBase

        Public Function GetPortalSettings(ByVal hoCode As String) As DataTable
            ' The inner JOIN drops settings rows whose default portal user has no USERS row.
            Return Query("SELECT A.*, U.USC_NAME FROM PORTAL_SETTINGS A JOIN USERS U ON U.US_CODE = A.PSC_DEFPORTALUSCODE WHERE A.HO_CODE = @p0", hoCode & "")
        End Function
    End Class

    Public Class UserProfileBLL
        Inherits BLLBase

        Public Function GetDatatable(ByVal condition As String) As DataTable
            ' condition must be a complete SQL boolean expression over alias A, and it runs
            ' exactly as written, with no parameter values.
            Return Query("SELECT A.*, A.USC_SHORTNAME AS UserShortName FROM USERS A WHERE " & condition)
        End Function
    End Class

    Public Class SettingsBLL
        Inherits BLLBase

        Public Function GetHospitalSettings() As HospitalSettingsDto
            ' The first row returned is used; with no row, every property stays an empty string.
            Return Db.GetDto(Of HospitalSettingsDto)("SELECT * FROM HOSPITAL_SETTINGS LIMIT 1")
        End Function

        Public Function GetDoctorSettings(ByVal doCode As String) As DoctorSettingsDto
            ' A doctor without a settings row gets a DTO of False flags and empty strings.
            Return Db.GetDto(Of DoctorSettingsDto)("SELECT * FROM DOCTOR_SETTINGS WHERE DO_CODE = @p0", doCode & "")
        End Function
    End Class

    Public Class DoctorBLL
        Inherits BLLBase

        ''' <summary>
        ''' A derived table aliased A, whose aliases supply DoctorDto's property names; the D.*
        ''' columns stay available for conditions such as DEPT_NAME.
        ''' </summary>
        Private Const DoctorView As String = "(SELECT D.*, D.DO_CODE AS DoCode, D.DOC_NAME AS DocName, D.DOC_QUAL AS DocQualification, D.DEPT_NAME AS DepartmentName, D.DOC_REGNO AS DocRegNo, D.DOC_PHONE AS DocPhone, D.SALUTATION AS SalutAlias FROM DOCTOR D) A"

        Public Function GetDatatable(ByVal condition As String, ByVal a As String, ByVal b As String, ByVal c As String) As DataTable
            Return Query("SELECT A.* FROM " & DoctorView & " WHERE " & condition)
        End Function

        ''' <summary>Doctors matching every criterion (field, operator, value); values go in as parameters.</summary>
        Public Function Retrieve(ByVal criteria As Criteria) As List(Of DoctorDto)
            Dim where As String = ""
            Dim values As New List(Of Object)
            For Each item As String() In criteria.Items
                where &= " AND A." & item(0) & " " & item(1) & " @p" & values.Count
                values.Add(item(2))
            Next
            Dim list As New List(Of DoctorDto)
            ' "1 = 1" lets the loop start every criterion with AND, and with no criteria it
            ' returns every doctor.
            For Each row As DataRow In Query("SELECT A.* FROM " & DoctorView & " WHERE 1 = 1" & where, values.ToArray()).Rows
                list.Add(Db.ToDto(Of DoctorDto)(row))
            Next
            Return list
        End Function

        Public Function GetDoctorSignature(ByVal doCode As String) As DataTable
            ' doCode is passed without & "", so Nothing goes in as NULL and matches no row.
            Return Query("SELECT A.DOC_SIGNATURE AS SIG FROM DOCTOR A WHERE A.DO_CODE = @p0", doCode)
        End Function

        ''' <summary>The doctors of the doctor's speciality (specWise = "Y") or department, with the department's main doctor.</summary>
        Public Function GetDeptDoctors(ByVal doCode As String, ByVal a As String, ByVal specWise As String) As DataTable
            ' CASE picks the join rule from specWise. COALESCE makes the doctor his own main
            ' doctor when MAINDOC_CODE is NULL. Because A meets its own rule, A appears among the
            ' B rows.
            Return Query("SELECT B.DO_CODE, B.DOC_NAME AS ASSTDOC_NAME, B.DOC_QUAL, B.DTC_DESC, M.DO_CODE AS MAINDOC_CODE, M.DOC_NAME AS MAINDOC_NAME, M.DOC_QUAL AS MAINDOC_QUAL " &
                "FROM DOCTOR A JOIN DOCTOR B ON CASE WHEN @p1 = 'Y' THEN B.SPECIALITY = A.SPECIALITY ELSE B.DEPT_NAME = A.DEPT_NAME END " &
                "JOIN DOCTOR M ON M.DO_CODE = COALESCE(A.MAINDOC_CODE, A.DO_CODE) WHERE A.DO_CODE = @p0 ORDER BY B.DO_CODE", doCode & "", specWise & "")
        End Function

        Public Function GetUserWiseDoctors(ByVal userCode As String, ByVal doCode As String, ByVal a As String) As DataTable
            Return Query("SELECT A.*, A.DOC_NAME AS DocName FROM DOCTOR A WHERE A.DO_CODE = @p0", doCode & "")
        End Function
    End Class

    Public Class PatientFileBLL
        Inherits BLLBase

        Public Sub SaveNSCaseSheet(ByVal dto As PatientFileDto)
            ' The parameter order @p0 to @p9 must follow the argument order below. The empty table
            ' Query returns for an INSERT is discarded.
            Query("INSERT INTO PATIENT_FILE (PT_NO, IP_NO, DO_CODE, DOCUMENT_DATE, DESCRIPTION, FILE_NAME, FILE_TYPE, FILE_SIZE, US_CODE, FTP_FILE_NAME) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9)",
                dto.PtNo, dto.IpNo, dto.DocCode, dto.DocumentDate, dto.PatientDescription, dto.PatientFileName, dto.PatientFileType, dto.PatientFileSize, dto.UserCode, dto.ftpFileName)
        End Sub
    End Class

End Namespace

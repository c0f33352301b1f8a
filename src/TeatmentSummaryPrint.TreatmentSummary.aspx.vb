Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain

Imports System.IO
Imports System.Reflection
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.HtmlControls

Partial Class EMR_TeatmentSummaryPrint
    Inherits System.Web.UI.Page

#Region "Private Functions"


    ''' <summary>
    ''' Fills the print template for one consultation and places the result in PrintAreaDiv. The
    ''' steps run in order: read TreatmentSlip.html, replace the bracket tokens with patient, visit,
    ''' doctor and hospital data, add the treatment, lab and radiology sections, rename CSS classes,
    ''' then either print in the browser or stream a PDF. A non-empty Mode hides the close button,
    ''' and Mode "PR" also suppresses the PDF. Any exception is logged and swallowed, so a failure
    ''' before the InnerHtml assignment leaves the print area unfilled.
    ''' </summary>
    Private Sub LoadTreatmentSummary(Optional Mode As String = "")
        Dim objpat As New PatientBLL
        Dim dtPat As New DataTable
        Dim BCriteria As New Criteria
        Dim FormatedData As String = ""
        Dim DoctorListD As List(Of DoctorDto) = New List(Of DoctorDto)
        Dim DoBLL As New DoctorBLL
        Dim objSettings As New SettingsBLL
        Dim _func As New GenFunction
        ' Output flag: "N" renders HTML only, and "Y" (set when the template contains PDFFORMAT)
        ' makes the method stream a PDF at the end.
        Dim PrintType As String = "N"
        Dim objDoc As New DoctorSettingsDto
        Dim objHospSettings As New HospitalSettingsDto
        Try

            spTitle.InnerText = ""

            ' The template is read from the html folder under the application root and
            ' HTML-decoded, so entity-encoded markup in the file becomes literal text before any
            ' token is replaced.
            Dim strFilePath As String = Server.MapPath("~") & "\html\"
            Dim fileInfo As New FileInfo(strFilePath & "TreatmentSlip.html")
            Dim reader As StreamReader = fileInfo.OpenText()
            FormatedData = Server.HtmlDecode(reader.ReadToEnd())
            reader.Close()
            ' The marker may appear anywhere in the template, comments included, and that alone
            ' switches the output to PDF.
            If FormatedData.IndexOf("PDFFORMAT") >= 0 Then PrintType = "Y"

            Dim Print_Capital As String = "N"
            If FormatedData.IndexOf("<!--[sPrescCapital=Y]-->") >= 0 Then
                Print_Capital = "Y"
            End If

            ' Any non-empty Mode, not only "PR", hides the close button.
            If Not Mode = "" Then
                imgbtnclose.Visible = False
            Else
                imgbtnclose.Visible = True
            End If

            ' The patient comes from the PT_NO query value. All patient and doctor tokens are
            ' filled only when at least one row returns; otherwise those tokens stay in the output
            ' as literal text.
            dtPat = objpat.GetPatientById(Request.Item("PT_NO"), "", "", "", "")

            BCriteria.Clear()
            Dim objOp As New OpConsultBLL
            Dim OpDto As New OpConsultDto
            ' The doctor shown comes from the consultation's DoctorCode, not from the DoCode query
            ' value used later for the signature and the treatment section. DoctorListD(0) is
            ' indexed below, so an empty result throws and ends up in the Catch.
            OpDto = objOp.GetOpConsultation(Request.Item("opn_key"))


            BCriteria.Add("DoCode", "=", OpDto.DoctorCode.Trim(), "")
            DoctorListD = DoBLL.Retrieve(BCriteria)
            If dtPat.Rows.Count > 0 Then

                _func.HospitalInformation(FormatedData, Request.Item("MhCode"))
                ' With er=1 the heading reads "Emergency Record" and the [Nurse] token is filled
                ' further down; any other value gives the normal heading.
                If Request("er") = 1 Then
                    FormatedData = FormatedData.Replace("[Patient Treatment Summary]", "Emergency Record")
                Else

                    FormatedData = FormatedData.Replace("[Patient Treatment Summary]", "Patient Treatment Summary")
                End If

                ' String.Replace substitutes every occurrence, so a token that appears several
                ' times in the template is filled everywhere.
                FormatedData = FormatedData.Replace("[PatientID]", dtPat.Rows(0)("PT_NO"))
                FormatedData = FormatedData.Replace("[PatientName]", StrConv(dtPat.Rows(0)("PTC_PTNAME"), VbStrConv.ProperCase))
                ' When both address lines exist they are proper-cased separately and joined with a
                ' comma, e.g. "Main St,Old Town". If either is DBNull its ToString is empty, so
                ' the lines are concatenated with no separator.
                If Not IsDBNull(dtPat.Rows(0)("PTC_LOADD1")) And Not IsDBNull(dtPat.Rows(0)("PTC_LOADD2")) Then

                    FormatedData = FormatedData.Replace("[Address1]", StrConv(dtPat.Rows(0)("PTC_LOADD1").ToString(), VbStrConv.ProperCase) + "," + StrConv(dtPat.Rows(0)("PTC_LOADD2").ToString(), VbStrConv.ProperCase))
                Else
                    FormatedData = FormatedData.Replace("[Address1]", StrConv(dtPat.Rows(0)("PTC_LOADD1").ToString() + dtPat.Rows(0)("PTC_LOADD2").ToString(), VbStrConv.ProperCase))
                End If

                If Not IsDBNull(dtPat.Rows(0)("PTC_LOADD3")) And Not IsDBNull(dtPat.Rows(0)("PTC_LOADD4")) Then
                    FormatedData = FormatedData.Replace("[Address2]", StrConv(dtPat.Rows(0)("PTC_LOADD3").ToString() + "," + dtPat.Rows(0)("PTC_LOADD4").ToString(), VbStrConv.ProperCase))

                Else
                    FormatedData = FormatedData.Replace("[Address2]", StrConv(dtPat.Rows(0)("PTC_LOADD3").ToString() + dtPat.Rows(0)("PTC_LOADD4").ToString(), VbStrConv.ProperCase))
                End If

                ' Sex codes map F to Female, O to Other and T to Transgender; every other value,
                ' including M, prints as Male.
                FormatedData = FormatedData.Replace("[Sex]", IIf(dtPat.Rows(0)("PTC_SEX") = "F", "Female", IIf(dtPat.Rows(0)("PTC_SEX") = "O", "Other", IIf(dtPat.Rows(0)("PTC_SEX") = "T", "Transgender", "Male"))))

                If Not IsDBNull(dtPat.Rows(0)("PtAge")) Then
                    FormatedData = FormatedData.Replace("[Age]", dtPat.Rows(0)("PtAge"))
                Else
                    FormatedData = FormatedData.Replace("[Age]", "")
                End If
                If IsDBNull(dtPat.Rows(0)("PTD_DOB")) Then
                    FormatedData = FormatedData.Replace("[DOB]", "")
                Else

                    ' Dates use dd/MM/yyyy with the invariant culture, so the output does not
                    ' depend on server culture, e.g. 5 March 1990 prints as 05/03/1990.
                    FormatedData = FormatedData.Replace("[DOB]", CDate(dtPat.Rows(0)("PTD_DOB")).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))
                End If

                ' The visit date is HTML-encoded because it comes straight from the query string
                ' into page markup.
                If Request("VisitDate").Trim().Length > 0 Then
                    FormatedData = FormatedData.Replace("[DoVisit]", HttpUtility.HtmlEncode(Request("VisitDate")))
                Else
                    FormatedData = FormatedData.Replace("[DoVisit]", "")
                End If
                ' A default Date (equal to Nothing) counts as no visit time. The hh/tt format
                ' gives a 12-hour clock, so 14:05:09 prints as 02:05:09 PM.
                If OpDto.VisitDateTime <> Nothing Then
                    FormatedData = FormatedData.Replace("[VisitDateTime]", OpDto.VisitDateTime.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture))
                Else
                    FormatedData = FormatedData.Replace("[VisitDateTime]", "")
                End If
                ' The signature is embedded as a base64 data URI only when the stored blob is
                ' non-empty and passes IsValidImage. The unconditional Replace after this block
                ' then clears any [Sign] still left, so a missing or rejected signature prints
                ' nothing.
                If Request("DoCode").Trim().Length > 0 Then
                    FormatedData = FormatedData.Replace("[DoCode]", HttpUtility.HtmlEncode(Request("DoCode")))
                    Dim DtDSig As New DataTable
                    DtDSig = DoBLL.GetDoctorSignature(Request("DoCode").ToString())
                    If DtDSig.Rows.Count > 0 Then
                        If Not IsDBNull(DtDSig.Rows(0)("sig")) Then
                            If DirectCast(DtDSig.Rows(0)("sig"), Byte()).Length > 0 Then
                                Dim imageData As Byte() = DirectCast(DtDSig.Rows(0)("SIG"), Byte())
                                If IsValidImage(imageData) Then


                                    Dim imgDataSign As String = "data:image/png;base64," & Convert.ToBase64String(imageData)
                                    FormatedData = FormatedData.Replace("[Sign]", "<span> <img src='" & imgDataSign & "' alt=''/></span>")
                                End If
                            End If
                        End If
                    End If
                    FormatedData = FormatedData.Replace("[Sign]", "")

                Else
                    FormatedData = FormatedData.Replace("[DoCode]", "")
                    FormatedData = FormatedData.Replace("[Sign]", "")
                End If
                FormatedData = FormatedData.Replace("[PatientType]", dtPat.Rows(0)("PTC_DESC").ToString())
                FormatedData = FormatedData.Replace("[Home]", dtPat.Rows(0)("PTC_LOPHONE").ToString())
                FormatedData = FormatedData.Replace("[Work]", dtPat.Rows(0)("PT_NO"))
                FormatedData = FormatedData.Replace("[Email]", dtPat.Rows(0)("PTC_EMAIL").ToString())
                FormatedData = FormatedData.Replace("[Mobile]", dtPat.Rows(0)("PTC_MOBILE").ToString())

                FormatedData = FormatedData.Replace("[DoctorName]", DoctorListD(0).Salutation + " " + DoctorListD(0).DocName.ToString())

                ' Doctor settings control the label, the header visibility, the department-doctor
                ' block and the lab/radiology sections. If no patient row was found, objDoc keeps
                ' its default instance, and the lab check below reads that instance.
                objDoc = objSettings.GetDoctorSettings(DoctorListD(0).DoCode)
                Dim DocLabel As String
                DocLabel = objDoc.DefaultDocLabel
                ' An empty configured label falls back to "Doctor".
                If DocLabel.Length <= 0 Then
                    DocLabel = "Doctor"
                End If
                ' When the hospital header is hidden the token becomes "0"; otherwise it becomes
                ' empty.
                If objDoc.HideTreatmentSummHospitalHead = "Y" Then
                    FormatedData = FormatedData.Replace("[DispHospHead]", "0")
                Else
                    FormatedData = FormatedData.Replace("[DispHospHead]", "")
                End If
                ' When the doctor header is shown, GetDepartmentDoctors builds the block and
                ' replaces [DeptDoctors] through its ByRef argument.
                If objDoc.HideTreatmentSummDrHead = "Y" Then
                    FormatedData = FormatedData.Replace("[DeptDoctors]", "")
                Else
                    GetDepartmentDoctors(FormatedData, DoctorListD(0).DoCode, objDoc.DrConsultType)
                End If
                FormatedData = FormatedData.Replace("[Doctor Label]", DocLabel)
                objHospSettings = objSettings.GetHospitalSettings()
                ' An empty emergency number or slogan clears its token, so no literal placeholder
                ' is printed.
                If objHospSettings.EmergencyPhoneNumber <> "" Then
                    FormatedData = FormatedData.Replace("[EmergencyNo]", objHospSettings.EmergencyPhoneNumber)
                Else
                    FormatedData = FormatedData.Replace("[EmergencyNo]", "")
                End If
                If objHospSettings.HospitalSlogan <> "" Then
                    FormatedData = FormatedData.Replace("[Slogan]", objHospSettings.HospitalSlogan)
                Else
                    FormatedData = FormatedData.Replace("[Slogan]", "")
                End If

                ' The order among these three does not matter: "[Speciality]" is not a substring
                ' of "[SpecialityOnly]", because the closing bracket differs. The department name
                ' is proper-cased; the speciality is inserted as stored.
                FormatedData = FormatedData.Replace("[DocQualification]", DoctorListD(0).DocQualification.ToString())
                FormatedData = FormatedData.Replace("[Speciality]", StrConv(DoctorListD(0).DepartmentName.ToString(), VbStrConv.ProperCase))
                FormatedData = FormatedData.Replace("[SpecialityOnly]", DoctorListD(0).Speciality.ToString())


                ' The token name is matched exactly as spelled here, so the template must use the
                ' same spelling.
                FormatedData = FormatedData.Replace("[SourceOfInromation]", dtPat.Rows(0)("SOURCEOFINFORMATION").ToString())
                FormatedData = FormatedData.Replace("[Nationality]", dtPat.Rows(0)("PTC_NATIONALITY").ToString())
                If Not IsDBNull(dtPat.Rows(0)("PTC_CIVILCARDNO")) Then
                    FormatedData = FormatedData.Replace("[NationalityID]", dtPat.Rows(0)("PTC_CIVILCARDNO").ToString())

                Else
                    FormatedData = FormatedData.Replace("[NationalityID]", "")
                End If

                FormatedData = FormatedData.Replace("[Religion]", dtPat.Rows(0)("RELIGION").ToString())
                FormatedData = FormatedData.Replace("[Region]", dtPat.Rows(0)("REGION").ToString())
                FormatedData = FormatedData.Replace("[Occupation]", dtPat.Rows(0)("OCCUPATION").ToString())
                FormatedData = FormatedData.Replace("[MStatus]", dtPat.Rows(0)("MARRITALSTATUS").ToString())


                FormatedData = FormatedData.Replace("[NextKin]", dtPat.Rows(0)("NEXTOFKIN").ToString())
                FormatedData = FormatedData.Replace("[Relation]", dtPat.Rows(0)("KINRELATION").ToString())
                FormatedData = FormatedData.Replace("[RegNo]", DoctorListD(0).DocRegNo.ToString())
                ' The print stamp is the server's local time when the page renders, in the same
                ' 12-hour invariant format.
                FormatedData = FormatedData.Replace("[PrintDate]", Date.Now.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture))

                Dim RegDate As String
                If IsDBNull(dtPat.Rows(0)("PTD_DATE")) Then
                    RegDate = ""
                Else
                    RegDate = CDate(dtPat.Rows(0)("PTD_DATE")).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)

                End If
                FormatedData = FormatedData.Replace("[RegDate]", RegDate)

                ' The user name is read from session state and proper-cased.
                FormatedData = FormatedData.Replace("[UserName]", StrConv(Session("UserName"), VbStrConv.ProperCase))


            End If
            ' This sits outside the patient check, so the MLC token is resolved even when no
            ' patient row returned. Only "Y" prints the bold label.
            If Not IsDBNull(OpDto.MLC) Then
                If OpDto.MLC = "Y" Then
                    FormatedData = FormatedData.Replace("[MLC]", "<span style='font-size:140%;font-weight:bold;'>MLC</span>")
                Else
                    FormatedData = FormatedData.Replace("[MLC]", "")
                End If

            Else
                FormatedData = FormatedData.Replace("[MLC]", "")
            End If

            Dim sRadiologyResult As String = ""
            Dim sLabResult As String = ""
            Dim sTreatmentSummary As String = ""
            ' The treatment section is built from query values, and the medication history table
            ' is appended after it into [Treatment].
            sTreatmentSummary = LoadTreatment_Summary(Request.Item("PT_NO"), Request.Item("DoCode"), Request.Item("opn_key"), Request.Item("VisitNo"), Request.Item("MultiVitals"))

            Dim sMedicationHistory As String = ""
            ' Medication history is added only when present, and it is concatenated without
            ' encoding, so stored markup renders as HTML.
            If Not String.IsNullOrEmpty(OpDto.MedicationHistory) Then
                sMedicationHistory = "<table class='TableData' style='width:100%;'>"
                sMedicationHistory += "<tbody><tr>"
                sMedicationHistory += "<td colspan='2' class='PrintSubTitle'>Medication History</td>"
                sMedicationHistory += "</tr>"
                sMedicationHistory += " <tr>"
                sMedicationHistory += "<td colspan='2' align='left'><div style='white-space: normal;'>" + OpDto.MedicationHistory + "</td>"
                sMedicationHistory += "</tr></table>"
            End If

            FormatedData = FormatedData.Replace("[Treatment]", sTreatmentSummary + sMedicationHistory)

            ' These tokens are unused by this page and are blanked so they do not print literally.
            FormatedData = FormatedData.Replace("[Dynamic]", "")
            FormatedData = FormatedData.Replace("[DynamicPageConsultation]", "")
            FormatedData = FormatedData.Replace("[TeleAdvice]", "")


            ' Lab and radiology sections are included unless the doctor setting is "Y"; in that
            ' case both tokens are cleared in the Else branch.
            If objDoc.HideLabresultsInSummary <> "Y" Then


                Dim objLab As New LabResultBLL
                sLabResult = LoadLabResult(Mode)
                If sLabResult <> "" Then
                    sLabResult = "<h3 class='PrintSubTitle' >LAB RESULT</h3> <br/>" + sLabResult
                    Dim iCnt As Integer = 0

                    ' The loop makes 11 passes. IndexOf finds only the first match, so each pass
                    ' strips at most one DOCTYPE-to-</title> span, one style block and one XML
                    ' prolog. The +8 is the length of "</title>" and "</style>", and +2 is the
                    ' length of "?>". Example: "<!DOCTYPE html><head><title>x</title><p>" has
                    ' sIndex 0 and eIndex 29, so 37 characters are removed and "<p>" remains.
                    For iCnt = 0 To 10
                        Dim sIndex As Integer = sLabResult.IndexOf("<!DOCTYPE html")
                        Dim eIndex As Integer = sLabResult.IndexOf("</title>")
                        If sIndex >= 0 And eIndex >= 0 Then

                            sLabResult = sLabResult.Remove(sIndex, eIndex - sIndex + 8)

                        End If
                        sIndex = sLabResult.IndexOf("<style")
                        eIndex = sLabResult.IndexOf("</style>")
                        If sIndex >= 0 And eIndex >= 0 Then

                            sLabResult = sLabResult.Remove(sIndex, eIndex - sIndex + 8)

                        End If
                        sIndex = sLabResult.IndexOf("<?xml version")
                        eIndex = sLabResult.IndexOf("?>")
                        If sIndex >= 0 And eIndex >= 0 Then

                            sLabResult = sLabResult.Remove(sIndex, eIndex - sIndex + 2)
                        End If
                    Next


                    ' Leftover document wrapper tags are removed so the lab fragment nests inside
                    ' the template's markup.
                    sLabResult = sLabResult.Replace("<style>", "")
                    sLabResult = sLabResult.Replace("</style>", "")
                    sLabResult = sLabResult.Replace("<body>", "")
                    sLabResult = sLabResult.Replace("</body>", "")
                    sLabResult = sLabResult.Replace("<head>", "")
                    sLabResult = sLabResult.Replace("</head>", "")
                    sLabResult = sLabResult.Replace("<html>", "")
                    sLabResult = sLabResult.Replace("</html>", "")
                End If
                FormatedData = FormatedData.Replace("[Lab]", sLabResult)


                ' Radiology results are fetched with the same query-driven filters and trimmed, so
                ' whitespace-only output counts as empty.
                sRadiologyResult = objLab.LoadRadiologyResult(Request.Item("DoCode"), "N", "", Request.Item("Fdate"), Request.Item("Tdate"), Request.Item("callfrom"), Request.Item("BillNo"), "", "", Request.Item("PT_NO"), "", "Y", Request.Item("OsnSlno"), Request.Item("Serial")).ToString().Trim()
                If sRadiologyResult <> "" Then
                    Dim sIndex As Integer = 0

                    ' Unlike the lab section, radiology gets a single stripping pass, so only the
                    ' first DOCTYPE and XML prolog are handled.
                    sIndex = sRadiologyResult.IndexOf("<!DOCTYPE html")
                    Dim eIndex As Integer = sRadiologyResult.IndexOf("</title>")
                    If sIndex >= 0 And eIndex >= 0 Then

                        sRadiologyResult = sRadiologyResult.Remove(sIndex, eIndex - sIndex + 14)

                    End If

                    sIndex = sRadiologyResult.IndexOf("<?xml version")
                    eIndex = sRadiologyResult.IndexOf("?>")
                    If sIndex >= 0 And eIndex >= 0 Then
                        sRadiologyResult = sRadiologyResult.Remove(sIndex, eIndex - sIndex + 8)
                    End If

                    ' The combined closing sequence is removed before the single tags; otherwise
                    ' the <br /> between them would remain in the output.
                    sRadiologyResult = sRadiologyResult.Replace("</body><br /></html>", "")

                    sRadiologyResult = sRadiologyResult.Replace("<style>", "")
                    sRadiologyResult = sRadiologyResult.Replace("</style>", "")
                    sRadiologyResult = sRadiologyResult.Replace("<body>", "")
                    sRadiologyResult = sRadiologyResult.Replace("</body>", "")
                    sRadiologyResult = sRadiologyResult.Replace("<head>", "")
                    sRadiologyResult = sRadiologyResult.Replace("</head>", "")
                    sRadiologyResult = sRadiologyResult.Replace("<html>", "")
                    sRadiologyResult = sRadiologyResult.Replace("</html>", "")

                    ' The clearing div makes the radiology heading start below any floated content
                    ' above it.
                    sRadiologyResult = "<div style='clear:both;'></div><h3 class='PrintSubTitle' >RADIOLOGY RESULT</h3> <br/><div>" + sRadiologyResult + "</div>"
                End If
                FormatedData = FormatedData.Replace("[Details]", sRadiologyResult)
            Else
                FormatedData = FormatedData.Replace("[Details]", "")
                FormatedData = FormatedData.Replace("[Lab]", "")
            End If

            If Request("er") = 1 Then
                FormatedData = FormatedData.Replace("[Nurse]", "Nurse")

            Else
                FormatedData = FormatedData.Replace("[Nurse]", "")
            End If


            ' These renames work on plain substrings across the whole document, patient text
            ' included. For example, "TableDataRow" becomes "DSTableDataRow", and any existing
            ' "DSTableData" becomes "DSDSTableData".
            FormatedData = FormatedData.Replace("TableData", "DSTableData")
            FormatedData = FormatedData.Replace("TableHead", "DSTableHead")

            FormatedData = FormatedData.Replace("TSDashBoard", "DSTSDashBoard")
            FormatedData = FormatedData.Replace("LGBorder", "DSTSLGBorder")

            ' Only the opening "<h4" is replaced, so its existing attributes stay: "<h4
            ' style='x'>" becomes "<h3 class='PrintSubTitle' style='x'>".
            FormatedData = FormatedData.Replace("<h4", "<h3 class='PrintSubTitle'")
            FormatedData = FormatedData.Replace("</h4>", "</h3>")
            ' Non-breaking-space entities are deleted outright, not turned into spaces.
            FormatedData = FormatedData.Replace("&nbsp;", "")
            ' The HTML is assigned before the output branches, so the on-page view exists in every
            ' path. ExtPrint=Y then runs the browser print dialog and skips the PDF.
            PrintAreaDiv.InnerHtml = FormatedData
            If Request.Item("ExtPrint") = "Y" Then
                RunScript("window.print();", False)
                Exit Sub
            End If
            ' A PDF is produced only when the template carries the marker and Mode is not "PR".
            If PrintType = "Y" And Not Mode = "PR" Then


                Dim PDFFile As New Cylaza.Sysatro.PdfGenerator.PDFGenerator()
                PDFFile.SourceHtmlString = FormatedData
                Dim sFileName As String = "Treatmentsummary_" + Request.Item("pt_no") + ".pdf"


                Dim pdfBytes() As Byte = PDFFile.GeneratePdfDocument(True, True)

                Dim sErrorMsg As String = PDFFile.ErrorString
                ' On a generator error the buffered response is cleared and the message logged,
                ' and the page then renders its normal HTML.
                If Trim(sErrorMsg).Length > 0 Then
                    Response.Clear()
                    _func.AddToLogFile("LoadTreatmentSummary:" + sErrorMsg, Nothing, "", "")
                Else
                    ' The inline disposition lets the browser show the PDF itself. SuppressContent
                    ' and CompleteRequest stop the page's own HTML from being appended after the
                    ' PDF bytes.
                    Response.ContentType = "application/pdf"
                    Response.AddHeader("content-disposition", "inline;filename=" + sFileName)
                    Response.Cache.SetCacheability(HttpCacheability.NoCache)
                    Response.ContentEncoding = System.Text.Encoding.UTF8
                    Response.BinaryWrite(pdfBytes)
                    Response.HeaderEncoding = System.Text.Encoding.UTF8
                    Response.Flush()
                    Response.SuppressContent = True
                    ApplicationInstance.CompleteRequest()
                End If
            End If


        Catch ex As Exception
            ' The exception is logged with the method name and raw URL and not rethrown.
            _func.AddToLogFile("Method : " + MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Builds a two-column HTML block and writes it into [DeptDoctors] of the ByRef template. The
    ''' left column shows the primary doctor's name, qualification, ConsultType and phone. The right
    ''' column lists the department's other doctors, with the main doctor first when different. The
    ''' return value is True whenever no exception occurs.
    ''' </summary>
    Function GetDepartmentDoctors(ByRef _FileData As String, ByVal docode As String, ConsultType As String) As Boolean


        Dim BCriteria As New Criteria
        Dim objBLL As New DoctorBLL

        Dim dtDeptDoctors As New DataTable
        Dim _StrBuilder As New System.Text.StringBuilder
        Dim DoctorList As List(Of DoctorDto) = New List(Of DoctorDto)
        Dim DeptDoctor As String = ""

        BCriteria.Add("DoCode", "=", docode, "")
        DoctorList = objBLL.Retrieve(BCriteria)
        Dim Specwisedoctor As String = "Y"
        ' A non-empty SpecWiseDoctors query value overrides the default "Y" passed to the
        ' department lookup.
        If (Len(Request.Item("SpecWiseDoctors"))) > 0 Then
            Specwisedoctor = Request.Item("SpecWiseDoctors")
        End If
        dtDeptDoctors = objBLL.GetDeptDoctors(docode, "", Specwisedoctor)

        _StrBuilder.AppendLine("<div id='divDeptDrs' style='width:100%;' >")
        _StrBuilder.AppendLine("<table style='width:100%;float:left;' cellspacing='0' cellpadding='5'>")
        _StrBuilder.AppendLine("<tr><td valign='top'>")
        _StrBuilder.AppendLine("<table class='ClsDeptDrs' style='width:100%;'>")
        _StrBuilder.AppendLine("<tr>")
        _StrBuilder.AppendLine("<td><span class='clsDrName'>" & DoctorList(0).Salutation & " " & StrConv(DoctorList(0).DocName.ToString(), VbStrConv.ProperCase) & "</span><span class='spnDocQual'> " & DoctorList(0).DocQualification.ToString() & "</span> </td>")
        _StrBuilder.AppendLine("</tr>")
        _StrBuilder.AppendLine("<tr>")
        _StrBuilder.AppendLine("<td class='clsConsultType'>" & ConsultType & " </td>")
        _StrBuilder.AppendLine("</tr>")
        ' The rowspan is the number of rows whose DO_CODE differs from docode, found with a
        ' DataTable filter expression. For example, three rows with one match give rowspan '2'.
        _StrBuilder.AppendLine("<tr rowspan='" & dtDeptDoctors.Select("DO_CODE<>'" & docode & "'", "").Count & "'>")
        _StrBuilder.AppendLine("<td class='clsDrPhone'>" & DoctorList(0).DocPhone & " </td>")
        _StrBuilder.AppendLine("</tr>")
        _StrBuilder.AppendLine("</table>")
        _StrBuilder.AppendLine("</td>")
        ' The right column is emitted only when the department lookup returned rows.
        If dtDeptDoctors.Rows.Count > 0 Then
            _StrBuilder.AppendLine("<td valign='top'>")
            _StrBuilder.AppendLine("<table class='ClsDeptDrs' style='width:100%;'>")
            ' The main doctor comes from the first row's MAINDOC columns and is printed once, only
            ' when it is not the primary doctor. DeptDoctor records its code so the loop below
            ' skips it.
            If dtDeptDoctors.Rows(0)("MAINDOC_CODE") <> docode Then
                _StrBuilder.AppendLine("<tr><td><span class='clsDrName'>Dr. " & StrConv(dtDeptDoctors.Rows(0)("MAINDOC_NAME").ToString(), VbStrConv.ProperCase) & "</span>")

                If Not IsDBNull(dtDeptDoctors.Rows(0)("MAINDOC_QUAL")) Then
                    _StrBuilder.AppendLine("<span class='spnDocQual'>,  " & dtDeptDoctors.Rows(0)("MAINDOC_QUAL") & "</span> ")
                End If
                _StrBuilder.AppendLine("</td></tr>")
                DeptDoctor = dtDeptDoctors.Rows(0)("MAINDOC_CODE")
            End If

            ' Each remaining row gets a name row and a consult-type row, skipping the primary
            ' doctor and the main doctor already printed. A null DTC_DESC yields an empty cell.
            For Each drow As DataRow In dtDeptDoctors.Rows

                If drow("DO_CODE") <> docode And DeptDoctor <> drow("DO_CODE") Then

                    _StrBuilder.AppendLine("<tr>")
                    _StrBuilder.AppendLine("<td><span class='clsDrName'>Dr. " & StrConv(drow("ASSTDOC_NAME").ToString(), VbStrConv.ProperCase) & "</span>")

                    If Not IsDBNull(drow("DOC_QUAL")) Then
                        _StrBuilder.AppendLine("<span class='spnDocQual'>, " & drow("DOC_QUAL") & "</span> ")
                    End If
                    _StrBuilder.AppendLine("</td>")
                    _StrBuilder.AppendLine("</tr>")
                    _StrBuilder.AppendLine("<tr>")
                    If Not IsDBNull(drow("DTC_DESC")) Then
                        _StrBuilder.AppendLine("<td class='clsConsultType'>" & drow("DTC_DESC") & " </td>")
                    Else
                        _StrBuilder.AppendLine("<td></td>")
                    End If
                    _StrBuilder.AppendLine("</tr>")
                End If
            Next

            _StrBuilder.AppendLine("<tr><td></td></tr>")
            _StrBuilder.AppendLine("</table>")
            _StrBuilder.AppendLine("</td>")
        End If
        _StrBuilder.AppendLine("</tr></table>")
        _StrBuilder.AppendLine("</div>")

        ' Every [DeptDoctors] occurrence in the template receives the same block.
        _FileData = _FileData.Replace("[DeptDoctors]", _StrBuilder.ToString())

        Return True
    End Function


#End Region
End Class

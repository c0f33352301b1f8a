#Region " Imports "

Imports Cylaza.Sysatro.CAS
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Cylaza.Sysatro.PdfGenerator
Imports System.Web.UI
Imports System.Web.UI.HtmlControls

#End Region

Partial Public Class EMR_TeatmentSummaryPrint
    Inherits System.Web.UI.Page


    ''' <summary>
    ''' Builds the HTML of one inpatient rounds entry as a single string. Inside the check that
    ''' sOpnKey is set, it writes the header, diagnosis, allergies, dynamic forms, doctor notes,
    ''' care plan, surgery requests, prescriptions and approvals, other advice, special care
    ''' instructions and vital signs. Investigations, verbal orders and nurses' notes follow for any
    ''' key. Besides its parameters it reads the DoCode, CallFrom, IpNo, Mode, SelDate and pt_no
    ''' request values and Session("HoCode"). Any exception is logged, a failure message is written
    ''' to the response, and Nothing is returned.
    ''' </summary>
    Private Function IPTreatmentSummary(ByVal sPatientNo As String, ByVal sDoctor As String, ByVal sOpnKey As String, ByVal sPrescCapital As String) As String


        ' Shared helper for the date parsing (ConvertToDate) and date formatting (GetDateString)
        ' used throughout the summary.
        Dim genFunc = New GenFunction

        ' Set from the doctor's settings below. When True, the Dosage and Period columns, header
        ' and cells alike, are left out of both prescription tables, and the main table moves the
        ' generic name into a title tooltip.
        Dim bIsPrescriptionHideEnabled As Boolean = False
        ' Assigned only after every section has been built. If an exception cuts the build short
        ' it stays Nothing, and that is what the caller receives.
        Dim sEMRIPString As String
        ' Reused for one query after another. Several boxes decide whether to write their closing
        ' divs by testing dt.Rows.Count again further down, so that test sees whichever table was
        ' loaded last. Reassigning dt between an opening and its closing test changes whether the
        ' closing tags are written.
        Dim dt As New DataTable()
        ' Collects the whole output. Each box writes its opening divs and its closing divs under
        ' matching conditions so the fragment stays balanced.
        Dim sb As New System.Text.StringBuilder()
        Dim ipConsultDto As New IPConsultDto()
        Dim ipConsultBLL As New IPConsultBLL()
        Dim hospitalsettingDto As New HospitalSettingsDto()
        Dim ObjSettingBLL As New SettingsBLL()
        Dim drDiagnosis As DataRow
        Dim objDoctor As New DoctorBLL()
        Dim dtDoctor As New DataTable()
        Dim doctorSettingsDto As New DoctorSettingsDto()
        ' Settings are read for the DoCode request value, not for the sDoctor argument. They
        ' decide the hidden prescription columns and whether the doctor note boxes get the
        ' selectdashBoard class.
        doctorSettingsDto = ObjSettingBLL.GetDoctorSettings(Request("DoCode"))
        If doctorSettingsDto.HidePrescriptionColumns Then bIsPrescriptionHideEnabled = True


        Dim ipDate As New DateTime()
        If genFunc.ConvertToDate(Request("IpDate"), ipDate, "dd/MM/yyyy") = False Then

        End If


        Try

            ' The consultation is loaded before the key is checked. Val gives 0 for "undefined",
            ' for "" or for any text without a leading number, and "25x" gives 25. So a fetch
            ' happens even when no real key was passed, and later sections outside the check still
            ' read the DTO's fields.
            hospitalsettingDto = ObjSettingBLL.GetHospitalSettings()
            ipConsultDto = ipConsultBLL.GetIPConsultation(Val(sOpnKey))

            ' Every section from the rounds header to the vital signs needs a consultation key.
            ' Investigations, verbal orders and nursing notes further down run outside this check.
            If sOpnKey <> "undefined" And sOpnKey <> "" Then

                ' Finds the consultation's doctor through a filter string in which single quotes
                ' in the code are doubled, so the SQL literal stays closed. Rows(0) requires a
                ' match: an empty result raises an exception that is caught at the end, and the
                ' whole summary is lost.
                dtDoctor = objDoctor.GetDatatable("A.DO_CODE = '" & Replace(ipConsultDto.DoctorCode, "'", "''") & "'", "", "", "")

                ' Header strip: the rounds date as dd/MM/yyyy, then the doctor's salutation alias,
                ' a dot and the doctor's name.
                sb.AppendLine("<div  class='LGShadow RoundsHead' width='100%'><span style='display:inline-block;width:12%;'>Rounds Date</span>:<span style='display:inline-block;width:12%;'>" & Format(ipConsultDto.VisitDate, "dd/MM/yyyy") & "</span><span style='margin-left:5px;display:inline-block;'>    " & dtDoctor.Rows(0)("SalutAlias").ToString & ". " & dtDoctor.Rows(0)("DocName").ToString & "</span>")
                sb.AppendLine("</div>")

                Dim ipDiagBLL As New IpDiagnosisBLL()
                Dim bsecondaryadded As Boolean = False
                ' CLng needs sOpnKey to be a whole number, unlike Val above. A key such as "12a"
                ' passes the guard but throws here, which ends the summary in the catch block.
                dt = ipDiagBLL.LoadDiagnosis(sPatientNo, CLng(sOpnKey), Nothing, "", "", "DESC")
                Dim iDiaSlno As Integer = 0
                ' PR callers get a numbered table with a Level column. Every other caller gets the
                ' diagnoses grouped under Principal and Secondary headings instead.
                If Request("CallFrom") <> "" AndAlso Request("CallFrom") = "PR" Then
                    If Not (dt Is Nothing) AndAlso dt.Rows.Count > 0 Then

                        sb.AppendLine("<div class='TSDashBoard W98 LGBorder LGShadow W98' style='overflow: visible'> ")
                        sb.AppendLine("<h4>Diagnosis</h4>")
                        sb.AppendLine("<div class='DashContent' style='margin-bottom: 0px; overflow: visible'>")

                        sb.AppendLine("<table class='TableData FS11 TableDataHover' style='width:100%;'>")
                        sb.AppendLine("<tr>")
                        sb.AppendLine("<td class='TableHead'>Sl#</td>")
                        sb.AppendLine("<td class='TableHead'>Level</td>")
                        sb.AppendLine("<td class='TableHead'>Diagnosis Name</td>")
                        sb.AppendLine("<td class='TableHead'>ICD</td>")
                        sb.AppendLine("</tr>")


                        ' iDiaSlno numbers rows from 1 in the order the query returned them. The
                        ' same counter is reset and reused later for the vital signs.
                        For Each dr As DataRow In dt.Rows
                            iDiaSlno += 1
                            sb.AppendLine("<tr>")
                            sb.AppendLine("<td class='TableData'>" & iDiaSlno & "</td>")

                            ' ICD_LEVEL 2 reads Secondary Diagnosis and 1 reads Primary Diagnosis;
                            ' any other value leaves the Level cell blank.
                            If dr("ICD_LEVEL") = 2 Then
                                sb.AppendLine("<td class='TableData'>Secondary Diagnosis</td>")
                            ElseIf dr("ICD_LEVEL") = 1 Then
                                sb.AppendLine("<td class='TableData'>Primary Diagnosis</td>")
                            Else
                                sb.AppendLine("<td class='TableData'></td>")

                            End If

                            sb.AppendLine("<td class='TableData'>")
                            ' The null test comes first so that DBNull never reaches the numeric
                            ' comparison. Rows with ICD_TYPE 1 get "? " in front of their
                            ' description.
                            If Not IsDBNull(dr("ICD_TYPE")) Then
                                If dr("ICD_TYPE") = 1 Then
                                    sb.AppendLine("? ")
                                End If
                            End If
                            sb.AppendLine(dr("ICD_DESC"))
                            sb.AppendLine("</td>")

                            sb.AppendLine("<td class='TableData'>")
                            sb.AppendLine("" & dr("ICD_CODE") & "</td>")
                            sb.AppendLine("</tr>")
                        Next

                        sb.AppendLine("</table>")
                        sb.AppendLine("</div>")
                        sb.AppendLine("</div>")
                    End If


                    ' The free-text other diagnosis follows the coded table, trimmed and
                    ' HTML-encoded. It is written even when there were no coded rows, and in that
                    ' case it stands outside any box.
                    If Not IsNothing(ipConsultDto) Then
                        If ipConsultDto.IPOthrDiagnosis.Trim.Length > 0 Then
                            sb.AppendLine("<div class='SubText'> Other Diagnosis </div><br />")

                            sb.AppendLine("<div class='divArticle'  style='word-break: break-word;'>")

                            sb.AppendLine(Server.HtmlEncode(ipConsultDto.IPOthrDiagnosis.Trim()))


                            sb.AppendLine("</div>")
                        End If
                    End If

                Else


                    ' The box opens when there are coded rows or a free-text other diagnosis. The
                    ' closing test further down repeats both parts so the divs balance.
                    If (Not (dt Is Nothing) AndAlso dt.Rows.Count > 0) Or (ipConsultDto.IPOthrDiagnosis.Trim.Length > 0) Then


                        sb.AppendLine("<div class='TSDashBoard W98 LGBorder LGShadow'>")

                        sb.AppendLine("<h4>Diagnosis </h4>")

                        Dim bisPrimaryDiagnosisAdded As Boolean = False


                        ' Sorting by ICD_LEVEL in ascending order puts level 1 before level 2, so
                        ' each heading is written once, at the first row of its level. Levels 2,
                        ' 1, 2 print Principal Diagnosis and its row, then Secondary Diagnosis and
                        ' both secondary rows. A level that is neither 1 nor 2 is listed under
                        ' whichever heading came before it, or under none if it sorts first.
                        For Each drDiagnosis In dt.Select("", "ICD_LEVEL")

                            If drDiagnosis("ICD_LEVEL") = 2 And bsecondaryadded = False Then
                                bsecondaryadded = True

                                sb.AppendLine("<div class='SubText'> Secondary Diagnosis </div><br />")


                            ElseIf drDiagnosis("ICD_LEVEL") = 1 Then

                                If bisPrimaryDiagnosisAdded = False Then
                                    sb.AppendLine("<div class='SubText'> Principal Diagnosis </div><br />")
                                End If
                                bisPrimaryDiagnosisAdded = True


                            End If


                            sb.AppendLine("<div class='divArticle' >")
                            ' AndAlso skips the comparison when ICD_TYPE is null. Type 1 gets the
                            ' same "? " prefix as in the PR table.
                            If Not IsDBNull(drDiagnosis("ICD_TYPE")) AndAlso drDiagnosis("ICD_TYPE") = 1 Then
                                sb.AppendLine("? ")
                            End If
                            ' Each entry reads as the code, a dash, then the description.
                            sb.AppendLine(drDiagnosis("ICD_CODE") & " - " & drDiagnosis("ICD_DESC") & " </div>")


                        Next


                        If Not IsNothing(ipConsultDto) Then
                            If ipConsultDto.IPOthrDiagnosis.Trim.Length > 0 Then
                                sb.AppendLine("<div class='SubText'> Other Diagnosis </div><br />")

                                sb.AppendLine("<div class='divArticle'  style='word-break: break-word;'>")

                                sb.AppendLine(Server.HtmlEncode(ipConsultDto.IPOthrDiagnosis.Trim()))


                                sb.AppendLine("</div>")

                            End If
                        End If


                        ' Repeats the opening test, so the box's closing div is written only when
                        ' the box was opened.
                        If dt.Rows.Count > 0 Or ipConsultDto.IPOthrDiagnosis.Trim.Length > 0 Then
                            sb.AppendLine("</div>")
                        End If
                    End If
                End If

                Dim AllergiesBLL As New Domain.AllergiesBLL
                Dim drAllergy As DataRow
                Dim iAlgySlno As Integer
                Dim dtNonDrugAllergies As New DataTable
                Dim dtAllAllergies As New DataTable

                ' Three reads of the patient's allergies, capped at 50 each: drug ("D"), non-drug
                ' ("X") and all (""). RetrieveAsDt returns a row whose ALLERGYTYPE is null only
                ' under the empty filter, so the no-known-allergies marker can only be found in
                ' dtAllAllergies.
                dt = AllergiesBLL.RetrieveAsDt(sPatientNo, 50, "D")
                dtNonDrugAllergies = AllergiesBLL.RetrieveAsDt(sPatientNo, 50, "X")

                ' Read for the PT_No request value rather than sPatientNo. ASP.NET matches request
                ' keys without regard to case, so PT_No and pt_no read the same value.
                dtAllAllergies = AllergiesBLL.RetrieveAsDt(Request("PT_No"), 50, "")

                ' Opens the Allergies box when any of the three lists has rows. The closing tags
                ' at the end of the section test the same three counts.
                If ((Not (dt Is Nothing) AndAlso dt.Rows.Count > 0) Or dtNonDrugAllergies.Rows.Count Or (dtAllAllergies.Rows.Count > 0)) Then

                    sb.AppendLine("<div class='TSDashBoard W98 LGBorder LGShadow '>")
                    sb.AppendLine("<h4 style='background-color: orange;'>Allergies </h4>")

                    sb.AppendLine("<div class='DashContent' style='margin-bottom: 0px;' >")
                End If
                If dt.Rows.Count > 0 Then
                    sb.AppendLine("<div class='SubText'> Drug Allergies </div><br />")
                End If
                ' Only the first row, the one with the lowest ALG_SLNO, is checked. When its type
                ' is null and its OtherAllergy is "NKA", a No Known Allergies line is written.
                If dtAllAllergies.Rows.Count > 0 Then
                    If IsDBNull(dtAllAllergies.Rows(0)("ALLERGYTYPE")) Then
                        If dtAllAllergies.Rows(0)("OtherAllergy") = "NKA" Then
                            sb.AppendLine("<div class='divArticle' >No Known Allergies</div>")
                        End If
                    End If
                End If
                iAlgySlno = 1
                For Each drAllergy In dt.Rows

                    ' Each drug allergy line is numbered from 1. The medicine item is added in
                    ' parentheses when present, and the whole text is put into proper case, so
                    ' "AMOXICILLIN" with item "CAPSULE 500" prints as "Amoxicillin (Capsule 500)
                    ' ".
                    sb.AppendLine("<div class='divArticle' >" & iAlgySlno & ". " & StrConv((drAllergy("GenericName") & IIf(IsDBNull(drAllergy("MedicineItem")), "", " (" & drAllergy("MedicineItem") & ") ")), VbStrConv.ProperCase) & "</div>")
                    iAlgySlno += 1
                Next

                iAlgySlno = 1
                ' Five passes go over the non-drug list, one per type, in the order E, F, P, S, O.
                ' Each pass restarts numbering at 1 and writes the ALGYTYPE label from the query
                ' as a heading before its first match only, so rows F, E, F print Environmental
                ' with 1, then Food with 1 and 2. A type outside these five letters is never
                ' printed.
                For Each drAllergy In dtNonDrugAllergies.Rows
                    If drAllergy("ALLERGYTYPE") = "E" Then

                        If iAlgySlno = 1 Then
                            sb.AppendLine("<div class='SubText'> " & drAllergy("ALGYTYPE") & " </div><br />")

                        End If
                        sb.AppendLine("<div class='divArticle' >" & iAlgySlno & ". " & StrConv(drAllergy("OtherAllergy"), VbStrConv.ProperCase) & "</div>")
                        iAlgySlno += 1
                    End If
                Next


                iAlgySlno = 1
                For Each drAllergy In dtNonDrugAllergies.Rows
                    ' Second pass: type F, which the query labels Food. The numbering and heading
                    ' rules match the first pass.
                    If drAllergy("ALLERGYTYPE") = "F" Then

                        If iAlgySlno = 1 Then
                            sb.AppendLine("<div class='SubText'> " & drAllergy("ALGYTYPE") & " </div><br />")

                        End If
                        sb.AppendLine("<div class='divArticle' >" & iAlgySlno & ". " & StrConv(drAllergy("OtherAllergy"), VbStrConv.ProperCase) & "</div>")
                        iAlgySlno += 1
                    End If
                Next

                iAlgySlno = 1
                For Each drAllergy In dtNonDrugAllergies.Rows
                    ' Third pass: type P, which the query labels Plant.
                    If drAllergy("ALLERGYTYPE") = "P" Then

                        If iAlgySlno = 1 Then
                            sb.AppendLine("<div class='SubText'> " & drAllergy("ALGYTYPE") & " </div><br />")

                        End If
                        sb.AppendLine("<div class='divArticle' >" & iAlgySlno & ". " & StrConv(drAllergy("OtherAllergy"), VbStrConv.ProperCase) & "</div>")
                        iAlgySlno += 1
                    End If
                Next


                iAlgySlno = 1
                For Each drAllergy In dtNonDrugAllergies.Rows
                    ' Fourth pass: type S, which the query labels Skin.
                    If drAllergy("ALLERGYTYPE") = "S" Then

                        If iAlgySlno = 1 Then
                            sb.AppendLine("<div class='SubText'> " & drAllergy("ALGYTYPE") & " </div><br />")

                        End If


                        sb.AppendLine("<div class='divArticle' >" & iAlgySlno & ". " & StrConv(drAllergy("OtherAllergy"), VbStrConv.ProperCase) & "</div>")
                        iAlgySlno += 1
                    End If
                Next

                iAlgySlno = 1
                For Each drAllergy In dtNonDrugAllergies.Rows
                    ' Last pass: type O, which the query labels Others.
                    If drAllergy("ALLERGYTYPE") = "O" Then

                        If iAlgySlno = 1 Then
                            sb.AppendLine("<div class='SubText'> " & drAllergy("ALGYTYPE") & " </div><br />")

                        End If
                        sb.AppendLine("<div class='divArticle' >" & iAlgySlno & ". " & StrConv(drAllergy("OtherAllergy"), VbStrConv.ProperCase) & "</div>")
                        iAlgySlno += 1
                    End If
                Next

                ' Closes the two divs of the Allergies box under the same three counts that opened
                ' it.
                If dt.Rows.Count > 0 Or dtNonDrugAllergies.Rows.Count > 0 Or dtAllAllergies.Rows.Count > 0 Then
                    sb.AppendLine("</div>")
                    sb.AppendLine("</div>")
                End If


                ' IP dynamic pages 
                Dim ipDynamicPageDisplayBLL As New EMRIPDynamicPageDisplayBLL
                ' Read only from the query string, not from form fields, and passed on as the care
                ' user of the dynamic forms.
                Dim sCareUserCode As String = ""

                If Not IsNothing(Request.QueryString("DoCode")) Then
                    sCareUserCode = Request.QueryString("DoCode")
                End If

                ' Dynamic forms for the admission need both IpNo and Mode. The Mode value goes
                ' into the hospital-code argument and the CallFrom value into the patient-number
                ' argument, as the variables are named.
                If Not IsNothing(Request("IpNo")) And Not IsNothing(Request("Mode")) Then
                    Dim strIpNumber As String
                    Dim strHospitalCode As String
                    Dim strPtNo As String
                    strIpNumber = Request("IpNo")
                    strHospitalCode = Request("Mode")
                    strPtNo = Request("CallFrom")

                    Dim dateSearch As DateTime
                    ' The round trip through a dd/MM/yyyy string keeps only the visit's day and
                    ' drops its time before the value is used as the search date.
                    genFunc.ConvertToDate(ipConsultDto.VisitDate.ToString("dd/MM/yyyy"), dateSearch, "dd/MM/yyyy")


                    Dim dvEMRIP As System.Web.UI.HtmlControls.HtmlGenericControl = ipDynamicPageDisplayBLL.GetHTMLDataForDynamicDisplay(strIpNumber, strHospitalCode, dateSearch, sCareUserCode, strPtNo, "", "", "")

                    If Not IsNothing(dvEMRIP) Then
                        Dim strDynamicHTML As New IO.StringWriter
                        Dim objDynamicHTML As New HtmlTextWriter(strDynamicHTML)

                        ' The control is rendered to text and appended only when that text is not
                        ' empty and, once trimmed, is more than an empty div pair. A form with
                        ' nothing saved therefore adds no markup.
                        dvEMRIP.RenderControl(objDynamicHTML)
                        If strDynamicHTML.ToString() <> "" Then
                            If strDynamicHTML.ToString().Trim() <> "<div></div>" Then
                                sb.AppendLine(strDynamicHTML.ToString())

                            End If
                        End If
                    End If
                End If

                'End code for IP Dynamic pages 

                Dim sLoginCode As String = ""
                ' This form action is passed both to the saved-data search and to every page
                ' rendered below.
                Dim strAction As String = "Consultation"
                Dim dtselectedDate As Date = Nothing
                ' SelDate is optional. A value that does not parse as dd/MM/yyyy falls back to
                ' Nothing, the default Date.
                If Not IsNothing(Request("SelDate")) Then
                    If genFunc.ConvertToDate(Request("SelDate"), dtselectedDate, "dd/MM/yyyy") = False Then
                        dtselectedDate = Nothing

                    End If
                End If
                Dim sPtNo As String = ""

                If Not IsNothing(Request("pt_no")) Then
                    sPtNo = Request("pt_no")
                End If

                Dim sIpNo As String = ""
                If Not IsNothing(Request("IpNo")) Then
                    sIpNo = Request("IpNo")
                End If


                ' Session HoCode becomes the login code filter; when it is missing, an empty
                ' string is passed.
                If Not IsNothing(Session("HoCode")) Then
                    sLoginCode = Session("HoCode")
                End If

                Dim dynamic As New EMRIPDynamicPageGenerationDto()
                Dim BLL As New Domain.EMRIPDynamicPageGenerationBLL
                Dim dtDynamic As New DataTable
                ' Lists the saved inpatient forms for this patient, IP number, action and selected
                ' date. Each row gives its EDN_TYPE and the keys needed to render it.
                dtDynamic = BLL.GetEdnTypeofSavedData(sPtNo, "", "", sLoginCode, sIpNo, strAction, dtselectedDate, "", "IP", "", "")
                If Not dtDynamic Is Nothing AndAlso dtDynamic.Rows.Count > 0 Then
                    ' One DTO is reused for every row. Each field is set again on every pass, so
                    ' no value carries over from the previous form. IIf evaluates both branches,
                    ' which is harmless here because DBNull.ToString returns an empty string.
                    For i = 0 To dtDynamic.Rows.Count - 1
                        dynamic.EdnType = dtDynamic.Rows(i)("EDN_TYPE").ToString
                        dynamic.IpNo = sIpNo
                        dynamic.OPIP = "IP"
                        dynamic.VisitSlNo = ""
                        dynamic.DoctorCode = IIf(Not IsDBNull(dtDynamic.Rows(i)("DO_CODE")), dtDynamic.Rows(i)("DO_CODE").ToString, "")
                        dynamic.PtNo = sPtNo

                        dynamic.IcnSlno = IIf(Not IsDBNull(dtDynamic.Rows(i)("ICN_SLNO")), dtDynamic.Rows(i)("ICN_SLNO").ToString, "")
                        dynamic.DFC_SLNO = ""
                        dynamic.OpnKey = IIf(Not IsDBNull(dtDynamic.Rows(i)("OPN_KEY")), dtDynamic.Rows(i)("OPN_KEY").ToString, "")
                        dynamic.FormAction = strAction

                        ' Renders the saved form as printable HTML, which is inserted unchanged
                        ' into its own box below.
                        Dim dynamicHtml As String = BLL.LoadHTMLForDynamicPagePrint(dynamic, Nothing, False, "")

                        sb.AppendLine("<div class='TSDashBoard SixtyPerW LGBorder W98' id='divDynamicPages' style='margin-top:10px;box-sizing: border-box;margin-right: 0px;'>")
                        ' The box title is EDC_REPKEY in upper case, or empty when it is null.
                        sb.AppendLine("<h4>" & IIf(IsDBNull(dtDynamic.Rows(i)("EDC_REPKEY")), "", dtDynamic.Rows(i)("EDC_REPKEY").ToString.ToUpper) & "</h4>")
                        sb.AppendLine("<div class='' style='margin-bottom: 0px;margin-top:0px;' >")

                        sb.AppendLine(dynamicHtml)
                        sb.AppendLine("</div></div>")
                    Next

                End If


                Dim ipMedicineReqBLL As New Domain.IPMedicineRequestBLL
                Dim ipPrescBLL As New Domain.IPPrescriptionBLL


                Dim iMedicineSl As Integer = 0
                Dim dMedicineDosage As Double = 0.0
                Dim sCurrentAdvice As String = ""
                Dim sReqTime As String

                Dim dtMultiFreq As New DataTable
                Dim ipTreatmentSumReportBLL As New Domain.IpPatientRoundsBLL
                ' Admission notes: the "A" call is keyed by the IP number, with an empty
                ' consultation key and zero as the third argument. The same dt is then cleared and
                ' reloaded for the consultation's own notes.
                dt = ipTreatmentSumReportBLL.GetRoundsofDoctor("", ipConsultDto.PatientNo, 0, "A", sIpNo)
                If Not (dt Is Nothing) AndAlso dt.Rows.Count > 0 Then


                    sb.AppendLine("<div class='TSDashBoard LGBorder W60 W98'>")
                    sb.AppendLine("<h4>Admission Notes : Doctor </h4>")
                    ' EnableTextSelection adds the selectdashBoard class to the content div. The
                    ' consultation and progress note boxes use the same switch.
                    If doctorSettingsDto.EnableTextSelection Then
                        sb.AppendLine("<div class='DashContent selectdashBoard' style='margin-bottom: 0px;' >")
                    Else
                        sb.AppendLine("<div class='DashContent' style='margin-bottom: 0px;' >")
                    End If

                    sb.AppendLine("<table class='TableData FS11 TableDataHover' style='width: 100%;'>")
                    sb.AppendLine("<tr>")

                    sb.AppendLine("<td class='TableHead' style='width:12%;'>Date</td>")
                    sb.AppendLine("<td class='TableHead' style='width:12%;'> Rounds Visit Time</td>")
                    sb.AppendLine("<td class='TableHead' style='width:31%;'>Notes</td>")
                    sb.AppendLine("<td class='TableHead' style='width:25%;'>Remarks</td>")
                    sb.AppendLine("<td class='TableHead' style='width:20%;'>Prepared By</td>")
                    sb.AppendLine("</tr>")
                    iMedicineSl = 0
                    For Each DrmedicineReq As DataRow In dt.Rows
                        sb.AppendLine("<tr>")
                        sb.AppendLine("<td class='TableData'>")
                        ' The date column prefers IRD_ROUNDSDATE and falls back to VSD_DATE; if
                        ' both are null, the cell stays empty. The time column below follows the
                        ' same rule in 12-hour form.
                        If Not IsDBNull(DrmedicineReq("IRD_ROUNDSDATE")) Then
                            sb.AppendLine(genFunc.GetDateString(CDate(DrmedicineReq("IRD_ROUNDSDATE")), "dd/MM/yyyy"))
                        ElseIf Not IsDBNull(DrmedicineReq("VSD_DATE")) Then
                            sb.AppendLine(genFunc.GetDateString(CDate(DrmedicineReq("VSD_DATE")), "dd/MM/yyyy"))
                        End If
                        sb.AppendLine("</td>")
                        sb.AppendLine("<td class='TableData'>")
                        If Not IsDBNull(DrmedicineReq("IRD_ROUNDSDATE")) Then
                            sb.AppendLine(genFunc.GetDateString(CDate(DrmedicineReq("IRD_ROUNDSDATE")), "hh:mm:ss tt"))
                        ElseIf Not IsDBNull(DrmedicineReq("VSD_DATE")) Then
                            sb.AppendLine(genFunc.GetDateString(CDate(DrmedicineReq("VSD_DATE")), "hh:mm:ss tt"))
                        End If
                        sb.AppendLine("</td>")
                        sb.AppendLine("<td class='TableData'  style='word-break: break-word;'>")
                        ' IRC_REMARKS fills the column headed Notes, HTML-encoded.
                        If Not IsDBNull(DrmedicineReq("IRC_REMARKS")) Then
                            sb.AppendLine(Server.HtmlEncode(DrmedicineReq("IRC_REMARKS").ToString()))
                        End If
                        sb.AppendLine("</td>")
                        sb.AppendLine("<td class='TableData'>")
                        ' The Remarks column strings together pain, sleep, motion, urine,
                        ' drainage, drainage volume and dressing, and each value present is
                        ' followed by a comma. The AppendLine breaks collapse to spaces in HTML,
                        ' so Mild, Good, Yes, volume 50 and Dry print as "Mild, Good, Yes, - 50
                        ' ML, Dry".
                        If Not IsDBNull(DrmedicineReq("IRC_PAIN")) Then
                            sb.AppendLine(DrmedicineReq("IRC_PAIN") & ",")
                        End If
                        If Not IsDBNull(DrmedicineReq("IRC_SLEEP")) Then
                            sb.AppendLine(DrmedicineReq("IRC_SLEEP") & ",")
                        End If

                        If Not IsDBNull(DrmedicineReq("IRC_MOTION")) Then
                            sb.AppendLine(DrmedicineReq("IRC_MOTION") & ",")
                        End If

                        If Not IsDBNull(DrmedicineReq("IRC_URINE")) Then
                            sb.AppendLine(DrmedicineReq("IRC_URINE") & ",")
                        End If

                        If Not IsDBNull(DrmedicineReq("IRC_DRAINAGE")) Then
                            sb.AppendLine(DrmedicineReq("IRC_DRAINAGE") & ",")
                        End If

                        ' A volume above zero adds " - N ML,", a volume of zero adds nothing, and
                        ' a null volume still adds a lone comma.
                        If Not IsDBNull(DrmedicineReq("IRN_DRAINAGEVOL")) Then
                            If DrmedicineReq("IRN_DRAINAGEVOL") > 0 Then
                                sb.AppendLine(" - " & DrmedicineReq("IRN_DRAINAGEVOL") & " ML,")
                            End If
                        Else
                            sb.AppendLine(",")
                        End If

                        If Not IsDBNull(DrmedicineReq("IRC_DRESSING")) Then
                            sb.AppendLine(DrmedicineReq("IRC_DRESSING") & "")
                        End If
                        sb.AppendLine("</td>")
                        sb.AppendLine("<td class='TableData'>")
                        ' Prepared By shows DOC_NAME, or stays blank when it is null.
                        If Not IsDBNull(DrmedicineReq("DOC_NAME")) Then
                            sb.AppendLine(DrmedicineReq("DOC_NAME"))
                        End If
                        sb.AppendLine("</td>")
                        sb.AppendLine("</tr>")

                    Next

                    sb.AppendLine("</table>")
                    sb.AppendLine("</div>")

                    sb.AppendLine("</div>")
                End If

                ' Rows are cleared so that, when there is no positive key and nothing is reloaded,
                ' the consultation, progress and care plan checks below see zero rows.
                dt.Clear()

                If Val(sOpnKey) > 0 Then
                    ' The "S" call is keyed by the consultation. This one table feeds the
                    ' consultation notes (type C) and the progress notes (type P), and after a
                    ' reload it also feeds the care plan.
                    dt = ipTreatmentSumReportBLL.GetRoundsofDoctor(ipConsultDto.OpnKey, ipConsultDto.PatientNo, 0, "S", "")
                Else
                    dt.Clear()
                End If
                Dim dtConsultationNotes As New DataTable
                If Not (dt Is Nothing) AndAlso dt.Rows.Count > 0 Then
                    ' The Select runs first because CopyToDataTable throws on an empty row set.
                    ' The copy is ordered newest first, by VSD_DATE and then IRD_ROUNDSDATE.
                    If dt.Select("IRC_NOTETYPE in ('C')", "").Length > 0 Then
                        dtConsultationNotes = dt.Select("IRC_NOTETYPE in ('C')", "VSD_DATE DESC,IRD_ROUNDSDATE DESC").CopyToDataTable()

                    Else
                        dtConsultationNotes.Clear()

                    End If

                    If Not (dtConsultationNotes Is Nothing) AndAlso dtConsultationNotes.Rows.Count > 0 Then

                        sb.AppendLine("<div class='TSDashBoard LGBorder W60 W98'>")
                        sb.AppendLine("<h4>Consultation Notes : Doctor</h4>")
                        If doctorSettingsDto.EnableTextSelection Then
                            sb.AppendLine("<div class='DashContent selectdashBoard' style='margin-bottom: 0px;' >")
                        Else
                            sb.AppendLine("<div class='DashContent' style='margin-bottom: 0px;' >")
                        End If

                        sb.AppendLine("<table class='TableData FS11 TableDataHover' style='width: 100%;'>")
                        sb.AppendLine("<tr>")

                        sb.AppendLine("<td class='TableHead' style='width:12%;'>Date</td>")
                        sb.AppendLine("<td class='TableHead' style='width:12%;'> Rounds Visit Time</td>")
                        sb.AppendLine("<td class='TableHead' style='width:31%;'>Notes</td>")
                        sb.AppendLine("<td class='TableHead' style='width:25%;'>Remarks</td>")
                        sb.AppendLine("<td class='TableHead' style='width:20%;'>Prepared By</td>")
                        sb.AppendLine("</tr>")
                        iMedicineSl = 0
                        ' Same columns and cell rules as the admission notes table: the date falls
                        ' back from the rounds date to VSD_DATE, and Remarks is the comma-joined
                        ' observation string.
                        For Each DrmedicineReq As DataRow In dtConsultationNotes.Rows
                            sb.AppendLine("<tr>")
                            sb.AppendLine("<td class='TableData'>")
                            If Not IsDBNull(DrmedicineReq("IRD_ROUNDSDATE")) Then
                                sb.AppendLine(genFunc.GetDateString(CDate(DrmedicineReq("IRD_ROUNDSDATE")), "dd/MM/yyyy"))
                            ElseIf Not IsDBNull(DrmedicineReq("VSD_DATE")) Then
                                sb.AppendLine(genFunc.GetDateString(CDate(DrmedicineReq("VSD_DATE")), "dd/MM/yyyy"))
                            End If
                            sb.AppendLine("</td>")
                            sb.AppendLine("<td class='TableData'>")
                            If Not IsDBNull(DrmedicineReq("IRD_ROUNDSDATE")) Then
                                sb.AppendLine(genFunc.GetDateString(CDate(DrmedicineReq("IRD_ROUNDSDATE")), "hh:mm:ss tt"))
                            ElseIf Not IsDBNull(DrmedicineReq("VSD_DATE")) Then
                                sb.AppendLine(genFunc.GetDateString(CDate(DrmedicineReq("VSD_DATE")), "hh:mm:ss tt"))
                            End If
                            sb.AppendLine("</td>")
                            sb.AppendLine("<td class='TableData'  style='word-break: break-word;'>")
                            If Not IsDBNull(DrmedicineReq("IRC_REMARKS")) Then
                                sb.AppendLine(Server.HtmlEncode(DrmedicineReq("IRC_REMARKS").ToString()))
                            End If
                            sb.AppendLine("</td>")
                            sb.AppendLine("<td class='TableData'>")
                            If Not IsDBNull(DrmedicineReq("IRC_PAIN")) Then
                                sb.AppendLine(DrmedicineReq("IRC_PAIN") & ",")
                            End If
                            If Not IsDBNull(DrmedicineReq("IRC_SLEEP")) Then
                                sb.AppendLine(DrmedicineReq("IRC_SLEEP") & ",")
                            End If

                            If Not IsDBNull(DrmedicineReq("IRC_MOTION")) Then
                                sb.AppendLine(DrmedicineReq("IRC_MOTION") & ",")
                            End If

                            If Not IsDBNull(DrmedicineReq("IRC_URINE")) Then
                                sb.AppendLine(DrmedicineReq("IRC_URINE") & ",")
                            End If

                            If Not IsDBNull(DrmedicineReq("IRC_DRAINAGE")) Then
                                sb.AppendLine(DrmedicineReq("IRC_DRAINAGE") & ",")
                            End If

                            If Not IsDBNull(DrmedicineReq("IRN_DRAINAGEVOL")) Then
                                If DrmedicineReq("IRN_DRAINAGEVOL") > 0 Then
                                    sb.AppendLine(" - " & DrmedicineReq("IRN_DRAINAGEVOL") & " ML,")
                                End If
                            Else
                                sb.AppendLine(",")
                            End If

                            If Not IsDBNull(DrmedicineReq("IRC_DRESSING")) Then
                                sb.AppendLine(DrmedicineReq("IRC_DRESSING") & "")
                            End If
                            sb.AppendLine("</td>")
                            sb.AppendLine("<td class='TableData'>")
                            If Not IsDBNull(DrmedicineReq("DOC_NAME")) Then
                                sb.AppendLine(DrmedicineReq("DOC_NAME"))
                            End If
                            sb.AppendLine("</td>")
                            sb.AppendLine("</tr>")

                        Next

                        sb.AppendLine("</table>")
                        sb.AppendLine("</div>")

                        sb.AppendLine("</div>")
                    End If

                End If

                Dim dtProgressNotes As New DataTable
                If Not (dt Is Nothing) AndAlso dt.Rows.Count > 0 Then
                    If dt.Select("IRC_NOTETYPE in ('P')", "").Length > 0 Then
                        ' Progress notes are filtered and sorted the same way, with type P. The
                        ' Select is tried before the copy so an empty set never reaches
                        ' CopyToDataTable.
                        dtProgressNotes = dt.Select("IRC_NOTETYPE in ('P')", "VSD_DATE DESC,IRD_ROUNDSDATE DESC").CopyToDataTable()

                    Else
                        dtProgressNotes.Clear()

                    End If

                    If Not (dtProgressNotes Is Nothing) AndAlso dtProgressNotes.Rows.Count > 0 Then

                        sb.AppendLine("<div class='TSDashBoard LGBorder W60 W98'>")
                        sb.AppendLine("<h4>Progress Notes : Doctor</h4>")
                        If doctorSettingsDto.EnableTextSelection Then
                            sb.AppendLine("<div class='DashContent selectdashBoard' style='margin-bottom: 0px;' >")
                        Else
                            sb.AppendLine("<div class='DashContent' style='margin-bottom: 0px;' >")
                        End If

                        sb.AppendLine("<table class='TableData FS11 TableDataHover' style='width: 100%;'>")
                        sb.AppendLine("<tr>")

                        sb.AppendLine("<td class='TableHead' style='width:12%;'>Date</td>")
                        sb.AppendLine("<td class='TableHead' style='width:12%;'> Rounds Visit Time</td>")
                        sb.AppendLine("<td class='TableHead' style='width:31%;'>Notes</td>")
                        sb.AppendLine("<td class='TableHead' style='width:25%;'>Remarks</td>")
                        sb.AppendLine("<td class='TableHead' style='width:20%;'>Prepared By</td>")
                        sb.AppendLine("</tr>")
                        iMedicineSl = 0
                        ' Each progress note row is laid out exactly like an admission or
                        ' consultation note row.
                        For Each DrmedicineReq As DataRow In dtProgressNotes.Rows
                            sb.AppendLine("<tr>")
                            sb.AppendLine("<td class='TableData'>")
                            If Not IsDBNull(DrmedicineReq("IRD_ROUNDSDATE")) Then
                                sb.AppendLine(genFunc.GetDateString(CDate(DrmedicineReq("IRD_ROUNDSDATE")), "dd/MM/yyyy"))
                            ElseIf Not IsDBNull(DrmedicineReq("VSD_DATE")) Then
                                sb.AppendLine(genFunc.GetDateString(CDate(DrmedicineReq("VSD_DATE")), "dd/MM/yyyy"))
                            End If
                            sb.AppendLine("</td>")
                            sb.AppendLine("<td class='TableData'>")
                            If Not IsDBNull(DrmedicineReq("IRD_ROUNDSDATE")) Then
                                sb.AppendLine(genFunc.GetDateString(CDate(DrmedicineReq("IRD_ROUNDSDATE")), "hh:mm:ss tt"))
                            ElseIf Not IsDBNull(DrmedicineReq("VSD_DATE")) Then
                                sb.AppendLine(genFunc.GetDateString(CDate(DrmedicineReq("VSD_DATE")), "hh:mm:ss tt"))
                            End If
                            sb.AppendLine("</td>")
                            sb.AppendLine("<td class='TableData'  style='word-break: break-word;'>")
                            If Not IsDBNull(DrmedicineReq("IRC_REMARKS")) Then
                                sb.AppendLine(Server.HtmlEncode(DrmedicineReq("IRC_REMARKS").ToString()))
                            End If
                            sb.AppendLine("</td>")
                            sb.AppendLine("<td class='TableData'>")
                            If Not IsDBNull(DrmedicineReq("IRC_PAIN")) Then
                                sb.AppendLine(DrmedicineReq("IRC_PAIN") & ",")
                            End If
                            If Not IsDBNull(DrmedicineReq("IRC_SLEEP")) Then
                                sb.AppendLine(DrmedicineReq("IRC_SLEEP") & ",")
                            End If

                            If Not IsDBNull(DrmedicineReq("IRC_MOTION")) Then
                                sb.AppendLine(DrmedicineReq("IRC_MOTION") & ",")
                            End If

                            If Not IsDBNull(DrmedicineReq("IRC_URINE")) Then
                                sb.AppendLine(DrmedicineReq("IRC_URINE") & ",")
                            End If

                            If Not IsDBNull(DrmedicineReq("IRC_DRAINAGE")) Then
                                sb.AppendLine(DrmedicineReq("IRC_DRAINAGE") & ",")
                            End If

                            If Not IsDBNull(DrmedicineReq("IRN_DRAINAGEVOL")) Then
                                If DrmedicineReq("IRN_DRAINAGEVOL") > 0 Then
                                    sb.AppendLine(" - " & DrmedicineReq("IRN_DRAINAGEVOL") & " ML,")
                                End If
                            Else
                                sb.AppendLine(",")
                            End If

                            If Not IsDBNull(DrmedicineReq("IRC_DRESSING")) Then
                                sb.AppendLine(DrmedicineReq("IRC_DRESSING") & "")
                            End If
                            sb.AppendLine("</td>")
                            sb.AppendLine("<td class='TableData'>")
                            If Not IsDBNull(DrmedicineReq("DOC_NAME")) Then
                                sb.AppendLine(DrmedicineReq("DOC_NAME"))
                            End If
                            sb.AppendLine("</td>")
                            sb.AppendLine("</tr>")

                        Next

                        sb.AppendLine("</table>")
                        sb.AppendLine("</div>")

                        sb.AppendLine("</div>")
                    End If

                End If

                Dim bCare As Boolean = False
                If Val(sOpnKey) > 0 Then
                    ' Reloaded with the same "S" call for the care plan. When the key is not
                    ' positive, dt keeps the emptied table, so no care plan appears.
                    dt = ipTreatmentSumReportBLL.GetRoundsofDoctor(ipConsultDto.OpnKey, ipConsultDto.PatientNo, 0, "S", "")
                End If
                ' The filter uses DataTable expression syntax. A row qualifies when any of diet,
                ' nutrition, posted, desired or care plan is not null, or when the pain score
                ' differs from 0. The loop below repeats this test row by row.
                If (Not (dt Is Nothing) AndAlso dt.Rows.Count > 0) AndAlso dt.Select("IRC_DIET is not null or irn_painscore<>0 or irc_nutrition  is not null or irc_posted  is not null or irc_desired  is not null or IRC_CAREPLAN  is not null", "").Length > 0 Then


                    ' bCare records that the box was opened, so the closing divs further down are
                    ' written only in that case.
                    bCare = True
                    sb.AppendLine("<div class='TSDashBoard W98 LGBorder LGShadow W98'>")
                    sb.AppendLine("<h4>Care Plan</h4>")
                    sb.AppendLine("<div class='DashContent' style='margin-bottom: 0px;' >")
                    sb.AppendLine("<table class='TableData FS11 TableDataHover' style='width: 100%;'>")
                    sb.AppendLine("<tr>")

                    sb.AppendLine("<td class='TableHead'>Date</td>")
                    sb.AppendLine("<td class='TableHead'>Rounds Visit Time</td>")
                    sb.AppendLine("<td class='TableHead'>Care Plan</td>")

                    sb.AppendLine("<td class='TableHead'>Diet</td>")
                    sb.AppendLine("<td class='TableHead'> Pain Score</td>")
                    sb.AppendLine("<td class='TableHead'>Nutrition</td>")
                    sb.AppendLine("<td class='TableHead'>Posted For</td>")
                    sb.AppendLine("<td class='TableHead'> Desired Outcome</td>")
                    sb.AppendLine("<td class='TableHead'> Prepared By</td>")

                    sb.AppendLine("</tr>")
                    iMedicineSl = 0
                    For Each drMed As DataRow In dt.Rows

                        ' Rows with none of the six fields are skipped, so the table lists only
                        ' rows with care data even though dt holds every note.
                        If Not IsDBNull(drMed("IRC_DIET")) Or Val(drMed.Item("irn_painscore")) <> 0 Or Not IsDBNull(drMed.Item("irc_nutrition")) Or Not IsDBNull(drMed.Item("irc_posted")) Or Not IsDBNull(drMed.Item("irc_desired")) Or Not IsDBNull(drMed("IRC_CAREPLAN")) Then
                            iMedicineSl = iMedicineSl + 1
                            sb.AppendLine("<tr>")
                            sb.AppendLine("<td class='TableData' >")

                            If Not IsDBNull(drMed("IRD_ROUNDSDATE")) Then
                                sb.AppendLine(genFunc.GetDateString(CDate(drMed("IRD_ROUNDSDATE")), "dd/MM/yyyy"))
                            ElseIf Not IsDBNull(drMed("VSD_DATE")) Then
                                sb.AppendLine(genFunc.GetDateString(CDate(drMed("VSD_DATE")), "dd/MM/yyyy"))
                            End If

                            sb.AppendLine("</td>")

                            sb.AppendLine("<td class='TableData' >")

                            If Not IsDBNull(drMed("IRD_ROUNDSDATE")) Then
                                sb.AppendLine(genFunc.GetDateString(CDate(drMed("IRD_ROUNDSDATE")), "hh:mm:ss tt"))
                            ElseIf Not IsDBNull(drMed("VSD_DATE")) Then
                                sb.AppendLine(genFunc.GetDateString(CDate(drMed("VSD_DATE")), "hh:mm:ss tt"))

                            End If


                            sb.AppendLine("</td>")
                            sb.AppendLine("<td class='TableData'>")
                            If Not IsDBNull(drMed("IRC_CAREPLAN")) Then
                                sb.AppendLine(Server.HtmlEncode(drMed("IRC_CAREPLAN").ToString()))
                            End If
                            sb.AppendLine("</td>")
                            sb.AppendLine("<td class='TableData'>")
                            If Not IsDBNull(drMed("IRC_DIET")) Then
                                sb.AppendLine(Server.HtmlEncode(drMed("IRC_DIET").ToString()))
                            End If
                            sb.AppendLine("</td>")
                            sb.AppendLine("<td class='TableData'>")
                            If Not IsDBNull(drMed("irn_painscore")) Then
                                ' A pain score of 0 prints blank, 11 prints NA, and any other
                                ' value prints as is, so 7 gives "7".
                                If drMed("irn_painscore") = 0 Then
                                    sb.AppendLine("")
                                ElseIf drMed("irn_painscore") = 11 Then
                                    sb.AppendLine("NA")
                                Else
                                    sb.AppendLine(drMed("irn_painscore"))
                                End If
                            End If
                            sb.AppendLine("</td>")
                            sb.AppendLine("<td class='TableData'>")
                            If Not IsDBNull(drMed("irc_nutrition")) Then
                                sb.AppendLine(Server.HtmlEncode(drMed("irc_nutrition").ToString()))
                            End If
                            sb.AppendLine("</td>")
                            sb.AppendLine("<td class='TableData'>")
                            If Not IsDBNull(drMed("irc_posted")) Then
                                sb.AppendLine(Server.HtmlEncode(drMed("irc_posted").ToString()))
                            End If
                            sb.AppendLine("</td>")
                            sb.AppendLine("<td class='TableData'>")
                            If Not IsDBNull(drMed("irc_desired")) Then
                                sb.AppendLine(Server.HtmlEncode(drMed("irc_desired").ToString()))
                            End If
                            sb.AppendLine("</td>")
                            sb.AppendLine("<td class='TableData'>")
                            If Not IsDBNull(drMed("DOC_NAME")) Then
                                sb.AppendLine(drMed("DOC_NAME"))
                            End If
                            sb.AppendLine("</td>")

                            sb.AppendLine("</tr>")
                        End If

                    Next
                    ' Only the table closes here. The two divs close below, and only when dt has
                    ' rows and bCare is set.
                    sb.AppendLine("</table>")
                End If

                ' Both parts are true together exactly when the Care Plan box was opened above, so
                ' the divs balance.
                If dt.Rows.Count > 0 And bCare = True Then

                    sb.AppendLine("</div>")
                    sb.AppendLine("</div>")

                End If

                Dim objTheaterBLL As New Domain.TheaterBLL
                Dim dtTheater As New DataTable

                ' Surgery data for the IPno request value and this patient, fetched for PR and
                ' non-PR callers alike.
                dtTheater = objTheaterBLL.GetMasterData(Request("IPno"), sPatientNo, "", "", "")

                Dim dtSurgeryReq As DataTable = dtTheater.Copy
                Dim dtSurgeries As DataTable
                Dim strSurgeryColumns() As String = {"ReqNo", "SurgeryName", "SurgeryCode", "SurgeryType", "SurgeryTypeCode", "DoctorCode", "DoctorName", "Priority", "AnsType", "SurgeryDate", "AnsTypeCode", "Remarks", "Saved", "Removed", "RQ_STATUS", "RequestStatus", "WoundLevel", "PaymentType", "SurgeryDuration", "SurgeryCptCode", "Assessmentstatus", "SRC_ASSESSTATUS", "SurgeryAliasName", "Reschedule", "Medical", "Surgical", "Obs", "AdmsnOthers", "AdmsnOthersDetails", "SRC_ACCOMODATIONTYPE", "Site", "Side", "SurgicalAssistant", "IsolationRoom", "PreAnaesthesiaApp", "BloodRequired", "NoofUnits", "Type", "BloodInvestigation", "SignificantMedical", "SS_CODE"}
                ' ToTable(True, …) keeps one row for each distinct combination of the listed
                ' columns, so duplicate master rows for the same request collapse into one. Every
                ' listed column must exist in the source, or ToTable throws.
                dtSurgeries = (New System.Data.DataView(dtSurgeryReq)).ToTable(True, strSurgeryColumns)

                If dtSurgeries.Rows.Count > 0 Then
                    sb.AppendLine("<div class='TSDashBoard SixtyPerW LGBorder  W98'>")
                    ' The heading carries a minimize icon with the DocMaximize class and a
                    ' data-value of "0".
                    sb.AppendLine("<h4> SURGERY REQUEST <img src='../img/minimize16.png' border='0' class='DocMaximize FLR' data-value=" & Chr(34) & "0" & Chr(34) & " title='Minimize View' /></h4>")
                    sb.AppendLine("<div class='DashContent' style='margin-bottom: 0px;' >")
                    sb.AppendLine("<table class='TableData FS11 TableDataHover' cellspacing='0' cellpadding='5' style='width:100%;'>")
                    sb.AppendLine("<tr>")
                    sb.AppendLine("<td class='TableHead' style='width:5%;'>Sl#</td>")
                    sb.AppendLine("<td class='TableHead' style='width:15%;'>Req. To Date</td>")
                    sb.AppendLine("<td class='TableHead' style='width:15%;'>Referred To</td>")
                    sb.AppendLine("<td class='TableHead' style='width:25%;'>Surgery</td>")
                    sb.AppendLine("<td class='TableHead' style='width:10%;'>Req. Status</td>")
                    sb.AppendLine("<td class='TableHead' style='width:15%;'>Assessment Status</td>")
                    sb.AppendLine("<td class='TableHead' style='width:15%;'>Remarks</td>")
                    sb.AppendLine("</tr>")
                    iMedicineSl = 0

                    For Each drSurgery As DataRow In dtSurgeries.Rows

                        iMedicineSl = iMedicineSl + 1

                        sb.AppendLine("<tr>")
                        sb.AppendLine("<td class='TableData' style='vertical-align:top;'>" & iMedicineSl & "</td>")
                        ' If() evaluates only the branch it picks, so CDate never receives DBNull.
                        ' The date prints as dd/MM/yyyy hh:mm:ss tt.
                        sb.AppendLine("<td class='TableData' style='vertical-align:top;'>" & If(IsDBNull(drSurgery.Item("SurgeryDate")), "", genFunc.GetDateString(CDate(drSurgery.Item("SurgeryDate")), "dd/MM/yyyy hh:mm:ss tt")) & "</td>")
                        ' The doctor's name is put into proper case after "Dr. "; an empty name
                        ' still prints the prefix.
                        sb.AppendLine("<td class='TableData' style='vertical-align:top;'> Dr. " & StrConv(drSurgery.Item("DoctorName").ToString, VbStrConv.ProperCase) & "</td>")
                        sb.AppendLine("<td class='TableData' style='vertical-align:top;'>" & drSurgery.Item("SurgeryName") & "</td>")
                        sb.AppendLine("<td class='TableData' style='vertical-align:top;'>" & drSurgery.Item("RequestStatus") & "</td>")
                        sb.AppendLine("<td class='TableData' style='vertical-align:top;'>" & drSurgery.Item("Assessmentstatus").ToString & "</td>")


                        If Not IsDBNull(drSurgery.Item("Remarks")) Then

                            ' Remarks are HTML-encoded first, then their line breaks become break
                            ' tags. CRLF is replaced before lone CR and LF so that each Windows
                            ' break gives one tag. "a", CRLF, "b", LF, "c" becomes a, tag, b, tag,
                            ' c; replacing LF first would leave a CR behind and produce two tags.
                            Dim strRemarks3 As String = Server.HtmlEncode(drSurgery.Item("Remarks").ToString)
                            Dim frmtStringSurg As String = ""
                            frmtStringSurg = strRemarks3.Replace(vbCrLf, "<br />")
                            frmtStringSurg = frmtStringSurg.Replace(vbCr, "<br />")
                            frmtStringSurg = frmtStringSurg.Replace(vbLf, "<br />")

                            sb.AppendLine("<td class='TableData'  style='vertical-align:top;'>" & (frmtStringSurg) & "</td>")


                        Else
                            sb.AppendLine("<td class='TableData'></td>")
                        End If

                        sb.AppendLine("</tr>")
                    Next

                    sb.AppendLine("</table>")
                    sb.AppendLine("</div>")
                    sb.AppendLine("</div>")
                End If

                ' Medicine requests and multi-frequency dosages for the consultation. With no
                ' positive key, dt keeps the emptied rounds table, so the Prescription box and its
                ' closing tags are both skipped.
                If Val(sOpnKey) > 0 Then
                    dt = ipMedicineReqBLL.GetMedicineRequest(ipConsultDto.OpnKey, "", False)
                    dtMultiFreq = ipPrescBLL.LoadMultiDosage(ipConsultDto.OpnKey, "")
                End If

                If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then


                    sb.AppendLine("<div class='TSDashBoard SixtyPerW LGBorder LGShadow W98'>")
                    sb.AppendLine("<h4>Prescription </h4>")
                    sb.AppendLine("<div class='DashContent' style='margin-bottom: 0px;' >")
                    sb.AppendLine("<table class='TableData FS11 TableDataHover' style='width: 100%;'>")
                    sb.AppendLine("<tr>")

                    sb.AppendLine("<td class='TableHead' style='width:2%;'>Sl#</td>")
                    sb.AppendLine("<td class='TableHead' style='width:34%;'>Medicine</td>")
                    If bIsPrescriptionHideEnabled = False Then

                        sb.AppendLine("<td class='TableHead' style='width:6%;'>Dosage</td>")
                    End If

                    sb.AppendLine("<td class='TableHead' style='width:12%;'>Frequency</td>")
                    sb.AppendLine("<td class='TableHead' style='width:11%;'>Route</td>")
                    If bIsPrescriptionHideEnabled = False Then

                        sb.AppendLine("<td class='TableHead'  style='text-align:left;width:10%;'>Period</td>")
                    End If
                    sb.AppendLine("<td class='TableHead' style='width:15%;'>Remarks</td>")
                    sb.AppendLine("<td class='TableHead' style='width:10%;'>Status</td>")
                    sb.AppendLine("</tr>")
                    iMedicineSl = 0
                    ' sReqTime holds the previous row's request time, so a group header is written
                    ' only when that time changes.
                    sReqTime = ""

                    For Each DrmedicineReq As DataRow In dt.Rows

                        iMedicineSl = iMedicineSl + 1

                        If Not IsDBNull(DrmedicineReq("Dosage")) Then
                            dMedicineDosage = Val(DrmedicineReq("Dosage"))
                        Else
                            dMedicineDosage = 0.0
                        End If

                        ' Groups compare the time of day only, formatted with the invariant
                        ' culture so the AM/PM text does not depend on the server culture. Rows at
                        ' 10:15:00 AM, 10:15:00 AM and 02:30:00 PM get two headers.
                        Dim sRowReqTime As String = CDate(DrmedicineReq("Reqdate")).ToString("hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture)
                        If sReqTime <> sRowReqTime Then

                            sb.AppendLine("<tr class='DataRow' >")
                            sb.AppendLine("<td ></td>")
                            ' The group header names the ordering doctor and the user who entered
                            ' the request, and colspan 7 spans the remaining columns.
                            sb.AppendLine("<td colspan='7' ><label id='reqDateClass' style='font-size:12px;font-weight:bold;'>" & sRowReqTime & "</label><label>  For <b>Dr." & DrmedicineReq("docname") & "</b>   Entered by <b>" & DrmedicineReq("username") & "</b></label></td>")
                            sb.AppendLine("</tr>")

                        End If

                        ' A row with IMC_STATUS "N" is struck through with ClsItemStrike unless
                        ' its ADV_STATUS is 1. Other rows get no class.
                        sb.AppendLine("<tr " & IIf(DrmedicineReq("IMC_STATUS") = "N", IIf(DrmedicineReq("ADV_STATUS") = 1, "", "class='DataRow ClsItemStrike'"), "") & ">")

                        sb.AppendLine("<td class='TableData'>" & iMedicineSl & "</td>")
                        ' When sPrescCapital is "Y", names print as stored; any other value
                        ' converts them to proper case. With the columns hidden, only the medicine
                        ' name shows and the generic name sits in the title tooltip.
                        If sPrescCapital = "Y" Then
                            If bIsPrescriptionHideEnabled Then
                                sb.AppendLine("<td class='TableData' title='Generic: " & DrmedicineReq("GenericName") & "'>" & DrmedicineReq("MedicineName") & "</td>")
                            Else

                                sb.AppendLine("<td class='TableData'>" & DrmedicineReq("GenericName") & " (" & DrmedicineReq("MedicineName") & ")</td>")
                            End If
                        Else

                            If bIsPrescriptionHideEnabled Then
                                sb.AppendLine("<td class='TableData' title='Generic: " & StrConv(DrmedicineReq("GenericName"), VbStrConv.ProperCase) & "'>" & StrConv(DrmedicineReq("MedicineName"), VbStrConv.ProperCase) & "</td>")
                            Else
                                sb.AppendLine("<td class='TableData'>" & StrConv(DrmedicineReq("GenericName"), VbStrConv.ProperCase) & " (" & StrConv(DrmedicineReq("MedicineName"), VbStrConv.ProperCase) & ")</td>")
                            End If

                        End If

                        ' Multi-frequency items take their dose and frequency from the dtMultiFreq
                        ' rows whose ItemCode matches. Those rows are read by position 7, 3 and 5,
                        ' joined with two spaces, one line per row.
                        If Not IsDBNull(DrmedicineReq("MultipleFreq")) AndAlso DrmedicineReq("MultipleFreq") = "true" Then
                            Dim drMedView() As DataRow
                            If Not dtMultiFreq Is Nothing AndAlso dtMultiFreq.Rows.Count > 0 Then
                                drMedView = dtMultiFreq.Select("ItemCode='" & DrmedicineReq("ItemCode") & "'", "")
                            End If
                            Dim sFreq As String = ""
                            Dim sDose As String = ""
                            Dim bCheck As Boolean = True
                            If Not drMedView Is Nothing AndAlso drMedView.Length > 0 Then
                                Dim iFreqSno As Integer = 0
                                For Each drRow As DataRow In drMedView
                                    If iFreqSno = 0 Then
                                        ' sFreq starts empty, so both branches append the same
                                        ' way: each row adds its three fields and a line break
                                        ' tag.
                                        sFreq = drRow.Item(7) & "  " & drRow.Item(3) & "  " & drRow.Item(5) & "<br/>"
                                    Else
                                        sFreq = sFreq & drRow.Item(7) & "  " & drRow.Item(3) & "  " & drRow.Item(5) & "<br/>"
                                    End If
                                    iFreqSno += 1
                                    ' All per-row doses are stacked one per line. Val gives 0 for
                                    ' a dose that is zero, empty or not numeric, and any such dose
                                    ' switches the cell to the single row dosage instead. Doses
                                    ' "1" and "0.5" print on two lines, while doses "1" and ""
                                    ' print the row dosage.
                                    sDose = sDose & drRow("Dose") & "<br/>"
                                    If Val(drRow("Dose")) <= 0 Then
                                        bCheck = False
                                    End If
                                Next

                                If bIsPrescriptionHideEnabled = False Then
                                    If bCheck Then
                                        sb.AppendLine("<td class='TableData' style='text-align:center'>" & sDose & " </td>")
                                    Else

                                        sb.AppendLine("<td class='TableData' style='text-align:center'>" & dMedicineDosage & " </td>")
                                    End If
                                End If

                                sb.AppendLine("<td class='TableData'>" & sFreq & "</td>")

                            End If

                            ' With no matching rows, the dosage and an empty frequency cell are
                            ' still written so the row has as many cells as the header.
                            If sFreq = "" Then
                                If bIsPrescriptionHideEnabled = False Then sb.AppendLine("<td class='TableData' style='text-align:center'>" & dMedicineDosage & " </td>")
                                sb.AppendLine("<td class='TableData'></td>")
                            End If
                        Else
                            ' Single-frequency items show the row dosage and then Frequency, or a
                            ' blank when it is null.
                            If bIsPrescriptionHideEnabled = False Then
                                sb.AppendLine("<td class='TableData' style='text-align:center'>" & dMedicineDosage & " </td>")
                            End If
                            sb.AppendLine("<td class='TableData'>" & IIf(IsDBNull(DrmedicineReq("Frequency")), "", DrmedicineReq("Frequency")) & "</td>")
                        End If

                        sb.AppendLine("<td class='TableData'>" & IIf(IsDBNull(DrmedicineReq("Route")), "", DrmedicineReq("Route")) & "</td>")

                        If bIsPrescriptionHideEnabled = False Then
                            ' PeriodType "T" with a Period of 0 shows only PeriodTypeDesc.
                            ' Otherwise Period and PeriodTypeDesc are joined, so 5 and "Days" give
                            ' "5 Days".
                            If (Not IsDBNull(DrmedicineReq("PeriodType")) AndAlso DrmedicineReq("PeriodType") = "T") And Not IsDBNull(DrmedicineReq("Period")) AndAlso DrmedicineReq("Period") = 0 Then

                                sb.AppendLine("<td class='TableData' style='text-align:left'>" & IIf(IsDBNull(DrmedicineReq("PeriodTypeDesc")), "", DrmedicineReq("PeriodTypeDesc")) & "</td>")
                            Else
                                sb.AppendLine("<td class='TableData' style='text-align:left'>" & IIf(IsDBNull(DrmedicineReq("Period")), "", DrmedicineReq("Period")) & " " & IIf(IsDBNull(DrmedicineReq("PeriodTypeDesc")), "", DrmedicineReq("PeriodTypeDesc")) & "</td>")
                            End If
                        End If


                        ' Remarks are HTML-encoded, and a null value becomes empty.
                        sb.AppendLine("<td class='TableData'>" & Server.HtmlEncode(IIf(IsDBNull(DrmedicineReq("Remarks")), "", DrmedicineReq("Remarks")).ToString()) & "</td>")
                        ' ADV_STATUS maps 1 to Stop, 2 to Continue, 3 to Stop After Course, 4 to
                        ' Stat & Continue and 5 to Stat; any other value leaves Status blank. The
                        ' approvals table uses the same mapping.
                        sCurrentAdvice = ""
                        If DrmedicineReq("ADV_STATUS") = 1 Then
                            sCurrentAdvice = "Stop"
                        ElseIf DrmedicineReq("ADV_STATUS") = 2 Then
                            sCurrentAdvice = "Continue"
                        ElseIf DrmedicineReq("ADV_STATUS") = 3 Then
                            sCurrentAdvice = "Stop After Course"
                        ElseIf DrmedicineReq("ADV_STATUS") = 4 Then
                            sCurrentAdvice = "Stat & Continue"
                        ElseIf DrmedicineReq("ADV_STATUS") = 5 Then
                            sCurrentAdvice = "Stat"
                        End If

                        sb.AppendLine("<td class='TableData'>" & sCurrentAdvice & "</td>")

                        sb.AppendLine("</tr>")
                        sReqTime = sRowReqTime

                    Next
                    ' Only the table closes here. The Prescription box's two divs close after the
                    ' approvals and other advice, so those land inside the box when it was opened.
                    ' dt is not reassigned in between, so the closing test matches the opening
                    ' one.
                    sb.AppendLine("</table>")
                End If


                Dim bIsPreinstatMed As Boolean = False
                Dim bIsNewMed As Boolean = False
                Dim dvRow As String = ""
                Dim dtPrescapprovals As New DataTable
                If Val(sOpnKey) > 0 Then
                    ' Approvals are fetched for any positive key, whether or not any medicine
                    ' requests were found.
                    dtPrescapprovals = ipMedicineReqBLL.GetApprovedPrescriptions(Val(sOpnKey))
                End If


                If dtPrescapprovals.Rows.Count > 0 Then

                    Dim dtnewprescriptions() As DataRow
                    ' Rows whose NEWOREDIT_ITEM is not 'P' mark changes. With none, only the short
                    ' approved caption and the approver are written; otherwise the full list is
                    ' shown as approved with changes.
                    dtnewprescriptions = dtPrescapprovals.Select("NEWOREDIT_ITEM<>'P'", "")

                    If Not (dtnewprescriptions Is Nothing) AndAlso dtnewprescriptions.Count = 0 Then

                        sb.AppendLine("<table class='TableData FS11 TableDataHover' style='width:100%;'>")
                        sb.AppendLine("<caption style='color: rgb(241, 65, 31);font-weight: bold;text-align: left;'>Prescription Approved.</caption>")
                        ' The approver is the doctor of the first approval row. Rows(0) needs a
                        ' DOCTOR match, or the summary fails into the catch block.
                        dtDoctor = objDoctor.GetDatatable("A.DO_CODE = '" & Replace(dtPrescapprovals.Rows(0)("do_code").ToString, "'", "''") & "'", "", "", "")
                        ' The approval time prints as dd/MM/yyyy hh:mm:ss tt with the invariant
                        ' culture.
                        sb.AppendLine("<caption style='color: rgb(241, 65, 31);font-weight: bold;text-align: left;'> Approved By Dr. " & dtDoctor.Rows(0)("DocName").ToString & " - " & CDate(dtPrescapprovals.Rows(0)("edt_date")).ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "</caption>")
                        sb.AppendLine("</table>")
                    ElseIf Not dtPrescapprovals Is Nothing AndAlso dtPrescapprovals.Rows.Count > 0 Then


                        sb.AppendLine("<table class='TableData FS11 TableDataHover' style='width:100%;'>")
                        sb.AppendLine("<caption style='color: rgb(241, 65, 31);font-weight: bold;text-align: left;'>Prescription Approved with Changes</caption>")
                        dtDoctor = objDoctor.GetDatatable("A.DO_CODE = '" & Replace(dtPrescapprovals.Rows(0)("do_code").ToString, "'", "''") & "'", "", "", "")
                        sb.AppendLine("<caption style='color: rgb(241, 65, 31);font-weight: bold;text-align: left;'> Approved By Dr. " & dtDoctor.Rows(0)("DocName").ToString & " - " & CDate(dtPrescapprovals.Rows(0)("edt_date")).ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "</caption>")
                        sb.AppendLine("<tr>")
                        sb.AppendLine("<td class='TableHead'>Sl#</td>")
                        sb.AppendLine("<td class='TableHead'>Medicine</td>")
                        If bIsPrescriptionHideEnabled = False Then

                            sb.AppendLine("<td class='TableHead' style='text-align:center'>Dosage</td>")
                        End If

                        sb.AppendLine("<td class='TableHead'>Frequency</td>")
                        sb.AppendLine("<td class='TableHead'>Route</td>")
                        If bIsPrescriptionHideEnabled = False Then

                            sb.AppendLine("<td class='TableHead' style='text-align:center'>Period</td>")
                        End If
                        sb.AppendLine("<td class='TableHead'>Remarks</td>")
                        sb.AppendLine("<td class='TableHead'>Status</td>")
                        sb.AppendLine("</tr>")
                        iMedicineSl = 0
                        ' Every approval row is listed, not only the changed ones.
                        For Each DrApprovedPres As DataRow In dtPrescapprovals.Rows
                            iMedicineSl = iMedicineSl + 1
                            If Not IsDBNull(DrApprovedPres("Dosage")) Then
                                dMedicineDosage = Val(DrApprovedPres("Dosage"))
                            Else
                                dMedicineDosage = 0.0
                            End If
                            dvRow = ""
                            ' APPROVE "N" colours the row's cells brown and marks a cancellation;
                            ' otherwise NEWOREDIT_ITEM "N" colours them green as new. The flags
                            ' are never reset inside the loop, so each means at least one such
                            ' row, and together they drive the legend after the table.
                            If DrApprovedPres("APPROVE") = "N" Then
                                dvRow = "style='color: rgb(156, 93, 35);'"
                                bIsPreinstatMed = True
                            ElseIf DrApprovedPres("NEWOREDIT_ITEM") = "N" Then
                                dvRow = "style='color: rgb(28, 182, 71);'"
                                bIsNewMed = True

                            End If
                            sb.AppendLine("<tr >")
                            sb.AppendLine("<td class='TableData'>" & iMedicineSl & "</td>")
                            ' Names here are always in proper case, whatever sPrescCapital holds.
                            sb.AppendLine("<td " & dvRow & " class='TableData'>" & StrConv(DrApprovedPres("GenericName"), VbStrConv.ProperCase) & " (" & StrConv(DrApprovedPres("MedicineName"), VbStrConv.ProperCase) & ")</td>")
                            If bIsPrescriptionHideEnabled = False Then

                                sb.AppendLine("<td " & dvRow & " class='TableData'>" & dMedicineDosage & "</td>")
                            End If

                            sb.AppendLine("<td " & dvRow & " class='TableData'>" & IIf(IsDBNull(DrApprovedPres("Frequency")), "", DrApprovedPres("Frequency")) & "</td>")
                            sb.AppendLine("<td " & dvRow & " class='TableData'>" & IIf(IsDBNull(DrApprovedPres("Route")), "", DrApprovedPres("Route")) & "</td>")
                            If bIsPrescriptionHideEnabled = False Then

                                ' Period is shown on its own, without the PeriodTypeDesc that the
                                ' main table adds.
                                sb.AppendLine("<td " & dvRow & " class='TableData'>" & IIf(IsDBNull(DrApprovedPres("Period")), "", DrApprovedPres("Period")) & "</td>")
                            End If
                            sb.AppendLine("<td " & dvRow & " class='TableData'>" & Server.HtmlEncode(IIf(IsDBNull(DrApprovedPres("Remarks")), "", DrApprovedPres("Remarks")).ToString()) & "</td>")
                            sCurrentAdvice = ""
                            If DrApprovedPres("ADV_STATUS") = 1 Then
                                sCurrentAdvice = "Stop"
                            ElseIf DrApprovedPres("ADV_STATUS") = 2 Then
                                sCurrentAdvice = "Continue"
                            ElseIf DrApprovedPres("ADV_STATUS") = 3 Then
                                sCurrentAdvice = "Stop After Course"
                            ElseIf DrApprovedPres("ADV_STATUS") = 4 Then
                                sCurrentAdvice = "Stat & Continue"
                            ElseIf DrApprovedPres("ADV_STATUS") = 5 Then
                                sCurrentAdvice = "Stat"
                            End If
                            sb.AppendLine("<td " & dvRow & " class='TableData'>" & sCurrentAdvice & "</td>")

                            sb.AppendLine("</tr>")
                        Next
                        ' Legend cells appear only for the colours actually used: [Cancelled] in
                        ' brown and [New] in green.
                        If bIsPreinstatMed = True Or bIsNewMed = True Then
                            sb.AppendLine("<tr>")
                            If bIsPreinstatMed = True Then
                                sb.AppendLine("<td style='color: rgb(156, 93, 35);' >[Cancelled]</td>")
                            End If
                            If bIsNewMed = True Then
                                sb.AppendLine("<td style='color: rgb(28, 182, 71);' >[New]</td>")
                            End If
                            sb.AppendLine("</tr>")
                        End If
                        sb.AppendLine("</table>")
                    End If

                End If

                If Not IsNothing(ipConsultDto) Then
                    ' The other advice text is trimmed and HTML-encoded. It is written even when
                    ' there was no prescription, and then it stands outside any box.
                    If ipConsultDto.IPOthrAdvice.Trim.Length > 0 Then
                        sb.AppendLine("<div class='SubText'> Other Advices </div><br />")
                        sb.AppendLine("<div class='divArticle' >")

                        sb.AppendLine(Server.HtmlEncode(ipConsultDto.IPOthrAdvice.Trim()))
                        sb.AppendLine("</div>")

                    End If
                End If

                ' Closes the Prescription box. dt still holds the medicine requests, so this test
                ' matches the one that opened the box.
                If (dt.Rows.Count) > 0 Then
                    sb.AppendLine("</div>")
                    sb.AppendLine("</div>")


                End If
                Dim dtOnLoadPrint As New DateTime()
                ' The visit's day, with its time dropped by the dd/MM/yyyy round trip, is passed
                ' with the IpNo request value. The returned HTML is appended as is.
                genFunc.ConvertToDate(ipConsultDto.VisitDate.ToString("dd/MM/yyyy"), dtOnLoadPrint, "dd/MM/yyyy")

                sb.AppendLine(Me.GenerateSpecialCareInstructionsList(Request("IpNo"), dtOnLoadPrint))


                ' Vital signs are left out for PR callers.
                If Request("CallFrom") <> "PR" Then
                    Dim ipvitalbll As New Domain.IPVitalSignsBLL()
                    ' Vitals are read for the consultation's VisitSlNo and VisitDate.
                    dt = ipvitalbll.GetIPPatientVitals(ipConsultDto.VisitSlNo, ipConsultDto.VisitDate, "N")
                    If (Not (dt Is Nothing) AndAlso dt.Rows.Count > 0) Then
                        ' The box sits inside a one-cell table. The three closing tags after the
                        ' vitals table are written under the same row-count test.
                        sb.AppendLine("<table style='width:100%;'><tr><td><div class='TSDashBoard W98 LGBorder LGShadow W98' style='overflow: visible'> ")
                        sb.AppendLine("<h4>Vital Signs</h4>")
                        sb.AppendLine("<div class='DashContent' style='margin-bottom: 0px; overflow: visible'>")
                    End If
                    If (Not (dt Is Nothing) AndAlso dt.Rows.Count > 0) Then


                        sb.AppendLine("<table class='TableData FS11 TableDataHover' style='width:100%;'>")
                        sb.AppendLine("<tr>")
                        sb.AppendLine("<td class='TableHead'>Time</td>")
                        sb.AppendLine("<td class='TableHead'>BP<br/>(mm/Hg)</td>")
                        sb.AppendLine("<td class='TableHead'>Pulse<br/>(/min)</td>")
                        ' Only the header's unit follows DefaultUnitOfTemp: "C" gives Celsius and
                        ' any other value gives Fahrenheit. Temperatures print as stored, without
                        ' conversion.
                        If hospitalsettingDto.DefaultUnitOfTemp = "C" Then
                            sb.AppendLine("<td class='TableHead'>TMP<br/>(<sup>o</sup>C)</td>")
                        Else
                            sb.AppendLine("<td class='TableHead'>TMP<br/>(<sup>o</sup>F)</td>")
                        End If
                        sb.AppendLine("<td class='TableHead'>RSP<br/>(/min)</td>")
                        sb.AppendLine("<td class='TableHead'>Weight(kg)</td>")
                        sb.AppendLine("<td class='TableHead'>Height(cm)</td>")
                        sb.AppendLine("<td class='TableHead'>SPO<sub>2</sub><br/>(%)</td>")
                        sb.AppendLine("<td class='TableHead'>PCO<sub>2</sub><br/>(%)</td>")
                        sb.AppendLine("<td class='TableHead'>CVP<br/>(mm/H<sub>2</sub>O)</td>")
                        sb.AppendLine("<td class='TableHead'>ETCO<sub>2</sub><br/>(%)</td>")
                        sb.AppendLine("<td class='TableHead'>HCO<sub>3</sub><br/>(%)</td>")
                        sb.AppendLine("<td class='TableHead'>pH<br/>(mol/L)</td>")
                        sb.AppendLine("<td class='TableHead'>FHS<br/>(bpm)</td>")
                        sb.AppendLine("<td class='TableHead'>RBS<br/>(mg/dL)</td>")
                        sb.AppendLine("<td class='TableHead' title='Head Circumference'>H C<br/>(cm)</td>")
                        sb.AppendLine("<td class='TableHead' title=' Apgar Score'>A S</td>")
                        sb.AppendLine("<td class='TableHead' title='Abdominal Girth'>A G<br/>(cm)</td>")
                        sb.AppendLine("<td class='TableHead Hidevitalcol flagclass'>Bowel Washing</td>")
                        sb.AppendLine("</tr>")

                        iDiaSlno = 0
                        For Each drCurrentRow As DataRow In dt.Rows
                            iDiaSlno += 1
                            sb.AppendLine("<tr>")
                            sb.AppendLine("<td class='TableData'>")
                            ' Only the reading's time is shown, in 12-hour form with AM/PM.
                            sb.AppendLine(genFunc.GetDateString(CDate(drCurrentRow("VTD_DATE")), "hh:mm:ss tt"))
                            sb.AppendLine("</td>")
                            sb.AppendLine("<td class='TableData' style='text-align:left'>")

                            ' SBP and DBP are joined with " - " only when both exist, so 120 and
                            ' 80 print "120 - 80". A DBP on its own prints by itself.
                            If Not IsDBNull(drCurrentRow("SBP")) Then
                                sb.AppendLine(drCurrentRow("SBP"))
                            End If
                            If Not IsDBNull(drCurrentRow("DBP")) Then
                                If Not IsDBNull(drCurrentRow("SBP")) Then
                                    sb.AppendLine(" - ")
                                End If

                                sb.AppendLine(drCurrentRow("DBP"))
                            End If

                            sb.AppendLine("</td>")

                            sb.AppendLine("<td class='TableData' style='text-align:left'>")
                            If Not IsDBNull(drCurrentRow("Pulse")) Then
                                sb.AppendLine(drCurrentRow("Pulse"))
                            End If
                            sb.AppendLine("</td>")

                            sb.AppendLine("<td class='TableData' style='text-align:left'>")
                            If Not IsDBNull(drCurrentRow("Temperature")) Then
                                sb.AppendLine(drCurrentRow("Temperature"))
                            End If
                            sb.AppendLine("</td>")

                            sb.AppendLine("<td class='TableData' style='text-align:left'>")
                            If Not IsDBNull(drCurrentRow("Respiration")) Then
                                sb.AppendLine(drCurrentRow("Respiration"))
                            End If
                            sb.AppendLine("</td>")

                            sb.AppendLine("<td class='TableData' style='text-align:left'>")

                            ' Weight and height are hidden when Val gives 0, so a stored 0 shows
                            ' as blank.
                            If Val(drCurrentRow("VTN_WEIGHT")) <> 0 Then
                                sb.AppendLine(drCurrentRow("VTN_WEIGHT"))
                            End If
                            sb.AppendLine("</td>")

                            sb.AppendLine("<td class='TableData' style='text-align:left'>")
                            If Val(drCurrentRow("VTN_HEIGHT")) <> 0 Then
                                sb.AppendLine(drCurrentRow("VTN_HEIGHT"))
                            End If

                            sb.AppendLine("</td>")
                            sb.AppendLine("<td class='TableData'style='text-align:left'>")
                            If Not IsDBNull(drCurrentRow("SPO2")) Then
                                sb.AppendLine(drCurrentRow("SPO2"))
                            End If
                            sb.AppendLine("</td>")

                            sb.AppendLine("<td class='TableData'style='text-align:left'>")
                            If Not IsDBNull(drCurrentRow("PCO2")) Then
                                sb.AppendLine(drCurrentRow("PCO2"))
                            End If
                            sb.AppendLine("</td>")


                            sb.AppendLine("<td class='TableData'style='text-align:left'>")
                            If Not IsDBNull(drCurrentRow("CVP")) Then
                                sb.AppendLine(drCurrentRow("CVP"))
                            End If
                            sb.AppendLine("</td>")

                            sb.AppendLine("<td class='TableData'style='text-align:left'>")
                            If Not IsDBNull(drCurrentRow("ETCO2")) Then
                                sb.AppendLine(drCurrentRow("ETCO2"))
                            End If
                            sb.AppendLine("</td>")

                            sb.AppendLine("<td class='TableData'style='text-align:left'>")
                            If Not IsDBNull(drCurrentRow("HCO3")) Then
                                sb.AppendLine(drCurrentRow("HCO3"))
                            End If
                            sb.AppendLine("</td>")

                            sb.AppendLine("<td class='TableData'style='text-align:left'>")
                            If Not IsDBNull(drCurrentRow("PH")) Then
                                sb.AppendLine(drCurrentRow("PH"))
                            End If
                            sb.AppendLine("</td>")

                            sb.AppendLine("<td class='TableData'style='text-align:left'>")
                            If Not IsDBNull(drCurrentRow("FHS")) Then
                                sb.AppendLine(drCurrentRow("FHS"))
                            End If
                            sb.AppendLine("</td>")

                            sb.AppendLine("<td class='TableData'style='text-align:left'>")
                            If Not IsDBNull(drCurrentRow("RBS")) Then
                                sb.AppendLine(drCurrentRow("RBS"))
                            End If
                            sb.AppendLine("</td>")

                            sb.AppendLine("<td class='TableData'style='text-align:left'>")
                            If Not IsDBNull(drCurrentRow("VTN_HC")) Then
                                sb.AppendLine(drCurrentRow("VTN_HC"))
                            End If
                            sb.AppendLine("</td>")

                            sb.AppendLine("<td class='TableData'style='text-align:left'>")
                            If Not IsDBNull(drCurrentRow("VTN_APGAR")) Then
                                sb.AppendLine(drCurrentRow("VTN_APGAR"))
                            End If
                            sb.AppendLine("</td>")

                            sb.AppendLine("<td class='TableData'style='text-align:left'>")
                            If Not IsDBNull(drCurrentRow("VTN_ABDOMGIRTH")) Then
                                sb.AppendLine(drCurrentRow("VTN_ABDOMGIRTH"))
                            End If
                            sb.AppendLine("</td>")

                            sb.AppendLine("<td class='TableData Hidevitalcol flagclass' style='text-align:center'>")
                            ' A BowelWash of "Y" prints Yes, and any other non-null value prints
                            ' No.
                            If Not IsDBNull(drCurrentRow("BowelWash")) Then
                                sb.AppendLine(IIf(drCurrentRow("BowelWash") = "Y", "Yes", "No"))
                            End If
                            sb.AppendLine("</td>")

                            sb.AppendLine("</tr>")

                        Next
                        sb.AppendLine("</table>")
                        sb.AppendLine("</div>")
                        sb.AppendLine("</div></td></tr></table>")
                    End If
                End If

            End If

            ' Investigations run for every call, outside the key check. Val turns an "undefined"
            ' or empty key into 0 before the lookup.
            Dim objInvestigationBLL As New Domain.IPInvestigationBLL()
            Dim dtInvestigation As New DataTable()
            Dim sProcedureValue As String
            Dim sProcedureName As String = ""
            Dim sSubHead As String = ""
            Dim iInvestigationSl As Integer
            dtInvestigation = objInvestigationBLL.LoadInvestigations(Val(sOpnKey), Nothing, Nothing, Nothing, Nothing, Request("DoCode"))
            If dtInvestigation.Rows.Count > 0 Then


                sb.AppendLine("<div class='TSDashBoard LGBorder LGShadow W60 W98'>")
                sb.AppendLine("<h4>Investigation Orders </h4>")
                sb.AppendLine("<div class='DashContent' style='margin-bottom: 0px;' >")
                sb.AppendLine("<table class='TableData' style='width:100%;'>")
                sb.AppendLine("<tr>")
                sb.AppendLine("<th class='TableHead' align='left' style='width:5px;'>Sl#</th>")
                sb.AppendLine("<th class='TableHead' align='left;'  style='text-align:left;' >Time</th>")
                sb.AppendLine("<th class='TableHead' align='left;'  style='text-align:left;' >Description</th>")
                sb.AppendLine("<th class='TableHead' align='left' style='' >Remarks</th>")
                sb.AppendLine("<th class='TableHead' align='left' style='' >Priority</th>")
                ' The last header cell names the ordering doctor, taken from the first row only.
                If Not IsDBNull(dtInvestigation.Rows(0)("DocName")) Then
                    sb.AppendLine("<th class='TableHead' align='left' style='' ><b> For Dr." & dtInvestigation.Rows(0)("DocName") & "</b></th>")
                Else
                    sb.AppendLine("<th class='TableHead' align='left' style='' ></th>")
                End If
                sb.AppendLine("</tr>")
            End If

            Dim drCurrentRowProc As DataRow
            sProcedureValue = ""
            Dim sDoctorName As String = ""
            Dim sEntUser As String = ""
            ' Rows are sorted by PROCNAME and then newest request first, so each group header is
            ' written once, when the name changes. sProcedureName starts as "", so rows whose
            ' PROCNAME is null or empty get no header of their own if they come first.
            For Each drCurrentRowProc In dtInvestigation.Select("", "PROCNAME Asc,ReqDate desc")
                If Not IsDBNull(drCurrentRowProc("DocName")) Then
                    sDoctorName = drCurrentRowProc("DocName")
                End If

                If Not IsDBNull(drCurrentRowProc("UserName")) Then
                    sEntUser = drCurrentRowProc("UserName")
                End If

                sProcedureValue = IIf(IsDBNull(drCurrentRowProc("PROCNAME")), "", drCurrentRowProc("PROCNAME"))
                If sProcedureValue <> sProcedureName Then
                    sProcedureName = IIf(IsDBNull(drCurrentRowProc("PROCNAME")), "", drCurrentRowProc("PROCNAME"))

                    sb.AppendLine("<tr>")
                    ' PROCEDURE and TREATMENT are relabelled as investigative and treatment
                    ' procedures; other names are shown as they are.
                    If drCurrentRowProc("PROCNAME") = "PROCEDURE" Then
                        sSubHead = "INVESTIGATIVE PROCEDURE"

                    ElseIf drCurrentRowProc("PROCNAME") = "TREATMENT" Then
                        sSubHead = "TREATMENT PROCEDURE"
                    Else

                        sSubHead = IIf(IsDBNull(drCurrentRowProc("PROCNAME")), "", drCurrentRowProc("PROCNAME"))
                    End If
                    sb.AppendLine("<td class='TableData' style='color:#000203;font-weight:bold;text-align:left;padding:5px;' colspan='6' >" & sSubHead & "</td>")
                    sb.AppendLine("</tr>")
                End If

                ' The serial number runs across all groups and is not restarted per group.
                iInvestigationSl = iInvestigationSl + 1
                sb.AppendLine("<tr>")
                sb.AppendLine("<td class='TableData'>" & iInvestigationSl & "</td>")
                Dim dRequestDate As DateTime
                ' ReqDate is parsed with the day-first pattern, and only its time is printed, with
                ' the invariant culture.
                genFunc.ConvertToDate(drCurrentRowProc("ReqDate"), dRequestDate, "dd/MM/yyyy hh:mm:ss tt")
                sb.AppendLine("<td class='TableData' style='text-align:left;'>" & dRequestDate.ToString("hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "</td>")


                ' A future request that has a FutureDate gets a red "(Requested for …)" note after
                ' its proper-cased description.
                If Not IsDBNull(drCurrentRowProc("IsFutureRequest")) AndAlso drCurrentRowProc("IsFutureRequest") = "true" AndAlso Not IsDBNull(drCurrentRowProc("FutureDate")) Then
                    sb.AppendLine("<td class='TableData' style='text-align:left;'>" & StrConv(drCurrentRowProc.Item("Description"), VbStrConv.ProperCase) & "<span style='color:red;'> (Requested for " & drCurrentRowProc("FutureDate") & ")</span></td>")
                Else
                    sb.AppendLine("<td class='TableData' style='text-align:left;'>" & StrConv(drCurrentRowProc.Item("Description"), VbStrConv.ProperCase) & "</td>")
                End If


                sb.AppendLine("<td class='TableData' style='word-break:break-word;'>" & Server.HtmlEncode(IIf(IsDBNull(drCurrentRowProc.Item("Remarks")), "", drCurrentRowProc.Item("Remarks")).ToString()) & "</td>")
                Dim sPriority As String = ""
                ' H shows Urgent and S shows Stat; anything else, including an empty priority,
                ' shows Routine.
                If drCurrentRowProc("PROCD_PRIORITY") & "" = "H" Then
                    sPriority = "Urgent"
                ElseIf drCurrentRowProc("PROCD_PRIORITY") & "" = "S" Then
                    sPriority = "Stat"
                Else

                    sPriority = "Routine"
                End If
                sb.AppendLine("<td class='TableData' style='word-break:break-word;'>" & sPriority & "</td>")
                sb.AppendLine("<td class='TableData' style='word-break:break-word;'>Entered by: <b>" & IIf(IsDBNull(drCurrentRowProc("UserName")), "", drCurrentRowProc("UserName")) & "</b></td>")
                sb.AppendLine("</tr>")
            Next
            ' The orders table closes only when it was opened. The two box divs close after the
            ' Other investigation block below, so that block sits inside the box.
            If dtInvestigation.Rows.Count > 0 Then
                sb.AppendLine("</table>")
            End If

            If Not IsNothing(ipConsultDto) Then
                ' Free-text other investigations. When there are no orders, this table stands
                ' outside any box.
                If ipConsultDto.IPOthrInvestigation.Length > 0 Then
                    sb.AppendLine("<table style='width:100%;margin-top:10px;margin-bottom:10px;'>")
                    sb.AppendLine("<tr>")
                    sb.AppendLine("<td class='TableData' style='width:50%;font-weight:bold;font-size:12px;color:Maroon;border-bottom:1px solid silver;'>Other</td>")
                    sb.AppendLine("</tr>")
                    sb.AppendLine("<tr>")
                    sb.AppendLine("<td colspan='2' class='TableData' style='width:50%;font-weight:bold;font-size:12px;text-align:left;color:Maroon;word-break:break-word;'>" & Server.HtmlEncode(ipConsultDto.IPOthrInvestigation) & "</td>")
                    sb.AppendLine("</tr>")
                    sb.AppendLine("</table>")
                End If
            End If
            If dtInvestigation.Rows.Count > 0 Then
                sb.AppendLine("</div>")
                sb.AppendLine("</div>")
            End If


            If Not IsNothing(ipConsultDto) Then
                ' Get string containing  Verbal Order Note
                Dim sVerbalOrderNote As String = ""
                ' LoadVerbalOrder builds the verbal-order HTML for the patient, visit, doctor and
                ' date, passing "ALL"; an empty result adds no box.
                sVerbalOrderNote = Me.LoadVerbalOrder(ipConsultDto.PatientNo, ipConsultDto.VisitSlNo, ipConsultDto.DoctorCode, ipConsultDto.VisitDate, "ALL")
                If sVerbalOrderNote <> "" Then
                    sb.AppendLine("<div class='TSDashBoard ThirtyPerW LGBorder LGShadow W98'>")
                    sb.AppendLine("<h4>Verbal Order</h4>")
                    sb.AppendLine(sVerbalOrderNote)
                    sb.AppendLine("</div>")
                End If

                ' Nurses' progress notes are left out for PR callers, like the vital signs.
                If Request("CallFrom") <> "PR" Then
                    Dim ipNursingNotesBLL As New Domain.IPNursingNotesBLL
                    Dim drRows As DataRow
                    Dim dtNewdate As New DateTime()
                    ' Gives the visit's day without its time, through the same dd/MM/yyyy round
                    ' trip.
                    genFunc.ConvertToDate(ipConsultDto.VisitDate.ToString("dd/MM/yyyy"), dtNewdate, "dd/MM/yyyy")
                    dt = ipNursingNotesBLL.GetNursingNotes(ipConsultDto.VisitSlNo, dtNewdate, "")


                    If (Not (dt Is Nothing) AndAlso dt.Rows.Count > 0) Then


                        sb.AppendLine("<div class='TSDashBoard W98 LGBorder LGShadow' style='overflow: visible'> ")
                        sb.AppendLine("<h4>Progress Notes : Nurses</h4>")
                        sb.AppendLine("<div class='DashContent' style='margin-bottom: 0px; overflow: visible'>")
                    End If

                    If (Not (dt Is Nothing) AndAlso dt.Rows.Count > 0) Then

                        sb.AppendLine("<table class='TableData FS11 TableDataHover' style='width:100%;'>")
                        sb.AppendLine("<tr>")
                        sb.AppendLine("<td class='TableHead'>Time</td>")
                        sb.AppendLine("<td class='TableHead'>Nurses Notes</td>")
                        sb.AppendLine("<td class='TableHead'>Action Plan</td>")
                        sb.AppendLine("<td class='TableHead'>Nurse</td>")
                        sb.AppendLine("</tr>")

                        For Each drRows In dt.Rows
                            sb.AppendLine("<tr>")
                            sb.AppendLine("<td class='TableData'>")
                            ' Only the note's time is shown. The notes and the action plan are
                            ' HTML-encoded, and the nurse's name comes from UseName.
                            sb.AppendLine(genFunc.GetDateString(CDate(drRows("NTD_DATE")), "hh:mm:ss tt"))
                            sb.AppendLine("</td>")
                            sb.AppendLine("<td class='TableData' style='word-break: break-word;'>")
                            If Not IsDBNull(drRows("Nursing_Note")) Then
                                sb.AppendLine(Server.HtmlEncode(drRows("Nursing_Note").ToString()))
                            End If
                            sb.AppendLine("</td>")
                            sb.AppendLine("<td class='TableData'>")
                            If Not IsDBNull(drRows("Planof_Action")) Then
                                sb.AppendLine(Server.HtmlEncode(drRows("Planof_Action").ToString()))
                            End If
                            sb.AppendLine("</td>")
                            sb.AppendLine("<td class='TableData'>")
                            If Not IsDBNull(drRows("UseName")) Then
                                sb.AppendLine(drRows("UseName"))
                            End If
                            sb.AppendLine("</td>")

                            sb.AppendLine("</tr>")
                        Next

                        sb.AppendLine("</table>")
                        sb.AppendLine("</div>")
                        sb.AppendLine("</div>")


                    End If
                End If
            End If

            ' Reached only when every section succeeded; only then does the built HTML leave the
            ' method.
            sEMRIPString = sb.ToString()


        Catch ex As Exception
            Dim genFunction As New GenFunction
            ' Logs the method name, the message and the raw URL. The failure text goes straight
            ' into the response, and whatever had been built in sb is discarded.
            genFunction.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")

            Response.Write("Failed to Load Treatment Summary.")
        End Try


        Return sEMRIPString
    End Function

End Class

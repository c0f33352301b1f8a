Imports System.IO
Imports System.Data
Imports System.Resources
Imports System.Globalization
Imports System.Web.UI
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core.BasicMasterDtoListInstance
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web.UI.HtmlControls
Imports Cylaza.Sysatro.CAS.Domain
Imports System.Text
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports iTextSharp.text.html
Imports iTextSharp.text.xml
Imports SautinSoft
Imports System.Web.UI.WebControls
Imports System.Net.Mail
Imports Cylaza.Sysatro.PdfGenerator

Partial Public Class EMR_TeatmentSummaryPrint
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Builds the whole treatment summary as one HTML string, section by section, in a fixed order.
    ''' The order is complaints, examination findings, diagnosis, histories, vitals, investigations,
    ''' radiology, prescription, advices, allergies, reports, treatment notes, disposal, references,
    ''' observation notes, discharge, dialysis and emergency medicines. Most sections come from the
    ''' consultation loaded by sOpnKey. Some come from patient-wide tables keyed by sPatientNo, and
    ''' some from query-string values such as Pt_No, VisitNo and DoCode rather than from the
    ''' parameters. A section whose data is empty writes no heading. Any exception is logged and the
    ''' function returns Nothing instead of partial HTML.
    ''' </summary>
    Private Function LoadTreatment_Summary(ByVal sPatientNo As String, ByVal sDoctor As String, ByVal sOpnKey As String, Optional ByVal VisitNo As String = "", Optional ByVal MultiVitals As String = "") As String
        Dim dtTemp As DataTable
        ' objDBFunctions is used only for date formatting in the multi-vitals block and the
        ' discharge block; the last-vitals block formats its date through objFunction instead.
        Dim objDBFunctions As New ClassDbFunctions
        Dim objEMRItem As New EMRItemBLL
        Dim dtCompExam As New DataTable
        Dim sb As New StringBuilder
        Dim row As DataRow

        ' The consultation record is the shared source for every fallback text block below
        ' (Complaints, HistoryOfComplaints, GeneralExam, LocalExam, SpecialComments,
        ' OtherDiagnosis, PastMedicalHistory, OtherAllergy, the treatment/surgery notes and the
        ' disposal fields), so it must be loaded before any section is written.
        Dim objOpConsult As New OpConsultDto
        Dim objOpConsultBLL As New OpConsultBLL
        Dim objFunction As GenFunction
        objFunction = New GenFunction
        Dim objHospSettings As New HospitalSettingsDto
        Dim objSettingsBLL As New SettingsBLL
        Dim objDocSet As New DoctorSettingsDto


        ' Everything up to the Return runs inside this Try, so a failure in any single section,
        ' such as a missing column or a failed lookup, discards the whole summary rather than
        ' returning the sections built so far.
        Try
            ' Hospital settings are read once up front; only DefaultUnitOfTemp is used below, to
            ' pick the F or C suffix for temperature in both vitals layouts.
            objHospSettings = objSettingsBLL.GetHospitalSettings()


            ' Val turns the key text into a number by reading its leading digits, so "123" and
            ' "123abc" both load consultation 123, and text with no leading digits becomes 0.
            objOpConsult = objOpConsultBLL.GetOpConsultation(Val(sOpnKey))
            ' Doctor settings are looked up by the consultation's own doctor code, not by the
            ' sDoctor argument; only EnableDuplicatePrescription is read later, to decide whether
            ' discharge medicines get a red marker.
            objDocSet = objSettingsBLL.GetDoctorSettings(objOpConsult.DoctorCode)
            ' Type "1" rows are the structured chief complaints printed under the Complaints
            ' heading; the same dtCompExam variable is reused for each later type, so each section
            ' must finish with it before the next load replaces it.
            dtCompExam = objEMRItem.LoadCompExam(sOpnKey, "1", , , , , 0)
            ' This table stays open through complaints, history, grouped items, review of systems,
            ' physical examination and special comments, and is closed once after the special
            ' comments block.
            sb.AppendLine(" <table class='TableData' style='width:100%;'>")
            sb.AppendLine("   <tr>")
            sb.AppendLine("   <td colspan='2'></td>")
            sb.AppendLine("   </tr>")
            ' Structured complaint rows take priority; the free-text Complaints field on the
            ' consultation is printed only when there are no type-1 rows.
            If dtCompExam.Rows.Count > 0 Then
                sb.AppendLine("   <tr>")
                sb.AppendLine("   <td colspan='2' class='PrintSubTitle'>Complaints</td>")
                sb.AppendLine("   </tr>")
                sb.AppendLine("    <tr>")
                sb.AppendLine("   <th class='TableHead' style='width:25%;' align='left' >Chief Complaints</th>")
                sb.AppendLine("   <th class='TableHead' style='width:75%;' align='left'>Remarks</td></th>")
                sb.AppendLine("   </tr>")
                For Each row In dtCompExam.Rows
                    ' The period suffix is added only when Val(Period) is above zero. For example
                    ' Period 3 with a PERIODTYPE that GetPeriodType maps to "Days" gives "Fever (3
                    ' Days)", while Period 0 or blank gives just "Fever ".
                    sb.AppendLine("<tr>" _
                                & "<td>" _
                                & row("DESCRIPTION") & " " & IIf(Val(row("Period")) > 0, "(" & row("Period") & " " & GetPeriodType(CInt(row("PERIODTYPE"))) & ")", "") & "</td>")
                    ' Remarks are HTML-encoded and shown with pre-wrap, so line breaks typed by
                    ' the user survive in the printout without being turned into tags.
                    sb.AppendLine("<td style='white-space: pre-wrap;'>" & HttpUtility.HtmlEncode(row("REMARKS").ToString()) & "</td>" _
                                & "</tr>")
                Next
            Else
                ' This is the path for consultations that have only the free-text complaint field
                ' and no structured rows. pre-line keeps the typed line breaks after encoding.
                If objOpConsult.Complaints.Length > 0 Then
                    'Load From Old Data
                    sb.AppendLine(" <table class='TableData' style='width:100%;'>")
                    sb.AppendLine("   <tr>")
                    sb.AppendLine("   <td colspan='2' class='PrintSubTitle'>Complaints</td>")
                    sb.AppendLine("   </tr>")
                    sb.AppendLine("<tr>" _
                                & "<td colspan='2' align='left' style='white-space:pre-line;' >" & HttpUtility.HtmlEncode(objOpConsult.Complaints) & "</td>" _
                            & "</tr>")
                End If
            End If

            ' In type "10" rows, each row's own DESCRIPTION becomes a sub-heading, and its REMARKS
            ' fill the next row across both columns.
            dtCompExam = objEMRItem.LoadCompExam(sOpnKey, "10", , , , , 0)
            If dtCompExam.Rows.Count > 0 Then
                For Each row In dtCompExam.Rows
                    sb.AppendLine("<tr>" _
                            & "<td  class='PrintSubTitle'>" & row("DESCRIPTION") & "</td>" _
                            & "<td>&nbsp;</td>" _
                        & "</tr>")
                    ' Remarks here are written without encoding, so any markup stored in REMARKS
                    ' is rendered as HTML in the summary.
                    sb.AppendLine("<tr>" _
                                & "<td colspan='2' align='left' style='white-space:normal;' >" & row("REMARKS") & "</td>" _
                        & "</tr>")

                Next
            End If

            ' Type "2" rows are printed under "History of Complaints"; the heading is written only
            ' when rows exist, and the rows follow in a separate check on the same count.
            dtCompExam = objEMRItem.LoadCompExam(sOpnKey, "2", , , , , 0)
            If dtCompExam.Rows.Count > 0 Then
                sb.AppendLine("<tr>" _
                            & "<td  class='PrintSubTitle'>History of Complaints</td>" _
                            & "<td>&nbsp;</td>" _
                        & "</tr>")
            End If
            If dtCompExam.Rows.Count > 0 Then
                For Each row In dtCompExam.Rows
                    sb.AppendLine("<tr>" _
                            & "<td  align='left'>" & row("DESCRIPTION") & "</td>")
                    sb.AppendLine("<td align='left' style='white-space:normal;' >" & row("REMARKS") & "</td>" _
                        & "</tr>")

                Next
            Else
                ' When there are no type-2 rows, the consultation's HistoryOfComplaints text is
                ' used instead, with its own copy of the same heading.
                If objOpConsult.HistoryOfComplaints.Length > 0 Then
                    'Load From Old Data
                    sb.AppendLine("<tr>" _
                            & "<td  class='PrintSubTitle'>History of Complaints</td>" _
                            & "<td>&nbsp;</td>" _
                        & "</tr>")

                    sb.AppendLine("<tr>" _
                                & "<td colspan='2' align='left' style='white-space:normal;' >" & objOpConsult.HistoryOfComplaints & "</td>" _
                        & "</tr>")

                End If
            End If

            ' Calling LoadCompExam without a type returns rows of every type for the consultation.
            ' The types handled by their own sections (1 through 10) are filtered out below,
            ' leaving only the remaining types.
            dtTemp = objEMRItem.LoadCompExam(sOpnKey, , , , , , 0)
            ' Clearing is needed because dtCompExam still holds the type-2 rows. If the filter
            ' below finds nothing, the table is not replaced, and without this Clear those history
            ' rows would be printed a second time in the grouped section.
            dtCompExam.Clear()
            Dim sLastBeforeRemark = ""
            ' The Select is run first as a count check because CopyToDataTable throws on an empty
            ' row set; the second Select then sorts by EDC_REPKEY so rows sharing a key are
            ' adjacent.
            If dtTemp.Select("COMPEXAMTYPE not in (1,2,3,4,5,6,7,8,9,10)").Length > 0 Then
                ' Sorting by EDC_REPKEY is what lets the loop below write one heading per group by
                ' comparing each row with the previous one.
                dtCompExam = dtTemp.Select("COMPEXAMTYPE not in (1,2,3,4,5,6,7,8,9,10)", "EDC_REPKEY").CopyToDataTable
            End If
            If dtCompExam.Rows.Count > 0 Then
                For Each row In dtCompExam.Rows
                    ' A heading is written only when the group key changes. For example, keys A,
                    ' A, B give headings before rows 1 and 3 only. Null keys are compared as "",
                    ' and the tracker also starts at "", so rows with a null key at the start get
                    ' no heading.
                    If IIf(IsDBNull(row("EDC_REPKEY")) = True, "", row("EDC_REPKEY")) <> sLastBeforeRemark Then
                        sb.AppendLine("<tr>" _
                                & "<td  class='PrintSubTitle'>" & row("EDC_REPKEY") & "</td>" _
                                & "<td>&nbsp;</td>" _
                            & "</tr>")
                    End If
                    sb.AppendLine("<tr>" _
                            & "<td  align='left'>" & row("DESCRIPTION") & " " & IIf(Val(row("Period")) > 0, "(" & row("Period") & " " & GetPeriodType(CInt(row("PERIODTYPE"))) & ")", "") & "</td>")
                    sb.AppendLine("<td align='left' style='white-space:normal;' >" & row("REMARKS") & "</td>" _
                        & "</tr>")
                    ' The tracker is updated after each row with the same null-to-empty rule used
                    ' in the comparison, so a group of null keys stays one group.
                    sLastBeforeRemark = IIf(IsDBNull(row("EDC_REPKEY")) = True, "", row("EDC_REPKEY"))
                Next
            Else
                ' The consultation's Complaints text is checked again here, so when there are
                ' neither type-1 rows nor grouped rows the same text appears both under
                ' "Complaints" and under "Chief Complaints".
                If objOpConsult.Complaints.Length > 0 Then
                    'Load From Old Data
                    sb.AppendLine("<tr>" _
                            & "<td  class='PrintSubTitle'>Chief Complaints</td>" _
                            & "<td>&nbsp;</td>" _
                        & "</tr>")

                    sb.AppendLine("<tr>" _
                                & "<td colspan='2' align='left' style='white-space:normal;' >" & HttpUtility.HtmlEncode(objOpConsult.Complaints) & "</td>" _
                        & "</tr>")

                End If
            End If

            ' The Clear empties the grouped rows before the variable is pointed at the type "5"
            ' result.
            dtCompExam.Clear()
            ' Type "5" rows are printed under "Review of systems"; when there are none, the
            ' consultation's GeneralExam text is used under "General Examination".
            dtCompExam = objEMRItem.LoadCompExam(sOpnKey, "5", , , , , 0)
            If dtCompExam.Rows.Count > 0 Then
                sb.AppendLine("<tr>" _
                            & "<td  class='PrintSubTitle'>Review of systems</td>" _
                            & "<td>&nbsp;</td>" _
                        & "</tr>")
            End If
            ' Each review-of-systems row writes description and remarks cells, both unencoded,
            ' with normal wrapping.
            If dtCompExam.Rows.Count > 0 Then
                For Each row In dtCompExam.Rows
                    sb.AppendLine("<td align='left' style='white-space:normal;'>" & row("DESCRIPTION") & "</td>")
                    sb.AppendLine("<td align='left' style='white-space:normal;'>" & row("REMARKS") & "</td>" _
                        & "</tr>")
                Next
            Else
                ' GeneralExam is written as a single cell without encoding.
                If objOpConsult.GeneralExam.Length > 0 Then
                    'Load From Old Data
                    sb.AppendLine("<tr>" _
                            & "<td  class='PrintSubTitle'>General Examination</td>" _
                            & "<td>&nbsp;</td>" _
                        & "</tr>")
                    sb.AppendLine("<tr>" _
                                & "<td style='white-space:normal;'>" & objOpConsult.GeneralExam & "</td>" _
                        & "</tr>")
                End If
            End If

            ' Type "6" rows are printed under "Physical Examination"; when there are none, the
            ' consultation's LocalExam text is printed under "Local Examination" across both
            ' columns.
            dtCompExam = objEMRItem.LoadCompExam(sOpnKey, "6", , , , , 0)
            If dtCompExam.Rows.Count > 0 Then
                sb.AppendLine("<tr >" _
                            & "<td  class='PrintSubTitle'>Physical Examination</td>" _
                            & "<td>&nbsp;</td>" _
                        & "</tr>")
            End If
            If dtCompExam.Rows.Count > 0 Then
                For Each row In dtCompExam.Rows
                    sb.AppendLine("<tr>" _
                            & "<td align='left' style='white-space:normal;'>" & row("DESCRIPTION") & "</td>")
                    sb.AppendLine("<td align='left' style='white-space:normal;'>" & row("REMARKS") & "</td>" _
                        & "</tr>")
                Next
            Else
                If objOpConsult.LocalExam.Length > 0 Then
                    sb.AppendLine("<tr>" _
                                & "<td class='PrintSubTitle'>Local Examination</td>" _
                                & "</tr>")
                    sb.AppendLine("<tr>" _
                                & "<td colspan='2' style='white-space:normal;'>" & objOpConsult.LocalExam & "</td>" _
                        & "</tr>")
                End If
            End If

            ' Special comments print only when they are non-blank and either the consultation does
            ' not hide them (HideSplComment "N") or the DoCode in the query string equals the
            ' consultation's doctor code. Hidden comments therefore still appear for that doctor.
            ' And/Or here evaluate both sides, so all properties are read even when the first test
            ' fails.
            If objOpConsult.SpecialComments.Trim() <> "" And (objOpConsult.HideSplComment = "N" Or Request("Docode") = objOpConsult.DoctorCode) Then
                sb.AppendLine("<tr >" _
                          & "<td  class='PrintSubTitle'> Special Comments</td>" _
                      & "</tr>")

                Dim comment = objOpConsult.SpecialComments
                Dim sUpdatedComment As String = ""
                ' Encoding happens before newline replacement so the inserted <br> tags are not
                ' themselves encoded. CRLF is replaced first, so "a\r\nb" becomes "a<br>b"; doing
                ' the lone CR or LF first would turn it into "a<br><br>b".
                sUpdatedComment = HttpUtility.HtmlEncode(comment).Replace(vbCrLf, "<br>")
                sUpdatedComment = sUpdatedComment.Replace(vbCr, "<br>")
                sUpdatedComment = sUpdatedComment.Replace(vbLf, "<br>")
                sb.AppendLine("<tr>" _
                      & "<td align='left' colspan='2' style='white-space:normal;word-break:break-word;width:100%;'>" & sUpdatedComment & "</td>" _
                  & "</tr>")
            End If
            ' Closes the table opened at the start of the complaints section, after the last block
            ' that writes into it.
            sb.AppendLine("</table>")

            Dim sDiag As String

            Dim objDiagBLL As New DiagnosisBLL
            Dim blnSecDiag As Boolean = False
            Dim RowCount As Integer = 0
            ' Diagnoses are loaded for this patient and consultation; the Diagnosis table is
            ' opened when either coded diagnoses or the OtherDiagnosis text exist, and the close
            ' below uses the same condition so the tags pair up.
            dtTemp = objDiagBLL.LoadDiagnosis(sPatientNo, sOpnKey)
            If dtTemp.Rows.Count > 0 Or objOpConsult.OtherDiagnosis.Trim.Length > 0 Then
                sb.AppendLine(" <table class='TableData' style='width:100%;'>")
                sb.AppendLine("<tr>" _
                               & "<td  class='PrintSubTitle' >Diagnosis</td>" _
                               & "<td style='width:80%;' >&nbsp;</td>" _
                            & "</tr>")
            End If
            ' Rows are sorted ascending by ICD_LEVEL, so principal (level 1) rows come first. The
            ' label column is filled by level: levels 1, 2, 2, 3 give Principal, Secondary, blank,
            ' blank. Only the first level-2 row gets the Secondary label because blnSecDiag stays
            ' True afterwards.
            For Each row In dtTemp.Select("", "ICD_LEVEL")
                sb.AppendLine("    <tr>")
                ' The level-2 test is checked before level 1, but a level-1 row never meets it, so
                ' every level-1 row is labelled Principal Diagnosis.
                If row("ICD_LEVEL") = 2 And blnSecDiag = False Then
                    blnSecDiag = True
                    sb.AppendLine("   <td>Secondary Diagnosis </td>")
                ElseIf row("ICD_LEVEL") = 1 Then
                    sb.AppendLine("   <td>Principal Diagnosis </td>")
                Else
                    sb.AppendLine("   <td>&nbsp;</td>")
                End If
                sDiag = ""

                sb.AppendLine("<td style='white-space:normal;'>")
                ' An ICD_TYPE of 1 prefixes the code with "? "; a null ICD_TYPE is checked first
                ' so the comparison is never made against DBNull. sDiag is reset to empty for each
                ' row and appended after the description.
                If Not IsDBNull(row("ICD_TYPE")) AndAlso row("ICD_TYPE") = 1 Then
                    sb.AppendLine("<b>? " & row("ICD_CODE") & "</b> - " & row("ICD_DESC") & sDiag & "</td></tr>")
                Else
                    sb.AppendLine("<b>" & row("ICD_CODE") & "</b> - " & row("ICD_DESC") & sDiag & "</td></tr>")
                End If

            Next
            ' OtherDiagnosis is printed last, trimmed, as its own labelled row, and the table is
            ' closed under the same condition that opened it.
            If dtTemp.Rows.Count > 0 Or objOpConsult.OtherDiagnosis.Trim.Length > 0 Then
                If objOpConsult.OtherDiagnosis.Trim.Length > 0 Then
                    sb.AppendLine("    <tr>")
                    sb.AppendLine("   <td style='width:20%;' >Other Diagnosis </td>")
                    sb.AppendLine("<td style='white-space:normal;width:80%;'> " & objOpConsult.OtherDiagnosis.Trim() & "</td></tr>")
                End If
                sb.AppendLine("</table>")
            End If

            ' Past medical history (type "3") is read by patient number rather than by
            ' consultation, so it covers the patient's recorded history and not only this visit.
            dtCompExam = objEMRItem.LoadCompExamByPatientNo(0, sPatientNo, "3")
            If dtCompExam.Rows.Count > 0 Or objOpConsult.PastMedicalHistory.Length > 0 Then
                sb.AppendLine(" <table class='TableData' style='width:100%;'>")
                sb.AppendLine("    <tr>")
                sb.AppendLine("   <td colspan='2' class='PrintSubTitle'>Past Medical History</td>")
                sb.AppendLine("   </tr>")
                sb.AppendLine("    <tr>")
                sb.AppendLine("   <td style='width:25%;font-weight: bold;' align='left'>Past Medical History</td>")
                sb.AppendLine("   <td style='width:75%;font-weight: bold;' align='left' >Remarks</td>")
                sb.AppendLine("   </tr>")
            End If


            ' The loop runs on the row count alone, so with no rows nothing is written, and the
            ' header written above is skipped under the same condition.
            For Each row In dtCompExam.Rows
                sb.AppendLine("<tr>" _
                            & "<td align='left'>" & row("DESCRIPTION") & " " & IIf(Val(row("Period")) > 0, "(" & row("Period") & " " & GetPeriodType(CInt(row("PERIODTYPE"))) & ")", "") & "</td>")
                sb.AppendLine("<td align='left' style='white-space:pre-wrap;'>" & HttpUtility.HtmlEncode(row("REMARKS").ToString()) & "</td>" _
                        & "</tr>")
            Next
            ' The consultation's PastMedicalHistory text is appended as an "Others" row after any
            ' structured rows, encoded with pre-wrap.
            If objOpConsult.PastMedicalHistory.Length > 0 Then

                sb.AppendLine("<tr>" _
                            & "<td align='left'>Others</td>")
                sb.AppendLine("<td align='left' style='white-space:pre-wrap;'>" & HttpUtility.HtmlEncode(objOpConsult.PastMedicalHistory) & "</td>" _
                        & "</tr>")
            End If
            If dtCompExam.Rows.Count > 0 Or objOpConsult.PastMedicalHistory.Length > 0 Then
                sb.AppendLine(" </table>")
            End If

            ' Past surgical history (type "4") is also read by patient number; unlike medical
            ' history it has no free-text fallback, so the table appears only when rows exist.
            dtCompExam = objEMRItem.LoadCompExamByPatientNo(0, sPatientNo, "4")
            If dtCompExam.Rows.Count > 0 Then
                sb.AppendLine(" <table class='TableData' style='width:100%;'>")
                sb.AppendLine("    <tr>")
                sb.AppendLine("   <td colspan='2' class='PrintSubTitle'>Past Surgical History</td>")
                sb.AppendLine("   </tr>")
                sb.AppendLine("    <tr>")
                sb.AppendLine("   <td style='width:25%;font-weight: bold;' align='left' >Past Surgical History</td>")
                sb.AppendLine("   <td style='width:75%;font-weight: bold;' align='left'>Remarks</td>")
                sb.AppendLine("   </tr>")
            End If

            For Each row In dtCompExam.Rows
                sb.AppendLine("<tr>" _
                            & "<td align='left'>" & row("DESCRIPTION") & " " & IIf(Val(row("Period")) > 0, "(" & row("Period") & " " & GetPeriodType(CInt(row("PERIODTYPE"))) & ")", "") & "</td>")
                sb.AppendLine("<td align='left' style='white-space:pre-wrap;'>" & HttpUtility.HtmlEncode(row("REMARKS").ToString()) & "</td>" _
                        & "</tr>")
            Next
            If dtCompExam.Rows.Count > 0 Then
                sb.AppendLine("</table>")
            End If
            ' Social history (type "7") is read per consultation and follows the same open, rows,
            ' close pattern keyed on its row count.
            dtCompExam = objEMRItem.LoadCompExam(sOpnKey, "7", , , , , 0)
            If dtCompExam.Rows.Count > 0 Then
                sb.AppendLine(" <table class='TableData' style='width:100%;'>")
                sb.AppendLine("    <tr>")
                sb.AppendLine("   <td colspan='2' class='PrintSubTitle'>Social History</td>")
                sb.AppendLine("   </tr>")
                sb.AppendLine("    <tr>")
                sb.AppendLine("   <td style='width:25%;font-weight: bold;' align='left' >Social History</td>")
                sb.AppendLine("   <td style='width:75%;font-weight: bold;' align='left'>Remarks</td>")
                sb.AppendLine("   </tr>")
            End If

            For Each row In dtCompExam.Rows
                sb.AppendLine("<tr>" _
                            & "<td align='left'>" & row("DESCRIPTION") & " " & IIf(Val(row("Period")) > 0, "(" & row("Period") & " " & GetPeriodType(CInt(row("PERIODTYPE"))) & ")", "") & "</td>")
                sb.AppendLine("<td align='left' style='white-space:pre-wrap;'>" & HttpUtility.HtmlEncode(row("REMARKS").ToString()) & "</td>" _
                        & "</tr>")
            Next
            If dtCompExam.Rows.Count > 0 Then
                sb.AppendLine("</table>")
            End If
            Dim objVitalsBLL As New VitalsBLL
            Dim dr As DataRow

            ' Vitals are fetched by patient, visit date, visit number and the MultiVitals flag.
            ' The newest row by ENT_DATE is taken as dr and is used both as the "any vitals?"
            ' check and as the single row for the last-vitals layout.
            dtTemp = objVitalsBLL.RetrieveByVisitDate(sPatientNo, 10, objOpConsult.VisitDate, VisitNo, MultiVitals)
            ' FirstOrDefault returns Nothing for an empty selection, which makes both layouts
            ' below write no vitals block at all.
            dr = dtTemp.Select("", "ENT_DATE desc").FirstOrDefault()
            ' With MultiVitals "Y", every returned row gets its own dated sub-block in the table's
            ' order. Otherwise only the newest row is shown, under "Last Vitals".
            If MultiVitals = "Y" Then
                If dr IsNot Nothing Then
                    sb.AppendLine("<div style='width:25%;float:left;margin-left:3px;'>")
                    sb.AppendLine("<table style='width:100%;border:1px solid #999494;' id='tblVitals' cellspacing='0' cellpadding='0'>")
                    sb.AppendLine("<tr><th colspan='2' style='color:#fff;background-color: #999494;padding: 5px;'>Vitals</th></tr>")
                    For Each row In dtTemp.Rows
                        ' Each row's timestamp is formatted as day/month/year with 12-hour time,
                        ' for example "05/03/2024 02:15:00 PM".
                        sb.AppendLine("<tr><th colspan='2' style='background-color: #CFCFCF;padding: 5px;color: black;text-align:left;'>" & objDBFunctions.GetDateString(row("ENT_DATE"), "dd/MM/yyyy hh:mm:ss tt") & "</th></tr>")
                        ' Each vital gets a row only when Val of its value is non-zero, so zero
                        ' and text with no leading digits are both hidden. The temperature suffix
                        ' is F only when the hospital unit setting is exactly "F"; any other
                        ' setting shows C.
                        sb.AppendLine(IIf(Val(row("TEMPERATURE")) <> 0, "<tr ><td style='background-color: #E7E4E4;'>Temperature</td><td> <b> " & row("TEMPERATURE") & "<sup> O</sup> " & IIf(objHospSettings.DefaultUnitOfTemp = "F", "F", "C") & "</b></td></tr>", ""))
                        sb.AppendLine(IIf(Val(row("PULSE")) <> 0, "<tr><td style='background-color: #E7E4E4;'>Pulse</td><td>  <b> " & row("PULSE") & "/min </b></td></tr>", ""))
                        sb.AppendLine(IIf(Val(row("RESPIRATION")) <> 0, "<tr><td style='background-color: #E7E4E4;'>Respiration</td><td>  <b> " & row("RESPIRATION") & "/min </b></td></tr>", ""))
                        ' Blood pressure is gated on SBP alone; DBP is printed as stored, so SBP
                        ' 120 with DBP 80 gives "120 / 80 mm Hg".
                        sb.AppendLine(IIf(Val(row("SBP")) <> 0, "<tr><td style='background-color: #E7E4E4;'>Blood Pressure</td><td>  <b> " & row("SBP") & " / " & row("DBP") & " mm Hg </b></td></tr>", ""))
                        sb.AppendLine(IIf(Val(row("WEIGHT")) <> 0, "<tr><td style='background-color: #E7E4E4;'>Weight</td><td>  <b> " & row("WEIGHT") & " kg </b></td></tr>", ""))
                        sb.AppendLine(IIf(Val(row("HEIGHT")) <> 0, "<tr><td style='background-color: #E7E4E4;'>Height</td><td>  <b> " & row("HEIGHT") & " cm </b></td></tr>", ""))
                        sb.AppendLine(IIf(Val(row("BMI")) <> 0, "<tr><td style='background-color: #E7E4E4;'>BMI</td><td>  <b> " & row("BMI") & " kg/m<sup>2</sup> </b></td></tr>", ""))
                        sb.AppendLine(IIf(Val(row("BSA")) <> 0, "<tr><td style='background-color: #E7E4E4;'>BSA</td><td>  <b> " & row("BSA") & " m<sup>2</sup> </b></td></tr>", ""))
                        sb.AppendLine(IIf(Val(row("HR")) <> 0, "<tr><td style='background-color: #E7E4E4;'>HR</td><td>  <b> " & row("HR") & "/min </b></td></tr>", ""))
                        sb.AppendLine(IIf(Val(row("HEADC")) <> 0, "<tr><td style='background-color: #E7E4E4;'>Head Circum</td><td>  <b> " & row("HEADC") & " cm </b></td></tr>", ""))
                        sb.AppendLine(IIf(Val(row("BIRTHWEIGHT")) <> 0, "<tr><td style='background-color: #E7E4E4;'>Birth Weight</td><td>  <b> " & row("BIRTHWEIGHT") & " kg </b></td></tr>", ""))
                        sb.AppendLine(IIf(Val(row("WAISTC")) <> 0, "<tr><td style='background-color: #E7E4E4;'>Waist Circum</td><td>  <b> " & row("WAISTC") & " cm </b></td></tr>", ""))
                        sb.AppendLine(IIf(Val(row("HIPC")) <> 0, "<tr><td style='background-color: #E7E4E4;'>Hip Circum</td><td>  <b> " & row("HIPC") & " cm </b></td></tr>", ""))
                        sb.AppendLine(IIf(Val(row("MIDARMC")) <> 0, "<tr><td style='background-color: #E7E4E4;'>Mid-Arm Circum</td><td>  <b> " & row("MIDARMC") & " cm </b></td></tr>", ""))
                        sb.AppendLine(IIf(Val(row("HEADNECKC")) <> 0, "<tr><td style='background-color: #E7E4E4;'>Head Neck Circum</td><td>  <b> " & row("HEADNECKC") & " cm </b></td></tr>", ""))
                        sb.AppendLine(IIf(Val(row("SPO2")) <> 0, "<tr><td style='background-color: #E7E4E4;'>SpO<sub>2</sub></td><td>  <b> " & row("SPO2") & " % </b></td></tr>", ""))
                        sb.AppendLine(IIf(Val(row("CRT")) <> 0, "<tr><td style='background-color: #E7E4E4;'>CRT</td><td>  <b>" & row("CRT") & " sec </b></td></tr>", ""))
                        sb.AppendLine(IIf(Val(row("BGLEVEL")) <> 0, "<tr><td style='background-color: #E7E4E4;'>BG Level</td><td>  <b>" & row("BGLEVEL") & " mg/dl </b></td></tr>", ""))
                        ' Pain score and EWS are formatted with "0", so a stored 3.6 prints as 4
                        ' and 3.0 prints as 3.
                        sb.AppendLine(IIf(Val(row("PAINSCORE")) <> 0, "<tr><td style='background-color: #E7E4E4;'>Pain Score</td><td>  <b>" & Format(row("PAINSCORE"), "0") & " </b></td></tr>", ""))
                        sb.AppendLine(IIf(Val(row("EWS")) <> 0, "<tr><td style='background-color: #E7E4E4;'>EWS</td><td>  <b>" & Format(row("EWS"), "0") & " </b></td></tr>", ""))
                    Next
                    sb.AppendLine("</table>")
                    sb.AppendLine("</div>")
                End If
            Else
                ' The last-vitals layout repeats the multi layout for dr only, with the same
                ' zero-hiding rule for each field.
                If dr IsNot Nothing Then
                    sb.AppendLine("<div style='width:25%;float:left;margin-left:3px;'>")
                    sb.AppendLine("<table class='TableData' style='width:100%;border:1px solid #999494;color:black;' id='tblVitals' cellspacing='0' cellpadding='0'>")
                    sb.AppendLine("<tr><th colspan='2' style='color:#fff;background-color: #999494;padding: 5px;'>Last Vitals</th></tr>")
                    ' This date uses objFunction's GetDateString with the same format string as
                    ' the multi-vitals layout.
                    sb.AppendLine("<tr><th colspan='2' style='background-color: #CFCFCF;padding: 5px;color: black;'>" & objFunction.GetDateString(dr("ENT_DATE"), "dd/MM/yyyy hh:mm:ss tt") & "</th></tr>")
                    sb.AppendLine(IIf(Val(dr("TEMPERATURE")) <> 0, "<tr><td style='background-color: #E7E4E4;'>Temperature</td><td> <b> " & dr("TEMPERATURE") & "<sup> O</sup>" & IIf(objHospSettings.DefaultUnitOfTemp = "F", "F", "C") & " </b></td></tr>", ""))
                    sb.AppendLine(IIf(Val(dr("PULSE")) <> 0, "<tr><td style='background-color: #E7E4E4;'>Pulse</td><td>  <b> " & dr("PULSE") & "/min </b></td></tr>", ""))
                    sb.AppendLine(IIf(Val(dr("RESPIRATION")) <> 0, "<tr><td style='background-color: #E7E4E4;'>Respiration</td><td>  <b> " & dr("RESPIRATION") & "/min </b></td></tr>", ""))
                    sb.AppendLine(IIf(Val(dr("SBP")) <> 0, "<tr><td style='background-color: #E7E4E4;'>Blood Pressure</td><td>  <b> " & dr("SBP") & " / " & dr("DBP") & " mm Hg </b></td></tr>", ""))
                    sb.AppendLine(IIf(Val(dr("WEIGHT")) <> 0, "<tr><td style='background-color: #E7E4E4;'>Weight</td><td>  <b> " & dr("WEIGHT") & " kg </b></td></tr>", ""))
                    sb.AppendLine(IIf(Val(dr("HEIGHT")) <> 0, "<tr><td style='background-color: #E7E4E4;'>Height</td><td>  <b> " & dr("HEIGHT") & " cm </b></td></tr>", ""))
                    sb.AppendLine(IIf(Val(dr("BMI")) <> 0, "<tr><td style='background-color: #E7E4E4;'>BMI</td><td>  <b> " & dr("BMI") & " kg/m<sup>2</sup> </b></td></tr>", ""))
                    sb.AppendLine(IIf(Val(dr("BSA")) <> 0, "<tr><td style='background-color: #E7E4E4;'>BSA</td><td>  <b> " & dr("BSA") & " m<sup>2</sup> </b></td></tr>", ""))
                    sb.AppendLine(IIf(Val(dr("HR")) <> 0, "<tr><td style='background-color: #E7E4E4;'>HR</td><td>  <b> " & dr("HR") & "/min </b></td></tr>", ""))
                    sb.AppendLine(IIf(Val(dr("HEADC")) <> 0, "<tr><td style='background-color: #E7E4E4;'>Head Circum</td><td>  <b> " & dr("HEADC") & " cm </b></td></tr>", ""))
                    sb.AppendLine(IIf(Val(dr("BIRTHWEIGHT")) <> 0, "<tr><td style='background-color: #E7E4E4;'>Birth Weight</td><td>  <b> " & dr("BIRTHWEIGHT") & " kg </b></td></tr>", ""))
                    sb.AppendLine(IIf(Val(dr("WAISTC")) <> 0, "<tr><td style='background-color: #E7E4E4;'>Waist Circum</td><td>  <b> " & dr("WAISTC") & " cm </b></td></tr>", ""))
                    sb.AppendLine(IIf(Val(dr("HIPC")) <> 0, "<tr><td style='background-color: #E7E4E4;'>Hip Circum</td><td>  <b> " & dr("HIPC") & " cm </b></td></tr>", ""))
                    sb.AppendLine(IIf(Val(dr("MIDARMC")) <> 0, "<tr><td style='background-color: #E7E4E4;'>Mid-arm Circumference</td><td>  <b> " & dr("MIDARMC") & " cm </b></td></tr>", ""))
                    sb.AppendLine(IIf(Val(dr("HEADNECKC")) <> 0, "<tr><td style='background-color: #E7E4E4;'>Head Neck Circumference</td><td>  <b> " & dr("HEADNECKC") & " cm </b></td></tr>", ""))
                    sb.AppendLine(IIf(Val(dr("SPO2")) <> 0, "<tr><td style='background-color: #E7E4E4;'>SpO<sub>2</sub></td><td>  <b> " & dr("SPO2") & " % </b></td></tr>", ""))
                    sb.AppendLine(IIf(Val(dr("CRT")) <> 0, "<tr><td style='background-color: #E7E4E4;'>CRT</td><td>  <b>" & dr("CRT") & " sec </b></td></tr>", ""))
                    sb.AppendLine(IIf(Val(dr("BGLEVEL")) <> 0, "<tr><td style='background-color: #E7E4E4;'>BG Level</td><td>  <b>" & dr("BGLEVEL") & " mg/dl </b></td></tr>", ""))
                    sb.AppendLine(IIf(Val(dr("PAINSCORE")) <> 0, "<tr><td style='background-color: #E7E4E4;'>Pain Score</td><td>  <b>" & Format(dr("PAINSCORE"), "0") & " </b></td></tr>", ""))
                    sb.AppendLine(IIf(Val(dr("EWS")) <> 0, "<tr><td style='background-color: #E7E4E4;'>EWS</td><td>  <b>" & Format(dr("EWS"), "0") & " </b></td></tr>", ""))
                    sb.AppendLine("</table>")
                    sb.AppendLine("</div>")
                End If
            End If


            Dim objInvstBLL As New InvestigationBLL

            ' Investigations of the ClinicalNote type are loaded for the numeric consultation key
            ' and the DoCode taken from the query string.
            dtTemp = objInvstBLL.LoadInvestigations(Val(sOpnKey), InvestigationDto.InvestigationType.ClinicalNote, Request("DoCode"))
            If dtTemp.Rows.Count > 0 Then
                'OpenInvestigation
                sb.AppendLine("<table class='TableData  TableDataHover' style='width:100%;'>")
                sb.AppendLine("    <tr>")
                sb.AppendLine("   <td class='PrintSubTitle'>Investigation</td>")
                sb.AppendLine("   </tr>")
                sb.AppendLine("</table>")
                sb.AppendLine("<table class='TableData  TableDataHover' style='width:100%;'>")
                sb.AppendLine("<tr>")
                sb.AppendLine("<td class='TableHead' style='width: 2%;'>Sl#</td>")
                sb.AppendLine("<td class='TableHead'>Description</td>")
                sb.AppendLine("<td class='TableHead'>CPT Code</td>")
                sb.AppendLine("<td class='TableHead'>Quantity</td>")
                sb.AppendLine("<td  class='TableHead' style='white-space: pre-wrap;'>Remarks</td>")
                sb.AppendLine("</tr>")
                RowCount = 0
                For Each row In dtTemp.Rows
                    RowCount = RowCount + 1
                    sb.AppendLine("<tr>")
                    sb.AppendLine("<td class='TableData' >" & RowCount & "</td>")
                    ' IsFutureRequest is compared as the text "true". The red "Requested for" note
                    ' is added only when that flag is set and FutureDate is not null; otherwise
                    ' the description is printed plainly.
                    If Not IsDBNull(row("IsFutureRequest")) AndAlso row("IsFutureRequest") = "true" AndAlso Not IsDBNull(row("FutureDate")) Then
                        sb.AppendLine("<td class='TableData' style='text-align:left;'><div style='white-space:pre-wrap;min-width:250px;word-break: break-word;'>" & StrConv(row("Description"), vbProperCase) & "<span style='color:red;'> (Requested for " & row("FutureDate") & ")</span></div></td>")
                    Else
                        sb.AppendLine("<td class='TableData' style='text-align:left;white-space: pre-wrap;'>" & StrConv(row("Description"), vbProperCase) & "</td>")
                    End If
                    sb.AppendLine("<td class='TableData' ><div style='white-space:pre-wrap;'>" & row("CPT").ToString & "</div></td>")
                    sb.AppendLine("<td class='TableData' style='text-align:right;' >" & row("Qty").ToString & "</td>")
                    sb.AppendLine("<td style='white-space: pre-wrap;' class='TableData'>" & HttpUtility.HtmlEncode(row("Remarks").ToString) & "</td>")
                    sb.AppendLine("</tr>")
                Next
                sb.AppendLine("</table>")
            End If
            Dim objG As GraphicalRadiologyBLL = New GraphicalRadiologyBLL
            Dim grdt As DataTable = New DataTable
            Dim RowIndex As Int32 = 0
            Dim futureord As Boolean = False
            ' Radiology orders are fetched with pt_no, VisitNo and DoCode read from the query
            ' string, not from the function's parameters.
            grdt = objG.GetSavedData(Request("pt_no"), Request("VisitNo"), Request("DoCode"))
            Dim visitdate As Date
            Dim lastdate As Date
            If grdt.Rows.Count > 0 Then
                ' Rows are sorted ascending by visit date. The copy is guarded by the row count
                ' because CopyToDataTable throws on an empty selection.
                grdt = grdt.Select("", "Vsd_date").CopyToDataTable
            End If
            ' The query-string VisitDate is parsed into visitdate; each order's date is compared
            ' against it to find where future orders begin.
            objFunction.ConvertToDate(Request("VisitDate"), visitdate)
            If grdt.Rows.Count > 0 Then
                sb.AppendLine("<table class='TableData  TableDataHover' style='width:100%;'>")
                sb.AppendLine("    <tr>")
                sb.AppendLine("   <td class='PrintSubTitle'>Radiology Order</td>")
                sb.AppendLine("   </tr>")
                sb.AppendLine("</table>")
                sb.AppendLine("<table id='GraphRadTable' class='TableData' width='100%'>")
                sb.AppendLine("<tr>")
                sb.AppendLine("<th style='text-align:left;width:2%;color:black;' bgcolor='#F5F5F5'>Sl#</th>")
                sb.AppendLine("<th style='text-align:left; width:8%;color:black;' bgcolor='#F5F5F5'>CPT Code</th>")
                sb.AppendLine("<th style='text-align:left;width:30%;color:black;' bgcolor='#F5F5F5'>Body Part/Organ</th>")
                sb.AppendLine("<th style='text-align:left;width:10%;color:black;' bgcolor='#F5F5F5'>Direction</th>")
                sb.AppendLine("<th style='text-align:left;width:10%;display:none;color:black;' bgcolor='#F5F5F5'>Total no view</th>")
                sb.AppendLine("<th style='text-align:left; width:15%;color:black;' bgcolor='#F5F5F5'>Clinical info</th>")
                sb.AppendLine("<th style='text-align:left;width:15%;color:black;' bgcolor='#F5F5F5'>Instruction to technician</th>")
                sb.AppendLine("<th style='text-align:right;width:10%;display:none;color:black; ' bgcolor='#F5F5F5'>Rate</th>")
                sb.AppendLine("</tr>")
                For Each row1 As DataRow In grdt.Rows
                    RowIndex = RowIndex + 1
                    ' The "Future Orders" heading is written once, before the first row whose date
                    ' differs from the visit date, and futureord stops it repeating. For example,
                    ' dates V, V, V+3, V+5 put the heading before row 3. Any rows after that point
                    ' sit under the heading whatever their date.
                    If visitdate <> row1("vsd_date") And futureord = False Then
                        sb.AppendLine("<tr>")
                        sb.AppendLine("<td colspan='8' style='font-weight:bold;'>Future Orders</td>")
                        sb.AppendLine("</tr>")
                        futureord = True
                    End If
                    sb.AppendLine("<tr>")
                    sb.AppendLine("<td>" & RowIndex & "</td>")
                    sb.AppendLine("<td>" & row1("cpt_code") & "</td>")
                    sb.AppendLine("<td style='white-space:pre-wrap;word-break: break-all;' ><label class='GraphTd'>" & row1("Organs") & "</label>")
                    sb.AppendLine("<br/><b>CPT Desc :</b>" & row1("pdc_desc") & "</td>")
                    sb.AppendLine("<td>" & row1("Direction") & "</td>")
                    ' The view count and rate columns are written with display:none, keeping eight
                    ' columns so the heading's colspan='8' spans the full width.
                    sb.AppendLine("<td style='display:none;'>" & row1("TotalView") & "</td>")
                    sb.AppendLine("<td style='white-space:pre-wrap;word-break: break-all;' class='GraphTd'>" & HttpUtility.HtmlEncode(row1("ClinicalInfo").ToString()) & "</td>")
                    sb.AppendLine("<td style='white-space:pre-wrap;word-break: break-all;' class='GraphTd'>" & HttpUtility.HtmlEncode(row1("Instructions").ToString()) & "</td>")
                    sb.AppendLine("<td style='text-align:right;display:none;'>" & row1("PDN_RATE") & "</td>")
                    sb.AppendLine("</tr>")
                    lastdate = row1("vsd_date")
                Next
                sb.AppendLine("</table>")
            End If
            Dim objPrescripBLL As New PrescriptionBLL
            Dim dDosage As Double = 0.0
            Dim sPeriod As String = ""
            Dim sApp As String = "N"
            Dim dtMulti As DataTable = New DataTable
            ' Prescriptions and their per-frequency dose rows are loaded only for a positive
            ' numeric consultation key. A Page value of "PendingAppr" switches the load's approval
            ' argument to "Y".
            If Val(sOpnKey) > 0 Then
                If Len(Request("Page")) > 0 Then
                    If Request("Page") = "PendingAppr" Then
                        sApp = "Y"
                    End If
                End If
                ' The single-row prescription list comes from LoadPrescription; multi-frequency
                ' details are loaded separately into dtMulti and matched to each medicine below.
                dtTemp = objPrescripBLL.LoadPrescription(Val(sOpnKey), "N", , , sApp)
                ' dtMulti holds every multi-dose row for the consultation; the loop filters it per
                ' medicine rather than querying again for each row.
                dtMulti = objPrescripBLL.LoadMultiDosage(Val(sOpnKey), "", "N", "")
            End If

            If dtTemp.Rows.Count > 0 Then

                sb.AppendLine("<table class='TableData' style='width:100%;'>")
                sb.AppendLine("<tr>")
                sb.AppendLine("<td class='PrintSubTitle' style='width:100%;'>Prescription</td>")
                sb.AppendLine("</tr>")
                sb.AppendLine("</table>")

                sb.AppendLine("<table class='TableData' style='width:100%;'>")
                sb.AppendLine("<tr>")
                sb.AppendLine("<th class='TableHead' align='left' style='width:2%;'>Sl#</th>")
                sb.AppendLine("<th class='TableHead' align='left' >Medicine</th>")
                sb.AppendLine("<th class='TableHead' align='left' >Dosage</th>")
                sb.AppendLine("<th class='TableHead' align='left'>Frequency</th>")
                sb.AppendLine("<th class='TableHead' align='left'>Route</th>")
                sb.AppendLine("<th class='TableHead' align='left'>Period</th>")
                sb.AppendLine("<th class='TableHead' align='left'>Remarks</th>")
                sb.AppendLine("<th class='TableHead' align='left'></th>")
                sb.AppendLine("</tr>")
                RowCount = 0
                ' Each prescription row writes eight cells: serial number, medicine, dosage,
                ' frequency, route, period, remarks and the approval marker, matching the header
                ' above.
                For Each row In dtTemp.Rows
                    RowCount = RowCount + 1
                    If Not IsDBNull(row("Dosage")) Then
                        dDosage = Val(row("Dosage"))
                    Else
                        dDosage = 0.0
                    End If
                    sb.AppendLine("<tr>")
                    sb.AppendLine("<td class='TableData'>" & RowCount & "</td>")

                    ' With duplicate prescription enabled in the doctor settings, rows flagged
                    ' DISCMEDICINE "Y" get a red "(Discharge medicine)" marker after the generic
                    ' and brand names.
                    If objDocSet.EnableDuplicatePrescription AndAlso row("DISCMEDICINE") = "Y" Then
                        sb.AppendLine("<td class='TableData' style='white-space:pre-wrap;'>" & StrConv(row("GenericName"), vbProperCase) & " (" & StrConv(row("MedicineName"), vbProperCase) & ")<span style='color:red;'>(Discharge medicine)</span></td>")
                    Else
                        sb.AppendLine("<td class='TableData' style='white-space:pre-wrap;'>" & StrConv(row("GenericName"), vbProperCase) & " (" & StrConv(row("MedicineName"), vbProperCase) & ")</td>")
                    End If

                    ' Medicines with MultipleFreq "true" build their dosage and frequency cells
                    ' from the matching dtMulti rows; all others use the single Dosage and
                    ' Frequency columns.
                    If Not IsDBNull(row("MultipleFreq")) AndAlso row("MultipleFreq") = "true" Then
                        Dim drMulti() As DataRow
                        ' External medicines are matched by ExtMedCode; stock medicines by
                        ' ItemCode together with VSNORDER equal to the row's Slno, so two lines of
                        ' the same item keep separate schedules.
                        If Not IsDBNull(row("ExternalMedicine")) AndAlso row("ExternalMedicine") = "Y" Then
                            drMulti = dtMulti.Select("ExtMedCode='" & row("ExternalMedicineCode") & "'", "")
                        Else
                            drMulti = dtMulti.Select("ItemCode='" & row("ItemCode") & "'  AND VSNORDER='" & row("Slno") & "'", "")
                        End If
                        Dim sFrequency = ""
                        Dim sFreqDose = ""
                        Dim blnFirst = True
                        Dim blnNext = False
                        If drMulti IsNot Nothing Then
                            Dim Index As Integer = 0
                            For Each rowMulti In drMulti
                                Dim sPeriodType As String = ""
                                ' Column 8 holds the period type as text; Days, Months, Hours and
                                ' Weeks are shortened to D, M, H and W, and any other value leaves
                                ' the letter empty.
                                If rowMulti(8) = "Days" Then
                                    sPeriodType = "D"
                                ElseIf rowMulti(8) = "Months" Then
                                    sPeriodType = "M"
                                ElseIf rowMulti(8) = "Hours" Then
                                    sPeriodType = "H"
                                ElseIf rowMulti(8) = "Weeks" Then
                                    sPeriodType = "W"
                                End If
                                ' Each matching row adds one line built from columns 7 and 4 plus
                                ' the period letter, with column 12 in brackets when present, and
                                ' each line ends with <br/>.
                                If Index = 0 Then
                                    sFrequency = rowMulti(7) & " " & rowMulti(4) & "  " & sPeriodType
                                    If Not IsDBNull(rowMulti(12)) Then
                                        sFrequency = sFrequency & " (" & rowMulti(12) & ")" & "<br/>"
                                    Else
                                        sFrequency = sFrequency & "<br/>"
                                    End If
                                Else
                                    sFrequency = sFrequency & rowMulti(7) & "  " & rowMulti(4) & "  " & sPeriodType
                                    If Not IsDBNull(rowMulti(12)) Then
                                        sFrequency = sFrequency & " (" & rowMulti(12) & ")" & "<br/>"
                                    Else
                                        sFrequency = sFrequency & "<br/>"
                                    End If
                                End If


                                Index = Index + 1
                                ' Once any row has a positive dose in column 3, blnNext stays True
                                ' and forces blnFirst True for every later row. The final blnFirst
                                ' is therefore True exactly when at least one row had a positive
                                ' dose. For example, doses 0, 2, 0 give True.
                                If Val(rowMulti(3)) > 0 Then
                                    blnNext = True
                                    blnFirst = True
                                Else
                                    If blnNext = True Then
                                        blnFirst = True
                                    Else
                                        blnFirst = False
                                    End If
                                End If
                                ' The dose list always gets a line per row, including zero doses.
                                ' For example, with UOM "tab", doses 0, 2, 0 give "0 Tab<br/>2
                                ' Tab<br/>0 Tab".
                                sFreqDose = sFreqDose & rowMulti(3) & " " & StrConv(IIf(IsDBNull(row("UOM")), "", row("UOM")), vbProperCase) & "<br/>"

                            Next
                        End If
                        ' When some row had a positive dose, the per-row list is shown. Otherwise
                        ' the single Dosage value is used, or an empty cell when it is zero. With
                        ' no matching rows, blnFirst keeps its initial True and an empty list cell
                        ' is written.
                        If blnFirst = True Then
                            sb.AppendLine("<td class='TableData'>" & sFreqDose & "</td>")
                        Else
                            If dDosage <> 0 Then
                                sb.AppendLine("<td class='TableData'>" & dDosage & " " & StrConv(IIf(IsDBNull(row("UOM")), "", row("UOM")), vbProperCase) & "</td>")
                            Else
                                sb.AppendLine("<td class='TableData'></td>")
                            End If
                        End If

                        sb.AppendLine("<td class='TableData'>" & sFrequency & "</td>")
                    Else
                        ' The single-frequency path re-reads Dosage with the same null check, then
                        ' prints it with the proper-cased unit only when non-zero.
                        If Not IsDBNull(row("Dosage")) Then
                            dDosage = Val(row("Dosage"))
                        Else
                            dDosage = 0.0
                        End If

                        If dDosage <> 0 Then
                            sb.AppendLine("<td class='TableData'>" & dDosage & " " & StrConv(IIf(IsDBNull(row("UOM")), "", row("UOM")), vbProperCase) & "</td>")
                        Else
                            sb.AppendLine("<td class='TableData'></td>")
                        End If
                        sb.AppendLine("<td class='TableData'>" & IIf(IsDBNull(row("Frequency")), "", row("Frequency")) & "</td>")
                    End If

                    sb.AppendLine("<td class='TableData'>" & IIf(IsDBNull(row("Route")), "", row("Route")) & "</td>")
                    ' Period and its type description are joined with a space; null parts become
                    ' empty, so both null give a cell holding a single space.
                    sb.AppendLine("<td class='TableData'>" & IIf(IsDBNull(row("Period")), "", row("Period")) & " " & IIf(IsDBNull(row("PeriodTypeDesc")), "", row("PeriodTypeDesc")) & "</td>")
                    sPeriod = ""
                    If Not IsDBNull(row("Remarks")) Then
                        sPeriod = StrConv(row("Remarks"), vbProperCase)
                    End If
                    sb.AppendLine("<td class='TableData'>" & HttpUtility.HtmlEncode(sPeriod) & "</td>")
                    ' The approved marker is shown only when the row's Approval is 1 and the page
                    ' was opened with Page "PendingAppr"; every other row gets an empty eighth
                    ' cell.
                    If row("Approval") = 1 And Request("Page") = "PendingAppr" Then
                        sb.AppendLine("<td class='TableData'><img src='../img/Approved.png'/>(Approved)</td>")
                    Else
                        sb.AppendLine("<td class='TableData'></td>")
                    End If

                    sb.AppendLine("</tr>")
                Next
                sb.AppendLine("</table>")
            End If

            ' Other advices are encoded and shown with a chain of white-space rules so line breaks
            ' survive across browsers.
            If Not String.IsNullOrEmpty(objOpConsult.OtherPrescriptionAdvices.Trim()) Then
                sb.AppendLine(" <table class='TableData' style='width:100%;'>")
                sb.AppendLine("    <tr>")
                sb.AppendLine("   <td colspan='2'><b>Other Advices</b></td>")
                sb.AppendLine("   </tr>")
                sb.AppendLine("    <tr>")
                sb.AppendLine("   <td colspan='2' style='  white-space: pre;  white-space: pre-wrap;  white-space: pre-line;  white-space: -pre-wrap;  white-space: -o-pre-wrap; white-space: -moz-pre-wrap;  white-space: -hp-pre-wrap;  word-wrap: break-word;' >" + HttpUtility.HtmlEncode(objOpConsult.OtherPrescriptionAdvices) + "</td>")
                sb.AppendLine("   </tr>")
                sb.AppendLine("   </table>")
            End If


            'Allergies

            Dim objAllergyBLL As New AllergiesBLL
            Dim dtDrugs As DataTable
            Dim dtOtherAlg As New DataTable
            ' Drug allergies ("D") and other allergies ("X") are read by patient number, so they
            ' span all visits and not just this consultation.
            dtDrugs = objAllergyBLL.RetrieveAsDt(sPatientNo, , "D")
            dtOtherAlg = objAllergyBLL.RetrieveAsDt(sPatientNo, , "X")
            If dtDrugs.Rows.Count > 0 Then
                sb.AppendLine(" <table class='TableData' style='width:100%;'>")
            End If
            ' rowcnt numbers the drug allergies from 1, and is reset to 1 before the other
            ' allergies so each list starts its own count.
            Dim rowcnt As Integer = 1
            If dtDrugs.Rows.Count > 0 Then
                sb.AppendLine("    <tr>")
                sb.AppendLine("   <td  class='PrintSubTitle'>Drug Allergies</td>")
                sb.AppendLine("   </tr>")
            End If

            ' Each drug allergy shows the generic name, with the medicine item in brackets when
            ' not null, proper-cased as one string and printed in red.
            For Each row In dtDrugs.Rows
                sb.AppendLine("    <tr>")
                sb.AppendLine("   <td style='white-space:normal;color: rgb(255, 68, 68);'>" & rowcnt & ". " & StrConv(row("GenericName") & IIf(IsDBNull(row("MedicineItem")) = True, "", " (" & row("MedicineItem") & ") "), vbProperCase) & "</td>")
                sb.AppendLine("   </tr>")
                rowcnt = rowcnt + 1
            Next


            If dtDrugs.Rows.Count > 0 Then
                sb.AppendLine(" </table>")
            End If
            If dtOtherAlg.Rows.Count > 0 Then
                sb.AppendLine(" <table class='TableData' style='width:100%;'>")
            End If
            rowcnt = 1
            If dtOtherAlg.Rows.Count > 0 Then
                sb.AppendLine("    <tr>")
                sb.AppendLine("   <td  class='PrintSubTitle'>Other Allergies</td>")
                sb.AppendLine("   </tr>")
            End If

            For Each row In dtOtherAlg.Rows
                sb.AppendLine("    <tr>")
                sb.AppendLine("   <td style='white-space:normal;color: rgb(255, 68, 68);'>" & rowcnt & ". " & StrConv(row("ALGYTYPE") & " (" & row("OtherAllergy") & ") ", vbProperCase) & "</td>")
                sb.AppendLine("   </tr>")
                rowcnt = rowcnt + 1
            Next
            ' The consultation's OtherAllergy text gets its own table and heading; when "X" rows
            ' exist, this is written before the close tag of their table.
            If objOpConsult.OtherAllergy.Length > 0 Then
                sb.AppendLine(" <table class='TableData' style='width:100%;'>")
                sb.AppendLine("    <tr>")
                sb.AppendLine("    <td  class='PrintSubTitle'>Other Allergies</td>")
                sb.AppendLine("    </tr>")
                sb.AppendLine("    <tr><td colspan='2' style='white-space:normal;color: rgb(255, 68, 68);'>" & objOpConsult.OtherAllergy & "</td></tr>")
                sb.AppendLine(" </table>")
            End If
            ' Closes the other-allergies table under the same row-count condition that opened it.
            If dtOtherAlg.Rows.Count > 0 Then
                sb.AppendLine(" </table>")
            End If

            'Allergies

            'Result -- Reports and Notes
            dtCompExam = objEMRItem.LoadCompExam(sOpnKey, "8", , , , , 0)
            ' Type "8" rows form the Reports and Notes section; open, heading, rows and close each
            ' test the same row count, so the tags pair up.
            If dtCompExam.Rows.Count > 0 Then
                sb.AppendLine(" <table class='TableData' style='width:100%;'>")
            End If
            If dtCompExam.Rows.Count > 0 Then
                sb.AppendLine("<tr>" _
                            & "<td  class='PrintSubTitle'>Reports and Notes</td>" _
                            & "<td>&nbsp;</td>" _
                        & "</tr>")
            End If
            If dtCompExam.Rows.Count > 0 Then
                For Each row In dtCompExam.Rows
                    sb.AppendLine("<tr>" _
                            & "<td  align='left' style='white-space:normal;'>" & row("DESCRIPTION") & "</td>")
                    sb.AppendLine("<td align='left'  style='white-space:normal;'>" & row("REMARKS") & "</td>" _
                        & "</tr>")
                Next
            End If
            If dtCompExam.Rows.Count > 0 Then
                sb.AppendLine(" </table>")
            End If
            'Result -- Reports and Notes

            Dim blnTSurgery As Boolean = False
            ' The treatment/surgery table is opened only if at least one of its six text fields is
            ' non-blank after trimming; each field then adds its own heading and body only when it
            ' is non-blank itself.
            If objOpConsult.TreatmentSurgeryOtherReports.Trim.Length > 0 Or objOpConsult.TreatmentSurgeryPlan.Trim.Length > 0 _
                         Or objOpConsult.TreatmentSurgeryProcedure.Trim.Length > 0 _
                         Or objOpConsult.TreatmentSurgeryObservationNotes.Trim.Length > 0 _
                         Or objOpConsult.TreatmentSurgeryHandout.Trim.Length > 0 _
                         Or objOpConsult.TreatmentSurgeryAnaesthesiaNotes.Trim.Length > 0 Then
                blnTSurgery = True
            Else
                blnTSurgery = False
            End If

            If blnTSurgery = True Then
                sb.AppendLine(" <table class='TableData' style='width:100%;'>")

                If objOpConsult.TreatmentSurgeryOtherReports.Trim.Length > 0 Then
                    sb.AppendLine("<tr>" _
                              & "<td  class='PrintSubTitle'>Other Reports (X-Ray, CT, MRI etc)</td>" _
                              & "<td>&nbsp;</td>" _
                          & "</tr>")
                    sb.AppendLine("<tr>" _
                              & "<td  align='left' style='white-space:normal;'>" & objOpConsult.TreatmentSurgeryOtherReports.Trim & "</td>" _
                          & "</tr>")
                End If


                If objOpConsult.TreatmentSurgeryPlan.Trim.Length > 0 Then
                    sb.AppendLine("<tr>" _
                              & "<td  class='PrintSubTitle'>Plan for Treatment/Surgery</td>" _
                              & "<td>&nbsp;</td>" _
                          & "</tr>")
                    sb.AppendLine("<tr>" _
                              & "<td  align='left' style='white-space:normal;'>" & objOpConsult.TreatmentSurgeryPlan.Trim & "</td>" _
                          & "</tr>")
                End If
                If objOpConsult.TreatmentSurgeryProcedure.Trim.Length > 0 Then
                    sb.AppendLine("<tr>" _
                              & "<td  class='PrintSubTitle'>Procedure</td>" _
                              & "<td>&nbsp;</td>" _
                          & "</tr>")
                    sb.AppendLine("<tr>" _
                              & "<td  align='left' style='white-space:normal;'>" & objOpConsult.TreatmentSurgeryProcedure.Trim & "</td>" _
                          & "</tr>")
                End If

                If objOpConsult.TreatmentSurgeryObservationNotes.Trim.Length > 0 Then
                    sb.AppendLine("<tr>" _
                              & "<td  class='PrintSubTitle'>Observation Notes</td>" _
                          & "</tr>")
                    sb.AppendLine("<tr>" _
                              & "<td  align='left' style='white-space:normal;'>" & objOpConsult.TreatmentSurgeryObservationNotes.Trim & "</td>" _
                          & "</tr>")
                End If

                If objOpConsult.TreatmentSurgeryHandout.Trim.Length > 0 Then
                    sb.AppendLine("<tr>" _
                              & "<td  class='PrintSubTitle'>Handout</td>" _
                              & "<td>&nbsp;</td>" _
                          & "</tr>")
                    sb.AppendLine("<tr>" _
                              & "<td  align='left' style='white-space:normal;'>" & objOpConsult.TreatmentSurgeryHandout.Trim & "</td>" _
                          & "</tr>")

                End If

                If objOpConsult.TreatmentSurgeryAnaesthesiaNotes.Trim.Length > 0 Then
                    sb.AppendLine("<tr>" _
                              & "<td  class='PrintSubTitle'>Anaesthesia Notes</td>" _
                              & "<td>&nbsp;</td>" _
                          & "</tr>")
                    sb.AppendLine("<tr>" _
                              & "<td  align='left' style='white-space:normal;'>" & objOpConsult.TreatmentSurgeryAnaesthesiaNotes.Trim & "</td>" _
                          & "</tr>")
                End If
                sb.AppendLine("</table>")

            End If
            ' The disposal section is written only when the query value er equals 1. Disposal with
            ' its time and the disposal remarks are each shown only when non-blank, and both are
            ' HTML-encoded.
            If Request("er") = 1 Then
                sb.AppendLine(" <table class='TableData' style='width:100%;'>")
                If objOpConsult.Disposal.Trim.Length > 0 Then
                    sb.AppendLine("<tr><td  class='PrintSubTitle'>Disposal</td><td>&nbsp;</td></tr>")
                    sb.AppendLine("<tr>")
                    sb.AppendLine("<td width='20%' align='left' style='white-space:pre-wrap;'>" & HttpUtility.HtmlEncode(objOpConsult.Disposal.Trim()) & "</td>")
                    sb.AppendLine("<td  align='left' style='white-space:normal;'>Time : " & HttpUtility.HtmlEncode(objOpConsult.DisposalTime.Trim()) & "</td>")
                    sb.AppendLine("</tr>")
                End If
                If objOpConsult.DisposalRemarks.Trim.Length > 0 Then
                    sb.AppendLine("<tr><td  class='PrintSubTitle'>Remarks</td><td>&nbsp;</td></tr>")
                    sb.AppendLine("<tr><td colspan='2' align='left' style='white-space:pre-wrap;'>" & HttpUtility.HtmlEncode(objOpConsult.DisposalRemarks.Trim()) & "</td></tr>")
                End If
                sb.AppendLine(" </table>")
            End If


            Dim objReferenceBLL As New ReferenceBLL
            ' Reference requests are matched by patient, the consultation's doctor and its visit
            ' date, not by consultation key.
            dtTemp = objReferenceBLL.GetReferenceItems(sPatientNo, objOpConsult.DoctorCode, objOpConsult.VisitDate)
            If dtTemp.Rows.Count > 0 Then
                'OpenReference
                sb.AppendLine("<h3 class='PrintSubTitle' style='width:100%;'>Reference Request</h3>")
                sb.AppendLine("<table class='TableData FS11 TableDataHover' style='width:100%;'>")
                sb.AppendLine("<tr>")
                sb.AppendLine("<td class='TableHead'>Sl#</td>")
                sb.AppendLine("<td class='TableHead'>Requested Date</td>")
                sb.AppendLine("<td class='TableHead'>Referred To</td>")
                sb.AppendLine("<td class='TableHead'>Hospital</td>")
                sb.AppendLine("<td class='TableHead'>Approve Req.</td>")
                sb.AppendLine("<td class='TableHead'>Type</td>")
                sb.AppendLine("<td class='TableHead'>Remarks</td>")
                sb.AppendLine("</tr>")
                RowCount = 0
                For Each row In dtTemp.Rows
                    RowCount = RowCount + 1
                    sb.AppendLine("<tr>")
                    sb.AppendLine("<td class='TableData'>" & RowCount & "</td>")
                    sb.AppendLine("<td class='TableData'>" & row("VREQTODATE") & "</td>")
                    sb.AppendLine("<td class='TableData'> Dr. " & StrConv(row("DOCTORTONAME").ToString(), vbProperCase) & "</td>")
                    sb.AppendLine("<td class='TableData'>" & row("MHC_DESC") & "</td>")
                    sb.AppendLine("<td class='TableData'>" & IIf(row("VAPPROVALREQ").ToString = "Y", "Yes", "") & "</td>")
                    sb.AppendLine("<td class='TableData'>" & row("VISITTYPE").ToString & "</td>")
                    ' Visit remarks get the same encode-then-replace treatment as the special
                    ' comments, so CRLF, lone CR and lone LF each become a single <br>.
                    If Not IsDBNull(row("VISITREMARKS")) Then
                        Dim text As String = row("VISITREMARKS").ToString()
                        Dim updatedText As String = ""
                        updatedText = HttpUtility.HtmlEncode(text).Replace(vbCrLf, "<br>")
                        updatedText = updatedText.Replace(vbCr, "<br>")
                        updatedText = updatedText.Replace(vbLf, "<br>")
                        sb.AppendLine("<td class='TableData'>" & updatedText & "</td>")
                    Else
                        sb.AppendLine("<td class='TableData'></td>")
                    End If
                Next
                sb.AppendLine("</table>")

            End If

            Dim objObsevBLL As New ObservationNotesBLL
            Dim dtObserv As New DataTable
            ' Observation notes are loaded by the Pt_No and VisitNo query values and listed with a
            ' running serial number; null time and notes leave their cells empty.
            dtObserv = objObsevBLL.LoadObservationNotesForPrint(Request("Pt_No"), Request("VisitNo"))
            If dtObserv.Rows.Count > 0 Then
                'OpenObservationNote

                sb.AppendLine("<table class='TableData  TableDataHover' style='width:100%;'>")
                sb.AppendLine("    <tr>")
                sb.AppendLine("   <td class='PrintSubTitle'>Observation Notes</td>")
                sb.AppendLine("   </tr>")
                sb.AppendLine("</table>")
                sb.AppendLine("<table class='TableData  TableDataHover' style='width:100%;'>")
                sb.AppendLine("<tr>")
                sb.AppendLine("<td class='TableHead' style='font-weight:bold;width:6%;'>Sl#</td>")
                sb.AppendLine("<td class='TableHead' style='font-weight:bold;width:25%;'>Observation Date</td>")
                sb.AppendLine("<td class='TableHead' style='font-weight:bold;width:25%;'>Doctor</td>")
                sb.AppendLine("<td class='TableHead' style='font-weight:bold;'>Observation Notes</td>")
                sb.AppendLine("</tr>")
                Dim SLNOC As Integer = 0
                For Each row In dtObserv.Rows
                    SLNOC = SLNOC + 1
                    sb.AppendLine("<tr>")
                    sb.AppendLine("<td class='TableData' style='width:2%;'>" & SLNOC & "</td>")
                    sb.AppendLine("<td class='TableData'>")
                    If Not IsDBNull(row("OND_TIME")) Then
                        sb.AppendLine(row("OND_TIME"))
                    End If
                    sb.AppendLine("</td>")
                    sb.AppendLine("<td class='TableData'>")
                    sb.AppendLine(row("DOC_NAME") & "")
                    sb.AppendLine("</td>")
                    sb.AppendLine("<td class='TableData'>")
                    If Not IsDBNull(row("ONC_OBSERNOTES")) Then
                        sb.AppendLine(row("ONC_OBSERNOTES") & "")
                    End If
                    sb.AppendLine("</td>")
                    sb.AppendLine("</tr>")
                Next
                sb.AppendLine("</table>")
                sb.AppendLine("</div>")
                sb.AppendLine("</div>")
            End If

            Dim objCaobservationBLL As New CAObservationBLL
            Dim dtDischarge As New DataTable
            Dim sDisType As String = ""
            Dim objDoctorBLL As New DoctorBLL
            Dim SLNO As Integer = 1
            ' Discharge data is fetched by patient, visit and doctor from the query string, and
            ' only the first returned row is printed, always with serial number 1.
            dtDischarge = objCaobservationBLL.GetDischarge(Request("Pt_No"), Request("VisitNo"), Request("DoCode"))
            If dtDischarge.Rows.Count > 0 Then
                'OpenDischarge
                sb.AppendLine("<table class='TableData  TableDataHover' style='width:100%;'>")
                sb.AppendLine("    <tr>")
                sb.AppendLine("   <td class='PrintSubTitle'>Discharge Entry</td>")
                sb.AppendLine("   </tr>")
                sb.AppendLine("</table>")
                sb.AppendLine("<table class='TableData  TableDataHover' style='width:100%;'>")
                sb.AppendLine("<tr>")
                sb.AppendLine("<td class='TableHead' style='font-weight:bold;width:6%;'>Sl#</td>")

                sb.AppendLine("<td class='TableHead' style='font-weight:bold;width:25%;'>Discharge By</td>")
                sb.AppendLine("<td class='TableHead' style='font-weight:bold;width:25%;'>Discharge Date</td>")

                sb.AppendLine("<td class='TableHead' style='font-weight:bold;'>Discharge Status</td>")

                sb.AppendLine("<td class='TableHead' style='font-weight:bold;'>Remarks</td>")


                sb.AppendLine("</tr>")
                sb.AppendLine("<tr>")
                sb.AppendLine("<td class='TableData'>" & SLNO & "</td>")
                sb.AppendLine("<td class='TableData'>")
                Dim dtDoc As DataTable
                ' A null discharging doctor code is passed as "", and the doctor name is printed
                ' only when the lookup returns a row with a non-null DocName.
                dtDoc = objDoctorBLL.GetUserWiseDoctors("", IIf(IsDBNull(dtDischarge.Rows(0)("ODC_DOCODE")) = False, dtDischarge.Rows(0)("ODC_DOCODE"), ""), "")
                If dtDoc.Rows.Count > 0 Then
                    If Not IsDBNull(dtDoc.Rows(0)("DocName")) Then
                        sb.AppendLine(dtDoc.Rows(0)("DocName"))
                    End If
                End If
                sb.AppendLine("</td>")
                sb.AppendLine("<td class='TableData'>")
                If Not IsDBNull(dtDischarge.Rows(0)("ODC_DISDATE")) Then
                    sb.AppendLine(objDBFunctions.GetDateString(dtDischarge.Rows(0)("ODC_DISDATE"), "dd/MM/yyyy hh:mm:ss tt"))
                End If
                sb.AppendLine("</td>")
                ' The one-letter discharge type is mapped to its label; a null or unlisted letter
                ' leaves sDisType empty, so the status cell is blank.
                If Not IsDBNull(dtDischarge.Rows(0)("ODC_DISTYPE")) Then
                    If dtDischarge.Rows(0)("ODC_DISTYPE") = "R" Then
                        sDisType = "Recovered"
                    ElseIf dtDischarge.Rows(0)("ODC_DISTYPE") = "E" Then
                        sDisType = "Expired"
                    ElseIf dtDischarge.Rows(0)("ODC_DISTYPE") = "Q" Then
                        sDisType = "Discharge On Request"
                    ElseIf dtDischarge.Rows(0)("ODC_DISTYPE") = "U" Then
                        sDisType = "Unchanged"
                    ElseIf dtDischarge.Rows(0)("ODC_DISTYPE") = "D" Then
                        sDisType = "Diagnosis Only"
                    ElseIf dtDischarge.Rows(0)("ODC_DISTYPE") = "A" Then
                        sDisType = "Absconded"
                    ElseIf dtDischarge.Rows(0)("ODC_DISTYPE") = "T" Then
                        sDisType = "Autopsy"
                    ElseIf dtDischarge.Rows(0)("ODC_DISTYPE") = "H" Then
                        sDisType = "Transfer to Other Hospital"
                    ElseIf dtDischarge.Rows(0)("ODC_DISTYPE") = "O" Then
                        sDisType = "Others"
                    End If
                End If
                sb.AppendLine("<td class='TableData'>")
                sb.AppendLine(sDisType)
                sb.AppendLine("</td>")

                sb.AppendLine("<td class='TableData'>")
                If Not IsDBNull(dtDischarge.Rows(0)("ODC_REMARKS")) Then
                    sb.AppendLine(dtDischarge.Rows(0)("ODC_REMARKS"))
                End If
                sb.AppendLine("</td>")
                sb.AppendLine("</tr>")
                sb.AppendLine("</table>")
                sb.AppendLine("</div>")
                sb.AppendLine("</div>")

            End If

            'Dialysis
            Dim objDialysisBLL As New DialysisBLL
            Dim dtDialysis As New DataTable
            Dim Result As String = String.Empty
            ' Dialysis prescriptions are requested only for a positive consultation key; otherwise
            ' dtDialysis stays an empty table and the section is skipped.
            If sOpnKey > 0 Then
                dtDialysis = objDialysisBLL.GetPrescriptions(sOpnKey)
            End If

            If dtDialysis.Rows.Count > 0 Then
                ' Each dialysis prescription gets its own block. Every field row is written only
                ' when its value yields non-empty cell HTML, and Result is reset before each field
                ' so one field's cell never leaks into the next.
                For i As Integer = 0 To dtDialysis.Rows.Count - 1
                    sb.AppendLine("<div class='TSDashBoard SixtyPerW W98' style='padding-top:2px;'>")
                    sb.AppendLine("<h1 class='PrintSubTitle'><b>Dialysis Request Details</b></h1>")
                    sb.AppendLine("<table class='TableData' style='width:100%;border:none;' cellspacing='0' cellpadding='0'>")

                    ' Dates are formatted with the invariant culture as day/month/year, so the
                    ' output does not depend on the server's regional settings.
                    Result = If(IsDBNull(dtDialysis(i)("DPD_STARTDATE")) = True, "", "<td style='white-space: pre-wrap;word-wrap: break-word;padding-top:3px;' >" + CDate(dtDialysis(i)("DPD_STARTDATE")).ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) + "</td>")
                    If Result <> String.Empty Then
                        sb.AppendLine("<tr><td style='height:12px;padding-bottom:8px;'><b>Dialysis Start Date:&nbsp</b></td>" + Result + "</tr>")
                    End If

                    Result = String.Empty
                    Result = IIf(IsDBNull(dtDialysis(i)("DFC_DESC")) = True, "", "<td style='white-space: pre-wrap;word-wrap: break-word;padding-top:3px;' >" & dtDialysis(i)("DFC_DESC") & "</td>")
                    If Result <> String.Empty Then
                        sb.AppendLine("<tr><td style='height:12px;padding-bottom:8px;'><b>Dialysis Frequency:&nbsp</b></td>" + Result + "</tr>")
                    End If
                    Result = String.Empty
                    Result = IIf(IsDBNull(dtDialysis(i)("DPN_DRYWEIGHT")) = True, "", "<td style='white-space: pre-wrap;word-wrap: break-word;padding-top:3px;' >" & dtDialysis(i)("DPN_DRYWEIGHT") & "&nbspKg</td>")
                    If Result <> String.Empty Then
                        sb.AppendLine("<tr><td style='height:12px;padding-bottom:8px;'><b>Dry Weight:&nbsp</b></td>" + Result + "</tr>")
                    End If
                    Result = String.Empty
                    ' The dialysis type code is turned into a description by loading the full type
                    ' list and filtering it by code. If the code is not in the list, Result
                    ' becomes empty but is still wrapped in a cell, so the "Dialysis Type" row
                    ' prints with a blank value.
                    If Not IsDBNull(dtDialysis(i)("DTC_CODE")) Then
                        Dim dtDialysisType As DataTable
                        dtDialysisType = New DialysisBLL().GetDialysisTypes()
                        Dim dtfiltered As DataRow()
                        dtfiltered = dtDialysisType.Select("[DTC_CODE]='" & dtDialysis(i)("DTC_CODE") & "'")
                        If Not IsNothing(dtfiltered) Then
                            If dtfiltered.Count > 0 Then
                                Result = dtfiltered(0)("DTC_DESCRIPTION").ToString
                            Else
                                Result = String.Empty
                            End If
                        End If
                        ' This null test repeats the one at the start of the branch, so inside it
                        ' the value is always wrapped in a cell.
                        Result = IIf(IsDBNull(dtDialysis(i)("DTC_CODE")) = True, "", "<td style='white-space: pre-wrap;word-wrap: break-word;padding-top:3px;' >" + Result + "</td>")
                    Else
                        Result = String.Empty
                    End If
                    If Result <> String.Empty Then
                        sb.AppendLine("<tr><td style='height:12px;padding-bottom:8px;'><b>Dialysis Type:&nbsp</b></td>" + Result + "</tr>")
                    End If
                    Result = String.Empty
                    Result = IIf(IsDBNull(dtDialysis(i)("DTC_DESC")) = True, "", "<td style='white-space: pre-wrap;word-wrap: break-word;padding-top:3px;' >" & dtDialysis(i)("DTC_DESC") & "</td>")
                    If Result <> String.Empty Then
                        sb.AppendLine("<tr><td style='height:12px;padding-bottom:8px;'><b>Dialyzer Type:&nbsp</b></td>" + Result + "</tr>")
                    End If
                    Result = String.Empty
                    Result = IIf(IsDBNull(dtDialysis(i)("DPN_DURATION")) = True, "", "<td style='white-space: pre-wrap;word-wrap: break-word;padding-top:3px;' >" & dtDialysis(i)("DPN_DURATION") & "&nbspHours</td>")
                    If Result <> String.Empty Then
                        sb.AppendLine("<tr><td style='height:12px;padding-bottom:8px;'><b>Duration:&nbsp</b></td>" + Result + "</tr>")
                    End If
                    Result = String.Empty
                    ' Heparin model is shown only as "Yes" when its flag is "Y"; any other value
                    ' writes no row.
                    If dtDialysis(i)("PRC_HEPARENMODEL").ToString = "Y" Then
                        Result = "<td>Yes</td>"
                    Else
                        Result = ""
                    End If
                    If Result <> String.Empty Then
                        sb.AppendLine("<tr><td style='height:12px;padding-bottom:8px;'><b>Heparin Model:&nbsp</b></td>" + Result + "</tr>")
                    End If
                    Result = String.Empty
                    Result = IIf(IsDBNull(dtDialysis(i)("ACC_DESC")) = True, "", "<td style='white-space: pre-wrap;word-wrap: break-word;padding-top:3px;' >" & dtDialysis(i)("ACC_DESC") & "</td>")
                    If Result <> String.Empty Then
                        sb.AppendLine("<tr><td style='height:12px;padding-bottom:8px;'><b>Anticoagulation:&nbsp</b></td>" + Result + "</tr>")
                    End If
                    Result = String.Empty
                    Result = IIf(IsDBNull(dtDialysis(i)("ACC_TYPE")) = True, "", "<td style='white-space: pre-wrap;word-wrap: break-word;padding-top:3px;' >" & dtDialysis(i)("ACC_TYPE") & "</td>")
                    If Result <> String.Empty Then
                        sb.AppendLine("<tr><td style='height:12px;padding-bottom:8px;'><b>Anticoagulation Type:&nbsp</b></td>" + Result + "</tr>")
                    End If
                    Result = String.Empty
                    Result = IIf(IsDBNull(dtDialysis(i)("PRN_DOSAGE")) = True, "", "<td style='white-space: pre-wrap;word-wrap: break-word;padding-top:3px;' >" & dtDialysis(i)("PRN_DOSAGE") & "</td>")
                    ' Dosage, infusion, pump speed and dialysate also need a non-zero value, so a
                    ' stored 0 hides the row just as a null does.
                    If (Result <> String.Empty AndAlso dtDialysis(i)("PRN_DOSAGE") <> 0) Then
                        sb.AppendLine("<tr><td style='height:12px;padding-bottom:8px;'><b>Dosage:&nbsp</b></td>" + Result + "</tr>")
                    End If

                    Result = String.Empty
                    Result = IIf(IsDBNull(dtDialysis(i)("PRN_INFUICION")) = True, "", "<td style='white-space: pre-wrap;word-wrap: break-word;padding-top:3px;' >" & dtDialysis(i)("PRN_INFUICION") & "&nbspml/hour</td>")
                    If (Result <> String.Empty AndAlso dtDialysis(i)("PRN_INFUICION") <> 0) Then
                        sb.AppendLine("<tr><td style='height:12px;padding-bottom:8px;'><b>Infusion:&nbsp</b></td>" + Result + "</tr>")
                    End If
                    Result = String.Empty
                    Result = IIf(IsDBNull(dtDialysis(i)("PRN_PUMPSPEED")) = True, "", "<td style='white-space: pre-wrap;word-wrap: break-word;padding-top:3px;' >" & dtDialysis(i)("PRN_PUMPSPEED") & "&nbspml/s</td>")
                    If (Result <> String.Empty AndAlso dtDialysis(i)("PRN_PUMPSPEED") <> 0) Then
                        sb.AppendLine("<tr><td style='height:12px;padding-bottom:8px;'><b>Blood Flow Rate:&nbsp</b></td>" + Result + "</tr>")
                    End If
                    Result = String.Empty
                    Result = IIf(IsDBNull(dtDialysis(i)("PRN_DIALYSATE")) = True, "", "<td style='white-space: pre-wrap;word-wrap: break-word;padding-top:3px;' >" & dtDialysis(i)("PRN_DIALYSATE") & "&nbspml/s</td>")
                    If (Result <> String.Empty AndAlso dtDialysis(i)("PRN_DIALYSATE") <> 0) Then
                        sb.AppendLine("<tr><td style='height:12px;padding-bottom:8px;'><b>Dialysate Flow Rate:&nbsp</b></td>" + Result + "</tr>")
                    End If
                    Result = String.Empty
                    ' Each serology marker (HBsAg, HCV, HIV, HBsAb) is printed as "Yes" when its
                    ' flag is "Y". A date cell follows only when the matching date is not null;
                    ' otherwise the row has the label alone.
                    If dtDialysis(i)("DPC_HBV").ToString = "Y" Then
                        If Not IsDBNull(dtDialysis(i)("DPD_HBV_DATE")) Then
                            Result = IIf(IsDBNull(dtDialysis(i)("DPD_HBV_DATE")) = True, "", "<td style='white-space: pre-wrap;word-wrap: break-word;padding-top:3px;' >" + CDate(dtDialysis(i)("DPD_HBV_DATE")).ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) + "</td>")
                        End If
                        sb.AppendLine("<tr><td style='height:12px;padding-bottom:8px;'><b>HBsAg:&nbsp</b>Yes&nbsp&nbsp&nbsp&nbsp</td>" + Result + "</tr>")
                    End If

                    Result = String.Empty
                    If dtDialysis(i)("DPC_HCV").ToString = "Y" Then
                        If Not IsDBNull(dtDialysis(i)("DPD_HCV_DATE")) Then

                            Result = IIf(IsDBNull(dtDialysis(i)("DPD_HCV_DATE")) = True, "", "<td style='white-space: pre-wrap;word-wrap: break-word;padding-top:3px;' >" + CDate(dtDialysis(i)("DPD_HCV_DATE")).ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) + "</td>")
                        End If
                        sb.AppendLine("<tr><td style='height:12px;padding-bottom:8px;'><b>HCV:&nbsp</b>Yes&nbsp&nbsp&nbsp&nbsp</td>" + Result + "</tr>")
                    End If

                    Result = String.Empty
                    If dtDialysis(i)("DPC_HIV").ToString = "Y" Then
                        If Not IsDBNull(dtDialysis(i)("DPD_HIV_DATE")) Then
                            Result = IIf(IsDBNull(dtDialysis(i)("DPD_HIV_DATE")) = True, "", "<td style='white-space: pre-wrap;word-wrap: break-word;padding-top:3px;' >" + CDate(dtDialysis(i)("DPD_HIV_DATE")).ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) + "</td>")
                        End If
                        sb.AppendLine("<tr><td style='height:12px;padding-bottom:8px;'><b>HIV:&nbsp</b>Yes&nbsp&nbsp&nbsp&nbsp</td>" + Result + "</tr>")
                    End If

                    Result = String.Empty
                    If dtDialysis(i)("DPC_HBSAB").ToString = "Y" Then
                        If Not IsDBNull(dtDialysis(i)("DPD_HBSAB_DATE")) Then

                            Result = IIf(IsDBNull(dtDialysis(i)("DPD_HBSAB_DATE")) = True, "", "<td style='white-space: pre-wrap;word-wrap: break-word;padding-top:3px;' >" + CDate(dtDialysis(i)("DPD_HBSAB_DATE")).ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) + "</td>")
                        End If
                        sb.AppendLine("<tr><td style='height:12px;padding-bottom:8px;'><b>HBsAb:&nbsp</b>Yes&nbsp&nbsp&nbsp&nbsp</td>" + Result + "</tr>")
                    End If

                    Result = String.Empty
                    ' Patient status codes N, A and C map to Normal, Acute and Chronic. An
                    ' unlisted code leaves Result empty, but it is then wrapped in a cell, so the
                    ' row still prints with a blank value.
                    If Not IsDBNull(dtDialysis(i)("DVC_PATIENTSTATUS")) Then
                        Select Case dtDialysis(i)("DVC_PATIENTSTATUS")
                            Case "N"
                                Result = "Normal"
                            Case "A"
                                Result = "Acute"
                            Case "C"
                                Result = "Chronic"
                        End Select
                        Result = "<td style='white-space: pre-wrap;word-wrap: break-word;padding-top:3px;' >" + Result + "</td>"
                    End If
                    If Result <> String.Empty Then
                        sb.AppendLine("<tr><td style='height:12px;padding-bottom:8px;'><b>Patient Status:&nbsp</b></td>" + Result + "</tr>")
                    End If
                    Result = String.Empty
                    Result = IIf(IsDBNull(dtDialysis(i)("PRC_REMARK")) = True, "", "<td style='white-space: pre-wrap;word-wrap: break-word;padding-top:3px;' >" & HttpUtility.HtmlEncode(dtDialysis(i)("PRC_REMARK").ToString()) & "</td>")
                    If Result <> String.Empty Then
                        sb.AppendLine("<tr><td style='height:12px;padding-bottom:8px;'><b>Remarks:&nbsp</b></td>" + Result + "</tr>")
                    End If

                    'Comorbidities data added 20-14-23
                    Dim dtCommorbidities As DataTable
                    dtCommorbidities = New DataTable
                    ' Comorbidities are read by patient number inside the per-prescription loop,
                    ' so with two dialysis prescriptions the same list appears in both blocks.
                    dtCommorbidities = New DialysisBLL().GetPatientCommorbidities(sPatientNo)

                    If (dtCommorbidities.Rows.Count > 0) Then
                        Result = String.Empty


                        ' Only the first comorbidity row's code decides whether the heading cell
                        ' and list are written at all.
                        If Not IsDBNull(dtCommorbidities(0)("CBC_CODE")) Then

                            sb.AppendLine("<td class='SubText' style='height:12px;padding-top:4px;color:#fff;'>Comorbidities</td>")
                            For Each row In dtCommorbidities.Rows


                                Dim dtCommorbiditiesDesc As DataTable
                                dtCommorbiditiesDesc = New DataTable
                                dtCommorbiditiesDesc = New DialysisBLL().GetCommorbidities()
                                Dim dtfiltered As DataRow()
                                ' The full comorbidity list is reloaded for every patient
                                ' comorbidity and filtered by CBC_CODE to get its description. A
                                ' code not in the list gives a row with an empty name followed by
                                ' ": Yes".
                                dtfiltered = dtCommorbiditiesDesc.Select("[CBC_CODE]='" & row("CBC_CODE") & "'")
                                If Not IsNothing(dtfiltered) Then
                                    If dtfiltered.Count > 0 Then
                                        Result = dtfiltered(0)("CBC_DESCRIPTION").ToString
                                    Else
                                        Result = String.Empty
                                    End If
                                End If
                                Result = IIf(IsDBNull(row("CBC_CODE")) = True, "", "<tr><td style='white-space: pre-wrap;word-wrap: break-word;padding-top:3px;' ><b>" + Result + "&nbsp:</b>&nbspYes</td></tr>")


                                If Result <> String.Empty Then

                                    sb.AppendLine(Result)


                                End If
                            Next
                        Else
                            Result = String.Empty
                        End If

                    End If

                    ' Each dialysis block closes its own table and div, so the blocks stay
                    ' separate.
                    sb.AppendLine("</table>")
                    sb.AppendLine("</div>")
                Next
            End If
            dtTemp.Clear()
            ' Emergency medications are loaded by numeric consultation key. Each column prints a
            ' non-breaking space when its value is null, so rows keep all eight cells.
            dtTemp = objPrescripBLL.LoadERMedications(Val(sOpnKey))

            If dtTemp.Rows.Count > 0 Then

                sb.AppendLine("<table class='TableData' style='width:100%;'>")
                sb.AppendLine("<tr>")
                sb.AppendLine("<td class='PrintSubTitle' style='width:100%;'>Emergency Medicine Given</td>")
                sb.AppendLine("</tr>")
                sb.AppendLine("</table>")

                sb.AppendLine("<table class='TableData' style='width:100%;'>")
                sb.AppendLine("<tr>")
                sb.AppendLine("<td  style='width:100%;'><div class='SubText'>Medication Details</div></td>")
                sb.AppendLine("</tr>")
                sb.AppendLine("</table>")
                sb.AppendLine("<table class='TableData' style='width:100%;'>")
                sb.AppendLine("<tr>")
                sb.AppendLine("<th style='text-align: left;' class='TableHead'>Time ordered</th>")
                sb.AppendLine("<th style='text-align: left;' class='TableHead'>Medication</th>")
                sb.AppendLine("<th style='text-align: left;' class='TableHead'>Dose</th>")
                sb.AppendLine("<th style='text-align: left;' class='TableHead'>Route</th>")
                sb.AppendLine("<th style='text-align: left;' class='TableHead'>Ordered by</th>")
                sb.AppendLine("<th style='text-align: left;' class='TableHead'>Checked by/ ID #</th>")
                sb.AppendLine("<th style='text-align: left;' class='TableHead'>Given by RN/ ID#</th>")
                sb.AppendLine("<th style='text-align: left;' class='TableHead'>Time given</th>")
                sb.AppendLine("</tr>")
                RowCount = 0
                For Each row In dtTemp.Rows

                    sb.AppendLine("<tr>")
                    ' Order times are formatted with the invariant culture, for example
                    ' "05/03/2024 02:15:00 PM", matching the other timestamps in the summary.
                    If Not IsDBNull(row("EditTime")) Then
                        sb.AppendLine("<td style='text-align: left;'>" & CDate(row("EditTime")).ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) & "</td>")
                    Else
                        sb.AppendLine("<td>&nbsp;</td>")
                    End If

                    If Not IsDBNull(row("FullMedicineName")) Then
                        sb.AppendLine("<td style='text-align: left;'>" & StrConv(row("FullMedicineName").ToString, VbStrConv.ProperCase) & "</td>")
                    Else
                        sb.AppendLine("<td>&nbsp;</td>")
                    End If

                    If Not IsDBNull(row("Dosage")) Then
                        sb.AppendLine("<td style='text-align: left;'>" & row("Dosage").ToString & "</td>")
                    Else
                        sb.AppendLine("<td>&nbsp;</td>")
                    End If

                    If Not IsDBNull(row("Route")) Then
                        sb.AppendLine("<td style='text-align: left;'>" & row("Route").ToString & "</td>")
                    Else
                        sb.AppendLine("<td>&nbsp;</td>")
                    End If

                    If Not IsDBNull(row("OrderedDoc")) Then
                        sb.AppendLine("<td style='text-align: left;'>" & StrConv(row("OrderedDoc").ToString, VbStrConv.ProperCase) & "</td>")
                    Else
                        sb.AppendLine("<td>&nbsp;</td>")
                    End If
                    Dim objUserProfileBLL As New UserProfileBLL
                    Dim dtUser As New DataTable
                    ' CheckedBy and GivenBy hold user codes that are resolved to short names one
                    ' query per cell. A code with no match gives an empty cell rather than the raw
                    ' code.
                    If Not IsDBNull(row("CheckedBy")) Then
                        ' The code is trimmed and its single quotes doubled before being placed in
                        ' the filter text, so "AB'C" becomes "AB''C" and stays inside the quoted
                        ' literal.
                        dtUser = objUserProfileBLL.GetDatatable("A.US_CODE = '" & row("CheckedBy").Trim().Replace("'", "''") & "'")
                        If dtUser.Rows.Count > 0 Then
                            sb.AppendLine("<td style='text-align: left;'>" & dtUser.Rows(0)("UserShortName").ToString & "</td>")
                        Else
                            sb.AppendLine("<td>&nbsp;</td>")
                        End If

                    Else
                        sb.AppendLine("<td>&nbsp;</td>")
                    End If

                    If Not IsDBNull(row("GivenBy")) Then
                        dtUser = objUserProfileBLL.GetDatatable("A.US_CODE = '" & row("GivenBy").Trim().Replace("'", "''") & "'")
                        If dtUser.Rows.Count > 0 Then
                            sb.AppendLine("<td style='text-align: left;'>" & dtUser.Rows(0)("UserShortName").ToString & "</td>")
                        Else
                            sb.AppendLine("<td>&nbsp;</td>")
                        End If

                    Else
                        sb.AppendLine("<td>&nbsp;</td>")
                    End If
                    If Not IsDBNull(row("GivenTime")) Then
                        sb.AppendLine("<td style='text-align: left;'>" & row("GivenTime") & "</td>")
                    Else
                        sb.AppendLine("<td>&nbsp;</td>")
                    End If
                    sb.AppendLine("</tr>")
                Next

                sb.AppendLine("</table>")
            End If

            dtTemp.Clear()
            ' ER infusions are listed the same way, one row per infusion with ten cells. Both user
            ' columns use the same per-cell lookup as the medication table, with GivenBy first and
            ' CheckedBy (headed "Reviewed By") second.
            dtTemp = objPrescripBLL.LoadERInfusions(Val(sOpnKey))

            If dtTemp.Rows.Count > 0 Then

                sb.AppendLine("<table class='TableData' style='width:100%;'>")
                sb.AppendLine("<tr>")
                sb.AppendLine("<td  style='width:100%;'><div class='SubText'>ER Infusion Details</div></td>")
                sb.AppendLine("</tr>")
                sb.AppendLine("</table>")

                sb.AppendLine("<table class='TableData' style='width:100%;'>")
                sb.AppendLine(" <tr>")

                sb.AppendLine("<th style='text-align: left;' class='TableHead'>Date</th>")
                sb.AppendLine("<th style='text-align: left;' class='TableHead'>Time</th>")
                sb.AppendLine("<th style='text-align: left;' class='TableHead'>Fluid Type</th>")
                sb.AppendLine("<th style='text-align: left;' class='TableHead'>INF. Time</th>")
                sb.AppendLine("<th style='text-align: left;' class='TableHead'>Additives</th>")
                sb.AppendLine("<th style='text-align: left;' class='TableHead'>Doctor</th>")
                sb.AppendLine("<th style='text-align: left;' class='TableHead'>Start Time</th>")
                sb.AppendLine("<th style='text-align: left;' class='TableHead'>End Time</th>")
                sb.AppendLine("<th style='text-align: left;' class='TableHead'>Given by</th>")
                sb.AppendLine("<th style='text-align: left;' class='TableHead'>Reviewed By</th>")
                sb.AppendLine("</tr>")
                RowCount = 0
                For Each row In dtTemp.Rows

                    sb.AppendLine("<tr>")
                    If Not IsDBNull(row("OrderDate")) Then
                        sb.AppendLine("<td style='text-align: left;'>" & row("OrderDate").ToString & "</td>")
                    Else
                        sb.AppendLine("<td>&nbsp;</td>")
                    End If

                    If Not IsDBNull(row("OrderTime")) Then
                        sb.AppendLine("<td style='text-align: left;'>" & row("OrderTime").ToString & "</td>")
                    Else
                        sb.AppendLine("<td>&nbsp;</td>")
                    End If

                    If Not IsDBNull(row("FluidName")) Then
                        sb.AppendLine("<td style='text-align: left;'>" & row("FluidName").ToString & "</td>")
                    Else
                        sb.AppendLine("<td>&nbsp;</td>")
                    End If

                    If Not IsDBNull(row("InfTime")) Then
                        sb.AppendLine("<td style='text-align: left;'>" & row("InfTime").ToString & "</td>")
                    Else
                        sb.AppendLine("<td>&nbsp;</td>")
                    End If

                    If Not IsDBNull(row("Additives")) Then
                        sb.AppendLine("<td style='text-align: left;'>" & row("Additives").ToString & "</td>")
                    Else
                        sb.AppendLine("<td>&nbsp;</td>")
                    End If

                    If Not IsDBNull(row("OrderedDRName")) Then
                        sb.AppendLine("<td style='text-align: left;'>" & row("OrderedDRName").ToString & "</td>")
                    Else
                        sb.AppendLine("<td>&nbsp;</td>")
                    End If

                    If Not IsDBNull(row("StartTime")) Then
                        sb.AppendLine("<td style='text-align: left;'>" & row("StartTime").ToString & "</td>")
                    Else
                        sb.AppendLine("<td>&nbsp;</td>")
                    End If

                    If Not IsDBNull(row("EndTime")) Then
                        sb.AppendLine("<td style='text-align: left;'>" & row("EndTime").ToString & "</td>")
                    Else
                        sb.AppendLine("<td>&nbsp;</td>")
                    End If

                    ' A new lookup object and table are created for each infusion row, and the
                    ' same table variable is reused for the two user lookups in that row.
                    Dim objUserProfileBLL As New UserProfileBLL
                    Dim dtUser As New DataTable
                    If Not IsDBNull(row("GivenBy")) Then
                        dtUser = objUserProfileBLL.GetDatatable("A.US_CODE = '" & row("GivenBy").Trim().Replace("'", "''") & "'")
                        If dtUser.Rows.Count > 0 Then
                            sb.AppendLine("<td style='text-align: left;'>" & dtUser.Rows(0)("UserShortName").ToString & "</td>")
                        Else
                            sb.AppendLine("<td>&nbsp;</td>")
                        End If

                    Else
                        sb.AppendLine("<td>&nbsp;</td>")
                    End If

                    If Not IsDBNull(row("CheckedBy")) Then
                        dtUser = objUserProfileBLL.GetDatatable("A.US_CODE = '" & row("CheckedBy").Trim().Replace("'", "''") & "'")
                        If dtUser.Rows.Count > 0 Then
                            sb.AppendLine("<td style='text-align: left;'>" & dtUser.Rows(0)("UserShortName").ToString & "</td>")
                        Else
                            sb.AppendLine("<td>&nbsp;</td>")
                        End If

                    Else
                        sb.AppendLine("<td>&nbsp;</td>")
                    End If


                    sb.AppendLine("</tr>")
                Next

                sb.AppendLine("</table>")
            End If


            ' The caller gets all sections joined into one HTML fragment; sections with no data
            ' contribute nothing.
            Return sb.ToString()
        Catch ex As Exception
            ' On failure the method name, message and raw request URL are written to the log. With
            ' no Return in the Catch, the function yields Nothing.
            objFunction = New GenFunction
            objFunction.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl(), ex, "", "")

        End Try

    End Function

End Class

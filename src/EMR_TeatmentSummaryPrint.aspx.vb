Imports Cylaza.Sysatro.CAS.Domain
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web

#Disable Warning BC42105 ' Function doesn't return a value on all code paths
Partial Public Class EMR_TeatmentSummaryPrint
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

    ''' <summary>
    ''' Builds the printable treatment summary for one consultation, identified by sOpnKey, as a
    ''' single HTML string. It appends a run of separate tables to one StringBuilder. Each section
    ''' loads rows from a business-layer call (EMR items, diagnoses, allergies, prescriptions,
    ''' references, investigations, vitals and past history). Several sections fall back to
    ''' free-text fields of the consultation DTO when no rows come back. The hospital settings and
    ''' the consultation DTO must be loaded first, because later sections read the DTO's doctor
    ''' code, visit date and text fields, and the vitals section reads the temperature unit. The
    ''' variable dt is reused by every section, and the result is assigned only after the last one,
    ''' so any exception is logged and the function returns Nothing.
    ''' </summary>
    Private Function LoadTreatment_SummaryOld(ByVal sPatientNo As String, ByVal sDoctor As String, sOpnKey As String) As String
        ' One EMR item loader serves every complaint, history, examination and notes section; each
        ' call passes a different category code and gets back a table with DESCRIPTION and REMARKS
        ' columns.
        Dim oEMRItemBLL As New EMRItemBLL
        Dim dt As New DataTable
        Dim Mainstr As New System.Text.StringBuilder
        Dim oOpconsultDto As New OpConsultDto
        Dim oOpconsultBLL As New OpConsultBLL
        ' gf is used for the vitals timestamp format and for writing the log entry in the Catch
        ' block.
        Dim gf As New GenFunction

        ' Of these settings, only DefaultUnitOfTemp is read later, to choose the temperature unit
        ' in the Last Vitals box.
        Dim oHosSettingsDto As New HospitalSettingsDto
        Dim oHospSettingsBll As New SettingsBLL

        Try
            oHosSettingsDto = oHospSettingsBll.GetHospitalSettings

            ' Val turns the key text into a number, so a non-numeric key becomes 0. This DTO
            ' supplies the fallback free text, the doctor code and the visit date used by later
            ' sections.
            oOpconsultDto = oOpconsultBLL.GetOpConsultation(Val(sOpnKey))

            '''''''' Chief Complaints ''''''''
            dt = oEMRItemBLL.LoadCompExam(sOpnKey, "1", "", "", "", "", 0)


            ' This first table holds complaints, category "10" items, history, examinations and
            ' special comments. It is closed after the special comments whether or not any rows
            ' were written, so it can be empty.
            Mainstr.AppendLine(" <table class='TableData' style='width:100%;'>")
            ' Chief Complaints
            If dt.Rows.Count > 0 Then
                ' The Complaints title and its two-column header appear only when structured
                ' complaint rows exist. The free-text fallback below writes its own title without
                ' the header row.
                Mainstr.AppendLine("   <tr>")
                Mainstr.AppendLine("   <td colspan='2' class='PrintSubTitle'>Complaints</td>")
                Mainstr.AppendLine("   </tr>")

                Mainstr.AppendLine("    <tr>")
                Mainstr.AppendLine("   <th class='TableHead' style='width:25%;' align='left' >Chief Complaints</th>")
                Mainstr.AppendLine("   <th class='TableHead' style='width:75%;' align='left'>Remarks</td></th>")
                Mainstr.AppendLine("   </tr>")
                ' Each row shows DESCRIPTION plus "(Period type)" only when Period parses to more
                ' than 0. For example, Fever with Period 3 prints "Fever (3 " followed by what
                ' GetPeriodType returns for PERIODTYPE, and then ")"; with Period 0 or blank it
                ' prints just "Fever ". IIf evaluates both branches, so GetPeriodType runs for
                ' every row.
                For Each oiObjectitem As DataRow In dt.Rows
                    ' Chief Complaints
                    Mainstr.AppendLine("<tr><td>" & oiObjectitem("DESCRIPTION") & " " & IIf(Val(oiObjectitem("Period")) > 0, "(" & oiObjectitem("Period") & " " & GetPeriodType(oiObjectitem("PERIODTYPE")) & ")", "") & "</td>")
                    ' REMARKS is HTML-encoded, and pre-wrap keeps the spaces and line breaks typed
                    ' into the remark.
                    Mainstr.AppendLine("<td style='white-space: pre-wrap;'>" & HttpUtility.HtmlEncode(oiObjectitem("REMARKS")) & "</td></tr>")


                Next
            ElseIf oOpconsultDto.Complaints.Length > 0 Then
                ' The consultation's Complaints text is used only when no structured complaint
                ' rows were returned, so the two forms never print together.
                Mainstr.AppendLine("   <tr>")
                Mainstr.AppendLine("   <td colspan='2' class='PrintSubTitle'>Complaints</td>")
                Mainstr.AppendLine("   </tr>")
                ' pre-line collapses runs of spaces but keeps the line breaks of the free text.
                Mainstr.AppendLine("<tr><td colspan='2' align='left' style='white-space:pre-line;' >" + HttpUtility.HtmlEncode(oOpconsultDto.Complaints) + "</td></tr>")
            End If
            ' Category "10" items print whether or not complaints did. Each row's DESCRIPTION
            ' becomes its own sub-title, with its REMARKS in a full-width row under it, appended
            ' without HtmlEncode.
            dt = oEMRItemBLL.LoadCompExam(sOpnKey, "10", "", "", "", "", 0)
            If dt.Rows.Count > 0 Then
                For Each oiObjectitem As DataRow In dt.Rows
                    ' The empty second cell keeps the sub-title row two columns wide, matching the
                    ' table's layout.
                    Mainstr.AppendLine("<tr><td  class='PrintSubTitle'>" & oiObjectitem("DESCRIPTION") & "</td><td>&nbsp;</td></tr>")
                    Mainstr.AppendLine("<tr><td colspan='2' align='left' style='white-space:normal;' >" & oiObjectitem("REMARKS") & "</td></tr>")


                Next
            End If
            '''''' Past History of Complaints ''''''''
            dt = oEMRItemBLL.LoadCompExam(sOpnKey, "2", "", "", "", "", 0)
            ' The title test and the row loop test the same count, so the History of Complaints
            ' title appears exactly when rows follow it.
            If dt.Rows.Count > 0 Then
                Mainstr.AppendLine("<tr><td  class='PrintSubTitle'>History of Complaints</td><td>&nbsp;</td></tr>")
            End If
            If dt.Rows.Count > 0 Then
                For Each oiObjectitem As DataRow In dt.Rows

                    Mainstr.AppendLine("<tr><td  align='left'>" & oiObjectitem("DESCRIPTION") & "</td>")
                    Mainstr.AppendLine("<td align='left' style='white-space:normal;' >" & oiObjectitem("REMARKS") & "</td></tr>")
                Next
            ElseIf oOpconsultDto.HistoryOfComplaints.Length > 0 Then
                Mainstr.AppendLine("<tr><td  class='PrintSubTitle'>History of Complaints</td><td>&nbsp;</td></tr>")
                Mainstr.AppendLine("<tr><td colspan='2' align='left' style='white-space:normal;' >" + oOpconsultDto.HistoryOfComplaints + "</td></tr>")
            End If


            '''''' General Examination ''''''''
            dt = oEMRItemBLL.LoadCompExam(sOpnKey, "5", "", "", "", "", 0)
            ' Category "5" rows print under "Review of systems", while the free-text fallback
            ' below prints under "General Examination".
            If dt.Rows.Count > 0 Then
                Mainstr.AppendLine("<tr><td  class='PrintSubTitle'>Review of systems</td><td>&nbsp;</td></tr>")
            End If
            If dt.Rows.Count > 0 Then
                For Each oiObjectitem As DataRow In dt.Rows

                    Mainstr.AppendLine("<td align='left' style='white-space:normal;'>" & oiObjectitem("DESCRIPTION") & "</td>")
                    Mainstr.AppendLine("<td align='left' style='white-space:normal;'>" & oiObjectitem("REMARKS") & "</td></tr>")
                Next
            ElseIf oOpconsultDto.GeneralExam.Length > 0 Then
                Mainstr.AppendLine("<tr><td  class='PrintSubTitle'>General Examination</td><td>&nbsp;</td></tr>")
                Mainstr.AppendLine("<tr><td style='white-space:normal;'>" + oOpconsultDto.GeneralExam + "</td></tr>")
            End If

            '''''' Preliminary Diagnosis ''''''''
            dt = oEMRItemBLL.LoadCompExam(sOpnKey, "6", "", "", "", "", 0)

            ' Category "6" rows print under "Physical Examination", while the fallback uses the
            ' DTO's LocalExam text under "Local Examination".
            If dt.Rows.Count > 0 Then
                Mainstr.AppendLine("<tr ><td  class='PrintSubTitle'>Physical Examination</td><td>&nbsp;</td></tr>")
            End If
            If dt.Rows.Count > 0 Then
                For Each oiObjectitem As DataRow In dt.Rows
                    Mainstr.AppendLine("<tr><td align='left' style='white-space:normal;'>" & oiObjectitem("DESCRIPTION") & "</td>")
                    Mainstr.AppendLine("<td align='left' style='white-space:normal;'>" & oiObjectitem("REMARKS") & "</td></tr>")
                Next
            ElseIf oOpconsultDto.LocalExam.Length > 0 Then
                ' This title row has a single cell, unlike most sub-title rows here, which add an
                ' empty second cell.
                Mainstr.AppendLine("<tr><td class='PrintSubTitle'>Local Examination</td></tr>")
                Mainstr.AppendLine("<tr><td colspan='2' style='white-space:normal;'>" + oOpconsultDto.LocalExam + "</td></tr>")
            End If

            ' Special comments print only when they are non-blank after trimming, and either they
            ' are not hidden (HideSplComment "N") or the request's Docode equals the
            ' consultation's DoctorCode. For example, with HideSplComment "Y" they appear only for
            ' that doctor. And/Or here do not short-circuit, so every operand is evaluated.
            If (oOpconsultDto.SpecialComments.Trim() <> "") And (oOpconsultDto.HideSplComment = "N" Or Request("Docode") = oOpconsultDto.DoctorCode) Then

                Mainstr.AppendLine("<tr ><td  class='PrintSubTitle'> Special Comments</td></tr>")
                Mainstr.AppendLine("<tr><td align='left' colspan='2' style='white-space:normal;word-break:break-word;width:100%;'>" + oOpconsultDto.SpecialComments.Trim() + "</td></tr>")

            End If

            ' Closes the first table; every row above was written inside it.
            Mainstr.AppendLine("</table>")

            Dim oDiagnosiBLL As New Cylaza.Sysatro.CAS.Domain.DiagnosisBLL
            ' blSecDisp makes the "Secondary Diagnosis" label appear on only the first level-2
            ' row.
            Dim blSecDisp As Boolean = False


            ' Diagnoses are loaded by both patient number and consultation key.
            dt = oDiagnosiBLL.LoadDiagnosis(sPatientNo, sOpnKey, "", "")
            ' The diagnosis table opens when there are coded diagnoses or Other Diagnosis text;
            ' the same test closes it below, so open and close always pair.
            If dt.Rows.Count > 0 Or oOpconsultDto.OtherDiagnosis.Trim.Length > 0 Then

                Mainstr.AppendLine(" <table class='TableData' style='width:100%;'>")
                Mainstr.AppendLine("<tr><td  class='PrintSubTitle'>Diagnosis</td><td>&nbsp;</td></tr>")

            End If




            ' Select with an empty filter and "ICD_LEVEL" as the sort returns every row in
            ' ascending level order, so level 1 rows come first. For example, levels 2,1,2 become
            ' 1,2,2 and are labelled Principal, Secondary and blank.
            For Each diagrow As DataRow In dt.Select("", "ICD_LEVEL")
                Mainstr.AppendLine("    <tr>")
                ' Every level 1 row is labelled Principal, only the first level 2 row is labelled
                ' Secondary, and rows of any other level get a blank label cell.
                If diagrow("ICD_LEVEL") = 2 And (blSecDisp = False) Then
                    blSecDisp = True
                    Mainstr.AppendLine("   <td style='width:20%;' >Secondary Diagnosis </td>")

                ElseIf diagrow("ICD_LEVEL") = 1 Then
                    Mainstr.AppendLine("   <td style='width:20%;'>Principal Diagnosis </td>")

                Else
                    Mainstr.AppendLine("   <td style='width:20%;'>&nbsp;</td>")

                End If
                ' Each diagnosis shows the ICD code in bold, then " - " and the description.
                Mainstr.AppendLine("<td style='white-space:normal;'><b>" & diagrow("ICD_CODE") & "</b> - " & diagrow("ICD_DESC") & "</td></tr>")
            Next

            If dt.Rows.Count > 0 Or oOpconsultDto.OtherDiagnosis.Trim.Length > 0 Then
                ' Other Diagnosis free text always prints after the coded rows, inside the same
                ' table.
                If oOpconsultDto.OtherDiagnosis.Trim.Length > 0 Then
                    Mainstr.AppendLine("    <tr>")
                    Mainstr.AppendLine("   <td style='width:15%;' >Other Diagnosis </td>")
                    Mainstr.AppendLine("<td style='white-space:normal;'> " & oOpconsultDto.OtherDiagnosis.Trim & "</td></tr>")

                End If
                Mainstr.AppendLine("</table>")
            End If

            'Drug Allergies 
            Dim oAllergiesBLL As New Cylaza.Sysatro.CAS.Domain.AllergiesBLL

            Dim dtOtherAllergies As New DataTable

            ' The same retrieval runs twice with different type flags: "D" rows feed Drug
            ' Allergies and "X" rows feed Other Allergies.
            dt = oAllergiesBLL.RetrieveAsDt(sPatientNo, 50, "D")
            dtOtherAllergies = oAllergiesBLL.RetrieveAsDt(sPatientNo, 50, "X")


            If dt.Rows.Count > 0 Then

                Mainstr.AppendLine(" <table class='TableData' style='width:100%;'>")
            End If


            ' iCount numbers the allergy lines from 1 and is reset to 1 before the other-allergy
            ' list.
            Dim iCount As Integer = 1
            If dt.Rows.Count > 0 Then

                Mainstr.AppendLine("    <tr>")

                Mainstr.AppendLine("   <td  class='PrintSubTitle'>Drug Allergies</td>")
                Mainstr.AppendLine("   </tr>")
            End If




            For Each drow As DataRow In dt.Rows
                Mainstr.AppendLine("    <tr>")

                ' The generic name, plus " (MedicineItem) " when that column is not null, is
                ' converted to proper case and then encoded. For example, "paracetamol" with
                ' "tablet 500" prints as "1. Paracetamol (Tablet 500) " in red.
                Mainstr.AppendLine("   <td style='white-space:normal;color: rgb(255, 68, 68);'>" & iCount & ". " & HttpUtility.HtmlEncode(StrConv((drow("GenericName") & IIf(IsDBNull(drow("MedicineItem")), "", " (" & drow("MedicineItem") & ") ")), VbStrConv.ProperCase)) & "</td>")


                Mainstr.AppendLine("   </tr>")
                iCount = iCount + 1

            Next

            ' Uses the same row test as the opening, so the drug-allergy table closes only when it
            ' was opened.
            If dt.Rows.Count > 0 Then
                Mainstr.AppendLine(" </table>")
            End If


            'Other Allergies 

            If dtOtherAllergies.Rows.Count > 0 Then

                Mainstr.AppendLine(" <table class='TableData' style='width:100%;'>")
            End If


            ' Restarts numbering so the other-allergy list also begins at 1.
            iCount = 1
            If dtOtherAllergies.Rows.Count > 0 Then
                Mainstr.AppendLine("    <tr>")
                Mainstr.AppendLine("   <td  class='PrintSubTitle'>Other Allergies</td>")
                Mainstr.AppendLine("   </tr>")
            End If
            For Each drow As DataRow In dtOtherAllergies.Rows
                Mainstr.AppendLine("    <tr>")
                ' Each row prints ALGYTYPE and then OtherAllergy in parentheses, proper-cased and
                ' encoded. The parentheses appear even when OtherAllergy is empty.
                Mainstr.AppendLine("   <td style='white-space:normal;color: rgb(255, 68, 68);'>" & iCount & ". " & HttpUtility.HtmlEncode(StrConv((drow("ALGYTYPE") & " (" & drow("OtherAllergy") & ") "), VbStrConv.ProperCase)) & "</td>")
                Mainstr.AppendLine("   </tr>")
                iCount = iCount + 1
            Next

            ' The DTO's OtherAllergy text gets its own small table. It is written before the
            ' structured other-allergy table is closed, so when such rows exist this table ends up
            ' inside that one.
            If oOpconsultDto.OtherAllergy.Length > 0 Then
                Mainstr.AppendLine(" <table class='TableData' style='width:100%;'>")
                Mainstr.AppendLine("    <tr>")
                Mainstr.AppendLine("    <td  class='PrintSubTitle'>Other Allergies</td>")
                Mainstr.AppendLine("    </tr>")
                Mainstr.AppendLine("    <tr><td colspan='2' style='white-space:normal;color: rgb(255, 68, 68);'>" + oOpconsultDto.OtherAllergy + "</td></tr>")
                Mainstr.AppendLine(" </table>")
            End If
            If dtOtherAllergies.Rows.Count > 0 Then
                Mainstr.AppendLine(" </table>")
            End If

            '''''' Reports and Notes ''''''''
            dt = oEMRItemBLL.LoadCompExam(sOpnKey, "8", "", "", "", "", 0)

            ' The three identical row checks open the table, write the title, write the rows and
            ' close the table as one unit, only when category "8" returned rows.
            If dt.Rows.Count > 0 Then
                Mainstr.AppendLine(" <table class='TableData' style='width:100%;'>")
            End If
            If dt.Rows.Count > 0 Then
                Mainstr.AppendLine("<tr><td  class='PrintSubTitle'>Reports and Notes</td><td>&nbsp;</td></tr>")
            End If
            If dt.Rows.Count > 0 Then
                For Each oiObjectitem As DataRow In dt.Rows

                    ' Reports and Notes rows print DESCRIPTION and REMARKS side by side without
                    ' encoding.
                    Mainstr.AppendLine("<tr><td  align='left' style='white-space:normal;'>" & oiObjectitem("DESCRIPTION") & "</td>")
                    Mainstr.AppendLine("<td align='left'  style='white-space:normal;'>" & oiObjectitem("REMARKS") & "</td></tr>")
                Next
            End If
            If dt.Rows.Count > 0 Then
                Mainstr.AppendLine(" </table>")
            End If

            Dim blIsSurgery As Boolean = False

            ' blIsSurgery is true when any of the six surgery text fields is non-blank after
            ' trimming. Or does not short-circuit, so all six are trimmed every time.
            If oOpconsultDto.TreatmentSurgeryOtherReports.Trim.Length > 0 Or oOpconsultDto.TreatmentSurgeryPlan.Trim.Length > 0 Or oOpconsultDto.TreatmentSurgeryProcedure.Trim.Length > 0 _
                Or oOpconsultDto.TreatmentSurgeryObservationNotes.Trim.Length > 0 Or oOpconsultDto.TreatmentSurgeryHandout.Trim.Length > 0 Or oOpconsultDto.TreatmentSurgeryAnaesthesiaNotes.Trim.Length > 0 Then
                blIsSurgery = True
            Else
                blIsSurgery = False
            End If

            ' The surgery table is written once, and inside it each of the six subsections appears
            ' only if its own field is non-blank.
            If blIsSurgery = True Then
                Mainstr.AppendLine(" <table class='TableData' style='width:100%;'>")
                If oOpconsultDto.TreatmentSurgeryOtherReports.Trim.Length > 0 Then
                    Mainstr.AppendLine("<tr><td  class='PrintSubTitle'>Other Reports (X-Ray, CT, MRI etc)</td><td>&nbsp;</td></tr>")
                    ' The trimmed text is appended without encoding, so markup stored in these
                    ' fields renders as HTML.
                    Mainstr.AppendLine("<tr><td  align='left' style='white-space:normal;'>" & oOpconsultDto.TreatmentSurgeryOtherReports.Trim & "</td></tr>")
                End If

                If oOpconsultDto.TreatmentSurgeryPlan.Trim.Length > 0 Then
                    Mainstr.AppendLine("<tr><td  class='PrintSubTitle'>Plan for Treatment/Surgery</td><td>&nbsp;</td></tr>")
                    Mainstr.AppendLine("<tr><td  align='left' style='white-space:normal;'>" & oOpconsultDto.TreatmentSurgeryPlan.Trim & "</td></tr>")
                End If
                If oOpconsultDto.TreatmentSurgeryProcedure.Trim.Length > 0 Then
                    Mainstr.AppendLine("<tr><td  class='PrintSubTitle'>Procedure</td><td>&nbsp;</td></tr>")
                    Mainstr.AppendLine("<tr><td  align='left' style='white-space:normal;'>" & oOpconsultDto.TreatmentSurgeryProcedure.Trim & "</td></tr>")
                End If

                If oOpconsultDto.TreatmentSurgeryObservationNotes.Trim.Length > 0 Then
                    Mainstr.AppendLine("<tr><td  class='PrintSubTitle'>Observation Notes</td></tr>")
                    Mainstr.AppendLine("<tr><td  align='left' style='white-space:normal;'>" & oOpconsultDto.TreatmentSurgeryObservationNotes.Trim & "</td></tr>")
                End If

                If oOpconsultDto.TreatmentSurgeryHandout.Trim.Length > 0 Then
                    Mainstr.AppendLine("<tr><td  class='PrintSubTitle'>Handout</td><td>&nbsp;</td></tr>")
                    Mainstr.AppendLine("<tr><td  align='left' style='white-space:normal;'>" & oOpconsultDto.TreatmentSurgeryHandout.Trim & "</td></tr>")
                End If

                If oOpconsultDto.TreatmentSurgeryAnaesthesiaNotes.Trim.Length > 0 Then
                    Mainstr.AppendLine("<tr><td  class='PrintSubTitle'>Anaesthesia Notes</td><td>&nbsp;</td></tr>")
                    Mainstr.AppendLine("<tr><td  align='left' style='white-space:normal;'>" & oOpconsultDto.TreatmentSurgeryAnaesthesiaNotes.Trim & "</td></tr>")
                End If
                Mainstr.AppendLine("</table>")
            End If

            ' Disposal details print only when the request's er value equals 1. The table is
            ' opened and closed even if both Disposal and DisposalRemarks are blank.
            If Request("er") = 1 Then

                Mainstr.AppendLine(" <table class='TableData' style='width:100%;'>")
                If oOpconsultDto.Disposal.Trim.Length > 0 Then
                    Mainstr.AppendLine("<tr><td  class='PrintSubTitle'>Disposal</td><td>&nbsp;</td></tr>")
                    Mainstr.AppendLine("<tr>")
                    ' Disposal and its time share one row. Both values are encoded, and pre-wrap
                    ' keeps the disposal text's line breaks.
                    Mainstr.AppendLine("<td width='20%' align='left' style='white-space:pre-wrap;'>" & HttpUtility.HtmlEncode(oOpconsultDto.Disposal.Trim) & "</td>")
                    Mainstr.AppendLine("<td  align='left' style='white-space:normal;'>Time : " & HttpUtility.HtmlEncode(oOpconsultDto.DisposalTime.Trim) & "</td>")
                    Mainstr.AppendLine("</tr>")
                End If

                If oOpconsultDto.DisposalRemarks.Trim.Length > 0 Then
                    Mainstr.AppendLine("<tr><td  class='PrintSubTitle'>Remarks</td><td>&nbsp;</td></tr>")
                    Mainstr.AppendLine("<tr><td colspan='2' align='left' style='white-space:pre-wrap;'>" & HttpUtility.HtmlEncode(oOpconsultDto.DisposalRemarks.Trim) & "</td></tr>")
                End If

                Mainstr.AppendLine(" </table>")
            End If


            '-----------For Medication Advice ---

            Dim oPrescriptionBLL As New Cylaza.Sysatro.CAS.Domain.PrescriptionBLL
            ' iSLNo numbers prescription rows and is reset to 0 before the reference and
            ' investigation tables reuse it.
            Dim iSLNo As Integer = 0
            ' dDosage holds the current row's numeric dose and is recomputed for every
            ' prescription row.
            Dim dDosage As Double = 0
            Dim tempremark As String = ""
            Dim dtTempMultiFreq As New DataTable

            ' Prescriptions and the multi-frequency breakdown load only for a positive key.
            ' Otherwise dt still holds the Reports and Notes rows and dtTempMultiFreq stays an
            ' empty table.
            If Val(sOpnKey) > 0 Then
                dt = oPrescriptionBLL.LoadPrescription(Val(sOpnKey), "N", "", "", "")
                dtTempMultiFreq = oPrescriptionBLL.LoadMultiDosage(Val(sOpnKey), "", "N", "")
            End If

            ' The Prescription title sits in its own header row, followed by seven column
            ' headings, one for each cell written per medicine.
            If dt.Rows.Count > 0 Then
                Mainstr.AppendLine("<table class='TableData' style='width:100%;'>")
                Mainstr.AppendLine("<tr>")
                Mainstr.AppendLine("<th><h3 class='PrintSubTitle' style='width:100%;'>Prescription</h3></th>")
                Mainstr.AppendLine("</tr>")
                Mainstr.AppendLine("<tr>")
                Mainstr.AppendLine("<th class='TableHead' align='left' style='width:2px;'>Sl#</th>")
                Mainstr.AppendLine("<th class='TableHead' align='left' >Medicine</th>")
                Mainstr.AppendLine("<th class='TableHead' align='left' >Dosage</th>")
                Mainstr.AppendLine("<th class='TableHead' align='left'>Frequency</th>")
                Mainstr.AppendLine("<th class='TableHead' align='left'>Route</th>")
                Mainstr.AppendLine("<th class='TableHead' align='left'>Period</th>")
                Mainstr.AppendLine("<th class='TableHead' align='left'>Remarks</th>")
                Mainstr.AppendLine("</tr>")


                For Each drow As DataRow In dt.Rows


                    iSLNo = iSLNo + 1
                    ' Val reads the leading number of the dosage text, so "2.5 ml" gives 2.5, a
                    ' non-numeric value gives 0, and a null dosage is set to 0 directly.
                    If Not IsDBNull(drow("Dosage")) Then
                        dDosage = Val(drow("Dosage"))
                    Else
                        dDosage = 0
                    End If


                    Mainstr.AppendLine("<tr>")
                    Mainstr.AppendLine("<td class='TableData'>" & iSLNo & "</td>")
                    ' Prints "Generic (Brand)", each part converted to proper case and then
                    ' encoded.
                    Mainstr.AppendLine("<td class='TableData' style='white-space:pre-wrap;'>" & HttpUtility.HtmlEncode(StrConv(drow("GenericName"), vbProperCase)) & " (" & HttpUtility.HtmlEncode(StrConv(drow("MedicineName"), vbProperCase)) & ")</td>")

                    ' The split-dose layout is used only when MultipleFreq is non-null and equals
                    ' the text "true". Every other case prints one dose and the Frequency column.
                    If Not IsDBNull(drow("MultipleFreq")) Then

                        If drow("MultipleFreq") = "true" Then

                            Dim drSubMul() As DataRow
                            Dim sPeriodtype As String

                            ' An external medicine ("Y") is matched to its breakdown rows by
                            ' ExtMedCode. Anything else, including a null flag, is matched by
                            ' ItemCode. The code is placed inside quotes in the filter expression.
                            If Not IsDBNull(drow("ExternalMedicine")) Then
                                If drow("ExternalMedicine") = "Y" Then
                                    drSubMul = dtTempMultiFreq.Select("ExtMedCode='" & drow("ExternalMedicineCode") & "'", "")
                                Else
                                    drSubMul = dtTempMultiFreq.Select("ItemCode='" & drow("ItemCode") & "'", "")
                                End If
                            Else
                                drSubMul = dtTempMultiFreq.Select("ItemCode='" & drow("ItemCode") & "'", "")
                            End If

                            Dim sLastMedName As String = ""
                            Dim sDoseCombined As String = ""
                            ' blithas0 starts True and turns False as soon as any breakdown dose
                            ' is zero or less. That switches the dosage cell back to the single
                            ' dDosage value.
                            Dim blithas0 As Boolean = True

                            ' DataTable.Select returns an empty array when nothing matches. In
                            ' that case both built strings stay empty and blithas0 stays True, so
                            ' the dosage cell is blank.
                            If drSubMul IsNot Nothing Then
                                Dim iSubCount As Integer = 0

                                For Each drSub As DataRow In drSubMul


                                    sPeriodtype = ""
                                    ' Column 8 of a breakdown row holds the period unit, which is
                                    ' shortened to one letter. For example, "Weeks" becomes "W",
                                    ' and any other value gives an empty letter.
                                    If drSub(8) = "Days" Then
                                        sPeriodtype = "D"
                                    ElseIf drSub(8) = "Months" Then
                                        sPeriodtype = "M"
                                    ElseIf drSub(8) = "Hours" Then
                                        sPeriodtype = "H"
                                    ElseIf drSub(8) = "Weeks" Then
                                        sPeriodtype = "W"
                                    End If


                                    ' Every breakdown row adds one line of column 7, column 4 and
                                    ' the unit letter, plus " (column 12)" when that column is not
                                    ' null, ending in <br/>. For example, "X", 5 and "Days" give
                                    ' "X 5  D<br/>". Later rows differ only in using two spaces
                                    ' after column 7.
                                    If iSubCount = 0 Then

                                        sLastMedName = drSub(7) & " " & drSub(4) & "  " & sPeriodtype
                                        If Not IsDBNull(drSub(12)) Then
                                            sLastMedName = sLastMedName & " (" & drSub(12) & ")" & "<br/>"
                                        Else
                                            sLastMedName = sLastMedName & "<br/>"
                                        End If

                                    Else
                                        sLastMedName = sLastMedName & drSub(7) & "  " & drSub(4) & "  " & sPeriodtype
                                        If Not IsDBNull(drSub(12)) Then
                                            sLastMedName = sLastMedName & " (" & drSub(12) & ")" & "<br/>"
                                        Else
                                            sLastMedName = sLastMedName & "<br/>"
                                        End If

                                    End If
                                    iSubCount = iSubCount + 1

                                    ' Val of column 3 is the row's dose. For example, doses 1 and
                                    ' 2 keep the split display "1 Tab<br/>2 Tab<br/>", but doses 1
                                    ' and 0 fall back to the single dose.
                                    If Val(drSub(3)) <= 0 Then
                                        blithas0 = False
                                    End If

                                    ' The unit comes from the parent prescription row's UOM, not
                                    ' from the breakdown row, and a null UOM gives an empty unit.
                                    sDoseCombined = sDoseCombined & drSub(3) & " " & StrConv(IIf(IsDBNull(drow("UOM")), "", drow("UOM")), vbProperCase) & "<br/>"

                                Next
                            End If

                            ' When every breakdown dose was positive, the per-line doses are
                            ' shown; otherwise the single dose and unit are shown.
                            If blithas0 = True Then

                                Mainstr.AppendLine("<td class='TableData'>" & sDoseCombined & "</td>")
                            Else
                                Mainstr.AppendLine("<td class='TableData'>" & dDosage & " " & StrConv(IIf(IsDBNull(drow("UOM")), "", drow("UOM")), vbProperCase) & "</td>")

                            End If
                            ' In the split layout, the Frequency column holds the per-line
                            ' breakdown text built above.
                            Mainstr.AppendLine("<td class='TableData'>" & sLastMedName & "</td>")

                        Else
                            ' MultipleFreq is present but not "true": this is the same single-dose
                            ' layout as the null case below.
                            Mainstr.AppendLine("<td class='TableData'>" & dDosage & " " & StrConv(IIf(IsDBNull(drow("UOM")), "", drow("UOM")), vbProperCase) & "</td>")
                            Mainstr.AppendLine("<td class='TableData'>" & IIf(IsDBNull(drow("Frequency")), "", drow("Frequency")) & "</td>")
                        End If
                    Else
                        Mainstr.AppendLine("<td class='TableData'>" & dDosage & " " & StrConv(IIf(IsDBNull(drow("UOM")), "", drow("UOM")), vbProperCase) & "</td>")
                        Mainstr.AppendLine("<td class='TableData'>" & IIf(IsDBNull(drow("Frequency")), "", drow("Frequency")) & "</td>")
                    End If

                    ' Null Route, Period or PeriodTypeDesc values print as blanks instead of
                    ' raising errors during concatenation.
                    Mainstr.AppendLine("<td class='TableData'>" & IIf(IsDBNull(drow("Route")), "", drow("Route")) & "</td>")
                    Mainstr.AppendLine("<td class='TableData'>" & IIf(IsDBNull(drow("Period")), "", drow("Period")) & " " & IIf(IsDBNull(drow("PeriodTypeDesc")), "", drow("PeriodTypeDesc")) & "</td>")
                    ' tempremark is cleared on every row, so a null remark does not repeat the
                    ' previous medicine's remark.
                    tempremark = ""
                    If Not IsDBNull(drow("Remarks")) Then
                        tempremark = StrConv(drow("Remarks"), vbProperCase)
                    End If
                    Mainstr.AppendLine("<td class='TableData'>" & HttpUtility.HtmlEncode(tempremark) & "</td>")
                    Mainstr.AppendLine("</tr>")

                Next
                Mainstr.AppendLine("</table>")
            End If
            ' The Other Advices block prints only when the trimmed text is non-empty. The stack of
            ' white-space declarations lets each browser apply the last one it understands,
            ' keeping line breaks while wrapping.
            If Not String.IsNullOrEmpty(oOpconsultDto.OtherPrescriptionAdvices.Trim) Then

                Mainstr.AppendLine(" <table class='TableData' style='width:100%;'>")
                Mainstr.AppendLine("    <tr>")
                Mainstr.AppendLine("   <td colspan='2'><b>Other Advices</b></td>")
                Mainstr.AppendLine("   </tr>")
                Mainstr.AppendLine("    <tr>")
                Mainstr.AppendLine("   <td colspan='2' style='  white-space: pre;  white-space: pre-wrap;  white-space: pre-line;  white-space: -pre-wrap;  white-space: -o-pre-wrap; white-space: -moz-pre-wrap;  white-space: -hp-pre-wrap;  word-wrap: break-word;' >" + HttpUtility.HtmlEncode(oOpconsultDto.OtherPrescriptionAdvices) + "</td>")

                Mainstr.AppendLine("   </tr>")
                Mainstr.AppendLine("   </table>")
            End If

            Dim oReferenceBLL As New Cylaza.Sysatro.CAS.Domain.ReferenceBLL

            ' Reference requests are matched by patient, the consultation's doctor code and visit
            ' date, so they depend on the DTO loaded at the start.
            dt = oReferenceBLL.GetReferenceItems(sPatientNo, oOpconsultDto.DoctorCode, oOpconsultDto.VisitDate, "", "", "")

            If dt.Rows.Count > 0 Then
                Mainstr.AppendLine("<h3 class='PrintSubTitle' style='width:100%;'>Reference Request</h3>")
                Mainstr.AppendLine("<table class='TableData FS11 TableDataHover' style='width:100%;'>")
                Mainstr.AppendLine("<tr>")
                Mainstr.AppendLine("<td class='TableHead'>Sl#</td>")
                Mainstr.AppendLine("<td class='TableHead'>Requested Date</td>")
                Mainstr.AppendLine("<td class='TableHead'>Referred To</td>")
                Mainstr.AppendLine("<td class='TableHead'>Hospital</td>")
                Mainstr.AppendLine("<td class='TableHead'>Approve Req.</td>")
                Mainstr.AppendLine("<td class='TableHead'>Type</td>")
                Mainstr.AppendLine("<td class='TableHead'>Remarks</td>")
                Mainstr.AppendLine("</tr>")


                ' Numbering restarts at 1 for the reference table.
                iSLNo = 0
                For Each drow As DataRow In dt.Rows
                    iSLNo = iSLNo + 1
                    Mainstr.AppendLine("<tr>")
                    Mainstr.AppendLine("<td class='TableData'>" & iSLNo & "</td>")
                    Mainstr.AppendLine("<td class='TableData'>" & drow("VREQTODATE") & "</td>")
                    ' The referred doctor's name gets a "Dr. " prefix and proper case. ToString
                    ' turns a null name into an empty string.
                    Mainstr.AppendLine("<td class='TableData'> Dr. " & StrConv(drow("DOCTORTONAME").ToString(), VbStrConv.ProperCase) & "</td>")
                    Mainstr.AppendLine("<td class='TableData'>" & drow("MHC_DESC") & "</td>")
                    ' For displaying Approval Required field correctly
                    Mainstr.AppendLine("<td class='TableData'>" & IIf(drow("VAPPROVALREQ").ToString() = "Y", "Yes", "") & "</td>")
                    ' ToString prints null type or remark values as empty text, and the remark is
                    ' also encoded.
                    Mainstr.AppendLine("<td class='TableData'>" & drow("VISITTYPE").ToString() & "</td>")
                    Mainstr.AppendLine("<td class='TableData'>" & HttpUtility.HtmlEncode(drow("VISITREMARKS").ToString()) & "</td>")
                    Mainstr.AppendLine("</tr>")
                Next
                Mainstr.AppendLine("</table>")
            End If

            '------For Investigation-------

            Dim oInvestigationBLL As New InvestigationBLL

            ' Load only clinical notes
            dt = oInvestigationBLL.LoadInvestigations(Val(sOpnKey), InvestigationDto.InvestigationType.ClinicalNote, "", "")

            ' Only clinical-note investigations are listed, one numbered row each.
            If dt.Rows.Count > 0 Then
                Mainstr.AppendLine("<h3 class='PrintSubTitle' style='width:100%;'>Investigation</h3>")
                Mainstr.AppendLine("<table class='TableData FS11 TableDataHover' style='width:100%;'>")
                Mainstr.AppendLine("<tr>")
                Mainstr.AppendLine("<td class='TableHead'>Sl#</td>")
                Mainstr.AppendLine("<td class='TableHead'>Description</td>")
                Mainstr.AppendLine("<td class='TableHead'>CPT Code</td>")
                Mainstr.AppendLine("<td class='TableHead'>Quantity</td>")
                Mainstr.AppendLine("<td  class='TableHead'>Remarks</td>")

                Mainstr.AppendLine("</tr>")


                ' Numbering restarts at 1 for the investigation table.
                iSLNo = 0
                For Each drow As DataRow In dt.Rows

                    iSLNo = iSLNo + 1
                    Mainstr.AppendLine("<tr>")

                    ' Display the future date under the description
                    Mainstr.AppendLine("<td class='TableData' >" & iSLNo & "</td>")
                    ' The red "(Requested for date)" note is added only when IsFutureRequest is
                    ' non-null and equals "true" and FutureDate is not null. Every other case
                    ' prints the plain proper-cased description.
                    If Not IsDBNull(drow("IsFutureRequest")) Then
                        If drow("IsFutureRequest") = "true" Then
                            If Not IsDBNull(drow("FutureDate")) Then
                                Mainstr.AppendLine("<td class='TableData' style='text-align:left;'><div style='white-space:pre-wrap;min-width:250px;word-break: break-word;'>" & StrConv(drow("Description"), vbProperCase) & "<span style='color:red;'> (Requested for " & drow("FutureDate") & ")</span></div></td>")
                            Else
                                Mainstr.AppendLine("<td class='TableData' style='text-align:left;'>" & StrConv(drow("Description"), vbProperCase) & "</td>")
                            End If
                        Else
                            Mainstr.AppendLine("<td class='TableData' style='text-align:left;'>" & StrConv(drow("Description"), vbProperCase) & "</td>")
                        End If
                    Else
                        Mainstr.AppendLine("<td class='TableData' style='text-align:left;'>" & StrConv(drow("Description"), vbProperCase) & "</td>")
                    End If
                    ' ToString lets null CPT, quantity or remark values print as empty cells; only
                    ' the remark is encoded.
                    Mainstr.AppendLine("<td class='TableData' ><div style='white-space:pre-wrap;min-width:150px;'>" & drow("CPT").ToString & "</div></td>")
                    Mainstr.AppendLine("<td class='TableData' >" & drow("Qty").ToString & "</td>")
                    Mainstr.AppendLine("<td style='white-space: pre-wrap;min-width:150px;' class='TableData'>" & HttpUtility.HtmlEncode(drow("Remarks").ToString) & "</td>")

                    Mainstr.AppendLine("</tr>")

                Next
                Mainstr.AppendLine("</table>")

            End If

            '----For Last vitals------

            Dim oVitalsBLL As New Cylaza.Sysatro.CAS.Domain.VitalsBLL

            Dim drVitals As DataRow

            ' Vitals are retrieved for the patient by the consultation's visit date.
            dt = oVitalsBLL.RetrieveByVisitDate(sPatientNo, 10, oOpconsultDto.VisitDate, "", "")


            ' Sorting by ENT_DATE descending and taking the first row selects the most recent
            ' entry. With no rows, FirstOrDefault gives Nothing and the whole vitals box is
            ' skipped.
            drVitals = dt.Select("", "ENT_DATE desc").FirstOrDefault
            If drVitals IsNot Nothing Then

                ' The vitals box is a floated div 25% wide, so the following past-history tables
                ' can flow beside it.
                Mainstr.AppendLine("<div style='width:25%;float:left;margin-left:3px;'>")
                Mainstr.AppendLine("<table class='TableData' style='width:100%;border:1px solid #999494;color:black;' id='tblVitals' cellspacing='0' cellpadding='0'>")
                Mainstr.AppendLine("<tr><th colspan='2' style='color:#fff;background-color: #999494;padding: 5px;'>Last Vitals</th></tr>")
                ' The entry time prints as day/month/year with a 12-hour clock and an AM/PM
                ' marker.
                Mainstr.AppendLine("<tr><th colspan='2' style='background-color: #CFCFCF;padding: 5px;color: black;'>" & gf.GetDateString(drVitals("ENT_DATE"), "dd/MM/yyyy hh:mm:ss tt") & "</th></tr>")

                ' Each vital prints only when its value parses to a non-zero number. Temperature
                ' shows a superscript O and then F when the hospital default unit is "F",
                ' otherwise C; for example, 98.6 with "F" prints as 98.6 OF.
                Mainstr.AppendLine(If(Val(drVitals("TEMPERATURE")) <> 0, "<tr><td style='background-color: #E7E4E4;'>Temperature</td><td>" & " <b> " & drVitals("TEMPERATURE") & "<sup> O</sup>" & IIf(oHosSettingsDto.DefaultUnitOfTemp = "F", "F", "C") & " </b></td></tr>", ""))
                Mainstr.AppendLine(If(Val(drVitals("PULSE")) <> 0, "<tr><td style='background-color: #E7E4E4;'>Pulse</td><td> " & " <b> " & drVitals("PULSE") & "/min " & "</b></td></tr>", ""))
                Mainstr.AppendLine(If(Val(drVitals("RESPIRATION")) <> 0, "<tr><td style='background-color: #E7E4E4;'>Respiration</td><td> " & " <b> " & drVitals("RESPIRATION") & "/min " & "</b></td></tr>", ""))
                ' Blood pressure is gated only by SBP and prints as "SBP-DBP mm Hg", for example
                ' "120-80 mm Hg".
                Mainstr.AppendLine(If(Val(drVitals("SBP")) <> 0, "<tr><td style='background-color: #E7E4E4;'>Blood Pressure</td><td> " & " <b> " & drVitals("SBP") & "-" & drVitals("DBP") & " mm Hg " & "</b></td></tr>", ""))
                Mainstr.AppendLine(If(Val(drVitals("WEIGHT")) <> 0, "<tr><td style='background-color: #E7E4E4;'>Weight</td><td> " & " <b> " & drVitals("WEIGHT") & " kg " & "</b></td></tr>", ""))
                Mainstr.AppendLine(If(Val(drVitals("HEIGHT")) <> 0, "<tr><td style='background-color: #E7E4E4;'>Height</td><td> " & " <b> " & drVitals("HEIGHT") & " cm " & "</b></td></tr>", ""))
                Mainstr.AppendLine(If(Val(drVitals("BMI")) <> 0, "<tr><td style='background-color: #E7E4E4;'>BMI</td><td> " & " <b> " & drVitals("BMI") & " kg/m<sup>2</sup> " & "</b></td></tr>", ""))
                Mainstr.AppendLine(If(Val(drVitals("BSA")) <> 0, "<tr><td style='background-color: #E7E4E4;'>BSA</td><td> " & " <b> " & drVitals("BSA") & " m<sup>2</sup> " & "</b></td></tr>", ""))
                Mainstr.AppendLine(If(Val(drVitals("HR")) <> 0, "<tr><td style='background-color: #E7E4E4;'>HR</td><td> " & " <b> " & drVitals("HR") & "/min " & "</b></td></tr>", ""))
                Mainstr.AppendLine(If(Val(drVitals("HEADC")) <> 0, "<tr><td style='background-color: #E7E4E4;'>Head Circum</td><td> " & " <b> " & drVitals("HEADC") & " cm " & "</b></td></tr>", ""))
                Mainstr.AppendLine(If(Val(drVitals("BIRTHWEIGHT")) <> 0, "<tr><td style='background-color: #E7E4E4;'>Birth Weight</td><td> " & " <b> " & drVitals("BIRTHWEIGHT") & " kg " & "</b></td></tr>", ""))
                Mainstr.AppendLine(If(Val(drVitals("WAISTC")) <> 0, "<tr><td style='background-color: #E7E4E4;'>Waist Circum</td><td> " & " <b> " & drVitals("WAISTC") & " cm " & "</b></td></tr>", ""))
                Mainstr.AppendLine(If(Val(drVitals("HIPC")) <> 0, "<tr><td style='background-color: #E7E4E4;'>Hip Circum</td><td> " & " <b> " & drVitals("HIPC") & " cm " & "</b></td></tr>", ""))
                Mainstr.AppendLine(If(Val(drVitals("MIDARMC")) <> 0, "<tr><td style='background-color: #E7E4E4;'>Mid-arm Circumference</td><td> " & " <b> " & drVitals("MIDARMC") & " cm " & "</b></td></tr>", ""))
                Mainstr.AppendLine(If(Val(drVitals("HEADNECKC")) <> 0, "<tr><td style='background-color: #E7E4E4;'>Head Neck Circumference</td><td> " & " <b> " & drVitals("HEADNECKC") & " cm " & "</b></td></tr>", ""))
                Mainstr.AppendLine(If(Val(drVitals("SPO2")) <> 0, "<tr><td style='background-color: #E7E4E4;'>SpO<sub>2</sub></td><td> " & " <b> " & drVitals("SPO2") & " % " & "</b></td></tr>", ""))
                Mainstr.AppendLine(If(Val(drVitals("CRT")) <> 0, "<tr><td style='background-color: #E7E4E4;'>CRT</td><td> " & " <b>" & drVitals("CRT") & " sec " & "</b></td></tr>", ""))
                Mainstr.AppendLine(If(Val(drVitals("BGLEVEL")) <> 0, "<tr><td style='background-color: #E7E4E4;'>BG Level</td><td> " & " <b>" & drVitals("BGLEVEL") & " mg/dl " & "</b></td></tr>", ""))
                ' Pain score is formatted with the pattern "0", so a numeric 3.6 prints as 4.
                Mainstr.AppendLine(If(Val(drVitals("PAINSCORE")) <> 0, "<tr><td style='background-color: #E7E4E4;'>Pain Score</td><td> " & " <b>" & Format(drVitals("PAINSCORE"), "0") & " " & "</b></td></tr>", ""))

                Mainstr.AppendLine("</table>")
                Mainstr.AppendLine("</div>")
            End If


            ' Past medical history is loaded by patient number, with 0 passed in place of a
            ' consultation key, unlike the consultation sections above.
            dt = oEMRItemBLL.LoadCompExamByPatientNo(0, sPatientNo, "3")

            ' The table and its header open when there are structured rows or PastMedicalHistory
            ' text. The same test closes it, so the "Others" row always lands inside.
            If dt.Rows.Count > 0 Or oOpconsultDto.PastMedicalHistory.Length > 0 Then
                Mainstr.AppendLine(" <table class='TableData' style='width:100%;'>")
                Mainstr.AppendLine("    <tr>")
                Mainstr.AppendLine("   <td colspan='2' class='PrintSubTitle'>Past Medical History</td>")
                Mainstr.AppendLine("   </tr>")

                Mainstr.AppendLine("    <tr>")
                Mainstr.AppendLine("   <td style='width:25%;font-weight: bold;' align='left'>Past Medical History</td>")
                Mainstr.AppendLine("   <td style='width:75%;font-weight: bold;' align='left' >Remarks</td>")
                Mainstr.AppendLine("   </tr>")
            End If
            For Each oiObjectitem As DataRow In dt.Rows
                ' Uses the same description-plus-period format as chief complaints, with encoded
                ' remarks that keep their line breaks.
                Mainstr.AppendLine("<tr><td align='left'>" & oiObjectitem("DESCRIPTION") & " " & IIf(Val(oiObjectitem("Period")) > 0, "(" & oiObjectitem("Period") & " " & GetPeriodType(oiObjectitem("PERIODTYPE")) & ")", "") & "</td>")
                Mainstr.AppendLine("<td align='left' style='white-space:pre-wrap;'>" & HttpUtility.HtmlEncode(oiObjectitem("REMARKS")) & "</td></tr>")
            Next


            ' The DTO's PastMedicalHistory free text is added as an "Others" row after any
            ' structured rows, not instead of them.
            If oOpconsultDto.PastMedicalHistory.Length > 0 Then

                Mainstr.AppendLine("<tr><td align='left'>Others</td>")
                Mainstr.AppendLine("<td align='left' style='white-space:pre-wrap;'>" + HttpUtility.HtmlEncode(oOpconsultDto.PastMedicalHistory) + "</td></tr>")

            End If

            If dt.Rows.Count > 0 Or oOpconsultDto.PastMedicalHistory.Length > 0 Then

                Mainstr.AppendLine(" </table>")
            End If

            ' Past surgical history uses the same patient-number loader with category "4", and
            ' opens and closes its table only when rows exist.
            dt = oEMRItemBLL.LoadCompExamByPatientNo(0, sPatientNo, "4")

            If dt.Rows.Count > 0 Then
                Mainstr.AppendLine(" <table class='TableData' style='width:100%;'>")
                Mainstr.AppendLine("    <tr>")
                Mainstr.AppendLine("   <td colspan='2' class='PrintSubTitle'>Past Surgical History</td>")
                Mainstr.AppendLine("   </tr>")

                Mainstr.AppendLine("    <tr>")
                Mainstr.AppendLine("   <td style='width:25%;font-weight: bold;' align='left' >Past Surgical History</td>")
                Mainstr.AppendLine("   <td style='width:75%;font-weight: bold;' align='left'>Remarks</td>")
                Mainstr.AppendLine("   </tr>")
            End If


            For Each oiObjectitem As DataRow In dt.Rows
                ' Surgical history rows use the same description-plus-period and encoded-remark
                ' format as past medical history.
                Mainstr.AppendLine("<tr><td align='left'>" & oiObjectitem("DESCRIPTION") & " " & IIf(Val(oiObjectitem("Period")) > 0, "(" & oiObjectitem("Period") & " " & GetPeriodType(oiObjectitem("PERIODTYPE")) & ")", "") & "</td>")
                Mainstr.AppendLine("<td align='left' style='white-space:pre-wrap;'>" & HttpUtility.HtmlEncode(oiObjectitem("REMARKS")) & "</td></tr>")
            Next
            If dt.Rows.Count > 0 Then
                Mainstr.AppendLine("</table>")
            End If

            ' The result is assigned only here, after every section succeeded; any earlier failure
            ' leaves it unset.
            LoadTreatment_SummaryOld = Mainstr.ToString
        Catch ex As Exception
            ' The log entry records the method name, the exception message and the raw request
            ' URL. After logging, the function returns Nothing.
            gf.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try


    End Function

End Class
#Enable Warning BC42105 ' Function doesn't return a value on all code paths

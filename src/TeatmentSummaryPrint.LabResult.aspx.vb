Imports System.IO

Partial Class EMR_TeatmentSummaryPrint
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Builds the lab-results section of the printed summary as one HTML string for the patient in
    ''' Request("PT_NO"). It fetches result rows for a date window chosen by Mode or the query
    ''' string, sorts them by PG_CODE, and renders each row by its PDC_REPTYPE. The renderers are a
    ''' shared tabular layout for I, N and X and a detail section for each other handled type. It
    ''' returns "" when no window applies or no rows are found. It returns Nothing when the
    ''' Fdate/Tdate strings fail to parse.
    ''' </summary>
    Private Function LoadLabResult(Optional ByVal Mode As String = "") As String
        ' Holds every result row in the chosen window. It starts as an empty table, so if no
        ' branch below assigns it, the row-count check further down fails and the method returns
        ' an empty string.
        Dim rsResult As DataTable
        ' Result rows sorted by PG_CODE. Rows of one group must sit next to each other, because
        ' the group headings compare each row only with the group of the row before it.
        Dim rtrSet() As DataRow
        Dim rsNormalDesc As DataTable
        Dim rsGroupHistoProData As DataTable
        Dim rsGroupMicroData As DataTable
        Dim rsGroupFreeFormData As DataTable
        Dim rsGlucoseTolerance As DataTable
        Dim rsDifferentialCount As DataTable
        Dim rsRTF As DataTable

        Dim IPConsultDto As Cylaza.Sysatro.CAS.Core.IPConsultDto
        Dim IPConsultBLL As Cylaza.Sysatro.CAS.Domain.IPConsultBLL
        Dim LabResult As New Cylaza.Sysatro.CAS.Domain.LabResultBLL
        ' Position of a normal-value line within the current I-type test. From the second line on,
        ' a <br/> is written first, so several reference ranges stack in one cell.
        Dim iNormalCount As Integer
        ' Loop indexes for the result rows and each detail table. iRE is the exception: it counts
        ' tabular (I/N/X) rows written so far, and its current value is passed to NIXString before
        ' every non-tabular section and once after the loop.
        Dim iIT, iO, iV, iRTF, iRE, ifo, iDC, iGr As Integer
        Dim strGroup As String
        Dim dtVisit, ActFrom, ActTo As Date
        Dim drN() As DataRow
        Dim sampledate As Date
        Dim strsampledate As String
        Dim strLabResult As String

        Dim objfunction As New ClassDbFunctions
        ' Group code of the last rendered row, updated at the end of each loop pass. Comparing it
        ' with strGroup decides when a new group heading or table header is written. It is also
        ' passed to Categorize for the same purpose.
        Dim strPrevGroup As String = ""

        rsResult = New DataTable
        rsNormalDesc = New DataTable
        rsGroupHistoProData = New DataTable
        rsGroupMicroData = New DataTable
        rsGlucoseTolerance = New DataTable
        rsDifferentialCount = New DataTable
        rsGroupFreeFormData = New DataTable
        rsRTF = New DataTable
        IPConsultDto = New Cylaza.Sysatro.CAS.Core.IPConsultDto()
        IPConsultBLL = New Cylaza.Sysatro.CAS.Domain.IPConsultBLL()

        strGroup = ""
        ' Reset again before each I-type test's normal values, so this initial value only matters
        ' if that loop ran without the reset.
        iNormalCount = 1
        ' No tabular rows written yet. The header condition below checks iRE = 0, so the very
        ' first I/N/X row always opens a table even when its group matches strPrevGroup.
        iRE = 0

        Dim labData As String = ""
        Dim htmlCode As System.Text.StringBuilder
        ' One builder is reused by every detail branch. Each branch calls Clear before appending,
        ' so a section never carries over text from the previous result row; its contents are then
        ' copied into labData.
        htmlCode = New System.Text.StringBuilder


        Dim DtSpecimenDetails() As DataRow

        ' Three ways to pick the date window, checked in order. Mode "PR" uses the patient's last
        ' two outpatient visits. Callfrom=IPPrint uses the inpatient consultation's visit day.
        ' Otherwise explicit Fdate/Tdate query values are used. If none applies, rsResult stays
        ' empty and the method returns "".
        If Mode = "PR" Then
            Dim d1 As Date
            Dim d2 As Date
            Dim DtOpvisits As DataTable
            Dim opBLL As New Cylaza.Sysatro.CAS.Domain.OpConsultBLL
            DtOpvisits = New DataTable
            ' Outpatient visits for the patient, with the other two arguments left at empty and
            ' zero. Only the VisitDate column of the returned rows is read.
            DtOpvisits = opBLL.GetOpVisits(Request("PT_NO"), "", 0)
            ' With no visits there is no window to query, so the method returns an empty section.
            If DtOpvisits.Rows.Count > 0 Then
                ' A single visit gives a one-day window: d1 and d2 both take that visit's date.
                If DtOpvisits.Rows.Count = 1 Then
                    d1 = DtOpvisits.Rows(0)("VisitDate")
                    d2 = DtOpvisits.Rows(0)("VisitDate")
                Else

                    ' With two or more visits, the window runs from the second-to-last row's
                    ' VisitDate to the last row's, in the order GetOpVisits returns them. For
                    ' example, with four rows, d1 comes from row 2 and d2 from row 3.
                    d1 = DtOpvisits.Rows(DtOpvisits.Rows.Count - 2)("VisitDate")
                    d2 = DtOpvisits.Rows(DtOpvisits.Rows.Count - 1)("VisitDate")
                End If

                ' Lab results for the patient between d1 and d2, with the remaining filters passed
                ' as empty strings or zero, and "N" in the ninth position.
                rsResult = LabResult.GetLabResults(Request("PT_NO"), d1, d2, "", "", "", "", "", "N", 0, "", 0, "")

            Else
                Return ""
            End If
            rsResult = LabResult.GetLabResults(Request("PT_NO"), d1, d2, "", "", "", "", "", "N", 0, "", 0, "")
            ' An empty filter selects every current row, and "PG_CODE" sorts them so same-group
            ' rows are consecutive. When nothing matches, the method returns an empty section.
            rtrSet = rsResult.Select("", "PG_CODE", DataViewRowState.CurrentRows)
            If rtrSet.Length <= 0 Then
                Return ""

            End If
        ElseIf Request("Callfrom") = "IPPrint" Then
            ' Loads the inpatient consultation named by the opn_key query value; only its
            ' VisitDate is used.
            IPConsultDto = IPConsultBLL.GetIPConsultation(Request("opn_key"))
            Dim Fdate As DateTime
            Dim Tdate As DateTime
            Dim strcurrentdate As String = ""
            ' Formats the visit date to text and parses it back into dtVisit in the same pattern.
            ' dtVisit then supplies the day part for both window bounds.
            strcurrentdate = objfunction.GetDateString(IPConsultDto.VisitDate, "dd/MM/yyyy hh:mm:ss tt")
            objfunction.ConvertToDate(strcurrentdate, dtVisit, "dd/MM/yyyy hh:mm:ss tt")
            ' The start bound is the visit day at midnight, written as "00:00:00 AM" after the
            ' dd/MM/yyyy day text.
            Dim Fromdatestring As String = dtVisit.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InstalledUICulture)
            Fromdatestring = Fromdatestring + " 00:00:00 AM"
            ' The end bound is the same day at 11:59:59 PM, so the window covers the whole visit
            ' day regardless of the visit's time.
            Dim Todatestring As String = dtVisit.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InstalledUICulture) + " " + "11:59:59 PM"
            ' Both bounds are reset to the default date before ConvertToDate runs. The values then
            ' sent to GetLabResults are whatever the conversion leaves in them.
            Fdate = Nothing
            Tdate = Nothing
            objfunction.ConvertToDate(Fromdatestring, Fdate, "dd/MM/yyyy hh:mm:ss tt")
            objfunction.ConvertToDate(Todatestring, Tdate, "dd/MM/yyyy hh:mm:ss tt")
            ' Same query as the outpatient branch, but bounded by the visit day.
            rsResult = LabResult.GetLabResults(Request("PT_NO"), Fdate, Tdate, "", "", "", "", "", "N", 0, "", 0, "")
            ' Sorted by group for the heading logic. An empty selection ends the method with an
            ' empty section.
            rtrSet = rsResult.Select("", "PG_CODE", DataViewRowState.CurrentRows)
            If rtrSet.Length <= 0 Then
                Return ""
            End If
        ElseIf Request("Fdate") <> "" And Request("Tdate") <> "" Then
            ' The explicit range must parse as dd/MM/yyyy. A failure leaves through Exit Function
            ' without setting a return value, so the caller gets Nothing rather than "".
            If objfunction.ConvertToDate(Request("Fdate"), ActFrom, "dd/MM/yyyy") = False Then Exit Function
            If objfunction.ConvertToDate(Request("Tdate"), ActTo, "dd/MM/yyyy") = False Then Exit Function

            ' Results between the parsed From and To dates, using the same fixed filter arguments
            ' as the other branches.
            rsResult = LabResult.GetLabResults(Request("PT_NO"), ActFrom, ActTo, "", "", "", "", "", "N", 0, "", 0, "")
            rtrSet = rsResult.Select("", "PG_CODE", DataViewRowState.CurrentRows)
            If rtrSet.Length <= 0 Then Return ""


        End If
        ' rsResult is still the empty table when no branch ran. In that case the loop is skipped
        ' and labData stays "".
        If rsResult.Rows.Count > 0 Then

            For iIT = 0 To rtrSet.Length - 1
                ' Only the listed report types are rendered. Any other type is skipped with
                ' Continue For, which also skips the strPrevGroup update at the end of the pass,
                ' so a skipped row never counts as the previous group.
                Select Case rtrSet(iIT)("PDC_REPTYPE").ToString
                    Case "I", "N", "X", "H", "J", "K", "M", "C", "G", "D", "P", "L", "F", "R", "S", "Y", "E", "U"
                    Case Else
                        Continue For
                End Select

                ' strGroup is the current row's group. Every branch below compares it with
                ' strPrevGroup to decide whether this row starts a new group.
                strGroup = rtrSet(iIT)("PG_CODE").ToString
                Select Case rtrSet(iIT)("PDC_REPTYPE")
                    ' Tabular types share one table with Date, Test Name, Result, Normal Value,
                    ' Unit and Remarks columns. Consecutive rows of these types in the same group
                    ' add rows to the same table.
                    Case "I", "N", "X"

                        ' A group change first appends NIXString(iRE) and then the group
                        ' description in bold. With groups A, A, B, the heading appears before the
                        ' first A row and again before the B row.
                        If strPrevGroup <> strGroup Then
                            labData = labData & NIXString(iRE)
                            labData = labData & "<div  ><b>" & rtrSet(iIT)("PGC_DESC") & "</b></div><br/>"

                        End If

                        ' A new table with a header row opens on a group change or when no tabular
                        ' row has been written yet. Because iRE only grows in this method, the iRE
                        ' = 0 case fires only for the first tabular row of the whole report.
                        If strPrevGroup <> strGroup Or iRE = 0 Then

                            labData = labData & "<div ><b>" & rtrSet(iIT)("TESTGROUPDESC") & "</b></div>" &
                                "<div id='LabTable' class='InnTable'>" &
                                "<table class='TableData FS11 TableDataHover' style='width:100%;' border='0' cellspacing='0' cellpadding='5' bgcolor='#FFFFFF'>" &
                                "<tbody>"
                            labData = labData & "<tr> <td class='TableHead' width='10%'>Date</td><td class='TableHead' style='width:40%;'>Test Name</td>"
                            labData = labData & "<td style='width:5%;' class='TableHead'>Result</td><td style='width:5%;' class='TableHead'>Normal Value</td><td style='width:10%;' class='TableHead'>Unit</td><td style='width:30%;' class='TableHead'>Remarks</td></tr>"


                        End If

                        ' The sample date is printed with the invariant culture, so the AM/PM
                        ' designator and digits do not follow the server's regional settings.
                        sampledate = rtrSet(iIT)("BMD_DATE")
                        strsampledate = sampledate.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture)
                        labData = labData + "<tr>" & "<td class='TableData' nowrap=''>" & strsampledate & "</td>" &
                            "<td class='TableData'>" & rtrSet(iIT)("PDC_PRINT") & "</td>"
                        ' Result cell: TSC_RESULT is shown if present and non-blank. Otherwise
                        ' TSN_RESULT is shown, otherwise an empty bold cell. Whitespace-only
                        ' values count as blank.
                        If IsDBNull(rtrSet(iIT)("TSC_RESULT")) = False And rtrSet(iIT)("TSC_RESULT").ToString.Trim <> "" Then
                            labData = labData & "<td  class='TableData FB'>" & rtrSet(iIT)("TSC_RESULT") & "</td>"
                        ElseIf IsDBNull(rtrSet(iIT)("TSN_RESULT")) = False And rtrSet(iIT)("TSN_RESULT").ToString.Trim <> "" Then
                            labData = labData & "<td  class='TableData FB'>" & rtrSet(iIT)("TSN_RESULT") & "</td>"
                        Else
                            labData = labData & "<td  class='TableData FB'></td>"
                        End If
                        ' Normal Value cell. I-type tests read their ranges from GetNormalValue.
                        ' Other tests use TSC_NORMAL when TSC_RESULT was shown, or
                        ' TSN_FROM_NORM/TSN_TO_NORM when TSN_RESULT was shown.
                        If rtrSet(iIT)("PDC_REPTYPE") = "I" Then
                            ' Normal-value rows are fetched by BMC_SLNO and then narrowed to this
                            ' test's BMC_CNT, so each test shows only its own reference lines.
                            rsNormalDesc = LabResult.GetNormalValue(rtrSet(iIT)("BMC_SLNO"), "")
                            labData = labData & "<td class='TableData'>"
                            drN = rsNormalDesc.Select("BMC_CNT=" & rtrSet(iIT)("BMC_CNT").ToString(), "", DataViewRowState.CurrentRows)
                            iNormalCount = 1
                            For iV = 0 To drN.Length - 1
                                If drN(iV)("PDC_REPTYPE").ToString = "I" Then

                                    If iNormalCount >= 2 Then
                                        labData = labData & " <br/> "
                                    End If
                                    ' A non-blank description is written with a trailing space so
                                    ' the range that follows is separated from it.
                                    If Trim(drN(iV)("IMM_NORMVAL_DESC").ToString()) <> "" Then
                                        labData = labData & IIf(IsDBNull(drN(iV)("IMM_NORMVAL_DESC")), "", drN(iV)("IMM_NORMVAL_DESC") & " ")
                                    End If

                                    ' Range text depends on which bounds are positive. From 4 and
                                    ' to 10 gives "4 - 10". From 4 and to 0 gives "4". From 0 and
                                    ' to 5 gives "5". Both zero gives no range, only any
                                    ' description.
                                    If (drN(iV)("IMM_NORMVAL_from") > 0) And (drN(iV)("IMM_NORMVAL_to") > 0) Then
                                        labData = labData & drN(iV)("IMM_NORMVAL_from")
                                        labData = labData & " - "
                                        labData = labData & drN(iV)("IMM_NORMVAL_to")
                                    ElseIf (drN(iV)("IMM_NORMVAL_from") > 0) And (drN(iV)("IMM_NORMVAL_to") = 0) Then
                                        labData = labData & drN(iV)("IMM_NORMVAL_from")
                                    ElseIf (drN(iV)("IMM_NORMVAL_from") = 0) And (drN(iV)("IMM_NORMVAL_to") > 0) Then
                                        labData = labData & drN(iV)("IMM_NORMVAL_to")
                                    End If
                                    iNormalCount = iNormalCount + 1
                                End If
                            Next
                            labData = labData & "</td>"
                        ElseIf IsDBNull(rtrSet(iIT)("TSC_RESULT")) = False And rtrSet(iIT)("TSC_RESULT").ToString.Trim <> "" Then
                            labData = labData & "<td class='TableData'>" & IIf(IsDBNull(rtrSet(iIT)("TSC_NORMAL")), "", rtrSet(iIT)("TSC_NORMAL")) & "</td>"
                        ElseIf IsDBNull(rtrSet(iIT)("TSN_RESULT")) = False And rtrSet(iIT)("TSN_RESULT").ToString.Trim <> "" Then
                            ' A numeric range is written only when both bounds are numeric;
                            ' otherwise the cell is left empty.
                            If IsNumeric(rtrSet(iIT)("TSN_FROM_NORM")) = True And IsNumeric(rtrSet(iIT)("TSN_TO_NORM")) = True Then
                                ' For a non-negative upper bound, the range is "from-to" formatted
                                ' with ###0.##, so 3.456 to 5 becomes "3.46-5". A zero lower bound
                                ' is written as a literal "0", giving for example "0-5".
                                If rtrSet(iIT)("TSN_TO_NORM") >= 0 Then
                                    If rtrSet(iIT)("TSN_FROM_NORM") = 0 Then
                                        labData = labData & "<td class='TableData'>0"
                                    Else
                                        labData = labData & "<td class='TableData'>" & Format(rtrSet(iIT)("TSN_FROM_NORM"), "###0.##")
                                    End If
                                    labData = labData & "-" & Format(rtrSet(iIT)("TSN_TO_NORM"), "###0.##") & "</td>"
                                Else
                                    ' A negative upper bound prints only that value, and the lower
                                    ' bound is not shown.
                                    labData = labData & "<td class='TableData'>" & Format(rtrSet(iIT)("TSN_TO_NORM"), "###0.##") & "</td>"
                                End If
                            Else
                                labData = labData & "<td class='TableData'></td>"
                            End If
                        Else
                            labData = labData & "<td class='TableData'></td>"

                        End If

                        ' Units and remarks close the row. The pre-wrap style keeps line breaks
                        ' and spacing that the remarks text already contains.
                        labData = labData & "<td class='TableData' >" & rtrSet(iIT)("TSC_UNITS") & "      </td>" &
                            "<td class='TableData' style='white-space: pre-wrap;'>" & rtrSet(iIT)("TESTREMARKS") & "</td>" &
                            "</tr>"
                        ' Counts the tabular row just written. The count decides the header rule
                        ' above and is passed to NIXString by every other branch.
                        iRE = iRE + 1
                    ' Histopathology-style types write one block per matching specimen record
                    ' instead of a table row.
                    Case "H", "J", "K"

                        ' Every non-tabular branch begins by appending NIXString with the current
                        ' tabular-row count, before its own section.
                        labData = labData & NIXString(iRE)

                        htmlCode.Clear()

                        ' Histopathology rows for this sample are narrowed to those whose
                        ' TSC_MAIN_PDCODESUB equals this result's PD_CODE.
                        DtSpecimenDetails = LabResult.GetHistopathology(rtrSet(iIT)("BMC_SLNO"), rtrSet(iIT)("BMC_CNT")).Select("TSC_MAIN_PDCODESUB='" & rtrSet(iIT)("PD_CODE") & "'")
                        rsGroupHistoProData = New DataTable
                        ' CopyToDataTable throws on an empty row set, so the copy runs only when
                        ' something matched. Otherwise an empty table is used and the loop below
                        ' writes nothing.
                        If DtSpecimenDetails.Count > 0 Then
                            rsGroupHistoProData = DtSpecimenDetails.CopyToDataTable()
                        End If

                        For iO = 0 To rsGroupHistoProData.Rows.Count - 1

                            ' Each specimen gets its own Categorize heading, built from the group
                            ' comparison, group description, sample date and print name, followed
                            ' by a row with specimen number and dates.
                            htmlCode.Append(Categorize(strPrevGroup, strGroup, rtrSet(iIT)("PGC_DESC"), rtrSet(iIT)("BMD_DATE"), rtrSet(iIT)("PDC_PRINT")))

                            htmlCode.Append("<table class='TableData FS11 TableDataHover' width='100%' border='0' cellspacing='0' cellpadding='5' bgcolor='#FFFFFF'>" & "<tbody>")
                            htmlCode.Append("<tr>" & "<td class='TableData'>Specimen#:" & rsGroupHistoProData.Rows(iO)("HPC_SPECIMEN") & "</td>")
                            htmlCode.Append("<td class='TableData'>Received Date:" & rsGroupHistoProData.Rows(iO)("HPD_RECVD") & "</td>")
                            htmlCode.Append("<td class='TableData'>Reported Date:" & rsGroupHistoProData.Rows(iO)("HPD_REPORTON") & "</td>" & "</tr>" & "</tbody>" & "</table>")


                            ' Fixed headings with the specimen's narrative fields, each wrapped in
                            ' an article element in the order listed.
                            htmlCode.Append("<div class='ReportHeader'>Type of Specimen:</div><br/>")
                            htmlCode.Append("<div><article>" & rsGroupHistoProData.Rows(iO)("HPC_SITETAKEN") & "</article></div>")
                            htmlCode.Append("<div class='ReportHeader'>Clinical Details:</div><br/>")
                            htmlCode.Append("<div ><article>" & rsGroupHistoProData.Rows(iO)("HPC_CLINICAL") & "</article></div>")
                            htmlCode.Append("<div class='ReportHeader'>Provisional Clinical Diagonosis:</div><br/>")
                            htmlCode.Append("<div><article>" & rsGroupHistoProData.Rows(iO)("HPC_DIAGNOSIS") & "</article></div>")
                            htmlCode.Append("<div class='ReportHeader'>Gross Description:</div><br/>")
                            htmlCode.Append("<div ><article>" & rsGroupHistoProData.Rows(iO)("HPC_HISTORY") & "</article></div>")
                            htmlCode.Append("<div class='ReportHeader'>Microscopic Description:</div><br/>")
                            htmlCode.Append("<div ><article>" & rsGroupHistoProData.Rows(iO)("HPC_MICROSCOPIC") & "</article></div>")
                            htmlCode.Append("<div class='ReportHeader'>Diagonosis:</div><br/>")
                            htmlCode.Append("<div><article>" & rsGroupHistoProData.Rows(iO)("HPC_DIAGNOSIS") & "</article></div>")
                            htmlCode.Append("<div class='ReportHeader'>Comment:</div><br/>")
                            htmlCode.Append("<div ><article>" & rsGroupHistoProData.Rows(iO)("HDC_COMMENT") & "</article></div>")

                        Next
                        labData = labData & htmlCode.ToString()


                    ' For these microbiology types, the first row supplies investigation, specimen
                    ' and up to four organism/growth pairs, and every row adds one antibiotic
                    ' sensitivity line.
                    Case "M", "C"
                        labData = labData & NIXString(iRE)

                        ' Microbiology rows for this sample, keyed by BMC_SLNO and BMC_CNT as
                        ' text.
                        rsGroupMicroData = LabResult.GetMicrobiology(rtrSet(iIT)("BMC_SLNO"), rtrSet(iIT)("BMC_CNT").ToString)

                        htmlCode.Clear()

                        ' The heading and opening markup are written only when rows exist. The row
                        ' loop and the closing markup below check the same condition, so an empty
                        ' result produces no section at all.
                        If rsGroupMicroData.Rows.Count > 0 Then
                            htmlCode.Append(Categorize(strPrevGroup, strGroup, rtrSet(iIT)("PGC_DESC"), rtrSet(iIT)("BMD_DATE"), rtrSet(iIT)("PDC_PRINT")))

                            htmlCode.Append("<div class='ReportHeader'>Investigation:</div>" & rsGroupMicroData.Rows(0)("MIC_DESC") & "<br/>")
                            htmlCode.Append("<div class='ReportHeader'>Specimen:</div>" & rsGroupMicroData.Rows(0)("SMC_DESC") & "<br/>")
                            htmlCode.Append("<table class='TableData FS11 TableDataHover' width='100%' border='0' cellspacing='0' cellpadding='5' bgcolor='#FFFFFF'>" & "<tbody>")
                            htmlCode.Append("<tr><td class='TableHead'>Organism Isolated: </td><td class='TableHead'>Growth/colony/ml:</td></tr>")
                            ' The four numbered organism and growth lines are always written from
                            ' the first row, even when some of those columns are empty.
                            htmlCode.Append("<tr><td class='TableData'>1." & rsGroupMicroData.Rows(0)("ORC_DESC1") & " </td><td class='TableData'>1." & rsGroupMicroData.Rows(0)("GRC_DESC1") & "</td></tr>")
                            htmlCode.Append("<tr><td class='TableData'>2." & rsGroupMicroData.Rows(0)("ORC_DESC2") & " </td><td class='TableData'>2." & rsGroupMicroData.Rows(0)("GRC_DESC2") & "</td></tr>")
                            htmlCode.Append("<tr><td class='TableData'>3." & rsGroupMicroData.Rows(0)("ORC_DESC3") & " </td><td class='TableData'>3." & rsGroupMicroData.Rows(0)("GRC_DESC3") & "</td></tr>")
                            htmlCode.Append("<tr><td class='TableData'>4." & rsGroupMicroData.Rows(0)("ORC_DESC4") & " </td><td class='TableData'>4." & rsGroupMicroData.Rows(0)("GRC_DESC4") & "</td></tr>")
                            htmlCode.Append("</tbody></table>")
                            htmlCode.Append("<h4 class='TableHead' style='text-align:center;padding-top:5px;padding-bottom:5px;' ><b>ANTIBIOTIC SENSITIVITY</b></h4>")
                            htmlCode.Append("<table class='TableData FS11 TableDataHover' width='100%' border='0' cellspacing='0' cellpadding='5' bgcolor='#FFFFFF'>" & "<tbody>")
                            htmlCode.Append("<tr><td class='TableHead' width='40%'>Antibiotics </td><td class='TableHead' colspan='4' width='40%' align='center'>Sensitivity</td>" &
                                "<td class='TableHead' width='20%'>Min. Zone</td></tr>")

                        End If
                        ' One sensitivity line per row, with four sensitivity columns and
                        ' ANC_MINIMUM in the last column.
                        For iRTF = 0 To rsGroupMicroData.Rows.Count - 1
                            htmlCode.Append("<tr><td class='TableData'>" & rsGroupMicroData.Rows(iRTF)("ANC_DESC") & " </td><td class='TableData'>" & rsGroupMicroData.Rows(iRTF)("MRC_SEN1") & "</td>")
                            htmlCode.Append("<td class='TableData'>" & rsGroupMicroData.Rows(iRTF)("MRC_SEN2") & "</td><td class='TableData'>" & rsGroupMicroData.Rows(iRTF)("MRC_SEN3") & "</td>")
                            htmlCode.Append("<td class='TableData'>" & rsGroupMicroData.Rows(iRTF)("MRC_SEN4") & "</td><td class='TableData'>" & rsGroupMicroData.Rows(iRTF)("ANC_MINIMUM") & "</td></tr>")
                        Next
                        ' Closes the sensitivity table and adds the legend for the sensitivity
                        ' letters, only when the table was opened.
                        If rsGroupMicroData.Rows.Count > 0 Then
                            htmlCode.Append("</tbody></table>")
                            htmlCode.Append("<span style='color:red'>*</span><span> S - Sensitive R - Resistant I - Intermediate MS - Moderately sensitive</span><br/>")
                        End If
                        labData = labData & htmlCode.ToString()

                    ' This branch renders the glucose tolerance data from GetGlucoseToleranceTest
                    ' as a GTT table.
                    Case "G"

                        labData = labData & NIXString(iRE)

                        rsGlucoseTolerance = LabResult.GetGlucoseToleranceTest(rtrSet(iIT)("BMC_SLNO"), rtrSet(iIT)("BMC_CNT").ToString)

                        htmlCode.Clear()

                        If rsGlucoseTolerance.Rows.Count > 0 Then
                            htmlCode.Append(Categorize(strPrevGroup, strGroup, rtrSet(iIT)("PGC_DESC"), rtrSet(iIT)("BMD_DATE"), rtrSet(iIT)("PDC_PRINT")))
                            ' The sample date and time both come from the first row's BMD_COLL.
                            ' The time is formatted with the invariant culture; the date goes
                            ' through GetDateString as dd/MM/yyyy.
                            sampledate = rsGlucoseTolerance.Rows(0)("BMD_COLL")
                            strsampledate = sampledate.ToString("hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture)
                            htmlCode.Append("<div class='ReportHeader'>Sample Date:</div>" & objfunction.GetDateString(rsGlucoseTolerance.Rows(0)("BMD_COLL"), "dd/MM/yyyy") & "<br/>")
                            htmlCode.Append("<div class='ReportHeader'>Time:</div>" & strsampledate & "<br/>")
                            htmlCode.Append("<h4 class='TableHead' style='text-align:center;padding-top:5px;padding-bottom:5px;' ><b>GTT Report</b></h4>")
                            ' The first header row groups the Blood and Urine result/unit pairs
                            ' with a Normal column between them. The second header row names the
                            ' six columns the data rows fill.
                            htmlCode.Append("<table class='TableData FS11 TableDataHover' width='100%' border='0' cellspacing='0' cellpadding='5' bgcolor='#FFFFFF'>" & "<tbody>")
                            htmlCode.Append("<tr><td class='' width='30%'> </td>")
                            htmlCode.Append("<td class='' colspan='2' width='10%' align='center'>Blood Glouse</td>")
                            htmlCode.Append("<td class=''  width='10%' align='center'></td>")
                            htmlCode.Append("<td class='' colspan='2' width='10%' align='center'>Urine Glouse</td></tr>")
                            htmlCode.Append("<tr><td class='TableHead' > Test</td>")
                            htmlCode.Append("<td class='TableHead'  align='right'>Result</td>")
                            htmlCode.Append("<td class='TableHead'  align='left'>Unit</td>")

                            htmlCode.Append("<td class='TableHead'  align='center'>Normal</td>")

                            htmlCode.Append("<td class='TableHead' align='right'>Result</td></td>")
                            htmlCode.Append("<td class='TableHead' align='left'>Unit</td></tr>")

                        End If
                        ' One table row per test, in the column order Test, fasting result, unit,
                        ' normal, urine result, urine unit.
                        For iGr = 0 To rsGlucoseTolerance.Rows.Count - 1
                            htmlCode.Append("<tr><td class='TableData'>" & rsGlucoseTolerance.Rows(iGr)("gtc_desc") & " </td>")
                            htmlCode.Append("<td class='TableData' align='right'>" & rsGlucoseTolerance.Rows(iGr)("GTC_FAST") & "</td><td class='TableData' align='left'>" & rsGlucoseTolerance.Rows(iGr)("GTC_UNIT") & "</td>")
                            htmlCode.Append("<td class='TableData' align='center'>" & rsGlucoseTolerance.Rows(iGr)("GTC_NORMAL") & "</td><td class='TableData' align='right'>" & rsGlucoseTolerance.Rows(iGr)("GTC_URINE") & "</td>")
                            htmlCode.Append("<td class='TableData' align='left'>" & rsGlucoseTolerance.Rows(iGr)("gtc_urunit") & "</td></tr>")
                        Next
                        labData = labData & htmlCode.ToString()
                    ' This branch renders the differential count data from
                    ' GetDifferentialCountResult as a ten-column table.
                    Case "D"
                        labData = labData & NIXString(iRE)
                        rsDifferentialCount = LabResult.GetDifferentialCountResult(rtrSet(iIT)("BMC_SLNO"), rtrSet(iIT)("BMC_CNT").ToString)
                        htmlCode.Clear()

                        If rsDifferentialCount.Rows.Count > 0 Then
                            htmlCode.Append(Categorize(strPrevGroup, strGroup, rtrSet(iIT)("PGC_DESC"), rtrSet(iIT)("BMD_DATE"), rtrSet(iIT)("PDC_PRINT")))
                            htmlCode.Append("<table class='TableData FS11 TableDataHover' width='100%' border='0' cellspacing='0' cellpadding='5' bgcolor='#FFFFFF'>" & "<tbody>")
                            htmlCode.Append("<tr><td class='TableHead' width='10%'  align='right'>Neutro</td>")
                            htmlCode.Append("<td class='TableHead'  width='10%' align='right'>Lymph</td>")
                            htmlCode.Append("<td class='TableHead'  width='10%' align='right'>Eosin</td>")
                            htmlCode.Append("<td class='TableHead'  width='10%' align='right'>Mono</td>")
                            htmlCode.Append("<td class='TableHead'  width='10%' align='right'>Baso</td>")
                            htmlCode.Append("<td class='TableHead'  width='10%' align='right'>Blast</td>")
                            htmlCode.Append("<td class='TableHead'  width='10%' align='right'>P.Myelo</td>")
                            htmlCode.Append("<td class='TableHead'  width='10%' align='right'>Myelo</td>")
                            htmlCode.Append("<td class='TableHead'  width='10%' align='right'>Mmyelo</td>")
                            htmlCode.Append("<td class='TableHead'  width='10%' align='right'>Others</td></tr>")

                        End If
                        ' Each returned row becomes one line of cell counts in the same column
                        ' order as the header above.
                        For iDC = 0 To rsDifferentialCount.Rows.Count - 1
                            htmlCode.Append("<tr><td class='TableData' align='right'>" & rsDifferentialCount.Rows(iDC)("dcc_neutro") & " </td>")
                            htmlCode.Append("<td class='TableData' align='right'>" & rsDifferentialCount.Rows(iDC)("dcc_lymph") & "</td>")
                            htmlCode.Append("<td class='TableData' align='right'>" & rsDifferentialCount.Rows(iDC)("dcc_eosin") & "</td>")
                            htmlCode.Append("<td class='TableData' align='right'>" & rsDifferentialCount.Rows(iDC)("dcc_mono") & "</td>")
                            htmlCode.Append("<td class='TableData' align='right'>" & rsDifferentialCount.Rows(iDC)("dcc_baso") & "</td>")
                            htmlCode.Append("<td class='TableData' align='right'>" & rsDifferentialCount.Rows(iDC)("dcc_blast") & "</td>")
                            htmlCode.Append("<td class='TableData' align='right'>" & rsDifferentialCount.Rows(iDC)("dcc_pmyelo") & "</td>")
                            htmlCode.Append("<td class='TableData' align='right'>" & rsDifferentialCount.Rows(iDC)("dcc_myelo") & "</td>")
                            htmlCode.Append("<td class='TableData' align='right'>" & rsDifferentialCount.Rows(iDC)("dcc_mmyelo") & "</td>")
                            htmlCode.Append("<td class='TableData' align='right'>" & rsDifferentialCount.Rows(iDC)("dcc_others") & "</td></tr>")
                        Next
                        labData = labData & htmlCode.ToString()

                    ' Microbiology data shown as antibiotics taken with dose and duration. The
                    ' legend and the first row's MRC_OPINION follow the table.
                    Case "P"

                        labData = labData & NIXString(iRE)

                        rsGroupMicroData = LabResult.GetMicrobiology(rtrSet(iIT)("BMC_SLNO"), rtrSet(iIT)("BMC_CNT").ToString)

                        htmlCode.Clear()

                        If rsGroupMicroData.Rows.Count > 0 Then
                            htmlCode.Append(Categorize(strPrevGroup, strGroup, rtrSet(iIT)("PGC_DESC"), rtrSet(iIT)("BMD_DATE"), rtrSet(iIT)("PDC_PRINT")))

                            htmlCode.Append("<div class='ReportHeader'>Investigation:</div>" & rsGroupMicroData.Rows(0)("MIC_DESC") & "<br/>")
                            htmlCode.Append("<div class='ReportHeader'>Specimen:</div>" & rsGroupMicroData.Rows(0)("SMC_DESC") & "<br/>")
                            htmlCode.Append("<h4 class='TableHead' style='text-align:center;padding-top:5px;padding-bottom:5px;' ><b>ANTIBIOTIC SENSITIVITY</b></h4>")
                            htmlCode.Append("<table class='TableData FS11 TableDataHover' width='100%' border='0' cellspacing='0' cellpadding='5' bgcolor='#FFFFFF'>" & "<tbody>")
                            htmlCode.Append("<tr><td class='TableHead' width='10%'>Antibiotics Taken </td><td class='TableHead' width='40%'>Antibiotics </td><td class='TableHead'  width='20%' align='right'>Doze</td><td class='TableHead' align='right' width='20%'>Duration</td></tr>")

                        End If
                        ' One line per row with MRC_ANTITAKEN, antibiotic, DOZE and DURATION.
                        For iRTF = 0 To rsGroupMicroData.Rows.Count - 1
                            htmlCode.Append("<tr><td class='TableData'>" & rsGroupMicroData.Rows(iRTF)("MRC_ANTITAKEN") & " </td><td class='TableData'>" & rsGroupMicroData.Rows(iRTF)("ANC_DESC") & "</td>")
                            htmlCode.Append("<td class='TableData' align='right'>" & rsGroupMicroData.Rows(iRTF)("DOZE") & "</td><td class='TableData'align='right' >" & rsGroupMicroData.Rows(iRTF)("DURATION") & "</td></tr>")
                        Next
                        If rsGroupMicroData.Rows.Count > 0 Then
                            htmlCode.Append("</tbody></table>")
                            htmlCode.Append("<span style='color:red'>*</span><span> S - Sensitive R - Resistant I - Intermediate MS - Moderately sensitive</span><br/>")
                            htmlCode.Append("<div class='ReportHeader'>Opinion:</div>" & rsGroupMicroData.Rows(0)("MRC_OPINION") & "<br/>")
                        End If
                        labData = labData & htmlCode.ToString()

                    ' Same layout as the M/C branch, except that the last sensitivity column shows
                    ' each row's MRC_OPINION under a Comments header instead of ANC_MINIMUM.
                    Case "L"

                        labData = labData & NIXString(iRE)

                        rsGroupMicroData = LabResult.GetMicrobiology(rtrSet(iIT)("BMC_SLNO"), rtrSet(iIT)("BMC_CNT").ToString)

                        htmlCode.Clear()

                        If rsGroupMicroData.Rows.Count > 0 Then
                            htmlCode.Append(Categorize(strPrevGroup, strGroup, rtrSet(iIT)("PGC_DESC"), rtrSet(iIT)("BMD_DATE"), rtrSet(iIT)("PDC_PRINT")))

                            htmlCode.Append("<div class='ReportHeader'>Investigation:</div>" & rsGroupMicroData.Rows(0)("MIC_DESC") & "<br/>")
                            htmlCode.Append("<div class='ReportHeader'>Specimen:</div>" & rsGroupMicroData.Rows(0)("SMC_DESC") & "<br/>")
                            htmlCode.Append("<table class='TableData FS11 TableDataHover' width='100%' border='0' cellspacing='0' cellpadding='5' bgcolor='#FFFFFF'>" & "<tbody>")
                            htmlCode.Append("<tr><td class='TableHead'>Organism Isolated: </td><td class='TableHead'>Growth/colony/ml:</td></tr>")
                            htmlCode.Append("<tr><td class='TableData'>1." & rsGroupMicroData.Rows(0)("ORC_DESC1") & " </td><td class='TableData'>1." & rsGroupMicroData.Rows(0)("GRC_DESC1") & "</td></tr>")
                            htmlCode.Append("<tr><td class='TableData'>2." & rsGroupMicroData.Rows(0)("ORC_DESC2") & " </td><td class='TableData'>2." & rsGroupMicroData.Rows(0)("GRC_DESC2") & "</td></tr>")
                            htmlCode.Append("<tr><td class='TableData'>3." & rsGroupMicroData.Rows(0)("ORC_DESC3") & " </td><td class='TableData'>3." & rsGroupMicroData.Rows(0)("GRC_DESC3") & "</td></tr>")
                            htmlCode.Append("<tr><td class='TableData'>4." & rsGroupMicroData.Rows(0)("ORC_DESC4") & " </td><td class='TableData'>4." & rsGroupMicroData.Rows(0)("GRC_DESC4") & "</td></tr>")
                            htmlCode.Append("</tbody></table>")
                            htmlCode.Append("<h4 class='TableHead' style='text-align:center;padding-top:5px;padding-bottom:5px;' ><b>ANTIBIOTIC SENSITIVITY</b></h4>")
                            htmlCode.Append("<table class='TableData FS11 TableDataHover' width='100%' border='0' cellspacing='0' cellpadding='5' bgcolor='#FFFFFF'>" & "<tbody>")
                            htmlCode.Append("<tr><td class='TableHead' width='40%'>Antibiotics </td><td class='TableHead' colspan='4' width='40%' align='center'>Sensitivity</td>" &
                                "<td class='TableHead' width='20%'>Comments</td></tr>")

                        End If
                        For iRTF = 0 To rsGroupMicroData.Rows.Count - 1
                            htmlCode.Append("<tr><td class='TableData'>" & rsGroupMicroData.Rows(iRTF)("ANC_DESC") & " </td><td class='TableData'>" & rsGroupMicroData.Rows(iRTF)("MRC_SEN1") & "</td>")
                            htmlCode.Append("<td class='TableData'>" & rsGroupMicroData.Rows(iRTF)("MRC_SEN2") & "</td><td class='TableData'>" & rsGroupMicroData.Rows(iRTF)("MRC_SEN3") & "</td>")
                            htmlCode.Append("<td class='TableData'>" & rsGroupMicroData.Rows(iRTF)("MRC_SEN4") & "</td><td class='TableData'>" & rsGroupMicroData.Rows(iRTF)("MRC_OPINION") & "</td></tr>")
                        Next
                        If rsGroupMicroData.Rows.Count > 0 Then
                            htmlCode.Append("</tbody></table>")
                            htmlCode.Append("<span style='color:red'>*</span><span> S - Sensitive R - Resistant I - Intermediate MS - Moderately sensitive</span><br/>")
                        End If
                        labData = labData & htmlCode.ToString()

                    ' Free-form results: only the first row's FREEFORMRESULT is used. A DBNull
                    ' value becomes "".
                    Case "F"

                        labData = labData & NIXString(iRE)
                        ' Cleared so that an empty fetch cannot reuse text left over from an
                        ' earlier free-form or formatted row.
                        strLabResult = String.Empty
                        rsGroupFreeFormData = LabResult.GetFreeFormResult(rtrSet(iIT)("BMC_SLNO"), rtrSet(iIT)("BMC_CNT").ToString)
                        htmlCode.Clear()

                        If rsGroupFreeFormData.Rows.Count > 0 Then

                            htmlCode.Append(Categorize(strPrevGroup, strGroup, rtrSet(iIT)("PGC_DESC"), rtrSet(iIT)("BMD_DATE"), rtrSet(iIT)("PDC_PRINT")))

                            strLabResult = If(IsDBNull(rsGroupFreeFormData.Rows(0)("FREEFORMRESULT")), "", rsGroupFreeFormData.Rows(0)("FREEFORMRESULT"))
                            ' The text is passed through ConvertRtfToText and then NL2BR before
                            ' being appended after the Categorize heading.
                            strLabResult = ConvertRtfToText(strLabResult, True, True)
                            strLabResult = NL2BR(strLabResult)
                            htmlCode.Append(strLabResult)
                        End If
                        labData = labData & htmlCode.ToString()

                    ' Formatted results can span several rows. Each row's content is appended in
                    ' order under one Categorize heading.
                    Case "R"

                        labData = labData & NIXString(iRE)
                        strLabResult = String.Empty
                        ' Formatted rows are fetched by sample serial, count, pd_code and
                        ' tsc_pdcodesub, all as text.
                        rsRTF = LabResult.GetFormatedFormResult(rtrSet(iIT)("BMC_SLNO"), rtrSet(iIT)("BMC_CNT").ToString, rtrSet(iIT)("pd_code").ToString, rtrSet(iIT)("tsc_pdcodesub").ToString)
                        htmlCode.Clear()

                        If rsRTF.Rows.Count > 0 Then

                            htmlCode.Append(Categorize(strPrevGroup, strGroup, rtrSet(iIT)("PGC_DESC"), rtrSet(iIT)("BMD_DATE"), rtrSet(iIT)("PDC_PRINT")))

                            For ifo = 0 To rsRTF.Rows.Count - 1
                                ' Reset per row, so a row that yields no content appends nothing
                                ' instead of repeating the previous row's text.
                                strLabResult = String.Empty
                                ' "Y" means the content is stored in a file named by
                                ' tsc_resultfilePATH and tsc_resultfilename. Any other value means
                                ' it is taken from the Scandata column.
                                If rsRTF.Rows(ifo)("tsc_resultinfile") = "Y" Then

                                    ' When the file name is DBNull, strLabResult stays empty and
                                    ' the row contributes nothing.
                                    If Not IsDBNull(rsRTF.Rows(ifo)("tsc_resultfilename")) Then


                                        ' The path is folder, backslash, then file name. A missing
                                        ' file yields "" instead of raising an error.
                                        Dim rtfPath As String = rsRTF.Rows(ifo)("tsc_resultfilePATH") & "\" & rsRTF.Rows(ifo)("tsc_resultfilename")
                                        If System.IO.File.Exists(rtfPath) Then
                                            strLabResult = File.ReadAllText(rtfPath)
                                        Else
                                            strLabResult = ""
                                        End If

                                        ' InHtmlData "Y" sends the content through
                                        ' GetLabResultHtml; any other value sends it through
                                        ' ConvertRtfToText.
                                        If rsRTF.Rows(ifo)("InHtmlData") = "Y" Then
                                            strLabResult = GetLabResultHtml(strLabResult, True)
                                        Else
                                            strLabResult = ConvertRtfToText(strLabResult, True, True)
                                        End If

                                    End If

                                Else
                                    ' Database-stored content, with DBNull treated as "", goes
                                    ' through the same InHtmlData choice as file content.
                                    strLabResult = If(IsDBNull(rsRTF.Rows(ifo)("Scandata")), "", rsRTF.Rows(ifo)("Scandata"))
                                    If rsRTF.Rows(ifo)("InHtmlData") = "Y" Then
                                        strLabResult = GetLabResultHtml(strLabResult, True)
                                    Else
                                        strLabResult = ConvertRtfToText(strLabResult, True, True)
                                    End If
                                End If
                                htmlCode.Append(strLabResult)
                            Next

                        End If
                        labData = labData & htmlCode.ToString()
                    ' Stool results: one header row and one data row, built from the first
                    ' returned row only.
                    Case "S"
                        labData = labData & NIXString(iRE)


                        ' Scoped to this Case block. The E and U branches declare their own
                        ' variable with the same name.
                        Dim commaName As String = String.Empty

                        rsRTF = LabResult.GetStoolTestResult(rtrSet(iIT)("BMC_SLNO"), rtrSet(iIT)("BMC_CNT").ToString)

                        htmlCode.Clear()

                        If rsRTF.Rows.Count > 0 Then
                            htmlCode.Append(Categorize(strPrevGroup, strGroup, rtrSet(iIT)("PGC_DESC"), rtrSet(iIT)("BMD_DATE"), rtrSet(iIT)("PDC_PRINT")))

                            ' The table markup is built as a string and appended to htmlCode in
                            ' one step after the Categorize heading.
                            commaName = commaName + " " + "<table class='TableData FS11 TableDataHover' width='100%' border='0' cellspacing='0' cellpadding='5' bgcolor='#FFFFFF'>" + "<tbody>"
                            commaName = commaName + "   <tr>"
                            commaName = commaName + "   <td width='14%' class='TableHead'>PusCells</td>"
                            commaName = commaName + "   <td width='14%' class='TableHead'>RBC</td>"
                            commaName = commaName + "   <td width='14%' class='TableHead'>OVA</td>"
                            commaName = commaName + "   <td width='14%' class='TableHead'>Cyst</td>"
                            commaName = commaName + "   <td width='14%' class='TableHead'>Truphozoite</td>"
                            commaName = commaName + "   <td width='14%' class='TableHead'>Others</td>"
                            commaName = commaName + "   <td class='TableHead'>OccultBlood</td>"
                            commaName = commaName + "   </tr>"
                            commaName = commaName + "   <tr>"
                            commaName = commaName & "   <td width='14%' class='TableData'>" & rsRTF.Rows(0)("SRC_PUS") & "</td>"
                            commaName = commaName & "   <td width='14%' class='TableData'>" & rsRTF.Rows(0)("SRC_RBC") & "</td>"
                            commaName = commaName & "   <td width='14%' class='TableData'>" & rsRTF.Rows(0)("SRC_OVA") & "</td>"
                            commaName = commaName & "   <td width='14%' class='TableData'>" & rsRTF.Rows(0)("SRC_CYST") & "</td>"
                            commaName = commaName & "   <td width='14%' class='TableData'>" & rsRTF.Rows(0)("SRC_TRUPO") & "</td>"
                            commaName = commaName & "   <td width='14%' class='TableData'>" & rsRTF.Rows(0)("SRC_OTHERS") & "</td>"
                            commaName = commaName & "   <td class='TableData'>" & rsRTF.Rows(0)("SRC_OCCULT") & "</td>"
                            commaName = commaName + "   </tr>" + "</tbody>"
                            commaName = commaName + "</Table>"

                            htmlCode.Append(commaName)
                        End If
                        labData = labData & htmlCode.ToString()

                    ' This type writes only the NIXString output and no section of its own. It
                    ' still updates strPrevGroup below.
                    Case "Y"
                        labData = labData & NIXString(iRE)
                    ' Semen analysis: physical fields as labelled lines, then three tables for
                    ' motility, morphology and general microscopy, all from the first row.
                    Case "E"
                        labData = labData & NIXString(iRE)
                        Dim commaName As String = String.Empty
                        rsRTF = LabResult.GetSemenAnalysis(rtrSet(iIT)("BMC_SLNO"), rtrSet(iIT)("BMC_CNT").ToString)
                        htmlCode.Clear()

                        If rsRTF.Rows.Count > 0 Then
                            htmlCode.Append(Categorize(strPrevGroup, strGroup, rtrSet(iIT)("PGC_DESC"), rtrSet(iIT)("BMD_DATE"), rtrSet(iIT)("PDC_PRINT")))

                            htmlCode.Append("<h4 class='TableHead' style='text-align:center;padding-top:5px;padding-bottom:5px;' ><b>Physical Examination</b></h4>")
                            htmlCode.Append("<div class='ReportHeader'>Color:</div>" & rsRTF.Rows(0)("COLOUR") & "<br/>")
                            htmlCode.Append("<div class='ReportHeader'>Volume:</div>" & rsRTF.Rows(0)("VOLUME") & "<br/>")
                            htmlCode.Append("<div class='ReportHeader'>Reaction:</div>" & rsRTF.Rows(0)("REACTION") & "<br/>")
                            htmlCode.Append("<div class='ReportHeader'>Odour:</div>" & rsRTF.Rows(0)("ODOUR") & "<br/>")
                            htmlCode.Append("<div class='ReportHeader'>LiquifAction:</div>" & rsRTF.Rows(0)("LIQUIFICATION") & "<br/>")
                            htmlCode.Append("<div class='ReportHeader'>Viscosity:</div>" & rsRTF.Rows(0)("VISCOSITY") & "<br/>")
                            htmlCode.Append("<h4 class='TableHead' style='text-align:center;padding-top:5px;padding-bottom:5px;' ><b>Microscopic Examination</b></h4>")
                            ' The motility table has first-hour and second-hour columns for the
                            ' actively motile, sluggish and non-motile counts.
                            commaName = commaName + " <table class='TableData FS11 TableDataHover' width='100%' border='0' cellspacing='0' cellpadding='5' bgcolor='#FFFFFF'>" + "<tbody>"
                            commaName = commaName + "   <tr>"
                            commaName = commaName + "   <td width='20%' class='TableHead' ></td>"
                            commaName = commaName + "   <td width='25%' class='TableHead' align='right'>First Hr.</td>"
                            commaName = commaName + "   <td width='25%' class='TableHead'align='right'>Secon Hr.</td>"
                            commaName = commaName + "   </tr>"
                            commaName = commaName + "   <tr>"
                            commaName = commaName + "   <td width='20%' class='TableData'  >Actively Motile</td>"
                            commaName = commaName & "   <td width='25%' class='TableData' align='right' >" & rsRTF.Rows(0)("ACT_MOTLE_FIRST") & "</td>"
                            commaName = commaName & "   <td width='25%' class='TableData' align='right' >" & rsRTF.Rows(0)("ACT_MOTLE_SECOND") & "</td>"
                            commaName = commaName + "   </tr><tr>"
                            commaName = commaName + "   <td width='20%' class='TableData'  >Sluggish Motile</td>"
                            commaName = commaName & "   <td width='25%' class='TableData' align='right' >" & rsRTF.Rows(0)("SLUG_MOTLE_FIRST") & "</td>"
                            commaName = commaName & "   <td width='25%' class='TableData' align='right' >" & rsRTF.Rows(0)("SLUG_MOTLE_SECOND") & "</td>"
                            commaName = commaName + "   </tr><tr>"
                            commaName = commaName + "   <td width='20%' class='TableData'  >Non-Motile</td>"
                            commaName = commaName & "   <td width='25%' class='TableData' align='right' >" & rsRTF.Rows(0)("NON_MOTLE_FIRST") & "</td>"
                            commaName = commaName & "   <td width='25%' class='TableData' align='right' >" & rsRTF.Rows(0)("NON_MOTLE_SECOND") & "</td>"
                            commaName = commaName + "   </tr>" + "</tbody>"
                            commaName = commaName + "</table>"
                            htmlCode.Append(commaName)
                            ' Cleared before the next table is built, because the previous table's
                            ' markup was already appended and would otherwise appear twice.
                            commaName = ""
                            htmlCode.Append("<h4 class='TableHead' style='text-align:center;padding-top:5px;padding-bottom:5px;' ><b>Sperm Morphology</b></h4>")
                            commaName = commaName + " <table class='TableData FS11 TableDataHover' width='100%' border='0' cellspacing='0' cellpadding='5' bgcolor='#FFFFFF'>" + "<tbody>"
                            commaName = commaName + "   <tr>"
                            commaName = commaName + "   <td width='20%' class='TableHead' >Sperm Morphology</td>"
                            commaName = commaName + "   <td width='50%' class='TableHead' colspan='2' align='right'>Referencial Range</td>"
                            commaName = commaName + "   </tr>"

                            ' In the morphology table, normal forms, abnormal forms and long neck
                            ' fill the third column, while the head and tail defects fill the
                            ' second, leaving the other cell empty in each row.
                            commaName = commaName + "   <tr><td width='20%' class='TableData'  >Normal Forms</td>"
                            commaName = commaName + "   <td width='25%' class='TableData' align='right' ></td>"
                            commaName = commaName & "   <td width='25%' class='TableData' align='right' >" & rsRTF.Rows(0)("NORMAL_FORMS") & "</td></tr>"

                            commaName = commaName + "   <tr><td width='20%' class='TableData'  >Abnormal Forms</td>"
                            commaName = commaName + "   <td width='25%' class='TableData' align='right' ></td>"
                            commaName = commaName & "   <td width='25%' class='TableData' align='right' >" & rsRTF.Rows(0)("ABNORMAL_FORMS") & "</td></tr>"


                            commaName = commaName + "   <tr><td width='20%' class='TableData'  >Giant Head</td>"
                            commaName = commaName & "   <td width='25%' class='TableData' align='right' >" & rsRTF.Rows(0)("GIANT_HEAD") & "</td>"
                            commaName = commaName + "   <td width='25%' class='TableData' align='right' ></td></tr>"
                            commaName = commaName + "   <tr><td width='20%' class='TableData'  >Micro Head</td>"
                            commaName = commaName & "   <td width='25%' class='TableData' align='right' >" & rsRTF.Rows(0)("MICRO_HEAD") & "</td>"
                            commaName = commaName + "   <td width='25%' class='TableData' align='right' ></td></tr>"

                            commaName = commaName + "   <tr><td width='20%' class='TableData'  >Double Head</td>"
                            commaName = commaName & "   <td width='25%' class='TableData' align='right' >" & rsRTF.Rows(0)("DOUBLE_HEAD") & "</td>"
                            commaName = commaName + "   <td width='25%' class='TableData' align='right' ></td></tr>"
                            commaName = commaName + "   <tr><td width='20%' class='TableData'  >Long Neck</td>"
                            commaName = commaName + "   <td width='25%' class='TableData' align='right' ></td>"
                            commaName = commaName & "   <td width='25%' class='TableData' align='right' >" & rsRTF.Rows(0)("LONG_NECK") & "</td></tr>"

                            commaName = commaName + "   <tr><td width='20%' class='TableData'  >Long & Bifid Tail</td>"
                            commaName = commaName & "   <td width='25%' class='TableData' align='right' >" & rsRTF.Rows(0)("LONG_BIFID_TAIL") & "</td>"
                            commaName = commaName + "   <td width='25%' class='TableData' align='right' ></td>"

                            commaName = commaName + "   </tr>" + "</tbody>"
                            commaName = commaName + "</table>"
                            htmlCode.Append(commaName)
                            htmlCode.Append("<h4 class='TableHead' style='text-align:center;padding-top:5px;padding-bottom:5px;' ><b>General Microscopic Examination</b></h4>")
                            ' Cleared again so the general microscopy table starts from empty
                            ' markup.
                            commaName = ""
                            commaName = commaName + " <table class='TableData FS11 TableDataHover' width='100%' border='0' cellspacing='0' cellpadding='5' bgcolor='#FFFFFF'>" + "<tbody>"

                            ' Each general microscopy row shows a value, its unit and its normal
                            ' text. Immature cells have no unit or normal columns, and fructose
                            ' estimation leaves its second column empty.
                            commaName = commaName + "   <tr>"
                            commaName = commaName + "   <td width='20%' class='TableData'  >Pus Cells</td>"
                            commaName = commaName & "   <td width='25%' class='TableData' align='right' >" & rsRTF.Rows(0)("PUS_CELLS") & "</td>"
                            commaName = commaName & "   <td width='25%' class='TableData' align='right' >" & rsRTF.Rows(0)("PUC_CELLS_UNIT") & "</td>"
                            commaName = commaName & "   <td width='25%' class='TableData' align='right' >" & rsRTF.Rows(0)("PUC_CELLS_NORMAL") & "</td></tr>"
                            commaName = commaName + "   <tr><td width='20%' class='TableData' >RBCs</td>"
                            commaName = commaName & "   <td width='25%' class='TableData' align='right' >" & rsRTF.Rows(0)("RBCS") & "</td>"
                            commaName = commaName & "   <td width='25%' class='TableData' align='right' >" & rsRTF.Rows(0)("RBCS_UNIT") & "</td>"
                            commaName = commaName & "   <td width='25%' class='TableData' align='right' >" & rsRTF.Rows(0)("RBCS_NORMAL") & "</td></tr>"
                            commaName = commaName + "   <tr><td width='20%' class='TableData'  >Parasites</td>"
                            commaName = commaName & "   <td width='25%' class='TableData' align='right' >" & rsRTF.Rows(0)("PARASITES") & "</td>"
                            commaName = commaName & "   <td width='25%' class='TableData' align='right' >" & rsRTF.Rows(0)("PARASITES_UNIT") & "</td>"
                            commaName = commaName & "   <td width='25%' class='TableData' align='right' >" & rsRTF.Rows(0)("PARASITES_NORMAL") & "</td></tr>"
                            commaName = commaName + "   <tr><td width='20%' class='TableData'  >Epethelial Cells</td>"
                            commaName = commaName & "   <td width='25%' class='TableData' align='right' >" & rsRTF.Rows(0)("EPITH_CELLS") & "</td>"
                            commaName = commaName & "   <td width='25%' class='TableData' align='right' >" & rsRTF.Rows(0)("EPITH_CELLS_UNIT") & "</td>"
                            commaName = commaName & "   <td width='25%' class='TableData' align='right' >" & rsRTF.Rows(0)("EPITH_CELLS_NORMAL") & "</td></tr>"
                            commaName = commaName + "   <tr><td width='20%' class='TableData'  >Immature Cells</td>"
                            commaName = commaName & "   <td width='25%' class='TableData' align='right' >" & rsRTF.Rows(0)("IMMATURE_CELLS") & "</td>"
                            commaName = commaName + "   <td width='25%' class='TableData' align='right' ></td>"
                            commaName = commaName + "   <td width='25%' class='TableData' align='right' ></td></tr>"
                            commaName = commaName + "   <tr><td width='20%' class='TableData'  >Approx. Sperm Count</td>"
                            commaName = commaName & "   <td width='25%' class='TableData' align='right' >" & rsRTF.Rows(0)("APPROX_SPERM") & "</td>"
                            commaName = commaName & "   <td width='25%' class='TableData' align='right' >" & rsRTF.Rows(0)("APRX_SPERM_UNIT") & "</td>"
                            commaName = commaName & "   <td width='25%' class='TableData' align='right' >" & rsRTF.Rows(0)("APRX_SPERM_NORMAL") & "</td></tr>"
                            commaName = commaName + "   <tr><td width='20%' class='TableData'  >Absolute Sperm Count</td>"
                            commaName = commaName & "   <td width='25%' class='TableData' align='right' >" & rsRTF.Rows(0)("ABS_SPERM_COUNT") & "</td>"
                            commaName = commaName & "   <td width='25%' class='TableData' align='right' >" & rsRTF.Rows(0)("ABS_SPERM_UNIT") & "</td>"
                            commaName = commaName & "   <td width='25%' class='TableData' align='right' >" & rsRTF.Rows(0)("ABS_SPERM_NORMAL") & "</td></tr>"
                            commaName = commaName + "   <tr><td width='20%' class='TableData' >Fructose Estimation</td>"
                            commaName = commaName + "   <td width='25%' class='TableData' align='right' ></td>"
                            commaName = commaName & "   <td width='25%' class='TableData' align='right' >" & rsRTF.Rows(0)("FRUCT_ESTIMATION") & "</td>"
                            commaName = commaName & "   <td width='25%' class='TableData' align='right' >" & rsRTF.Rows(0)("FRUCT_ESTIMATION_NORMAL") & "</td>"
                            commaName = commaName + "   </tr>" + "</tbody>"
                            commaName = commaName + "</table>"
                            htmlCode.Append(commaName)
                        End If
                        labData = labData & htmlCode.ToString()

                    ' Urine microscopy: one header row and one data row from the first returned
                    ' row, with a remarks column at the end.
                    Case "U"
                        labData = labData & NIXString(iRE)
                        Dim commaName As String = String.Empty
                        rsRTF = LabResult.GetUrineMicroResult(rtrSet(iIT)("BMC_SLNO"), rtrSet(iIT)("BMC_CNT").ToString)
                        htmlCode.Clear()

                        If rsRTF.Rows.Count > 0 Then
                            htmlCode.Append(Categorize(strPrevGroup, strGroup, rtrSet(iIT)("PGC_DESC"), rtrSet(iIT)("BMD_DATE"), rtrSet(iIT)("PDC_PRINT")))
                            commaName = commaName + " <table class='TableData FS11 TableDataHover' width='100%' border='0' cellspacing='0' cellpadding='5' bgcolor='#FFFFFF'>" + "<tbody>"
                            commaName = commaName + "   <tr>"

                            commaName = commaName + "   <td width='15%' class='TableHead' align='right'>Pus Cells</td>"
                            commaName = commaName + "   <td width='15%' class='TableHead'align='right'>RBC</td>"
                            commaName = commaName + "   <td width='15%' class='TableHead'align='right'>Epith</td>"
                            commaName = commaName + "   <td width='15%' class='TableHead'align='right'>Crystal</td>"
                            commaName = commaName + "   <td width='15%' class='TableHead'align='right'>Cast</td>"
                            commaName = commaName + "   <td width='15%' class='TableHead'align='right'>Parasite</td>"
                            commaName = commaName + "   <td  class='TableHead'>Remarks</td>"
                            commaName = commaName + "   </tr>"

                            commaName = commaName + "   <tr>"
                            commaName = commaName & "   <td width='15%' class='TableData' align='right' >" & rsRTF.Rows(0)("URC_PUS") & "</td>"
                            commaName = commaName & "   <td width='15%' class='TableData' align='right' >" & rsRTF.Rows(0)("URC_RBC") & "</td>"
                            commaName = commaName & "   <td width='15%' class='TableData' align='right' >" & rsRTF.Rows(0)("URC_EPITH") & "</td>"
                            commaName = commaName & "   <td width='15%' class='TableData' align='right' >" & rsRTF.Rows(0)("URC_CRYSTAL") & "</td>"
                            commaName = commaName & "   <td width='15%' class='TableData' align='right' >" & rsRTF.Rows(0)("URC_CAST") & "</td>"
                            commaName = commaName & "   <td width='15%' class='TableData' align='right' >" & rsRTF.Rows(0)("URC_PARASITE") & "</td>"

                            commaName = commaName & "   <td  class='TableData'>" & rsRTF.Rows(0)("remarks") & "</td>"
                            commaName = commaName + "   </tr>" + "</tbody>"
                            commaName = commaName + "</Table>"
                            htmlCode.Append(commaName)
                        End If
                        labData = labData & htmlCode.ToString()

                End Select
                ' Every rendered row, including types that write no section, becomes the previous
                ' group for the next row's heading and Categorize checks.
                strPrevGroup = rtrSet(iIT)("PG_CODE")
            Next
            ' One last NIXString call with the final tabular count after all rows are processed,
            ' so the output ends the same way every non-tabular section begins.
            labData = labData & NIXString(iRE)
        End If

        ' The assembled HTML. It is empty when no rows were found or when none of the rows had a
        ' handled report type.
        Return labData

    End Function
End Class

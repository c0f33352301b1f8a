Imports System.Text.RegularExpressions

Public Class LabResultTests

    ''' <summary>A haemoglobin result with its normal range, sampled on the day, and a chest X-ray report.</summary>
    Private Shared Sub AddResults(ByVal ptNo As String, ByVal day As String)
        ' The sample number comes at random from the database, so each call adds a sample of its
        ' own. The result and the radiology report share only the patient and the day.
        Dim slno As Long = CLng(Site.Scalar("SELECT (random() * 1e12)::bigint"))
        ' The day arrives as a text parameter and is cast to fit the timestamp column.
        ' TSN_FROM_NORM and TSN_TO_NORM form the range that the page prints as '12-15.5'.
        Site.Sql("INSERT INTO LAB_RESULT (PT_NO, BMC_SLNO, BMC_CNT, PG_CODE, PGC_DESC, TESTGROUPDESC, PD_CODE, PDC_REPTYPE, PDC_PRINT, BMD_DATE, TSN_RESULT, TSN_FROM_NORM, TSN_TO_NORM, TSC_UNITS) " &
                 "VALUES (@p0, @p1, 1, 'HAEM', 'Haematology', 'Complete Blood Count', 'HB', 'N', 'Haemoglobin', @p2::timestamp, 13.4, 12, 15.5, 'g/dL')", ptNo, slno, day & " 08:15")
        Site.Sql("INSERT INTO RADIOLOGY_RESULT VALUES (@p0, @p1::timestamp, 'Chest X-Ray PA', '<p>No active lung lesion.</p>')", ptNo, day & " 09:00")
    End Sub

    Private Shared Function AddSample(ByVal ptNo As String, ByVal repType As String, ByVal test As String) As Long
        ' repType is reused as the group code, inside the group description, inside the PD code
        ' and as the report type. For example, 'H' gives 'H', 'Group H' and 'PDH'. The returned
        ' sample number keys the detail rows that the caller adds.
        Dim slno As Long = CLng(Site.Scalar("SELECT (random() * 1e12)::bigint"))
        Site.Sql("INSERT INTO LAB_RESULT (PT_NO, BMC_SLNO, BMC_CNT, PG_CODE, PGC_DESC, PD_CODE, TSC_PDCODESUB, PDC_REPTYPE, PDC_PRINT, BMD_DATE) VALUES (@p0, @p1, 1, @p2, 'Group ' || @p2, 'PD' || @p2, 'S1', @p2, @p3, '2026-12-01 08:00')", ptNo, slno, repType, test)
        Return slno
    End Function

    <Fact>
    Public Sub OutpatientSummary_ShowsTheResultsOfTheDateRange()
        Dim browser As New Site
        browser.SignIn()
        Dim visit As New OpVisit
        AddResults(visit.PtNo, "2026-12-01")
        ' This adds a second sample, numbered 8 with count 2, in the same group and test group.
        ' The single LabTable asserted below shows that both samples share one table.
        Site.Sql("INSERT INTO LAB_RESULT (PT_NO, BMC_SLNO, BMC_CNT, PG_CODE, PGC_DESC, TESTGROUPDESC, PD_CODE, PDC_REPTYPE, PDC_PRINT, BMD_DATE, TSN_RESULT) VALUES (@p0, 8, 2, 'HAEM', 'Haematology', 'Complete Blood Count', 'WBC', 'N', 'Total WBC', '2026-12-01 08:15', 7.2)", visit.PtNo)
        ' Both bounds are day/month/year and name the visit day, so the range is that one day.
        Dim html As String = browser.GetPage(visit.Url("&Fdate=01/12/2026&Tdate=01/12/2026"))
        Assert.Contains("LAB RESULT", html)
        Assert.Contains("<b>Haematology</b></div><br/><div ><b>Complete Blood Count</b>", html)
        Assert.Equal(1, Regex.Matches(html, "id='LabTable'").Count)
        Assert.Contains("Total WBC", html)
        ' Each row shows the test name, the result in bold class FB, and the range as from-to.
        Assert.Contains("<td class='DSTableData'>Haemoglobin</td><td  class='DSTableData FB'>13.4</td><td class='DSTableData'>12-15.5</td>", html)
        Assert.Contains("RADIOLOGY RESULT", html)
        ' The radiology title is followed by its date, day first, and the stored report HTML is
        ' inserted as it is.
        Assert.Contains("<b>Chest X-Ray PA</b> 01/12/2026</div><div><p>No active lung lesion.</p>", html)
    End Sub

    <Fact>
    Public Sub InpatientSummary_ShowsTheResultsOfTheConsultationDay()
        Dim browser As New Site
        browser.SignIn()
        Dim adm As New IpAdmission
        AddResults(adm.Visit.PtNo, "2026-12-02")
        ' A report dated three days after the consultation day must be left out of the inpatient
        ' print.
        Site.Sql("INSERT INTO RADIOLOGY_RESULT VALUES (@p0, '2026-12-05 09:00', 'CT Abdomen', 'later report')", adm.Visit.PtNo)
        ' Callfrom=IPPrint gives the section headings as h3 PrintSubTitle elements.
        Dim html As String = browser.GetPage(adm.Url("&Callfrom=IPPrint"))
        Assert.Contains("<h3 class='PrintSubTitle' >LAB RESULT</h3>", html)
        Assert.Contains("Haemoglobin", html)
        Assert.Contains("<h3 class='PrintSubTitle' >RADIOLOGY RESULT</h3>", html)
        Assert.Contains("Chest X-Ray PA", html)
        Assert.DoesNotContain("CT Abdomen", html)
    End Sub

    <Fact>
    Public Sub ReportTypes_RtfFreeFormMicrobiologyFormattedAndHistopathology()
        Dim browser As New Site
        browser.SignIn()
        Dim visit As New OpVisit
        Dim slno As Long = AddSample(visit.PtNo, "F", "Peripheral Smear")
        ' For the RTF report, the expected text shows the font table and control words dropped,
        ' the bold toggles removed and \par turned into <br/>.
        Site.Sql("INSERT INTO LAB_FREEFORM VALUES (@p0, 1, @p1)", slno, "{\rtf1\ansi{\fonttbl{\f0 Arial;}}\f0\fs20 Normocytic \b normochromic\b0  cells.\par Platelets adequate.}")
        slno = AddSample(visit.PtNo, "M", "Urine Culture")
        ' Both antibiotics belong to one organism. The organism is numbered once as '1.E. coli',
        ' and each antibiotic gets its own row with its S or R sensitivity.
        Site.Sql("INSERT INTO LAB_MICROBIOLOGY (BMC_SLNO, BMC_CNT, MIC_DESC, SMC_DESC, ORC_DESC1, GRC_DESC1, ANC_DESC, MRC_SEN1, ANC_MINIMUM) VALUES (@p0, 1, 'Culture', 'Urine', 'E. coli', '10^5', 'Amikacin', 'S', '17'), (@p0, 1, 'Culture', 'Urine', 'E. coli', '10^5', 'Ampicillin', 'R', '14')", slno)
        slno = AddSample(visit.PtNo, "R", "Bone Marrow Report")
        Dim folder As String = IO.Path.Combine(IO.Path.GetTempPath(), Site.NewKey("lab"))
        IO.Directory.CreateDirectory(folder)
        IO.File.WriteAllText(IO.Path.Combine(folder, "bm.html"), "<div>Cellular marrow with trilineage haematopoiesis.</div>")
        ' The first formatted row, flagged 'Y', names an HTML file read from the folder in the
        ' next column, while the second holds its HTML inline. Both are expected wrapped in a
        ' selectdashBoard div.
        Site.Sql("INSERT INTO LAB_FORMATTED VALUES (@p0, 1, 'Y', 'bm.html', @p1, 'Y', NULL), (@p0, 1, 'N', NULL, NULL, 'Y', '<div>Iron stores adequate.</div>')", slno, folder)
        slno = AddSample(visit.PtNo, "H", "Excision Biopsy")
        ' The main PD code 'PDH' matches the PD code that AddSample built for report type 'H'.
        Site.Sql("INSERT INTO LAB_HISTOPATHOLOGY (BMC_SLNO, BMC_CNT, TSC_MAIN_PDCODESUB, HPC_SPECIMEN, HPC_MICROSCOPIC) VALUES (@p0, 1, 'PDH', 'S-101', 'Benign fibroadenoma')", slno)
        ' This is a second 'H' sample with another PD code and no histopathology row. The count of
        ' one below shows the microscopic text is not repeated under it.
        Site.Sql("INSERT INTO LAB_RESULT (PT_NO, BMC_SLNO, BMC_CNT, PG_CODE, PGC_DESC, PD_CODE, PDC_REPTYPE, PDC_PRINT, BMD_DATE) VALUES (@p0, 9, 1, 'HZ', 'Cytology', 'PDZ', 'H', 'Pap Smear', '2026-12-01 08:00')", visit.PtNo)

        Dim html As String = browser.GetPage(visit.Url("&Fdate=01/12/2026&Tdate=01/12/2026"))
        Assert.Contains("Normocytic normochromic cells.<br/>Platelets adequate.", html)
        Assert.DoesNotContain("Arial", html)
        Assert.Contains("1.E. coli", html)
        Assert.Contains("Amikacin </td><td class='DSTableData'>S</td>", html)
        Assert.Contains("Ampicillin </td><td class='DSTableData'>R</td>", html)
        Assert.Contains("<div class='selectdashBoard'>Cellular marrow with trilineage haematopoiesis.</div>", html)
        Assert.Contains("<div class='selectdashBoard'>Iron stores adequate.</div>", html)
        Assert.Equal(1, Regex.Matches(html, "Benign fibroadenoma").Count)
    End Sub

    <Fact>
    Public Sub PrintMode_ShowsTheResultsBetweenTheLastTwoVisits()
        Dim browser As New Site
        browser.SignIn()
        Dim visit As New OpVisit
        ' A second consultation a week later, keyed OpnKey + 1, gives the patient two visits for
        ' print mode to span.
        Site.Sql("INSERT INTO OP_CONSULT (OPN_KEY, PT_NO, DoctorCode, VisitDateTime) VALUES (@p0, @p1, @p2, '2026-12-08 10:00')", visit.OpnKey + 1, visit.PtNo, visit.DoCode)
        AddResults(visit.PtNo, "2026-12-05")
        Site.Sql("INSERT INTO LAB_RESULT (PT_NO, BMC_SLNO, BMC_CNT, PG_CODE, PGC_DESC, PD_CODE, PDC_REPTYPE, PDC_PRINT, BMD_DATE, TSN_RESULT) VALUES (@p0, 7, 1, 'BIO', 'Biochemistry', 'K', 'N', 'Potassium', '2026-11-20 08:00', 4.1)", visit.PtNo)
        Dim html As String = browser.GetPage(visit.Url("&Mode=PR"))
        Assert.Contains("Haemoglobin", html)
        ' The haemoglobin result dated between the two visits shows, while potassium dated before
        ' the earlier visit does not.
        Assert.DoesNotContain("Potassium", html)
    End Sub

    <Fact>
    Public Sub BadFdate_GivesNoLabSection()
        Dim browser As New Site
        browser.SignIn()
        Dim visit As New OpVisit
        AddResults(visit.PtNo, "2026-12-01")
        ' Fdate is given year first instead of day/month/year. The page still renders the patient
        ' but drops the lab section.
        Dim html As String = browser.GetPage(visit.Url("&Fdate=2026-12-01&Tdate=01/12/2026"))
        Assert.Contains("John Smith", html)
        Assert.DoesNotContain("LAB RESULT", html)
        Assert.DoesNotContain("Haemoglobin", html)
    End Sub

End Class

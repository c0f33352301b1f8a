Imports System.Text.RegularExpressions

Public Class OpSummaryTests

    ''' <summary>A visit with complaints, a diagnosis, a multiple-frequency prescription, an allergy and vitals.</summary>
    Private Shared Function FullVisit() As OpVisit
        Dim visit As New OpVisit
        ' COMPEXAMTYPE 1 with PERIOD 3 and PERIODTYPE 1 is expected to print as 'Chest pain (3
        ' Days)'.
        Site.Sql("INSERT INTO EMR_COMPEXAM (OPN_KEY, PT_NO, COMPEXAMTYPE, DESCRIPTION, PERIOD, PERIODTYPE, REMARKS) VALUES (@p0, @p1, 1, 'Chest pain', 3, 1, 'worse on exertion')", visit.OpnKey, visit.PtNo)
        Site.Sql("INSERT INTO DIAGNOSIS VALUES (@p0, @p1, 'I20.9', 'Angina pectoris', 1, 0)", visit.OpnKey, visit.PtNo)
        ' MULTIPLEFREQ is 'true' and the dosage is 0, so the dosing shown comes from the
        ' MULTI_DOSAGE rows that match OPN_KEY and ITEMCODE 'M1'.
        Site.Sql("INSERT INTO PRESCRIPTION (OPN_KEY, SLNO, ITEMCODE, GENERICNAME, MEDICINENAME, DOSAGE, UOM, ROUTE, PERIOD, PERIODTYPEDESC, MULTIPLEFREQ) VALUES (@p0, 1, 'M1', 'aspirin', 'ecosprin', 0, 'tab', 'Oral', '5', 'Days', 'true')", visit.OpnKey)
        Site.Sql("INSERT INTO MULTI_DOSAGE (OPN_KEY, ITEMCODE, DOSE, PERIOD, VSNORDER, FREQUENCY, PERIODTYPEDESC, REMARKS) VALUES (@p0, 'M1', 2, '3', 1, '1-0-1', 'Days', 'after food'), (@p0, 'M1', 1, '2', 1, '0-0-1', 'Weeks', NULL)", visit.OpnKey)
        Site.Sql("INSERT INTO ALLERGY (PT_NO, ALLERGYTYPE, GENERICNAME, MEDICINEITEM) VALUES (@p0, 'D', 'penicillin', 'penidure')", visit.PtNo)
        Site.Sql("INSERT INTO VITALS (PT_NO, VISIT_NO, ENT_DATE, TEMPERATURE, PULSE, SPO2) VALUES (@p0, @p1, '2026-12-01 09:30', 37.2, 88, 97)", visit.PtNo, visit.VisitNo)
        Return visit
    End Function

    <Fact>
    Public Sub Summary_ShowsThePatientsVisitFromTheRecords()
        Dim browser As New Site
        browser.SignIn()
        Dim visit As OpVisit = FullVisit()
        Dim html As String = browser.GetPage(visit.Url())
        Assert.Contains("John Smith", html)
        Assert.Contains("Patient Treatment Summary", html)
        Assert.Contains("Dr. alice brown", html)
        Assert.Contains("<div id='divDeptDrs'", html)
        Assert.Contains("Chest pain (3 Days)", html)
        Assert.Contains("I20.9", html)
        Assert.Contains("Angina pectoris", html)
        ' Each dosage row prints as frequency, period and the first letter of its period type,
        ' with remarks in brackets when present and <br/> after each. For example, '1-0-1', '3',
        ' 'Days', 'after food' becomes '1-0-1 3  D (after food)'.
        Assert.Contains("1-0-1 3  D (after food)<br/>0-0-1  2  W<br/>", html)
        ' The generic and brand names are title-cased, with the brand in brackets.
        Assert.Contains("Aspirin (Ecosprin)", html)
        Assert.Contains("Penicillin", html)
        Assert.Contains("37.2", html)
        Assert.Contains("88", html)
    End Sub

    <Fact>
    Public Sub Pdf_WhenTheTemplateAsksForIt_IsTheSummaryAsPdf()
        Dim browser As New Site
        browser.SignIn()
        Dim visit As OpVisit = FullVisit()
        ' This follows the same PDF path as the inpatient test, but through the outpatient
        ' summary's own template.
        Dim pdf As Byte() = browser.GetBytesWithPdfTemplate(visit.Url(), "html/TreatmentSlip.html")
        Assert.Equal("application/pdf", browser.LastContentType)
        Assert.EndsWith("%%EOF", System.Text.Encoding.ASCII.GetString(pdf).TrimEnd())
        Dim text As String = Site.PdfText(pdf)
        Assert.Contains("John Smith", text)
        Assert.Contains("Angina pectoris", text)
    End Sub

    <Fact>
    Public Sub Variants_EmergencyRecordPrintModeAndHiddenHeads()
        Dim browser As New Site
        browser.SignIn()
        Dim visit As New OpVisit
        ' er=1 switches to the emergency record with a Nurse column. The close button stays here
        ' but is gone in print mode below.
        Dim html As String = browser.GetPage(visit.Url("&er=1"))
        Assert.Contains("Emergency Record", html)
        Assert.Contains("<td>Nurse</td>", html)
        Assert.Contains("id=""imgbtnclose""", html)

        html = browser.GetPage(visit.Url("&Mode=PR"))
        Assert.Contains("Patient Treatment Summary", html)
        Assert.DoesNotContain("id=""imgbtnclose""", html)

        ' ExtPrint=Y adds a script that opens the browser's print dialog.
        Assert.Contains("window.print();", browser.GetPage(visit.Url("&ExtPrint=Y")))

        ' The signature bytes come from the site's own print.png, and the page is expected to
        ' inline them as a base64 data URI.
        Site.Sql("UPDATE DOCTOR SET DOC_SIGNATURE = @p0 WHERE DO_CODE = @p1", IO.File.ReadAllBytes(IO.Path.Combine(Site.SiteRoot, "img", "print.png")), visit.DoCode)
        Assert.Contains("<span> <img src='data:image/png;base64,", browser.GetPage(visit.Url()))

        ' Only this test's own doctor is changed, since each OpVisit creates a new doctor, so
        ' nothing needs restoring. The hospital head stays but turns transparent, the department
        ' doctors block is dropped, and the default label is printed in its own cell.
        Site.Sql("UPDATE DOCTOR_SETTINGS SET HideTreatmentSummHospitalHead = 'Y', HideTreatmentSummDrHead = 'Y', DefaultDocLabel = 'Consultant' WHERE DO_CODE = @p0", visit.DoCode)
        html = browser.GetPage(visit.Url())
        Assert.Contains("style=""opacity:0;""", html)
        Assert.DoesNotContain("divDeptDrs", html)
        Assert.Contains("<td>Consultant</td>", html)
    End Sub

    <Fact>
    Public Sub Dialysis_EachRequestWithItsUnsetRatesAndThePatientsComorbidities()
        Dim browser As New Site
        browser.SignIn()
        Dim visit As New OpVisit
        Dim cbc As String = Site.NewKey("C")
        ' One request has no dosage and the other no infusion rate, yet both must render, with dry
        ' weight in Kg and the rate in ml/hour.
        Site.Sql("INSERT INTO DIALYSIS_PRESCRIPTION (OPN_KEY, DPN_DRYWEIGHT, PRN_DOSAGE, PRN_INFUICION) VALUES (@p0, '62', NULL, 5), (@p0, '61', 0, NULL)", visit.OpnKey)
        Site.Sql("INSERT INTO COMMORBIDITY VALUES (@p0, 'Diabetes mellitus')", cbc)
        ' The comorbidity belongs to the patient, not to a request, yet it is expected once under
        ' each of the two requests.
        Site.Sql("INSERT INTO PATIENT_COMMORBIDITY VALUES (@p0, @p1)", visit.PtNo, cbc)
        Dim html As String = browser.GetPage(visit.Url())
        Assert.Equal(2, Regex.Matches(html, "Dialysis Request Details").Count)
        Assert.Contains("62&nbspKg", html)
        Assert.Contains("61&nbspKg", html)
        Assert.Contains("5&nbspml/hour", html)
        Assert.Equal(2, Regex.Matches(html, "Diabetes mellitus&nbsp:").Count)
    End Sub

    <Fact>
    Public Sub UnknownVisit_IsLoggedAndThePageStillAnswers()
        Dim browser As New Site
        browser.SignIn()
        Dim visit As New OpVisit
        ' An OPN_KEY with no consultation makes loading fail. The page must still answer 200 with
        ' its print area, while the exception goes to the log.
        Dim html As String = browser.GetPage(visit.Url().Replace("opn_key=" & visit.OpnKey, "opn_key=999999999999999"))
        Assert.Equal(Net.HttpStatusCode.OK, browser.LastStatus)
        Assert.Contains("id=""PrintAreaDiv""", html)
        Assert.Contains("LoadTreatmentSummary , Exception", Site.LogText())
    End Sub

End Class

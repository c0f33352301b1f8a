Imports System.Text.RegularExpressions

Public Class IpSummaryTests

    ''' <summary>An admission with a diagnosis, allergies, a rounds note, a medicine request, vitals, a verbal order and a nursing note.</summary>
    Private Shared Function FullAdmission() As IpAdmission
        ' Every row is keyed to this admission's consultation key, patient or admission number, so
        ' other tests' records never reach its summary.
        Dim adm As New IpAdmission
        Dim pt As String = adm.Visit.PtNo
        Site.Sql("INSERT INTO DIAGNOSIS VALUES (@p0, @p1, 'A41.9', 'Sepsis unspecified', 1, 0), (@p0, @p1, 'E11', 'Type 2 diabetes', 2, 1)", adm.OpnKey, pt)
        Site.Sql("INSERT INTO ALLERGY (PT_NO, ALLERGYTYPE, GENERICNAME, MEDICINEITEM, OTHERALLERGY) VALUES (@p0, 'D', 'sulfa', 'bactrim', NULL), (@p0, 'F', NULL, NULL, 'Peanuts')", pt)
        Site.Sql("INSERT INTO ROUNDS (OPN_KEY, PT_NO, IP_NO, DO_CODE, IRC_NOTETYPE, IRD_ROUNDSDATE, VSD_DATE, IRC_REMARKS) VALUES (@p0, @p1, @p2, @p3, 'P', '2026-12-02 10:00', '2026-12-02 10:00', 'Febrile overnight')", adm.OpnKey, pt, adm.IpNo, adm.Visit.DoCode)
        Site.Sql("INSERT INTO IP_MEDICINE_REQUEST (OPN_KEY, IP_NO, REQDATE, DO_CODE, ITEMCODE, GENERICNAME, MEDICINENAME, DOSAGE, FREQUENCY, ROUTE, PERIOD, PERIODTYPE, PERIODTYPEDESC, IMC_STATUS, ADV_STATUS) VALUES (@p0, @p1, '2026-12-02 11:00', @p2, 'C1', 'ceftriaxone', 'monocef', 1, 'BD', 'IV', 5, 'D', 'Days', 'Y', 2)", adm.OpnKey, adm.IpNo, adm.Visit.DoCode)
        Site.Sql("INSERT INTO IP_VITALS (IP_NO, VTD_DATE, SBP, DBP, Pulse, Temperature) VALUES (@p0, '2026-12-02 07:00', '118', '76', '104', '38.9')", adm.IpNo)
        ' The verbal order number is drawn at random from the database so reruns do not collide.
        ' The medicine and the investigation below hang off the order only through this number,
        ' not through the consultation key.
        Dim von As Long = CLng(Site.Scalar("SELECT (random() * 1e12)::bigint"))
        Site.Sql("INSERT INTO VERBAL_ORDER (VON_SLNO, IP_NO, DO_CODE, VOD_CALLDATE, CALLEDDOCTOR, CALLEDNURSE, VOC_INSTRCTIONS) VALUES (@p0, @p1, @p2, '2026-12-02 23:00', 'Dr. Night', 'Nurse Kim', 'Start fluids')", von, adm.IpNo, adm.Visit.DoCode)
        Site.Sql("INSERT INTO IP_MEDICINE_REQUEST (IP_NO, VON_SLNO, REQDATE, GENERICNAME, MEDICINENAME, DOSAGE, FREQUENCY, ROUTE, PERIOD, STATUS) VALUES (@p0, @p1, '2026-12-02 23:00', 'paracetamol', 'dolo', 1, 'SOS', 'Oral', 1, 2)", adm.IpNo, von)
        Site.Sql("INSERT INTO INVESTIGATION (IP_NO, VON_SLNO, DESCRIPTION, PROCNAME, REQ_DATE, REMARKS) VALUES (@p0, @p1, 'blood culture', 'LAB', '2026-12-02 23:05', 'two sets')", adm.IpNo, von)
        Site.Sql("INSERT INTO NURSING_NOTE (IP_NO, NTD_DATE, NURSING_NOTE, PLANOF_ACTION) VALUES (@p0, '2026-12-02 06:00', 'Patient restless', 'Monitor hourly')", adm.IpNo)
        Return adm
    End Function

    <Fact>
    Public Sub Summary_ShowsTheAdmissionsRecords()
        Dim browser As New Site
        browser.SignIn()
        Dim adm As IpAdmission = FullAdmission()
        ' This diagnosis is added after FullAdmission with NULL in its last column, to check that
        ' such a row is still listed.
        Site.Sql("INSERT INTO DIAGNOSIS VALUES (@p0, @p1, 'R50.9', 'Fever of unknown origin', 2, NULL)", adm.OpnKey, adm.Visit.PtNo)
        Dim html As String = browser.GetPage(adm.Url())
        Assert.Contains("Progress Notes Summary", html)
        Assert.Contains("Mary Jones", html)
        ' B-12 comes from the ADMISSION row that IpAdmission inserts.
        Assert.Contains("B-12", html)
        Assert.Contains("Sepsis unspecified", html)
        Assert.Contains("Fever of unknown origin", html)
        ' Names are inserted in lower case and expected in title case, e.g. 'bactrim' as 'Bactrim'
        ' and 'blood culture' as 'Blood Culture', so these checks also cover the page's casing.
        Assert.Contains("Bactrim", html)
        Assert.Contains("Peanuts", html)
        Assert.Contains("Febrile overnight", html)
        Assert.Contains("Ceftriaxone", html)
        Assert.Contains("38.9", html)
        Assert.Contains("Start fluids", html)
        Assert.Contains("Paracetamol", html)
        Assert.Contains("Blood Culture", html)
        Assert.Contains("Patient restless", html)
    End Sub

    <Fact>
    Public Sub Pdf_WhenTheTemplateAsksForIt_IsTheSummaryAsPdf()
        Dim browser As New Site
        browser.SignIn()
        Dim adm As IpAdmission = FullAdmission()
        ' The template carries the PDF marker only for this request. The answer must be a whole
        ' PDF, judged by its content type and its end-of-file trailer.
        Dim pdf As Byte() = browser.GetBytesWithPdfTemplate(adm.Url(), "Html/IpTreatmentSummary.html")
        Assert.Equal("application/pdf", browser.LastContentType)
        Assert.EndsWith("%%EOF", System.Text.Encoding.ASCII.GetString(pdf).TrimEnd())
        ' Unlike the filed case sheet, this PDF has no open password, so its text comes out
        ' without one.
        Dim text As String = Site.PdfText(pdf)
        Assert.Contains("Mary Jones", text)
        Assert.Contains("Sepsis unspecified", text)
    End Sub

    <Fact>
    Public Sub Variants_DoctorsHeadingAndPrintFromPR()
        Dim browser As New Site
        browser.SignIn()
        Dim adm As IpAdmission = FullAdmission()
        ' Swapping printfrom=IP for CallFrom=PR selects the doctor's progress-notes view. In it
        ' the apostrophe arrives HTML-encoded, the tool bar is hidden by script, and nursing notes
        ' and vitals are left out.
        Dim html As String = browser.GetPage(adm.Url().Replace("&printfrom=IP", "&CallFrom=PR"))
        Assert.Contains("Progress Notes : Doctor&#39;s", html)
        Assert.Contains("$('#divTools').hide();", html)
        Assert.Contains("<td class='TableHead'>Diagnosis Name</td>", html)
        Assert.Contains("Secondary Diagnosis", html)
        Assert.DoesNotContain("Patient restless", html)
        Assert.DoesNotContain("38.9", html)
    End Sub

    <Fact>
    Public Sub ApprovedPrescriptions_EachRowsOwnAdvice_AndNoKnownAllergies()
        Dim browser As New Site
        browser.SignIn()
        Dim adm As New IpAdmission
        ' An OTHERALLERGY of NKA is expected to read as 'No Known Allergies'.
        Site.Sql("INSERT INTO ALLERGY (PT_NO, OTHERALLERGY) VALUES (@p0, 'NKA')", adm.Visit.PtNo)
        ' A new-or-edit value of 'P' with APPROVE 'Y' gives the plain approval heading. It is
        ' followed by the approving doctor and the approval time, printed day first with a 12-hour
        ' clock.
        Site.Sql("INSERT INTO PRESC_APPROVAL (OPN_KEY, DO_CODE, EDT_DATE, NEWOREDIT_ITEM, APPROVE, GENERICNAME, MEDICINENAME) VALUES (@p0, @p1, '2026-12-02 12:00', 'P', 'Y', 'insulin', 'actrapid')", adm.OpnKey, adm.Visit.DoCode)
        Dim html As String = browser.GetPage(adm.Url())
        Assert.Contains("No Known Allergies", html)
        Assert.Contains("Prescription Approved.", html)
        Assert.Contains("Approved By Dr. alice brown - 02/12/2026 12:00:00 PM", html)

        ' A second approval with 'N' and an advice status switches the heading to approval with
        ' changes.
        Site.Sql("INSERT INTO PRESC_APPROVAL (OPN_KEY, DO_CODE, EDT_DATE, NEWOREDIT_ITEM, APPROVE, GENERICNAME, MEDICINENAME, ADV_STATUS) VALUES (@p0, @p1, '2026-12-02 12:05', 'N', 'Y', 'metformin', 'glycomet', 2)", adm.OpnKey, adm.Visit.DoCode)
        Site.Sql("INSERT INTO IP_MEDICINE_REQUEST (OPN_KEY, IP_NO, REQDATE, DO_CODE, GENERICNAME, MEDICINENAME, DOSAGE, ADV_STATUS) VALUES (@p0, @p1, '2026-12-02 11:00', @p2, 'ceftriaxone', 'monocef', 1, 1), (@p0, @p1, '2026-12-02 11:00', @p2, 'pantoprazole', 'pan', 1, 0)", adm.OpnKey, adm.IpNo, adm.Visit.DoCode)
        html = browser.GetPage(adm.Url())
        Assert.Contains("Prescription Approved with Changes", html)
        Assert.Contains("Metformin", html)
        Assert.Contains("Pantoprazole", html)
        ' The two requests carry different advice statuses. Exactly one Stop cell next to a
        ' Continue cell shows that the rows are not all given one status.
        Assert.Equal(1, Regex.Matches(html, ">Stop</td>").Count)
        Assert.Contains(">Continue</td>", html)
    End Sub

End Class

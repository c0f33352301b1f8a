''' <summary>
''' Tests the inpatient case-sheet print. PrintCaseSheet signs a fresh session in, loads the
''' admission's summary and posts it back as a click of the hidden print button, returning the page
''' that answers. The first test looks for the PDF in the FTP server's folder on disk and checks
''' three things: that only the patient number opens it, that a PATIENT_FILE row records it, and
''' that the site's temporary copy is gone. The second test breaks the FTP login and then the base
''' folder in the shared HOSPITAL_SETTINGS row, restoring each value in a Finally block, and checks
''' that nothing is recorded.
''' </summary>
Public Class CaseSheetTests
    ''' <summary>
    ''' The folder the FTP server writes into can be overridden through EMR_RUN, and the tests read
    ''' uploaded files straight from it.
    ''' </summary>
    Private Shared ReadOnly FtpRoot As String = IO.Path.Combine(If(Environment.GetEnvironmentVariable("EMR_RUN"), "/tmp/emr-run"), "ftp")

    ''' <summary>Opens the signed-in inpatient summary and posts back its hidden print button.</summary>
    Private Shared Function PrintCaseSheet(ByVal adm As IpAdmission) As String
        Dim browser As New Site
        Dim userCode As String = browser.SignIn()
        Dim html As String = browser.GetPage(adm.Url())
        ' Only the event target is given here. PostBack adds the page's other hidden fields, so
        ' the server handles the request as a click of that button.
        Return browser.PostBack(adm.Url(), html, "__EVENTTARGET=hidPrintbutton&__EVENTARGUMENT=")
    End Function

    <Fact>
    Public Sub Print_FilesTheEncryptedCaseSheetOnTheFtpServer()
        Dim adm As New IpAdmission
        Site.Sql("INSERT INTO DIAGNOSIS VALUES (@p0, @p1, 'A41.9', 'Sepsis unspecified', 1, 0)", adm.OpnKey, adm.Visit.PtNo)
        Site.Sql("INSERT INTO SURGERY_REQUEST (IP_NO, PT_NO, SurgeryName, SurgeryDate, DoctorName, RequestStatus) VALUES (@p0, @p1, 'Laparotomy', '2026-12-03 08:00', 'alice brown', 'Requested')", adm.IpNo, adm.Visit.PtNo)
        Dim html As String = PrintCaseSheet(adm)
        ' The expected name is the patient number, the admission number and today's date as
        ' ddMMyyyy, joined by underscores, so printing and checking must fall on the same day.
        Dim fileName As String = adm.Visit.PtNo & "_" & adm.IpNo & "_" & Date.Now.ToString("ddMMyyyy") & ".pdf"
        Dim filed As String = IO.Path.Combine(FtpRoot, "PatientDocs", adm.Visit.PtNo, "NS_IPCaseSheet", fileName)
        Assert.True(IO.File.Exists(filed), filed)
        Dim pdf As Byte() = IO.File.ReadAllBytes(filed)
        ' Without a password pdftotext extracts no text, while the next call with the patient
        ' number does, which shows the filed PDF is locked with that number.
        Assert.Equal("", Site.PdfText(pdf).Trim())
        Dim text As String = Site.PdfText(pdf, adm.Visit.PtNo)
        Assert.Contains("Mary Jones", text)
        Assert.Contains("Sepsis unspecified", text)
        Assert.Contains("Laparotomy", text)
        Assert.Equal(1L, CLng(Site.Scalar("SELECT count(*) FROM PATIENT_FILE WHERE PT_NO = @p0 AND IP_NO = @p1 AND FILE_NAME = @p2 AND DESCRIPTION = 'NS_IPCaseSheet'", adm.Visit.PtNo, adm.IpNo, fileName)))
        ' The copy built in the site's temporary documents folder must be removed once it is
        ' filed.
        Assert.False(IO.File.Exists(IO.Path.Combine(Site.SiteRoot, "Documents", "Temp", fileName)))
        Assert.Contains("$('#imgbtnclose').click();", html)
        Assert.Contains("Mary Jones", html)
    End Sub

    <Fact>
    Public Sub Print_WhenTheFtpServerRefusesTheLoginOrLacksTheBaseFolder_IsLoggedAndNotRecorded()
        Dim adm As New IpAdmission
        Site.Sql("UPDATE HOSPITAL_SETTINGS SET FtpPassword = 'wrong'")
        Try
            PrintCaseSheet(adm)
        Finally
            Site.Sql("UPDATE HOSPITAL_SETTINGS SET FtpPassword = 'emr'")
        End Try
        Assert.Equal(0L, CLng(Site.Scalar("SELECT count(*) FROM PATIENT_FILE WHERE PT_NO = @p0", adm.Visit.PtNo)))
        Assert.Contains("Method : UploadFile", Site.LogText())
        ' A refused login must not leave the patient's case-sheet folder behind.
        Assert.False(IO.Directory.Exists(IO.Path.Combine(FtpRoot, "PatientDocs", adm.Visit.PtNo, "NS_IPCaseSheet")))

        ' The second failure is a base folder that the FTP server does not have.
        Site.Sql("UPDATE HOSPITAL_SETTINGS SET FtpImagePath = 'ftp://127.0.0.1:2121/missing'")
        Dim html As String
        Try
            html = PrintCaseSheet(adm)
        Finally
            Site.Sql("UPDATE HOSPITAL_SETTINGS SET FtpImagePath = 'ftp://127.0.0.1:2121'")
        End Try
        Assert.Contains("Mary Jones", html)
        ' The page still renders, but without the close-click script seen after a successful
        ' filing.
        Assert.DoesNotContain("$('#imgbtnclose').click();", html)
        Assert.Equal(0L, CLng(Site.Scalar("SELECT count(*) FROM PATIENT_FILE WHERE PT_NO = @p0", adm.Visit.PtNo)))
    End Sub

End Class

Imports Cylaza.Sysatro.CAS.Core

Public Class BuildTests

    <Fact>
    Public Sub SignInGuard_SendsAnUnsignedVisitorToTheSignInPageAndBack()
        Dim browser As New Site
        Dim visit As New OpVisit
        ' With no session, the visit page must answer with a 302 redirect to the sign-in page that
        ' carries the return address.
        browser.GetPage(visit.Url())
        Assert.Equal(Net.HttpStatusCode.Found, browser.LastStatus)
        Assert.StartsWith("/SignIn.aspx?ReturnUrl=", browser.LastLocation)

        Dim userCode As String = Site.NewKey("U")
        Site.Sql("INSERT INTO USERS (US_CODE, USC_NAME, HO_CODE) VALUES (@p0, 'nurse joy', 'H1')", userCode)
        Dim signInUrl As String = browser.LastLocation
        browser.PostBack(signInUrl, browser.GetPage(signInUrl), "txtUserCode=" & userCode & "&btnSignIn=Sign+in")
        ' The return address comes back escaped in the Location header, so it is unescaped before
        ' it is compared with the visit URL.
        Assert.Equal(visit.Url(), Uri.UnescapeDataString(browser.LastLocation))

        Dim html As String = browser.GetPage(visit.Url())
        Assert.Equal(Net.HttpStatusCode.OK, browser.LastStatus)
        Assert.Contains("id=""PrintAreaDiv""", html)
        ' The lowercase name stored above must appear in proper case in the print header.
        Assert.Contains("Printed by Nurse Joy", html)
    End Sub

    <Fact>
    Public Sub SignIn_RefusesAnUnknownUser()
        Dim browser As New Site
        Dim html As String = browser.GetPage("/SignIn.aspx")
        Assert.Contains("Unknown user.", browser.PostBack("/SignIn.aspx", html, "txtUserCode=nobody&btnSignIn=Sign+in"))
        ' A refused sign-in sets no session, so the visit still redirects.
        browser.GetPage(New OpVisit().Url())
        Assert.Equal(Net.HttpStatusCode.Found, browser.LastStatus)
    End Sub

    <Fact>
    Public Sub ConvertToDate_ParsesTheGivenFormatAndRefusesOtherText()
        Dim gen As New GenFunction
        Dim day As Date
        ' The text is read day first, so the expected value has day 5 and month 3, and 02:30:00 PM
        ' becomes hour 14.
        Assert.True(gen.ConvertToDate("05/03/2026 02:30:00 PM", day, "dd/MM/yyyy hh:mm:ss tt"))
        Assert.Equal(New Date(2026, 3, 5, 14, 30, 0), day)
        ' Text in another layout and a null input both return False rather than throwing.
        Assert.False(gen.ConvertToDate("2026-03-05", day, "dd/MM/yyyy"))
        Assert.False(gen.ConvertToDate(Nothing, day, "dd/MM/yyyy"))
    End Sub

    <Fact>
    Public Sub HospitalInformation_FillsTheHeaderFromTheHospitalThatMhCodeNames()
        Dim browser As New Site
        browser.SignIn()
        Dim visit As New OpVisit
        Dim code As String = Site.NewKey("H")
        Site.Sql("INSERT INTO HOSPITAL VALUES (@p0, 'St Mary Clinic', '9 Harbour Road', '555-0199', 'desk@stmary.example')", code)
        Dim html As String = browser.GetPage(visit.Url("&MhCode=" & code))
        Assert.Contains("<h2>St Mary Clinic</h2>", html)
        Assert.Contains("9 Harbour Road", html)
        Assert.Contains("Phone: 555-0199", html)
        ' The email placeholder must be replaced rather than left in the page.
        Assert.DoesNotContain("[HOSPITALEMAIL]", html)
    End Sub

End Class

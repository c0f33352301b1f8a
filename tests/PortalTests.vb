Imports System.Security.Cryptography

Public Class PortalTests

    ''' <summary>The signature the portal sends: HMAC-SHA256 of VisitNo and OPN_KEY under "ElAPISession", in hex.</summary>
    Private Shared Function Signature(ByVal visit As OpVisit) As String
        Using hmac As New HMACSHA256(Text.Encoding.UTF8.GetBytes("ElAPISession"))
            ' The two values are joined with no separator, e.g. visit 'Vab' and key 42 hash the
            ' text 'Vab42'. The dashes are stripped and the hex is lower-cased.
            Return BitConverter.ToString(hmac.ComputeHash(Text.Encoding.UTF8.GetBytes(visit.VisitNo & visit.OpnKey))).Replace("-", "").ToLowerInvariant()
        End Using
    End Function

    Private Shared Function PreviewUrl(ByVal visit As OpVisit, ByVal hoCode As String, ByVal sig As String) As String
        ' The preview parameters are added to the visit's normal summary URL.
        Return visit.Url("&Page=APIResultPreview&HoCode=" & hoCode & "&Session=" & sig)
    End Function

    ''' <summary>A hospital whose portal settings name a portal user.</summary>
    Private Shared Function PortalHospital() As String
        ' Fresh hospital and user codes keep other tests' portal settings from matching.
        Dim hoCode As String = Site.NewKey("H")
        Dim userCode As String = Site.NewKey("U")
        Site.Sql("INSERT INTO USERS (US_CODE, USC_NAME, HO_CODE) VALUES (@p0, 'portal user', @p1)", userCode, hoCode)
        Site.Sql("INSERT INTO PORTAL_SETTINGS VALUES (@p0, @p1)", hoCode, userCode)
        Return hoCode
    End Function

    <Fact>
    Public Sub Preview_WithAValidSignature_ShowsTheSummaryWithoutSignIn()
        Dim visit As New OpVisit
        Dim hoCode As String = PortalHospital()
        Site.Sql("INSERT INTO DIAGNOSIS VALUES (@p0, @p1, 'J45', 'Asthma', 1, 0)", visit.OpnKey, visit.PtNo)
        ' A new Site has an empty cookie container, so this request carries no sign-in.
        Dim browser As New Site
        Dim html As String = browser.GetPage(PreviewUrl(visit, hoCode, Signature(visit)))
        Assert.Equal(Net.HttpStatusCode.OK, browser.LastStatus)
        Assert.Contains("Asthma", html)
        ' The footer credits the portal user named in PORTAL_SETTINGS, title-cased.
        Assert.Contains("Printed by Portal User", html)
        Assert.Contains("$('#divTools').hide();", html)
        Assert.Contains("$('.clsFooterDiv').css('display','none');", html)
    End Sub

    <Fact>
    Public Sub Preview_IsRefusedForAnAlteredSignatureAnotherPatientOrAHospitalWithoutPortalSettings()
        Dim visit As New OpVisit
        Site.Sql("INSERT INTO DIAGNOSIS VALUES (@p0, @p1, 'J45', 'Asthma', 1, 0)", visit.OpnKey, visit.PtNo)
        Dim browser As New Site
        ' Swapping characters in the digest gives a signature that no longer matches. The answer
        ' starts with the failure text and hides the form.
        Dim html As String = browser.GetPage(PreviewUrl(visit, "H1", Signature(visit).Replace("a", "b").Replace("1", "2")))
        Assert.StartsWith("Authentication failed", html)
        Assert.Contains("$('form').hide();", html)
        Assert.DoesNotContain("Asthma", html)
        Assert.Contains("APIResultPreview: Authentication failed", Site.LogText())

        Dim hoCode As String = PortalHospital()
        Dim other As New OpVisit("jane doe")
        ' The signature covers only the visit number and the key, yet replacing PT_NO with another
        ' patient's number is still refused.
        html = browser.GetPage(PreviewUrl(visit, hoCode, Signature(visit)).Replace("PT_NO=" & visit.PtNo, "PT_NO=" & other.PtNo))
        Assert.StartsWith("Authentication failed", html)
        Assert.DoesNotContain("Jane Doe", html)

        ' This time the signature is valid but the hospital code is unknown. The request is
        ' refused and the log names the missing portal user.
        html = browser.GetPage(PreviewUrl(visit, Site.NewKey("H"), Signature(visit)))
        Assert.Contains("$('form').hide();", html)
        Assert.DoesNotContain("Asthma", html)
        Assert.Contains("Portal User is not configured", Site.LogText())
    End Sub

End Class

Imports System.IO
Imports System.Text
Imports System.Globalization
Imports System.Web
Imports System.Web.UI
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Cylaza.Sysatro.PdfGenerator
Imports System.Data.OleDb
Imports System.Reflection

Partial Public Class EMR_TeatmentSummaryPrint
    Inherits System.Web.UI.Page

    '''<summary>
    '''Head1 control.
    '''</summary>
    Protected WithEvents Head1 As Global.System.Web.UI.HtmlControls.HtmlHead

    '''<summary>
    '''spTitle control.
    '''</summary>
    Protected WithEvents spTitle As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''imgPrint control.
    '''</summary>
    Protected WithEvents imgPrint As Global.System.Web.UI.HtmlControls.HtmlImage

    '''<summary>
    '''imgbtnclose control.
    '''</summary>
    Protected WithEvents imgbtnclose As Global.System.Web.UI.HtmlControls.HtmlImage

    '''<summary>
    '''grdList control.
    '''</summary>
    Protected WithEvents grdList As Global.System.Web.UI.WebControls.GridView

    '''<summary>
    '''hidPrintbutton control.
    '''</summary>
    Protected WithEvents hidPrintbutton As Global.System.Web.UI.HtmlControls.HtmlInputButton

    '''<summary>
    '''PrintAreaDiv control.
    '''</summary>
    Protected WithEvents PrintAreaDiv As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''frmPrintPreview control.
    '''</summary>
    Protected WithEvents frmPrintPreview As Global.System.Web.UI.HtmlControls.HtmlForm

    Public Sub New()
    End Sub

    '''<summary>
    '''Profile property.
    '''</summary>
    Protected ReadOnly Property Profile() As Global.System.Web.Profile.DefaultProfile
        Get
            ' Casts the current context's profile to the default profile type so page code can use
            ' it typed.
            Return CType(Me.Context.Profile, Global.System.Web.Profile.DefaultProfile)
        End Get
    End Property

    '''<summary>
    '''ApplicationInstance property.
    '''</summary>
    Protected ReadOnly Property ApplicationInstance() As Global.ASP.global_asax
        Get
            ' Typed access to the application instance; LoadTreatmentSummaryIp uses it to call
            ' CompleteRequest after streaming a PDF.
            Return CType(Me.Context.ApplicationInstance, Global.ASP.global_asax)
        End Get
    End Property

    ''' <summary>
    ''' Runs only on the first request, not on postbacks. It first authenticates the caller, either
    ''' through a signed API preview link or through the normal session check. It then picks the
    ''' summary loader from the Mode parameter.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim GenFun As New GenFunction
        Dim Page As String
        Try
            If Not IsPostBack Then
                ' Page stays unset when the Page parameter is absent or empty, so the comparison
                ' below is false and the ordinary session check runs.
                If Len(Request("Page")) > 0 Then
                    Page = Request("Page")
                End If
                If Page = "APIResultPreview" Then
                    ' The consultation is loaded by OPN_KEY first so its stored patient and visit
                    ' numbers can be compared with the request.
                    Dim signedVisit As OpConsultDto = New OpConsultBLL().GetOpConsultation(Request("OPN_KEY"))
                    ' All three checks must pass. The value GetHMACSHA256 computes over VisitNo
                    ' followed by OPN_KEY, with a fixed key, must equal the Session parameter. The
                    ' stored consultation's PatientNo and VisitNo must also match PT_NO and
                    ' VisitNo from the request.
                    If GenFun.GetHMACSHA256(Request("VisitNo").ToString & Request("OPN_KEY").ToString, "ElAPISession", True) = Request("Session").ToString() AndAlso signedVisit.PatientNo = Request("PT_NO") AndAlso signedVisit.VisitNo = Request("VisitNo") Then
                        Dim objBLL As New PortalUserBLL()
                        ' API callers arrive without a login, so the portal settings for HoCode
                        ' supply the user name and code that are placed in Session for the rest of
                        ' the page.
                        Dim dt As DataTable = objBLL.GetPortalSettings(Request("HoCode"))
                        If Not IsNothing(dt) AndAlso dt.Rows.Count > 0 Then
                            Session("HoCode") = Request("HoCode")
                            Session("UserName") = dt.Rows(0)("USC_NAME") & ""
                            Session("UserCode") = dt.Rows(0)("PSC_DEFPORTALUSCODE") & ""
                        Else
                            ' With no portal user configured there is no identity to run under, so
                            ' the form is hidden, the event logged and loading stops.
                            GenFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & ", APIResultPreview: Portal User is not configured in portal settings", Nothing, "", "")
                            RunScript("$('form').hide();", True)
                            Exit Sub
                        End If
                        ' API previews show only the printable content; the toolbar and footer are
                        ' hidden once the DOM is ready.
                        RunScript("$('#divTools').hide();", True)
                        RunScript("$('.clsFooterDiv').css('display','none');", True)
                    Else
                        ' If any check fails, a plain message is written, the form is hidden and
                        ' the attempt is logged; no summary is loaded.
                        Response.Write("Authentication failed")
                        RunScript("$('form').hide();", True)
                        GenFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & ", APIResultPreview: Authentication failed. Invalid Session ", Nothing, "", "")
                        Exit Sub
                    End If
                Else
                    ' Outside the API preview path, the caller must already hold a session.
                    GenFun.CheckSession()
                End If
                ' Mode IP uses the inpatient loader; PR passes PR to LoadTreatmentSummary, and any
                ' other value passes an empty mode.
                If Request("Mode") = "IP" Then
                    LoadTreatmentSummaryIp()
                ElseIf Request("Mode") = "PR" Then
                    LoadTreatmentSummary("PR")
                Else
                    LoadTreatmentSummary("")
                End If

            End If
        Catch ex As Exception
            ' The exception is logged with the raw URL and not rethrown, so the user receives
            ' whatever output was produced before the failure.
            GenFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Builds the inpatient summary by filling placeholders in the IpTreatmentSummary.html
    ''' template: [Head], the hospital header, patient info, [DETAILS], [LAB] and [RADIOLOGY]. It
    ''' places the result in PrintAreaDiv, or streams a PDF instead when the template requests one.
    ''' </summary>
    Private Sub LoadTreatmentSummaryIp()
        Dim mydtPatient As DataTable
        Dim BLLAdmission As InPatientBLL
        Dim mydtDoc As DataTable
        Dim BLLDoctor As DoctorBLL
        Dim strPatientInfo As String
        Dim GenFun As GenFunction
        Dim LabBLL As LabResultBLL
        Dim strLabResult As String
        Dim strRadioResult As String
        Dim dtdate As Date
        Dim objIPConsult As IPConsultDto
        Dim BllConsult As IPConsultBLL
        Try
            mydtPatient = New DataTable
            Dim strTranslationHtml As String = ""
            strLabResult = ""
            strRadioResult = ""
            Dim PrintMode As String = ""
            BLLAdmission = New InPatientBLL
            BLLDoctor = New DoctorBLL
            LabBLL = New LabResultBLL
            GenFun = New GenFunction
            objIPConsult = New IPConsultDto
            BllConsult = New IPConsultBLL

            ' The template is read from the Html folder under the application root.
            Dim FilePath As String = Server.MapPath("~") + "\Html\"
            Dim phyFile As System.IO.FileInfo = New System.IO.FileInfo(FilePath & "IpTreatmentSummary.html")
            Dim templateReader As StreamReader

            Dim PrintPdf As String = "N"
            Dim prescPrintCapital As String = "N"
            templateReader = phyFile.OpenText()
            ' The template text is HTML-decoded before the marker searches and replacements below,
            ' so they work on the decoded text.
            strTranslationHtml = Server.HtmlDecode(templateReader.ReadToEnd)
            templateReader.Close()

            ' The template itself controls the output. Any occurrence of PDFFORMAT turns on PDF
            ' streaming, and the sPrescCapital=Y comment marker is passed on to
            ' IPTreatmentSummary.
            If strTranslationHtml.IndexOf("PDFFORMAT") >= 0 Then
                PrintPdf = "Y"
            End If

            If strTranslationHtml.IndexOf("<!--[sPrescCapital=Y]-->") >= 0 Then
                prescPrintCapital = "Y"
            End If

            ' When printed from the IP screen, the heading reads as a summary and the tools stay
            ' visible. Otherwise the doctor's heading is used and the toolbar is hidden.
            If Request("printfrom") = "IP" Then
                strTranslationHtml = strTranslationHtml.Replace("[Head]", "Progress Notes Summary")
            Else
                strTranslationHtml = strTranslationHtml.Replace("[Head]", "Progress Notes : Doctor&#39;s")
                RunScript("$('#divTools').hide();", True)
            End If

            'Header
            GenFun.HospitalInformation(strTranslationHtml, "")

            mydtPatient = BLLAdmission.GetPatientAdmissonsListForPrint(Request("PT_NO"), "")
            ' Apostrophes in DoCode are doubled before the value is placed inside the quoted
            ' filter string.
            mydtDoc = BLLDoctor.GetDatatable("A.DO_CODE = '" & Replace(Request("DoCode"), "'", "''") & "'", "", "", "")
            If mydtPatient.Rows.Count > 0 Then

            End If

            strPatientInfo = ""

            strPatientInfo = GenarateIpPatientInfo()
            strTranslationHtml = strTranslationHtml.Replace("[tableIPPatientInfo]", strPatientInfo)

            ' The lowercase keys pt_no, do_code and opn_key read the same values as PT_NO and
            ' OPN_KEY, because ASP.NET request lookups ignore case.
            strTranslationHtml = strTranslationHtml.Replace("[DETAILS]", IPTreatmentSummary(Request("pt_no"), Request("do_code"), Request("opn_key"), prescPrintCapital))
            objIPConsult = BllConsult.GetIPConsultation(CLng(Request("opn_key")))
            Dim strVisitdate As String = ""

            ' The visit date is formatted and parsed back to a Date so the radiology range can be
            ' the visit day. For example, a visit at 10:05 AM yields that day's dd/MM/yyyy for
            ' both bounds.
            strVisitdate = GenFun.GetDateString(objIPConsult.VisitDate, "dd/MM/yyyy hh:mm:ss tt")
            GenFun.ConvertToDate(strVisitdate, dtdate, "dd/MM/yyyy hh:mm:ss tt")
            Dim fromDate As String = dtdate.ToString("dd/MM/yyyy", CultureInfo.InstalledUICulture)
            Dim ToDate As String = dtdate.ToString("dd/MM/yyyy", CultureInfo.InstalledUICulture)
            ' PrintMode is never changed from empty in this method, so LoadLabResult always
            ' receives an empty mode here.
            strLabResult = LoadLabResult(PrintMode)
            ' A section heading is added only when results exist; otherwise the placeholder is
            ' replaced with nothing.
            If strLabResult <> "" Then
                strLabResult = "<h3 class='PrintSubTitle' >LAB RESULT</h3> <br/>" & strLabResult
            End If
            strTranslationHtml = strTranslationHtml.Replace("[LAB]", strLabResult)

            ' Radiology results are requested for the single visit day computed above, together
            ' with the bill, serial and OsnSlno values from the request.
            strRadioResult = LabBLL.LoadRadiologyResult(Request("DoCode"), "N", "", fromDate, ToDate, Request("Tdate"), Request("BillNo"), "", "", Request("PT_NO"), "", "Y", Request("OsnSlno"), Request("Serial")).ToString().Trim()
            If strRadioResult <> "" Then
                strRadioResult = "<h3 class='PrintSubTitle' >RADIOLOGY RESULT</h3> <br/>" & strRadioResult
            End If
            strTranslationHtml = strTranslationHtml.Replace("[RADIOLOGY]", strRadioResult)
            PrintAreaDiv.InnerHtml = strTranslationHtml
            ' Because PrintMode stays empty, this condition depends only on the template's
            ' PDFFORMAT marker.
            If PrintPdf = "Y" And Not PrintMode = "PR" Then
                Dim pdfGen As PDFGenerator = New PDFGenerator()
                Dim pdfByteArray() As Byte
                Dim filename As String
                Dim ErrorMsg As String
                pdfGen.SourceHtmlString = strTranslationHtml
                filename = "IPTreatmentsummary_" & Request("pt_no") & ".pdf"
                pdfByteArray = pdfGen.GeneratePdfDocument(True, True)
                ErrorMsg = pdfGen.ErrorString
                ' On a generator error, the response buffer is cleared and the error logged; no
                ' PDF is sent.
                If Trim(ErrorMsg).Length > 0 Then
                    Response.Clear()
                    GenFun.AddToLogFile("LoadTreatmentSummaryIp:" & ErrorMsg, Nothing, "", "")
                Else
                    Response.ContentType = "application/pdf"
                    Response.AddHeader("content-disposition", "inline;filename=" & filename)
                    Response.Cache.SetCacheability(HttpCacheability.NoCache)
                    Response.ContentEncoding = System.Text.Encoding.UTF8

                    ' Flush sends the PDF bytes. SuppressContent keeps the page's HTML from being
                    ' appended, and CompleteRequest skips the rest of the pipeline, so the PDF is
                    ' the whole response.
                    Response.BinaryWrite(pdfByteArray)
                    Response.HeaderEncoding = System.Text.Encoding.UTF8
                    Response.Flush()
                    Response.SuppressContent = True
                    ApplicationInstance.CompleteRequest()
                End If
            End If

        Catch ex As Exception
            ' A fresh GenFunction is used because the failure may have happened before GenFun was
            ' assigned.
            Dim objGenFun As New GenFunction
            objGenFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' With addScriptTag, the code is wrapped in a jQuery document-ready callback so it runs after
    ''' the DOM loads. The final True argument makes ScriptManager emit the script tags itself.
    ''' </summary>
    Private Sub RunScript(ByVal Script As String, Optional ByVal addScriptTag As Boolean = False)
        If addScriptTag Then
            Script = "$(document).ready(function() {   " & Script & "});"
        End If
        ' The key combines the current second with a Rnd value so separate calls get different
        ' keys. ScriptManager ignores a block registered under a key already used for the same
        ' type, so repeated keys would drop scripts, such as the two Page_Load registers in one
        ' request.
        ScriptManager.RegisterClientScriptBlock(Me, Me.GetType(), Date.Now.ToString("yyyyMMddHHmmss") & CType(Rnd(1500), String), Script, True)
    End Sub

End Class

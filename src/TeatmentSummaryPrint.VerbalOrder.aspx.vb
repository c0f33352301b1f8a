' Builds printable HTML for the verbal orders of an inpatient stay and checks whether a byte array
' holds a decodable image. LoadVerbalOrder takes the verbal-order rows from IPVerbalOrderBLL. For
' each row it appends a header with call details and an optional verification badge, then the
' instructions, a prescription table, grouped investigation orders and an approval block, all into
' one string. Each row's Von_Slno and IP number key the lookups against the prescription,
' investigation and nurse-station BLLs. Free-text database values pass through
' HttpUtility.HtmlEncode before insertion, while the markup itself is fixed literals.
Imports System.IO
Imports System.Drawing.Text
Imports System.Web.UI.WebControls
Imports System.Web
Imports System.Web.UI
Imports System.Globalization
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports System.Drawing
Imports SautinSoft

Imports System.Web.Configuration
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports iTextSharp.text.html

Partial Class EMR_TeatmentSummaryPrint
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Returns all verbal-order blocks concatenated in the order the rows arrive, or an empty
    ''' string when there are none. Because the Catch branch only logs, any exception makes the
    ''' function fall through and return Nothing, so callers see Nothing rather than partial HTML.
    ''' </summary>
    Function LoadVerbalOrder(ptno As String, IP_No As String, docode As String, IPdDate As Date, Optional CallType As String = "") As String
        Dim dtVerbal As DataTable
        Dim sHTMLContent As String = ""
        Dim genFun As New GenFunction

        Dim objBll As New IPVerbalOrderBLL
        Try
            ' Each returned row produces one outer bordered div, opened at the next line and
            ' closed after the approval block at the end of the loop.
            dtVerbal = objBll.Load_VerbalOrder(docode, 0, IP_No, IPdDate, CallType)
            If dtVerbal.Rows.Count > 0 Then
                For Each drVerbal In dtVerbal.Rows
                    sHTMLContent += "<div width='100%' style='border: 1px solid rgb(181, 225, 255);margin-top: 10px;'>"
                    sHTMLContent += "<div width='100%' style='background: linear-gradient(rgb(246, 255, 240), rgb(185, 219, 182));background-color: #E2F5CE;'>"
                    sHTMLContent += "<table width='100%' class='TableData'>"
                    sHTMLContent += "<tr>"
                    sHTMLContent += "<td>Call Date </td>"
                    sHTMLContent += "<td>:</td>"
                    ' The call date is formatted with the invariant culture, so the AM/PM marker
                    ' is always English. A call at 14:05 shows its time part as "02:05:00 PM".
                    sHTMLContent += "<td style='font-weight: bold;'>" + CDate(drVerbal("VOD_CALLDATE")).ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) + " </td>"
                    sHTMLContent += "<td style='width: 14%;'>Informed Doctor </td>"
                    sHTMLContent += "<td>:</td>"
                    sHTMLContent += "<td style='font-weight: bold;'>Dr. " & HttpUtility.HtmlEncode(Convert.ToString(drVerbal("CALLEDDOCTOR"))) & " </td>"
                    sHTMLContent += "<td style='width: 4%;'>Nurse </td>"
                    sHTMLContent += "<td>:</td>"
                    sHTMLContent += "<td style='font-weight: bold;'>" & HttpUtility.HtmlEncode(Convert.ToString(drVerbal("CALLEDNURSE"))) & " </td>"
                    ' The verification cell is appended only for rows flagged "Y". Unverified rows
                    ' get a header row one cell shorter.
                    If drVerbal("DblVerified") = "Y" Then
                        Dim verificationtext = ""
                        Dim nurseOptions As New NurseStationDto
                        Dim objNurseStation As New NurseStationBLL
                        Dim outletId As String
                        ' The outlet is looked up once per verified row. When no outlet comes
                        ' back, the nurse-station settings are skipped and a plain "Verified"
                        ' badge is used.
                        outletId = objBll.GetPatientOutlet(IP_No)

                        If Not String.IsNullOrEmpty(outletId) Then
                            nurseOptions = objNurseStation.GetNurseParam(outletId)
                            ' The outlet's eyewitness setting picks only the icon and tooltip. The
                            ' "Verified By" text that follows is the same for both.
                            If nurseOptions.VERBALORDEREYEWITNESS = True Then
                                verificationtext = "<img src='../img/Eye16.png' style='width:16px;height:16px;vertical-align: bottom;' title='Eyewitness' />"
                            Else
                                verificationtext = "<img src='../img/Priority01.png' style='width:16px;height:16px;vertical-align: bottom;' title='Double Verified' />"
                            End If
                        Else
                            verificationtext = "<img src='../img/Priority01.png' style='width:16px;height:16px;vertical-align: bottom;' title='Verified' />"
                        End If
                        sHTMLContent += "<td> " + verificationtext + " Verified By:<span style='font-weight: bold'> " & HttpUtility.HtmlEncode(Convert.ToString(drVerbal("DblVerifUserName"))) & "</span></td>"
                    End If
                    sHTMLContent += "</tr>"
                    sHTMLContent += "</table>"
                    sHTMLContent += "</div>"
                    sHTMLContent += "<div width='100%'>"
                    sHTMLContent += "<table width='100%' class='TableData'>"
                    sHTMLContent += "<tr>"
                    sHTMLContent += "<td>Instructions</td>"
                    sHTMLContent += "<td>:</td>"
                    sHTMLContent += "<td colspan='7' style='word-break:break-word;'>" & HttpUtility.HtmlEncode(Convert.ToString(drVerbal("VOC_INSTRCTIONS"))) & "</td>"
                    sHTMLContent += "</tr>"
                    sHTMLContent += "</table>"
                    sHTMLContent += "</div>"

                    Dim Prescription As New DataTable
                    Dim objPrescr As New IPPrescriptionBLL
                    Dim slno As Integer = 0
                    Dim dDosage As Double = 0
                    Dim StatusDisplay As String = ""

                    ' Prescriptions are fetched only for a positive Von_Slno. Otherwise
                    ' Prescription stays the empty table created above, its row count is zero, and
                    ' the section is skipped.
                    If Val(drVerbal("Von_Slno")) > 0 Then
                        Prescription = objPrescr.LoadPrescription(0, drVerbal("ip_no"), "", "", drVerbal("Von_Slno"), "N", "N")
                    End If
                    ' This guard covers LoadPrescription returning Nothing. The row-count check
                    ' below covers an empty result, and in both cases no prescription markup is
                    ' written.
                    If Prescription IsNot Nothing Then
                        If Prescription.Rows.Count > 0 Then
                            sHTMLContent += "<div style='width: 100%' class='SixtyPerW LGBorder LGShadow '>"
                            sHTMLContent += "<h4 style='background-color: #ECECEC;color: #262626;font-size: 12px;line-height: 14px;padding: 5px;margin-top: 0px;'>Prescription</h4>"
                            sHTMLContent += "<div class='DashContent' style='margin-bottom: 0px;' >"
                            sHTMLContent += "<table class='TableData FS11 TableDataHover' style='width: 100%;'>"
                            sHTMLContent += "<tr>"
                            sHTMLContent += "<td class='TableHead'>Sl#</td>"
                            sHTMLContent += "<td class='TableHead'>Medicine</td>"
                            sHTMLContent += "<td class='TableHead'>Dosage</td>"
                            sHTMLContent += "<td class='TableHead'>Frequency</td>"
                            sHTMLContent += "<td class='TableHead'>Route</td>"
                            sHTMLContent += "<td class='TableHead'>Period</td>"
                            sHTMLContent += "<td class='TableHead'>Remarks</td>"
                            sHTMLContent += "<td class='TableHead'>Status</td>"
                            sHTMLContent += "</tr>"
                            slno = 0
                            For Each drPres As DataRow In Prescription.Rows
                                slno = slno + 1
                                ' Val reads the leading number of the text, so "2.5 ml" gives 2.5.
                                ' A DBNull dosage is shown as 0.
                                If Not IsDBNull(drPres("Dosage")) Then
                                    dDosage = Val(drPres("Dosage"))
                                Else
                                    dDosage = 0
                                End If
                                ' A prescription line is struck through only when IMC_STATUS is
                                ' "N" and ADV_STATUS is not 1. With IMC_STATUS "N" and ADV_STATUS
                                ' 0 the row gets the ClsItemStrike class, and any other IMC_STATUS
                                ' leaves the row unstyled.
                                sHTMLContent += "<tr " & IIf(drPres("IMC_STATUS") = "N", IIf(drPres("ADV_STATUS") = 1, "", "class='DataRow ClsItemStrike'"), "") & ">"
                                sHTMLContent += "<td class='TableData'>" + slno.ToString + "</td>"
                                ' StrConv with vbProperCase turns "PARACETAMOL" into
                                ' "Paracetamol". Unlike the columns below, GenericName and
                                ' MedicineName get no DBNull check.
                                sHTMLContent += "<td class='TableData'>" & HttpUtility.HtmlEncode(StrConv(drPres("GenericName"), vbProperCase)) & " (" & HttpUtility.HtmlEncode(StrConv(drPres("MedicineName"), vbProperCase)) & ")</td>"
                                sHTMLContent += "<td class='TableData' style='text-align:center'>" & dDosage & " </td>"
                                sHTMLContent += "<td class='TableData'>" & HttpUtility.HtmlEncode(Convert.ToString(IIf(IsDBNull(drPres("Frequency")), "", drPres("Frequency")))) & "</td>"
                                sHTMLContent += "<td class='TableData'>" & HttpUtility.HtmlEncode(Convert.ToString(IIf(IsDBNull(drPres("Route")), "", drPres("Route")))) & "</td>"
                                sHTMLContent += "<td class='TableData' style='text-align:center'>" & HttpUtility.HtmlEncode(Convert.ToString(IIf(IsDBNull(drPres("Period")), "", drPres("Period")))) & " day(s)</td>"
                                sHTMLContent += "<td class='TableData'>" & HttpUtility.HtmlEncode(Convert.ToString(IIf(IsDBNull(drPres("Remarks")), "", drPres("Remarks")))) & "</td>"
                                StatusDisplay = ""
                                ' Status codes 1, 2 and 3 map to Stop, Continue and Stop After
                                ' Course. Any other value leaves the status cell empty.
                                If drPres("Status") = 1 Then
                                    StatusDisplay = "Stop"
                                ElseIf drPres("Status") = 2 Then
                                    StatusDisplay = "Continue"
                                ElseIf drPres("Status") = 3 Then
                                    StatusDisplay = "Stop After Course"
                                End If

                                sHTMLContent += "<td class='TableData'>" + StatusDisplay + "</td>"
                                sHTMLContent += "</tr>"
                            Next
                            sHTMLContent += "</table></div></div>"
                        End If
                    End If

                    Dim objinvs As New IPInvestigationBLL
                    Dim dtinvs As New DataTable
                    Dim desc As String = ""
                    Dim investigation As String = ""

                    ' Investigations are always queried, even when Von_Slno is not positive,
                    ' unlike the prescription lookup above.
                    dtinvs = objinvs.LoadInvestigationsForVerbalOrder(drVerbal("Von_Slno"), drVerbal("IP_NO"), "")
                    ' The opening markup is written only when rows exist. The matching closing
                    ' tags further down use the same row-count test so the divs and table stay
                    ' balanced.
                    If dtinvs.Rows.Count > 0 Then
                        sHTMLContent += "<div style='width: 100%;' class='LGBorder LGShadow'>"
                        sHTMLContent += "<h4 style='background-color: #ECECEC;color: #262626;font-size: 12px;line-height: 14px;padding: 5px;margin-top: 0px;'>Investigation Orders</h4>"
                        sHTMLContent += "<div class='DashContent' style='margin-bottom: 0px;' >"
                        sHTMLContent += "<br/>"
                        sHTMLContent += "<table class='TableData' style='width:100%;'>"
                        sHTMLContent += "<tr>"
                        sHTMLContent += "<th class='TableHead' align='left' style='width:5px;'>Sl#</th>"
                        sHTMLContent += "<th class='TableHead' align='left;'  style='text-align:left;' >Time</th>"
                        sHTMLContent += "<th class='TableHead' align='left;'  style='text-align:left;' >Description</th>"
                        sHTMLContent += "<th class='TableHead' align='left' style='' >Remarks</th>"
                        sHTMLContent += "</tr>"
                    End If
                    ' An empty filter selects every row, sorted by PROCNAME ascending and then
                    ' ReqDate descending. Sorting by PROCNAME first keeps rows of the same type
                    ' together, so the group header below is written once per type.
                    Dim Dt() As DataRow = dtinvs.Select("", "PROCNAME Asc,ReqDate desc")
                    Dim iInvSlno As Integer = 0
                    For Each drinvs As DataRow In Dt
                        ' desc starts empty, so the first row opens a group unless its PROCNAME is
                        ' itself empty. Each change of PROCNAME writes a full-width header row
                        ' followed by an empty spacer row.
                        If drinvs("PROCNAME") <> desc Then
                            desc = drinvs("PROCNAME")
                            sHTMLContent += "<tr>"
                            ' The raw types PROCEDURE and TREATMENT get display names, and any
                            ' other PROCNAME is shown as it is.
                            If drinvs("PROCNAME") = "PROCEDURE" Then
                                investigation = "INVESTIGATIVE PROCEDURE"
                            ElseIf drinvs("PROCNAME") = "TREATMENT" Then
                                investigation = "TREATMENT PROCEDURE"
                            Else
                                investigation = drinvs("PROCNAME")
                            End If
                            sHTMLContent += "<td class='TableData' style='color:#000203;font-weight:bold;text-align:left;padding:5px;box-shadow: 1px 1px 1px 1px rgb(174, 215, 235);' colspan='4' >" + HttpUtility.HtmlEncode(Convert.ToString(investigation)) + "</td>"
                            sHTMLContent += "</tr>"
                            sHTMLContent += "<tr><td></td></tr>"
                        End If
                        Dim ReqDate As Date
                        ' The serial number is not reset per group, so three procedures followed
                        ' by two treatments are numbered 1 to 5.
                        iInvSlno = iInvSlno + 1
                        sHTMLContent += "<tr>"
                        sHTMLContent += "<td class='TableData'>" + iInvSlno.ToString + "</td>"
                        ' ConvertToDate fills ReqDate through its argument using the given format.
                        ' Only the time part is printed, since the group ordering already puts the
                        ' newest requests first.
                        genFun.ConvertToDate(drinvs("ReqDate"), ReqDate, "dd/MM/yyyy hh:mm:ss tt")
                        sHTMLContent += "<td class='TableData' style='text-align:left;'>" + ReqDate.ToString("hh:mm:ss tt", CultureInfo.InvariantCulture) + "</td>"
                        sHTMLContent += "<td class='TableData' style='text-align:left;'>" & HttpUtility.HtmlEncode(StrConv(drinvs("Description"), vbProperCase)) & "</td>"
                        sHTMLContent += "<td class='TableData' style='word-break:break-word;'>" & HttpUtility.HtmlEncode(Convert.ToString(IIf(IsDBNull(drinvs("Remarks")), "", drinvs("Remarks")))) & "</td>"
                        sHTMLContent += "</tr>"
                    Next
                    If dtinvs.Rows.Count > 0 Then
                        sHTMLContent += "</table>"
                    End If

                    If dtinvs.Rows.Count > 0 Then
                        sHTMLContent += "</div>"
                        sHTMLContent += "</div>"
                    End If
                    ' The approval block with the approving doctor and remarks appears only when
                    ' VOC_APPROVED is "Y".
                    If drVerbal("VOC_APPROVED") = "Y" Then
                        sHTMLContent += "<div width='100%'>"
                        sHTMLContent += "<table width='100%' class='TableData'>"
                        sHTMLContent += "<tr>"
                        sHTMLContent += "<td width='15%' >Approved Doctor </td>"
                        sHTMLContent += "<td style='width: 1%;'>:</td>"
                        sHTMLContent += "<td style='font-weight: bold;'>Dr. " & HttpUtility.HtmlEncode(Convert.ToString(drVerbal("ApprDr"))) & " </td>"
                        sHTMLContent += "</tr><tr>"
                        sHTMLContent += "<td style='width: 4%;'>Remarks </td>"
                        sHTMLContent += "<td>:</td>"
                        sHTMLContent += "<td style='word-break:break-word;'>" & HttpUtility.HtmlEncode(Convert.ToString(drVerbal("VOC_APPRREMARKS"))) & " </td>"
                        sHTMLContent += "</tr>"
                        sHTMLContent += "</table></div>"
                    End If
                    ' Closes the outer bordered div opened at the start of this verbal order's
                    ' iteration.
                    sHTMLContent += "</div>"
                Next
            End If
            Return sHTMLContent
        Catch ex As Exception
            ' The log entry records the method name, the exception message and the raw request
            ' URL, so this path needs a current HttpContext.
            genFun.AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl, ex)
        End Try
    End Function

    ''' <summary>
    ''' Decodes the bytes with System.Drawing and disposes the image at once, keeping only whether
    ''' decoding succeeded. Undecodable data raises ArgumentException, which is logged and yields
    ''' False. A Nothing array makes the MemoryStream constructor throw ArgumentNullException, which
    ''' derives from ArgumentException and so also yields False. Other exception types are not
    ''' caught and reach the caller.
    ''' </summary>
    Public Shared Function IsValidImage(bytes As Byte()) As Boolean
        Dim genFunc As New GenFunction()
        Try

            Using ms = New MemoryStream(bytes)
                System.Drawing.Image.FromStream(ms).Dispose()
            End Using
        Catch ex As ArgumentException
            genFunc.AddToLogFile("Method Name : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception Name: " + ex.Message + " Exception Source : " + ex.Source)
            Return False
        End Try
        Return True
    End Function
End Class

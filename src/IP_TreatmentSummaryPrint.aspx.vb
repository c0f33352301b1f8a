Imports Cylaza.Sysatro.CAS.Domain
Imports Cylaza.Sysatro.CAS.Core
Imports iTextSharp.text.pdf
Imports System.Text
Imports System.Data
Imports iTextSharp.text
Imports System.IO
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Net
Imports System.Configuration

Partial Class EMR_TeatmentSummaryPrint
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Closes an open section and resets the caller's counter through ByRef. With NIXcnt = 3 it
    ''' returns "&lt;/tbody&gt;&lt;/table&gt;&lt;/div&gt;&lt;br/&gt;" and sets NIXcnt to 0. With
    ''' NIXcnt = 0 it returns "" and leaves the counter unchanged, so calling it twice never emits
    ''' the closing tags twice.
    ''' </summary>
    Private Function NIXString(ByRef NIXcnt As Integer) As String
        Dim strAdd As String = ""
        If NIXcnt <> 0 Then
            strAdd = "</tbody></table></div><br/>"
            NIXcnt = 0
        End If
        NIXString = strAdd
    End Function
    ''' <summary>
    ''' Builds one heading block. The group caption PGDesc appears only when newGroup differs from
    ''' prevGroup, so consecutive items of the same group share one caption. The item description
    ''' and its date (dd/MM/yyyy) always follow.
    ''' </summary>
    Private Function Categorize(ByVal prevGroup As String, ByVal newGroup As String, ByVal PGDesc As String, ByVal dDate As String, ByVal PDDesc As String) As String
        Dim ReturnStr As String = ""
        Dim cmnFun As New ClassDbFunctions
        If prevGroup <> newGroup Then
            ReturnStr = "<div  >" & PGDesc & "</div><br/>"
        End If
        ReturnStr = ReturnStr & "<div >" & PDDesc & "</div><br/>"
        ' CDate parses dDate with the current culture. A string it cannot read throws
        ' InvalidCastException, which this method does not catch.
        ReturnStr = ReturnStr & "<div class='ReportHeader'>" & cmnFun.GetDateString(CDate(dDate), "dd/MM/yyyy") & "</div><br/>"
        Categorize = ReturnStr
    End Function

    ''' <summary>
    ''' Returns the patient banner table, which the print handler puts in place of
    ''' [tableIPPatientInfo]. It reads demographics from GetPatientDataForAdmissionPrint and
    ''' addresses from GetInPatientInfo, using only the first row of each. An empty table, or a
    ''' missing IPNO, throws inside the Try, so the error is logged and Nothing is returned.
    ''' </summary>
    Public Function GenarateIpPatientInfo() As String
        Dim GenFun As GenFunction
        Dim dtInpatientsPt As New DataTable
        Dim dtipadmission As New DataTable
        Dim objinpatientsbll As New InPatientBLL
        Dim objBLL As New InPatientBLL
        Dim strAddInfo As String = ""
        Dim strInsert As String = ""
        GenFun = New GenFunction()
        Try
            dtInpatientsPt = objinpatientsbll.GetPatientDataForAdmissionPrint(Request("IPNO"))
            strInsert = ""
            strInsert += "<table width='100%' class='CommonTable  TableData'>"
            strInsert = strInsert & "<tr>"
            strInsert = strInsert & "<td bgcolor='#F5F5F5' class='style1'>Patient ID</td>"
            ' The Patient ID cell shows the PT_NO request value, not a column of the fetched row.
            strInsert = strInsert & "<td bgcolor='#F5F5F5' class='PatientDetails'><strong>" & Request("PT_NO") & "</strong></td>"
            strInsert = strInsert & "<td bgcolor='#F5F5F5'>Gender / Age</td>"
            ' Builds the age from its non-zero parts only. Val turns blanks or non-numeric text
            ' into 0, which is then skipped. Example: sex "F", years 0, months 5, days 12 gives "F
            ' / 5 Months 12 Days ".
            strAddInfo = dtInpatientsPt.Rows(0)("ptc_Sex").ToString + " / "
            If Val(dtInpatientsPt.Rows(0)("ptn_YearAge").ToString) > 0 Then
                strAddInfo = strAddInfo & dtInpatientsPt.Rows(0)("ptn_YearAge").ToString & " Years "
            End If
            If Val(dtInpatientsPt.Rows(0)("ptn_MonthAge").ToString) > 0 Then
                strAddInfo = strAddInfo & dtInpatientsPt.Rows(0)("ptn_MonthAge").ToString & " Months "
            End If
            If Val(dtInpatientsPt.Rows(0)("ptn_Dayage").ToString) > 0 Then
                strAddInfo = strAddInfo & dtInpatientsPt.Rows(0)("ptn_Dayage").ToString & " Days "
            End If
            strInsert = strInsert & "<td class='PatientDetails'><strong> " & strAddInfo & "</strong></td>"
            strInsert += "</tr>"

            'Patient Details
            strInsert += "<tr>"
            strInsert = strInsert & "<td width='10%' bgcolor='#F5F5F5'>Patient Name</td>"
            If Not (IsDBNull(dtInpatientsPt.Rows(0)("PatientName"))) Then
                ' ProperCase capitalises each word, so "ABC DEF" prints as "Abc Def".
                strInsert = strInsert & "<td width='37%' class='PatientDetails'><strong>" & StrConv(dtInpatientsPt.Rows(0)("PatientName").ToString, VbStrConv.ProperCase) & "</strong></td>"
            Else
                strInsert = strInsert & "<td width='37%'><strong></strong></td>"
            End If
            strInsert = strInsert & "<td bgcolor='#F5F5F5'>DOB</td>"
            If Not (IsDBNull(dtInpatientsPt.Rows(0)("PTD_DOB"))) Then
                strInsert = strInsert & " <td class='PatientDetails'><strong>" & GenFun.GetDateString(CDate(dtInpatientsPt.Rows(0)("PTD_DOB").ToString), "dd/MM/yyyy") & "</strong></td>"
            Else
                strInsert = strInsert & " <td><strong></strong></td>"
            End If
            strInsert += "</tr>"

            'Address
            strInsert += " <tr>"
            strInsert = strInsert & "<td bgcolor='#F5F5F5' class='style1'>Address</td>"
            dtipadmission = objBLL.GetInPatientInfo(Request.QueryString("IPNO").ToString)
            If Not IsDBNull(dtipadmission.Rows(0)("address1")) Then
                strInsert = strInsert & " <td class='PatientDetails'><strong>" & dtipadmission.Rows(0)("address1") & "</strong></td>"
            Else
                strInsert = strInsert & " <td><strong></strong></td>"
            End If

            strInsert = strInsert & "<td bgcolor='#F5F5F5'>Admit Date</td>"
            If Not (IsDBNull(dtInpatientsPt.Rows(0)("AdmitDate"))) Then
                ' Admission time is shown on a 12-hour clock with an AM/PM marker.
                strInsert = strInsert & "<td class='PatientDetails'><strong>" & GenFun.GetDateString(CDate(dtInpatientsPt.Rows(0)("AdmitDate")), "dd/MM/yyyy hh:m:ss tt") & "</strong></td>"
            Else
                strInsert = strInsert & "<td><strong></strong></td>"
            End If
            strInsert += "</tr>"

            strInsert += " <tr>"
            ' The label cell is blank, so address2 reads as a continuation of the Address row
            ' above.
            strInsert = strInsert & "<td bgcolor='#F5F5F5' class='style1'></td>"
            If Not IsDBNull(dtipadmission.Rows(0)("address2")) Then
                strInsert = strInsert & "<td class='PatientDetails'><strong>" & dtipadmission.Rows(0)("address2") & "</strong></td>"
            Else
                strInsert = strInsert & "<td><strong></strong></td>"
            End If

            strInsert = strInsert & "<td bgcolor='#F5F5F5'>Bed</td>"
            If Not (IsDBNull(dtInpatientsPt.Rows(0)("BedNo"))) Then
                strInsert = strInsert & " <td class='PatientDetails'><strong>" & dtInpatientsPt.Rows(0)("BedNo") & "</strong></td>"
            Else
                strInsert = strInsert & " <td><strong></strong></td>"
            End If
            strInsert += "</tr>"
            strInsert = strInsert & "</table>"
            Return strInsert
        Catch ex As Exception
            GenFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Lists special-care requests for one admission and date from GetSpecialCareRequest. No rows
    ''' gives "", so the whole boxed section is left out rather than shown as an empty table.
    ''' </summary>
    Public Function GenerateSpecialCareInstructionsList(ByVal IpNo As String, ByVal IpDate As DateTime) As String
        Dim obj As New SpecialCareInstructionsBLL
        Dim objDto As New SpecialCareInstructionsDto
        Dim sSpecialCareInstructionsList As New StringBuilder
        objDto.IpNo = IpNo
        objDto.ScdDate = IpDate
        Dim dt As New DataTable
        dt = obj.GetSpecialCareRequest(objDto)
        If dt.Rows.Count > 0 Then
            sSpecialCareInstructionsList.AppendLine("<div class='TSDashBoard LGBorder LGShadow W98'>")
            sSpecialCareInstructionsList.AppendLine("<h4>Special Care Instructions</h4>")
            sSpecialCareInstructionsList.AppendLine("<div class='DashContent'>")
            sSpecialCareInstructionsList.AppendLine("<table class='TableData FS11 TableDataHover' style='width:100%;'>")
            sSpecialCareInstructionsList.AppendLine("<tbody>")
            sSpecialCareInstructionsList.AppendLine("<tr>")
            sSpecialCareInstructionsList.AppendLine("<th class='TableHead' style='width:5px;text-align: left;'>Sl#</th>")
            sSpecialCareInstructionsList.AppendLine("<th class='TableHead' style='width:15%;text-align: left;'>Doctor</th>")
            sSpecialCareInstructionsList.AppendLine("<th class='TableHead' style='width:15%;text-align: left;'>Request Date</th>")
            sSpecialCareInstructionsList.AppendLine("<th class='TableHead' style='width:20%;text-align: left;'>Description</th>")
            sSpecialCareInstructionsList.AppendLine("<th class='TableHead' style='width:50%;text-align: left;'>Remarks</th>")
            sSpecialCareInstructionsList.AppendLine("</tr>")
            For Each row As DataRow In dt.Rows
                sSpecialCareInstructionsList.AppendLine("<tr>")
                ' The serial number is the row's position in the result plus one, so numbering
                ' starts at 1 and follows the order the query returned.
                sSpecialCareInstructionsList.AppendLine("<td class='TableData' style='width:5px'>" & (dt.Rows.IndexOf(row) + 1) & "</td>")
                sSpecialCareInstructionsList.AppendLine("<td class='TableData' style='width:15%'>Dr." & row.Item("DocName") & "</td>")
                sSpecialCareInstructionsList.AppendLine("<td class='TableData' style='width:15%'>" & row.Item("ScdDate") & "</td>")
                sSpecialCareInstructionsList.AppendLine("<td class='TableData' style='width: 20%;white-space:normal'><label>" & row.Item("SccDesc") & "</label></td>")
                ' A null remark still emits an empty cell, so every row keeps all five columns.
                If Not IsDBNull(row.Item("SccRemark")) Then
                    sSpecialCareInstructionsList.AppendLine("<td class='TableData' style='width: 50%;white-space:normal'><label>" & row.Item("SccRemark") & "</label></td>")
                Else
                    sSpecialCareInstructionsList.AppendLine("<td class='TableData' style='width: 50%;white-space:normal'><label></label></td>")
                End If
                sSpecialCareInstructionsList.AppendLine("</tr>")
            Next
            sSpecialCareInstructionsList.AppendLine("</tbody>")
            sSpecialCareInstructionsList.AppendLine("</table>")
            sSpecialCareInstructionsList.AppendLine("</div>")
            sSpecialCareInstructionsList.AppendLine("</div>")
            GenerateSpecialCareInstructionsList = sSpecialCareInstructionsList.ToString
        Else
            GenerateSpecialCareInstructionsList = ""
        End If
    End Function

    ''' <summary>
    ''' Builds the treatment summary PDF. It fills an HTML template, converts it with XMLWorker into
    ''' an encrypted file in the temp folder, uploads it by FTP and registers it. It then refreshes
    ''' the page. Any exception along the way is logged, and the handler ends without uploading.
    ''' </summary>
    Protected Sub btnprintIndex_ServerClick(ByVal sender As Object, ByVal e As EventArgs) Handles hidPrintbutton.ServerClick


        Try
            ' Create a basic document
            Dim dt As New DataTable
            Dim doc As New Document(PageSize.A4, 30, 30, 50, 70)
            Dim CL_GenFunc As New GenFunction
            Dim objInPatientBll As New InPatientBLL
            Dim dtPatient As New DataTable
            Dim objDrBll As New DoctorBLL

            ' The name is patient number, IP number and today's date as ddMMyyyy. A second print
            ' on the same day for the same admission reuses the name.
            Dim filename As String = Request("pt_no") & "_" & Request("IpNo") & "_" & Date.Now.ToString("ddMMyyyy") & ".pdf"

            ' GetFullPath resolves any ".." inside the requested name. The directory of the result
            ' must equal the temp folder exactly (case-insensitive). A name that climbs out of the
            ' folder or into a subfolder throws ArgumentException, which the Catch below logs.
            Dim tempFolder As String = Path.GetFullPath(Server.MapPath(".") + "\..\Documents\Temp\")
            Dim pdfPath As String = Path.GetFullPath(tempFolder + filename)
            If Not String.Equals(Path.GetDirectoryName(pdfPath) & Path.DirectorySeparatorChar, tempFolder, StringComparison.OrdinalIgnoreCase) Then
                Throw New ArgumentException("Invalid file name.")
            End If

            ' FileMode.Create overwrites an existing file with the same name.
            Dim pdfStream As New FileStream(pdfPath, FileMode.Create)
            Dim writer As PdfWriter = PdfWriter.GetInstance(doc, pdfStream)

            Dim openPassword As String = Request("pt_no")
            ' Encryption must be set before doc.Open. The file's open password is the patient
            ' number, and the permissions allow printing only. The False argument selects the
            ' 40-bit key length.
            writer.SetEncryption(False, openPassword, "owner", PdfWriter.ALLOW_PRINTING)

            ' Insert Header Info
            doc.AddAuthor("Cylaza Info Solutions")
            ' Metadata is added here because iTextSharp writes document info only for calls made
            ' before Open.
            doc.AddCreationDate()
            doc.AddProducer()
            doc.AddHeader("Tratment Summary", "Notes")
            doc.AddSubject("Summary Test Print")
            doc.AddTitle("Tratment Summary Print Formats")


            Dim printdata = ""

            Dim printLiteral As New System.Web.UI.WebControls.Literal
            Dim folderPath As String

            folderPath = Server.MapPath("~") & "\Html\"
            Dim templateFile As IO.FileInfo = New IO.FileInfo(folderPath & "IpTreatmentSummary.html")
            Dim templateReader As IO.StreamReader = templateFile.OpenText()
            ' The template is HTML-decoded after reading, so any entity-encoded markup it holds
            ' becomes real tags before the placeholders are replaced.
            printdata = Server.HtmlDecode(templateReader.ReadToEnd)
            templateReader.Close()
            ' printfrom=IP picks the summary heading. Any other value gives the doctor's heading
            ' and hides #divTools on the client.
            If Request("printfrom") = "IP" Then
                printdata = printdata.Replace("[Head]", "Progress Notes Summary")
            Else
                printdata = printdata.Replace("[Head]", "Progress Notes : Doctor&#39;s")
                RunScript("$('#divTools').hide();", True)
            End If

            Dim HasPrintCapital As String = "N"

            ' The template can ask for the prescription-capital option through a marker comment.
            ' The resulting "Y"/"N" flag is passed on to IPTreatmentSummary.
            If printdata.IndexOf("<!--[sPrescCapital=Y]-->") >= 0 Then
                HasPrintCapital = "Y"
            End If

            Call CL_GenFunc.HospitalInformation(printdata, "")
            dtPatient = objInPatientBll.GetPatientAdmissonsListForPrint(Request("PT_NO"), "")

            ' Single quotes in DoCode are doubled before they go into the filter text, so O'B
            ' becomes O''B inside the quoted literal.
            dt = objDrBll.GetDatatable("A.DO_CODE = '" & Replace(Request("DoCode"), "'", "''") & "'", "", "", "")
            If dtPatient.Rows.Count > 0 Then
            End If

            Dim tblHtml As String = ""
            tblHtml = GenarateIpPatientInfo()

            ' Each placeholder is replaced with generated HTML. If GenarateIpPatientInfo failed
            ' and returned Nothing, [tableIPPatientInfo] is simply removed.
            printdata = printdata.Replace("[tableIPPatientInfo]", tblHtml)

            printdata = printdata.Replace("[DETAILS]", IPTreatmentSummary(Request("pt_no"), Request("do_code"), Request("opn_key"), HasPrintCapital))

            printLiteral.Text = printdata.ToString

            ' Relative image paths become physical paths under the application root, so the image
            ' processor can load files from disk; "../img/logo.png" becomes "<root>/img/logo.png".
            ' Article wrappers are dropped, and each closing tag turns into a line break.
            printLiteral.Text = printLiteral.Text.Replace("../img/", System.Web.HttpContext.Current.Server.MapPath("~") + "/img/")
            printLiteral.Text = printLiteral.Text.Replace("<article>", "")
            printLiteral.Text = printLiteral.Text.Replace("</article>", "<br/>")
            Dim sw As StringWriter = New StringWriter()
            Dim hw As HtmlTextWriter = New HtmlTextWriter(sw)

            ' The rendered output of the literal, held in sw, is the exact text the XML parser
            ' reads below.
            printLiteral.RenderControl(hw)


            Dim cssResolver As New iTextSharp.tool.xml.css.StyleAttrCSSResolver()
            ' Styles from CommonStyles.css are resolved onto the elements, so class names used in
            ' the template and generated tables take effect in the PDF.
            Dim cssFile As iTextSharp.tool.xml.css.ICssFile = iTextSharp.tool.xml.XMLWorkerHelper.GetCSS(New FileStream(Server.MapPath("~") & "/LabResult/css/CommonStyles.css", FileMode.Open))
            cssResolver.AddCss(cssFile)

            ' Opening the document locks in the encryption and metadata set above. Content can
            ' only be added after this point.
            doc.Open()

            'For image displaying
            Dim hpc2 As iTextSharp.tool.xml.pipeline.html.HtmlPipelineContext = New iTextSharp.tool.xml.pipeline.html.HtmlPipelineContext(Nothing)
            hpc2.SetTagFactory(iTextSharp.tool.xml.html.Tags.GetHtmlTagProcessorFactory())
            Dim tagfact As iTextSharp.tool.xml.html.DefaultTagProcessorFactory = iTextSharp.tool.xml.html.Tags.GetHtmlTagProcessorFactory()
            ' The default img handler is replaced by CustomImageTagProcessor, so image tags are
            ' resolved by that class.
            tagfact.RemoveProcessor("img")
            tagfact.AddProcessor("img", New CustomImageTagProcessor())

            ' Unknown tags are accepted instead of failing the parse. AutoBookmark turns headings
            ' into PDF bookmarks. This factory replaces the one set on the earlier line.
            hpc2.SetAcceptUnknown(True).AutoBookmark(True).SetTagFactory(tagfact)

            ' Data flows CSS resolution → HTML-to-element conversion → PdfWriterPipeline, which
            ' adds the elements to doc through writer.
            Dim pipeline As iTextSharp.tool.xml.IPipeline = New iTextSharp.tool.xml.pipeline.css.CssResolverPipeline(cssResolver, New iTextSharp.tool.xml.pipeline.html.HtmlPipeline(hpc2, New iTextSharp.tool.xml.pipeline.end.PdfWriterPipeline(doc, writer)))

            Dim worker As New iTextSharp.tool.xml.XMLWorker(pipeline, True)
            ' The True flag makes the parser treat the input as HTML. Markup it cannot parse
            ' throws here, before any upload happens.
            Dim xmlParse As New iTextSharp.tool.xml.parser.XMLParser(True, worker)
            xmlParse.Parse(New StringReader(sw.ToString()))
            xmlParse.Flush()
            ' Closing the document writes the end of the PDF. The file must be complete before
            ' PdfUpload reads it from disk.
            doc.Close()
            pdfStream.Close()
            ' pdfStream.Name is the full local path. #imgbtnclose is clicked only when PdfUpload
            ' reports True.
            If PdfUpload(pdfStream.Name.ToString, filename) = True Then
                RunScript("$('#imgbtnclose').click();", False)
            End If
            System.Web.HttpContext.Current.ApplicationInstance.CompleteRequest()
            LoadTreatmentSummaryIp()
            CL_GenFunc.RunScript(Me, "SetWidth();", True)
        Catch ex As Exception
            Dim Cn_GenFun As GenFunction
            Cn_GenFun = New GenFunction
            Cn_GenFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub
    ''' <summary>
    ''' Copies the local PDF to the patient's FTP folder, deletes the local copy and records the
    ''' file in the patient file table. It returns True unless an exception escapes, for example the
    ''' WebException that UploadFile rethrows, which is logged here and turned into False.
    ''' </summary>
    Private Function PdfUpload(ByVal FileName As String, ByVal sfilename As String) As Boolean
        Dim objSettingsBLL As New SettingsBLL
        Dim objHospitalSettings As New HospitalSettingsDto
        objHospitalSettings = objSettingsBLL.GetHospitalSettings()
        Dim folderdate As DateTime
        Dim ptfilefolder As String
        Dim ptftppath = ""
        Dim ptftpusername = ""
        Dim ptftppassword = ""
        Dim foldr_name = ""
        Dim objPatientFileBLL As New PatientFileBLL
        Dim objPatientFile As New PatientFileDto
        Dim cFun As New ClassDbFunctions
        Try
            ptfilefolder = System.Configuration.ConfigurationManager.AppSettings("PatientFileFolder")
            ' Without a PatientFileFolder setting the root is "PatientDocs/". An empty setting
            ' puts patient folders at the FTP root. Any other value gets a trailing slash, so
            ' "Docs" becomes "Docs/".
            If IsNothing(ptfilefolder) Then
                ptfilefolder = "PatientDocs/"
            Else
                If String.IsNullOrEmpty(ptfilefolder) Then
                    ptfilefolder = ""
                Else
                    ptfilefolder = ptfilefolder + "/"
                End If
            End If

            ptftppath = objHospitalSettings.FtpImagePath
            ptftpusername = objHospitalSettings.FtpUserName
            ptftppassword = objHospitalSettings.FtpPassword

            ' Example: root "Docs/" and pt_no "P100" give "Docs/P100/NS_IPCaseSheet/".
            ' FolderCreate is also given "Docs/P100/" as the parent to create when that level is
            ' missing.
            foldr_name = ptfilefolder & Request("pt_no") & "/" & "NS_IPCaseSheet" & "/"

            If FolderCreate(foldr_name, ptftpusername, ptftppassword, ptftppath, ptfilefolder & Request("pt_no") & "/") = True Then
                If UploadFile(FileName, ptftppath & "/" & foldr_name & sfilename, objHospitalSettings.FtpUserName, objHospitalSettings.FtpPassword) = True Then
                    ' The size is read before the delete, because the local file is gone
                    ' afterwards.
                    Dim fileSize As Long = New FileInfo(FileName).Length
                    File.Delete(FileName)

                    objPatientFile.DocCode = Request("DOCODE")
                    cFun.ConvertToDate(Date.Today, folderdate, "dd/MM/yyyy")
                    objPatientFile.DocumentDate = folderdate
                    objPatientFile.PtNo = Request("PT_NO")
                    objPatientFile.PatientDescription = "NS_IPCaseSheet"
                    objPatientFile.PatientFileName = sfilename
                    objPatientFile.PatientFileType = "Document"
                    ' Size is stored in whole kilobytes. Math.Round rounds halves to even, so
                    ' 1,536 bytes (1.5) gives "2" and 2,560 bytes (2.5) also gives "2".
                    objPatientFile.PatientFileSize = Math.Round(fileSize / 1024, 0).ToString
                    objPatientFile.UserCode = Session("UserCode")
                    objPatientFile.IpNo = Request("IpNo")
                    objPatientFile.ftpFileName = sfilename
                    Call objPatientFileBLL.SaveNSCaseSheet(objPatientFile)
                End If
            End If
            Return True

        Catch ex As Exception
            Dim Cn_GenFun As GenFunction
            Cn_GenFun = New GenFunction
            Cn_GenFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads the whole source file into memory and sends it as one passive, binary FTP upload. The
    ''' length must fit in an Integer because of CInt. A WebException is logged and rethrown, so the
    ''' caller decides the outcome. Other exceptions, such as a missing local file, propagate
    ''' without logging here.
    ''' </summary>
    Private Function UploadFile(ByVal SourceFile As String, ByVal FtpFileName As String, ByVal ftpUserName As String, ByVal ftpPassword As String) As Boolean
        Try
            Dim readbytes() As Byte
            Dim ftpreq As FtpWebRequest = CType(FtpWebRequest.Create(FtpFileName), FtpWebRequest)
            ftpreq.Method = WebRequestMethods.Ftp.UploadFile
            ftpreq.Credentials = New NetworkCredential(ftpUserName, ftpPassword)
            ftpreq.UsePassive = True
            ftpreq.UseBinary = True
            ftpreq.KeepAlive = False
            Dim uploadResponse As FtpWebResponse
            Dim ftpstream As Stream
            Using sourceStream As New FileStream(SourceFile, FileMode.Open)
                ReDim readbytes(CInt(sourceStream.Length) - 1)
                sourceStream.Read(readbytes, 0, CInt(sourceStream.Length))
                sourceStream.Flush()
                sourceStream.Close()
            End Using
            ' ContentLength is set before the request stream is opened and is taken from the
            ' buffer actually sent.
            ftpreq.ContentLength = readbytes.Length
            ftpstream = ftpreq.GetRequestStream()
            ftpstream.Write(readbytes, 0, readbytes.Length)
            ftpstream.Close()
            ' The upload counts as done once the server response arrives, and True is returned.
            uploadResponse = ftpreq.GetResponse()
            uploadResponse.Close()
            Return True
        Catch ex As WebException
            Dim ftpResponse As FtpWebResponse = ex.Response
            Dim Cn_GenFun As New GenFunction
            Cn_GenFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Issues an FTP MKD for ftpPath/folder_name and returns True when it succeeds. A WebException
    ''' with no response, such as a connection failure, is rethrown.
    ''' </summary>
    Private Function FolderCreate(ByVal folder_name As String, ByVal userName As String, ByVal pass As String, ByVal ftpPath As String, ByVal patientfolder As String) As Boolean
        Try
            Dim ftpRequest As FtpWebRequest = CType(FtpWebRequest.Create(ftpPath & "/" & folder_name), FtpWebRequest)
            ftpRequest.Credentials = New NetworkCredential(userName, pass)
            ftpRequest.Method = WebRequestMethods.Ftp.MakeDirectory
            ftpRequest.KeepAlive = False
            Dim mkdResponse As FtpWebResponse = CType(ftpRequest.GetResponse(), FtpWebResponse)
            mkdResponse.Close()

        Catch ex As WebException
            Dim ftpResponse As FtpWebResponse = ex.Response
            If ftpResponse Is Nothing Then Throw
            ftpResponse.Close()
            ' A 550 reply whose text says the path cannot be found means a parent level is
            ' missing. The method creates patientfolder, then retries folder_name. When the
            ' missing path is patientfolder itself it returns False, so the recursion goes at most
            ' one level down. Example: "Docs/P100/" missing → MKD "Docs/P100/" succeeds → the
            ' retry succeeds → True.
            If ftpResponse.StatusCode = FtpStatusCode.ActionNotTakenFileUnavailable Then
                If InStr(ftpResponse.StatusDescription, "The system cannot find the path specified") > 0 Then
                    If folder_name = patientfolder Then Return False
                    If FolderCreate(patientfolder, userName, pass, ftpPath, patientfolder) = True Then
                        If FolderCreate(folder_name, userName, pass, ftpPath, patientfolder) = True Then
                            Return True
                        End If
                    Else
                        Return True
                    End If
                Else
                    ' Any other 550 reply, such as a folder that already exists, is treated as
                    ' success.
                    Return True
                End If
            End If
            ' Replies that are not 550 are logged, and the method still reaches Return True.
            ftpResponse.Close()
            Dim Cn_GenFun As New GenFunction
            Cn_GenFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
        Return True

    End Function

    ''' <summary>
    ''' When textselectable is set, every bare "&lt;div&gt;" gets class selectdashBoard; divs that
    ''' already carry attributes are left alone. A Nothing input throws inside the Try only when a
    ''' replacement is attempted, which logs and returns "". Otherwise Nothing is returned
    ''' unchanged.
    ''' </summary>
    Private Function GetRadiologyResultHtml(ByVal input As String, Optional ByVal textselectable As Boolean = False) As String
        Dim CL_GenFunc As New GenFunction
        Try
            If textselectable Then
                Return input.Replace("<div>", "<div class='selectdashBoard'>")
            Else
                Return input
            End If
        Catch ex As Exception
            CL_GenFunc.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Same rule as GetRadiologyResultHtml. With textselectable, "&lt;div&gt;A&lt;/div&gt;&lt;div
    ''' id='x'&gt;" becomes "&lt;div class='selectdashBoard'&gt;A&lt;/div&gt;&lt;div id='x'&gt;".
    ''' </summary>
    Public Function GetLabResultHtml(ByVal input As String, Optional ByVal textselectable As Boolean = False) As String
        Dim CL_GenFunc As New GenFunction
        Try
            If textselectable Then
                Return input.Replace("<div>", "<div class='selectdashBoard'>")
            Else
                Return input
            End If
        Catch ex As Exception
            CL_GenFunc.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            Return ""
        End Try
    End Function

End Class

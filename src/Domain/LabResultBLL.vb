Imports System.Globalization
Imports System.Text

Namespace Cylaza.Sysatro.CAS.Domain

    Public Class LabResultBLL
        Inherits BLLBase

        ''' <summary>The patient's lab results sampled between the two days.</summary>
        Public Function GetLabResults(ByVal ptNo As String, ByVal fromDate As Date, ByVal toDate As Date, ByVal a As String, ByVal b As String, ByVal c As String, ByVal d As String, ByVal e As String, ByVal f As String, ByVal g As Integer, ByVal h As String, ByVal i As Integer, ByVal j As String) As DataTable
            ' BETWEEN is inclusive on date parts, so results dated on either day are included.
            ' They come back ordered by date, then BMC_CNT.
            Return Query("SELECT A.* FROM LAB_RESULT A WHERE A.PT_NO = @p0 AND A.BMD_DATE::date BETWEEN @p1::date AND @p2::date ORDER BY A.BMD_DATE, A.BMC_CNT", ptNo & "", fromDate, toDate)
        End Function

        Private Function Detail(ByVal table As String, ByVal slno As Object, ByVal cnt As Object) As DataTable
            ' The table name is pasted into the SQL, so each caller passes a fixed name. slno goes
            ' through Key, and cnt through Val and CInt: "2" gives 2, "" gives 0.
            Return Query("SELECT A.* FROM " & table & " A WHERE A.BMC_SLNO = @p0 AND A.BMC_CNT = @p1", Key(slno), CInt(Val(cnt & "")))
        End Function

        ''' <summary>The normal ranges of every test of the sample.</summary>
        Public Function GetNormalValue(ByVal slno As Object, ByVal a As String) As DataTable
            ' Filters on the sample number only, with no BMC_CNT filter, so the ranges of all its
            ' tests come back together.
            Return Query("SELECT A.* FROM LAB_NORMAL_VALUE A WHERE A.BMC_SLNO = @p0", Key(slno))
        End Function

        Public Function GetHistopathology(ByVal slno As Object, ByVal cnt As Object) As DataTable
            Return Detail("LAB_HISTOPATHOLOGY", slno, cnt)
        End Function

        Public Function GetMicrobiology(ByVal slno As Object, ByVal cnt As String) As DataTable
            Return Detail("LAB_MICROBIOLOGY", slno, cnt)
        End Function

        Public Function GetGlucoseToleranceTest(ByVal slno As Object, ByVal cnt As String) As DataTable
            Return Detail("LAB_GTT", slno, cnt)
        End Function

        Public Function GetDifferentialCountResult(ByVal slno As Object, ByVal cnt As String) As DataTable
            Return Detail("LAB_DIFFCOUNT", slno, cnt)
        End Function

        Public Function GetFreeFormResult(ByVal slno As Object, ByVal cnt As String) As DataTable
            Return Detail("LAB_FREEFORM", slno, cnt)
        End Function

        Public Function GetFormatedFormResult(ByVal slno As Object, ByVal cnt As String, ByVal pdCode As String, ByVal pdCodeSub As String) As DataTable
            Return Detail("LAB_FORMATTED", slno, cnt)
        End Function

        Public Function GetStoolTestResult(ByVal slno As Object, ByVal cnt As String) As DataTable
            Return Detail("LAB_STOOL", slno, cnt)
        End Function

        Public Function GetSemenAnalysis(ByVal slno As Object, ByVal cnt As String) As DataTable
            Return Detail("LAB_SEMEN", slno, cnt)
        End Function

        Public Function GetUrineMicroResult(ByVal slno As Object, ByVal cnt As String) As DataTable
            Return Detail("LAB_URINE_MICRO", slno, cnt)
        End Function

        ''' <summary>The patient's radiology reports between the two dd/MM/yyyy days (a bound that does not parse is open), as HTML.</summary>
        Public Function LoadRadiologyResult(ByVal doCode As String, ByVal a As String, ByVal b As String, ByVal fromDate As String, ByVal toDate As String, ByVal callFrom As String, ByVal billNo As String, ByVal c As String, ByVal d As String, ByVal ptNo As String, ByVal e As String, ByVal f As String, ByVal osnSlno As String, ByVal serial As String) As String
            Dim fromDay As Date = Date.MinValue, toDay As Date = Date.MaxValue
            Dim gen As New GenFunction
            ' ConvertToDate sets its result to Date.MinValue on failure. A from date that does not
            ' parse therefore leaves the lower bound fully open.
            If Not gen.ConvertToDate(fromDate, fromDay) Then fromDay = Date.MinValue
            ' This reset is needed: a failed parse would leave toDay at Date.MinValue, and the
            ' range would return nothing.
            If Not gen.ConvertToDate(toDate, toDay) Then toDay = Date.MaxValue.Date
            Dim html As New StringBuilder
            For Each row As DataRow In Query("SELECT A.* FROM RADIOLOGY_RESULT A WHERE A.PT_NO = @p0 AND A.RRD_DATE::date BETWEEN @p1::date AND @p2::date ORDER BY A.RRD_DATE", ptNo & "", fromDay, toDay).Rows
                ' The procedure name is HTML-encoded, and the date is always shown as dd/MM/yyyy.
                html.Append("<div><b>" & HttpUtility.HtmlEncode(row("RRC_PROCEDURE") & "") & "</b> " & CDate(row("RRD_DATE")).ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "</div>")
                ' The report is inserted without encoding, so any markup it holds renders as HTML.
                html.Append("<div>" & row("RRC_REPORT") & "</div>")
            Next
            Return html.ToString()
        End Function
    End Class

End Namespace

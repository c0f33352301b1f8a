' Builds display strings for the treatment summary print page. One is an inline script block that
' renders a FusionCharts chart from XML into a page element. The other is a plural unit label for
' a period type.
#Region "Imports"
Imports System
Imports System.Web
Imports System.Web.UI
Imports Cylaza.Core
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.CMS.API
Imports System.Web.UI.WebControls
Imports Cylaza.Sysatro.PdfGenerator
Imports Cylaza.Web
Imports System.Xml.Serialization
Imports CylazaFx40.Sysatro.CAS.Domain.DTOs
#End Region

Partial Class EMR_TeatmentSummaryPrint
    Inherits System.Web.UI.Page

#Region "Private Methods"

#Region "Returns String Functions"
    ''' <summary>
    ''' Get the FusionCharts for a given string
    ''' </summary>
    Private Function GetChart(ByVal sChartType As String, ByVal sWidth As String, ByVal sHeight As String, ByVal sDivId As String, ByVal sXml As String) As String
        Dim sChart As String = ""
        sChart = "<script type='text/javascript'>  "
        sChart &= "FusionCharts.setCurrentRenderer('javascript');"
        ' The chart id is fixed as 'ChartId_flash', so every chart built here shares that id.
        ' Width and height pass through as strings, for example '400' and '300'.
        sChart &= "var chart = new FusionCharts('" & sChartType & "', 'ChartId_flash', '" & sWidth & "', '" & sHeight & "', '0', '1');"
        ' sXml sits inside a double-quoted JavaScript string, so it must contain no unescaped
        ' double quotes.
        sChart &= "chart.setXMLData( """ & sXml & """ );"
        sChart &= "chart.render('" & sDivId & "');"
        sChart &= "</script>"

        Return sChart

    End Function

    ''' <summary>
    ''' Maps a period type to a plural unit label, for example Week gives "Weeks" and Hourly gives
    ''' "Hours".
    ''' </summary>
    Private Function GetPeriodType(ByVal nCode As EMRItemDto.PeriodTypes) As String

        Select Case nCode
            Case EMRItemDto.PeriodTypes.Day
                Return "Days"
            Case EMRItemDto.PeriodTypes.Week
                Return "Weeks"
            Case EMRItemDto.PeriodTypes.Hourly
                Return "Hours"
            Case EMRItemDto.PeriodTypes.Month
                Return "Months"
            Case EMRItemDto.PeriodTypes.Annual
                Return "Years"
            ' Any other period type yields an empty string, so no unit text is produced rather
            ' than an error.
            Case Else
                Return ""
        End Select

    End Function

#End Region

#End Region

End Class

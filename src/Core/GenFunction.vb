Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Web.UI
Imports Npgsql

Namespace Cylaza.Sysatro.CAS.Core

    ''' <summary>Common page helpers: logging, dates, session guard, scripts, hospital header.</summary>
    Public Class GenFunction

        ''' <summary>
        ''' Appends one line to Logs\Error.log under the application root, creating the folder first
        ''' if needed; when an exception is given, its full text follows on the next lines. The
        ''' empty Catch swallows any I/O failure, so a call to log never throws into the caller's
        ''' own error handling.
        ''' </summary>
        Public Sub AddToLogFile(ByVal message As String, Optional ByVal ex As Exception = Nothing, Optional ByVal source As String = "", Optional ByVal extra As String = "")
            Try
                Dim folder As String = Path.Combine(HttpRuntime.AppDomainAppPath, "Logs")
                Directory.CreateDirectory(folder)
                ' The timestamp uses a 24-hour clock. source and extra are joined even when empty,
                ' which leaves extra spaces in the line.
                Dim text As String = Date.Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & message & " " & source & " " & extra
                If ex IsNot Nothing Then text &= Environment.NewLine & ex.ToString()
                File.AppendAllText(Path.Combine(folder, "Error.log"), text & Environment.NewLine)
            Catch
            End Try
        End Sub

        Public Function GetDateString(ByVal value As Object, ByVal format As String) As String
            ' Formatting with the invariant culture keeps separators and month names the same
            ' whatever the server's culture is.
            Return CDate(value).ToString(format, CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' A Date value passes straight through. Any other value, with Nothing becoming "", must
        ''' match the format exactly apart from surrounding whitespace. With the default
        ''' "dd/MM/yyyy", a one-digit day or month written as "7" fails. On failure TryParseExact
        ''' leaves result at Date.MinValue and the function returns False.
        ''' </summary>
        Public Function ConvertToDate(ByVal value As Object, ByRef result As Date, Optional ByVal format As String = "dd/MM/yyyy") As Boolean
            If TypeOf value Is Date Then
                result = CDate(value)
                Return True
            End If
            Return Date.TryParseExact(CStr(value & ""), format, CultureInfo.InvariantCulture, DateTimeStyles.AllowWhiteSpaces, result)
        End Function

        ''' <summary>HMAC-SHA256 of the message under the key; hex when asHex, else Base64.</summary>
        Public Function GetHMACSHA256(ByVal message As String, ByVal key As String, ByVal asHex As Boolean) As String
            ' Both the key and the message are hashed as UTF-8 bytes. The 32-byte hash comes out
            ' as 64 lowercase hex characters or 44 Base64 characters.
            Using hmac As New HMACSHA256(System.Text.Encoding.UTF8.GetBytes(key))
                Dim hash As Byte() = hmac.ComputeHash(System.Text.Encoding.UTF8.GetBytes(message))
                If Not asHex Then Return Convert.ToBase64String(hash)
                ' BitConverter writes pairs separated by dashes, such as "AB-CD"; removing the
                ' dashes and lowercasing gives "abcd".
                Return BitConverter.ToString(hash).Replace("-", "").ToLowerInvariant()
            End Using
        End Function

        ''' <summary>Sends a request without a signed-in user to the sign-in page, which returns to this one.</summary>
        Public Sub CheckSession()
            ' HttpContext.Current ties this method to a live request with session state. Appending
            ' "" lets a missing UserCode count as empty.
            Dim context As HttpContext = HttpContext.Current
            If String.IsNullOrEmpty(context.Session("UserCode") & "") Then
                ' The raw URL keeps its query string and is URL-encoded into ReturnUrl. Passing
                ' True ends the response, so code after CheckSession does not run for a request
                ' with no signed-in user.
                context.Response.Redirect(VirtualPathUtility.ToAbsolute("~/SignIn.aspx") & "?ReturnUrl=" & HttpUtility.UrlEncode(context.Request.RawUrl), True)
            End If
        End Sub

        Public Sub RunScript(ByVal page As Control, ByVal script As String, ByVal addScriptTag As Boolean)
            ' A fresh Guid key on every call means the same script registered twice runs twice
            ' instead of being merged by key.
            ScriptManager.RegisterStartupScript(page, page.GetType(), Guid.NewGuid().ToString(), script, addScriptTag)
        End Sub

        ''' <summary>Fills the hospital placeholders of a template from the hospital's row (the first one when no code is given).</summary>
        Public Sub HospitalInformation(ByRef html As String, ByVal hospitalCode As String)
            ' hospitalCode & "" turns Nothing into "", which makes the @p0 = '' test true, so the
            ' row with the lowest HO_CODE is used.
            Dim dt As DataTable = New ClassDbFunctions().GetDataTable("SELECT * FROM HOSPITAL A WHERE (@p0 = '' OR A.HO_CODE = @p0) ORDER BY A.HO_CODE LIMIT 1", hospitalCode & "")
            If dt.Rows.Count = 0 Then Exit Sub
            For Each col As DataColumn In dt.Columns
                ' Each column name is upper-cased and wrapped in brackets, so a column ho_name
                ' fills "[HO_NAME]". A NULL becomes "", and placeholders with no matching column
                ' are left as they are.
                html = html.Replace("[" & col.ColumnName.ToUpperInvariant() & "]", dt.Rows(0)(col).ToString())
            Next
        End Sub

    End Class

    ''' <summary>Database access shared by the BLLs; values always go in as parameters @p0, @p1, ...</summary>
    Public Class ClassDbFunctions

        Public Function GetDataTable(ByVal sql As String, ParamArray values() As Object) As DataTable
            ' Each call opens its own connection from the "EMR" connection string, and the Using
            ' block closes it, so no connection outlives the call.
            Using cn As New NpgsqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("EMR").ConnectionString)
                Using cmd As New NpgsqlCommand(sql, cn)
                    For i As Integer = 0 To values.Length - 1
                        ' The parameter name "p" & i pairs the i-th value with @pi in the SQL
                        ' text. Only Nothing becomes NULL; an empty string is sent as an empty
                        ' string.
                        cmd.Parameters.AddWithValue("p" & i, If(values(i), DBNull.Value))
                    Next
                    Dim dt As New DataTable
                    cn.Open()
                    Using rd As NpgsqlDataReader = cmd.ExecuteReader()
                        dt.Load(rd)
                    End Using
                    ' Columns are made writable so callers can edit any cell of the returned
                    ' table, including columns that Load marked read-only.
                    For Each col As DataColumn In dt.Columns
                        col.ReadOnly = False
                    Next
                    Return dt
                End Using
            End Using
        End Function

        ''' <summary>A DTO from the query's first row (a default one when there is none).</summary>
        Public Function GetDto(Of T As New)(ByVal sql As String, ParamArray values() As Object) As T
            ' values is handed on as the same array, so its @p numbering is unchanged.
            Dim dt As DataTable = GetDataTable(sql, values)
            ' With no row, a new T is returned, so callers get default values instead of Nothing.
            Return If(dt.Rows.Count = 0, New T, ToDto(Of T)(dt.Rows(0)))
        End Function

        ''' <summary>Fills a DTO's properties from the row's same-named columns that hold a value.</summary>
        Public Function ToDto(Of T As New)(ByVal row As DataRow) As T
            Dim dto As New T
            For Each prop As PropertyInfo In GetType(T).GetProperties()
                ' Column lookup on a DataTable ignores case, so PostgreSQL's lower-cased names
                ' such as docname still match DocName. Properties without a matching column, or
                ' whose value is NULL, keep their defaults.
                If row.Table.Columns.Contains(prop.Name) AndAlso Not IsDBNull(row(prop.Name)) Then
                    ' Convert.ChangeType converts the column value to the property's type, for
                    ' example numeric to Long or text to String. A value that cannot convert
                    ' throws, and the whole conversion fails.
                    prop.SetValue(dto, Convert.ChangeType(row(prop.Name), prop.PropertyType))
                End If
            Next
            Return dto
        End Function

        Public Function ConvertToDate(ByVal value As Object, ByRef result As Date, Optional ByVal format As String = "dd/MM/yyyy") As Boolean
            ' Delegates to GenFunction so that data-layer callers parse dates by the same rules as
            ' pages do.
            Return New GenFunction().ConvertToDate(value, result, format)
        End Function

        Public Function GetDateString(ByVal value As Object, ByVal format As String) As String
            Return New GenFunction().GetDateString(value, format)
        End Function

    End Class

    ''' <summary>Conditions that a BLL's Retrieve turns into its WHERE clause.</summary>
    Public Class Criteria
        ''' <summary>
        ''' Each item is a four-element array of field, operator, value and conjunction. ReadOnly
        ''' only stops the list from being replaced; items can still be added or cleared.
        ''' </summary>
        Public ReadOnly Items As New List(Of String())

        Public Sub Clear()
            Items.Clear()
        End Sub

        ''' <summary>
        ''' DoctorBLL.Retrieve reads only the first three elements and joins every item with AND.
        ''' </summary>
        Public Sub Add(ByVal field As String, ByVal op As String, ByVal value As String, ByVal conjunction As String)
            Items.Add(New String() {field, op, value, conjunction})
        End Sub
    End Class

End Namespace

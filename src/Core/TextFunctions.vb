Imports System.Text

Namespace Cylaza.Sysatro.CAS.Core

    Public Module TextFunctions

        ''' <summary>The plain text of an RTF document: control words and destination groups dropped, paragraphs kept as line breaks.</summary>
        Public Function ConvertRtfToText(ByVal rtf As String, ByVal keepParagraphs As Boolean, ByVal keepTabs As Boolean) As String
            ' Text that does not begin with "{\rtf", after any leading whitespace, is returned
            ' unchanged, so plain notes pass through as they are.
            If Not rtf.TrimStart().StartsWith("{\rtf") Then Return rtf
            Dim text As New StringBuilder
            ' The stack saves the skipping state at each "{" and restores it at the matching "}".
            ' In "{\fonttbl{...}}Hi", fonttbl starts skipping, the inner group inherits it, and
            ' the outer "}" restores the earlier state so "Hi" is kept.
            Dim skipDepth As New Stack(Of Boolean)
            Dim skipping As Boolean = False
            Dim i As Integer = 0
            While i < rtf.Length
                Dim c As Char = rtf(i)
                If c = "{"c Then
                    skipDepth.Push(skipping)
                    ' "{\*" opens an ignorable destination, so the whole group is skipped.
                    If i + 2 < rtf.Length AndAlso rtf.Substring(i + 1, 2) = "\*" Then skipping = True
                    i += 1
                ElseIf c = "}"c Then
                    ' A "}" with nothing on the stack is dropped and leaves the skipping state
                    ' alone.
                    If skipDepth.Count > 0 Then skipping = skipDepth.Pop()
                    i += 1
                ElseIf c = "\"c AndAlso i + 1 < rtf.Length Then
                    Dim nxt As Char = rtf(i + 1)
                    If nxt = "\"c OrElse nxt = "{"c OrElse nxt = "}"c Then
                        If Not skipping Then text.Append(nxt)
                        i += 2
                    ElseIf nxt = "'"c AndAlso i + 3 < rtf.Length Then
                        ' \'hh takes two hex digits as the character code; for example, \'e9 gives
                        ' U+00E9.
                        If Not skipping Then text.Append(ChrW(Convert.ToInt32(rtf.Substring(i + 2, 2), 16)))
                        i += 4
                    ElseIf Char.IsLetter(nxt) Then
                        Dim j As Integer = i + 1
                        While j < rtf.Length AndAlso Char.IsLetter(rtf(j))
                            j += 1
                        End While
                        Dim word As String = rtf.Substring(i + 1, j - i - 1)
                        Dim k As Integer = j
                        ' A control word's parameter is an optional minus sign followed by digits,
                        ' and one following space is consumed as its delimiter.
                        If k < rtf.Length AndAlso rtf(k) = "-"c Then k += 1
                        While k < rtf.Length AndAlso Char.IsDigit(rtf(k))
                            k += 1
                        End While
                        Dim param As String = rtf.Substring(j, k - j)
                        If k < rtf.Length AndAlso rtf(k) = " "c Then k += 1
                        Select Case word
                            Case "fonttbl", "colortbl", "stylesheet", "info", "pict", "header", "footer"
                                skipping = True
                            Case "par", "line"
                                If Not skipping AndAlso keepParagraphs Then text.Append(vbCrLf)
                            Case "tab"
                                If Not skipping Then text.Append(If(keepTabs, vbTab, " "))
                            Case "u"
                                If Not skipping Then text.Append(ChrW(CInt(param) And &HFFFF))
                                If k < rtf.Length AndAlso rtf(k) <> "\"c Then k += 1
                        End Select
                        i = k
                    Else
                        ' Any other control symbol, such as "\~", is dropped along with its
                        ' backslash.
                        i += 2
                    End If
                ElseIf c = vbCr OrElse c = vbLf Then
                    ' Raw line breaks in RTF source are formatting only; paragraphs come from \par
                    ' and \line.
                    i += 1
                Else
                    If Not skipping Then text.Append(c)
                    i += 1
                End If
            End While
            Return text.ToString().Trim()
        End Function

        Public Function NL2BR(ByVal text As String) As String
            ' CRLF is replaced first so the pair becomes one <br/> rather than two, and then lone
            ' LF and CR are replaced.
            Return text.Replace(vbCrLf, "<br/>").Replace(vbLf, "<br/>").Replace(vbCr, "<br/>")
        End Function

    End Module

End Namespace

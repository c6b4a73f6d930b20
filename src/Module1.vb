''' <summary>
''' Provides string helpers, a line-ending converter, simple tag extraction, a directory stack and
''' C-style number formatting. Several text helpers take the string ByRef and cut off what they
''' consumed, so a caller can read successive fields from one buffer by calling them repeatedly.
''' Most searches work recursively, handling the first match and then calling themselves on the
''' remainder. The directorystack field is shared between pushdir and popdir, which must be called
''' in matched pairs. InsertEnvironmentVariable builds on StringBounded and StringReplace, and
''' CFormatting and sprintf both choose a conversion by finding the earliest format letter after a
''' percent sign.
''' </summary>
Module Module1
    ''' <summary>
    ''' Saved current-directory paths in push order, with the most recent last; it starts empty so
    ''' the first pushdir sees a length of 0.
    ''' </summary>
    Private directorystack As String() = {}
    ''' <summary>
    ''' Collects the first n ASCII letters of s, skipping any other characters and keeping their
    ''' case, so s = "a1-bC" with n = 2 gives "ab".
    ''' </summary>
    Function StringFirstLetters(ByRef s As String, ByRef n As Integer) As String
        Dim i As Integer = 0 'index
        Dim v As String = ""

        Do
            ' The letter is lower-cased only for the range test, so both cases count while the
            ' appended character keeps its original case.
            Do While Not (Asc(s.Substring(i, 1).ToLower) >= Asc("a") And Asc(s.Substring(i, 1).ToLower) <= Asc("z"))
                i = i + 1
            Loop
            v = v & s.Substring(i, 1)
            i = i + 1
        Loop While Not Len(v) = n

        StringFirstLetters = v
    End Function

    ''' <summary>
    ''' Replaces every occurrence of u by recursing on the text after each match, so inserted text
    ''' is never rescanned: "aXbX" with u = "X", v = "XX" gives "a" &amp; "XX" &amp; "bXX" =
    ''' "aXXbXX".
    ''' </summary>
    Function StringReplace(ByRef s As String, ByRef u As String, ByRef v As String) As String
        If s.IndexOf(u) >= 0 Then
            StringReplace = Left(s, s.IndexOf(u)) & v & StringReplace(s.Substring(s.IndexOf(u) + Len(u)), u, v)
        Else
            StringReplace = s
        End If
    End Function

    ''' <summary>
    ''' Cuts the first n characters off l and returns them trimmed, for fixed-width fields; l = "ab
    ''' cd", n = 4 returns "ab" and leaves l = "cd". If l has n characters or fewer, all of it is
    ''' returned and l becomes empty.
    ''' </summary>
    Function StringTake(ByRef l As String, ByRef n As Integer) As String
        Dim s As String
        If l.Length > n Then
            s = l.Substring(0, n).Trim
            l = l.Substring(n)
        Else
            s = l.Trim
            l = ""
        End If
        StringTake = s
    End Function

    ''' <summary>
    ''' Title-cases each word, where words end at a space, period, comma or underscore and the
    ''' separators are kept. "hello world": the first separator is at 5, giving "H" &amp; "ello "
    ''' &amp; adjustcase("world") = "Hello World".
    ''' </summary>
    Function adjustcase(ByRef a As String) As String
        ' l starts at the last index and is lowered to the position of the earliest separator
        ' found.
        Dim l As Integer = a.Length - 1
        If l > 0 Then
            Dim s As Integer = a.IndexOf(" ")
            Dim p As Integer = a.IndexOf(".")
            Dim c As Integer = a.IndexOf(",")
            Dim u As Integer = a.IndexOf("_")

            If s >= 0 Then
                l = Math.Min(l, s)
            End If
            If p >= 0 Then
                l = Math.Min(l, p)
            End If
            If c >= 0 Then
                l = Math.Min(l, c)
            End If
            If u >= 0 Then
                l = Math.Min(l, u)
            End If

            ' No separator before the final character, so the remainder is treated as one word.
            If l < 0 Or l = (a.Length - 1) Then
                If a.Length > 1 Then
                    adjustcase = a.Substring(0, 1).ToUpper & a.Substring(1).ToLower
                Else
                    adjustcase = a.ToUpper
                End If
            Else
                ' A leading separator is copied as it is and the rest is processed recursively.
                If l = 0 Then
                    adjustcase = a.Substring(0, 1) & adjustcase(a.Substring(1))
                Else
                    ' Substring(1, l) spans the word's remaining letters plus the separator at
                    ' index l, which is why separators survive into the result.
                    adjustcase = a.Substring(0, 1).ToUpper & a.Substring(1, l).ToLower & adjustcase(a.Substring(l + 1))
                End If
            End If
        Else
            ' Empty and one-character strings are only upper-cased.
            adjustcase = a.ToUpper
        End If
    End Function

    ''' <summary>
    ''' Deletes every occurrence of ch by recursing past each match; "a,b," with "," gives "a" &amp;
    ''' removechars("b,") = "ab", the trailing match being dropped by the last-index branch.
    ''' </summary>
    Function removechars(ByRef s As String, ByRef ch As String) As String
        Dim i As Short = s.IndexOf(ch)

        If i < 0 Then
            removechars = s
        ElseIf i = s.Length - 1 Then
            removechars = s.Substring(0, i)
        Else
            removechars = s.Substring(0, i) & removechars(s.Substring(i + 1), ch)
        End If
    End Function

    ''' <summary>
    ''' Keeps the part before the first period and case-adjusts it, so "report.TXT" gives "Report";
    ''' a name with no period comes back unchanged and not case-adjusted.
    ''' </summary>
    Function noperiod(ByRef s As String) As String
        Dim p As Integer = s.IndexOf(".")

        If p >= 0 Then
            noperiod = adjustcase(s.Substring(0, p))
        Else
            noperiod = s
        End If
    End Function

    ''' <summary>
    ''' Returns the text after the last slash by stripping up to each slash in turn: "a/b/c" gives
    ''' "c", and "a/b/" gives "".
    ''' </summary>
    Function LastSlash(ByRef s As String) As String
        If s.IndexOf("/") >= 0 Then
            If s.Length > s.IndexOf("/") Then
                LastSlash = LastSlash(s.Substring(s.IndexOf("/") + 1))
            Else
                LastSlash = ""
            End If
        Else
            LastSlash = s
        End If
    End Function

    ''' <summary>
    ''' Rewrites filename so every line ending is CR LF, copying byte by byte through "cx.txt" in
    ''' the current directory and then swapping it in. A lone LF gains a CR before it, a lone CR
    ''' gains an LF after it, and existing CR LF pairs are left as they are; cc holds the previous
    ''' byte.
    ''' </summary>
    Sub U2D(ByRef filename As String)
        Dim fnum1 As Integer = FreeFile()
        Dim fnum2 As Integer

        FileOpen(fnum1, filename, OpenMode.Binary)

        fnum2 = FreeFile()
        FileOpen(fnum2, "cx.txt", OpenMode.Binary)

        Dim n As Integer = LOF(fnum1)
        Dim i As Integer
        Dim c As Byte = 13
        Dim l As Byte = 10
        Dim cc As Byte

        For i = 1 To n
            Dim a As Byte

            FileGet(fnum1, a)

            ' An LF not preceded by CR gets a CR written first.
            If a = l And Not cc = c Then
                FilePut(fnum2, c)
            End If

            ' The previous byte was a CR that is not followed by LF, so the missing LF goes out
            ' before the current byte.
            If cc = c And Not a = l Then
                FilePut(fnum2, l)
            End If

            FilePut(fnum2, a)

            cc = a
        Next
        ' A CR as the very last byte still needs its LF.
        If cc = c Then FilePut(fnum2, l)

        FileClose(fnum1, fnum2)
        My.Computer.FileSystem.DeleteFile(filename)
        My.Computer.FileSystem.MoveFile("cx.txt", filename)
    End Sub

    ''' <summary>
    ''' Returns the trimmed text between the first &lt;tag&gt; and the first &lt;/tag&gt;, with no
    ''' support for attributes or nesting. With discard, s is cut to what follows the closing tag so
    ''' repeated calls read consecutive elements. A missing opening tag gives "" (and empties s when
    ''' discarding), while an opening tag with no closing tag throws.
    ''' </summary>
    Function XMLTag(ByRef s As String, ByVal tag As String, Optional ByVal discard As Boolean = True) As String
        Dim i As Integer
        If s.IndexOf("<" & tag & ">") >= 0 Then
            i = s.IndexOf("<" & tag & ">")
            If i < 0 Then Throw New ArgumentException("StringFunctions.XMLTag - start tag not found: " & tag)
            i = i + ("<" & tag & ">").Length
            Dim j As Integer = s.IndexOf("</" & tag & ">")
            If j < 0 Then Throw New ArgumentException("StringFunctions.XMLTag - end tag not found: " & tag)
            XMLTag = s.Substring(i, j - i).Trim
            If discard Then s = s.Substring(j + ("</" & tag & ">").Length)
        Else
            XMLTag = ""
            If discard Then s = ""
        End If

        XMLTag = XMLTag.Replace("\\", "\").Replace("\n", vbLf) ' backslashes get escaped by the xml serialiser; newlines ditto
    End Function

    ''' <summary>
    ''' Wraps s in &lt;tag&gt;...&lt;/tag&gt; without escaping, the counterpart of XMLTag for plain
    ''' content.
    ''' </summary>
    Function XMLEnclose(ByRef s As String, ByRef tag As String) As String
        Dim t As String = "<" & tag & ">" & s & "</" & tag & ">"
        Return t
    End Function

    ''' <summary>
    ''' Returns the text between the first occurrence of after and the next occurrence of before; an
    ''' empty after starts at the beginning and an empty before runs to the end. It returns "" for
    ''' an empty s or a missing after, and throws if before is missing. s = "x=[1][2]" with "[" and
    ''' "]" returns "1" and leaves s = "[2]".
    ''' </summary>
    Function StringBounded(ByRef s As String, ByVal after As String, ByVal before As String, Optional ByVal discard As Boolean = True) As String

        If IsNothing(s) OrElse s = "" Then Return ""
        Dim u As String = s

        If Not after = "" Then
            If u.Contains(after) Then
                u = u.Substring(u.IndexOf(after) + after.Length)
            Else
                Return ""
            End If
        End If

        If Not before = "" Then
            If u.Contains(before) Then
                StringBounded = u.Substring(0, u.IndexOf(before))
                u = u.Substring(u.IndexOf(before) + before.Length)
            Else
                Throw New ApplicationException("StringBounded -- end string was not found in the page after the start string: " & before)
            End If
        Else
            StringBounded = u
        End If
        ' When before is empty, u still holds everything after after, so that is what s keeps.
        If discard Then s = u
    End Function

    ''' <summary>
    ''' Formats i(0) into a template of the form prefix%1"fmt"suffix, using the quoted text as a
    ''' .NET numeric format and dropping any "?from:to" part: "img%1""000"".png?1:5" with 7 gives
    ''' "img" &amp; "007" &amp; ".png". Only the first value is used.
    ''' </summary>
    Function StringTemplate(ByVal temp As String, ParamArray i As Integer()) As String
        Dim temparray As String() = temp.Split({"%1""".ToString}, StringSplitOptions.None)
        Dim temparray2 As String() = temparray(1).Split(""""c)
        Return temparray(0) & i(0).ToString(temparray2(0).ToString) & temparray2(1).Split("?"c)(0).ToString
    End Function

    ''' <summary>
    ''' Reads the "?from:to" suffix of a template. For example, "x?1:5" gives {1, 5}. With no "?" or
    ''' no ":" it returns an empty array, and Val turns non-numeric limits into 0.
    ''' </summary>
    Function StringIterationLimits(ByVal temp As String) As Integer()
        Dim templimitstring As String() = temp.Split("?"c)
        If templimitstring.GetLength(0) > 1 Then
            templimitstring = templimitstring(1).Split(":"c)
            If templimitstring.GetLength(0) > 1 Then
                ' Only the first two colon-separated parts are read, so "?1:5:9" still gives {1,
                ' 5}.
                Return {CInt(Val(templimitstring(0))), CInt(Val(templimitstring(1)))}
            End If
            Return {}
        End If
        Return {}
    End Function

    ''' <summary>
    ''' Expands a %name% token from the environment, replacing every occurrence of that same token;
    ''' any other tokens are left as they are.
    ''' </summary>
    Function InsertEnvironmentVariable(ByVal s As String) As String
        Dim v As String
        ' IndexOf equals LastIndexOf when there is no percent sign (both -1) or exactly one, so
        ' there is no token to expand.
        If s.IndexOf("%") = s.LastIndexOf("%") Then Return s
        v = StringBounded(s, "%", "%", False)
        ' "%%" yields an empty name, and s is returned unchanged.
        If v <> "" Then
            Return StringReplace(s, "%" & v & "%", Environ(v))
        Else
            Return s
        End If
    End Function

    Sub pushdir(ByVal dir As String) 'remember the current directory and change it if required
        Dim i As Integer = directorystack.GetLength(0)
        ' ReDim Preserve to index i grows the array by one, and the saved directory goes into the
        ' new top slot.
        ReDim Preserve directorystack(i)
        directorystack(i) = My.Computer.FileSystem.CurrentDirectory
        ' A null dir only records the current directory; otherwise the path may contain a %name%
        ' token.
        If Not IsNothing(dir) Then My.Computer.FileSystem.CurrentDirectory = InsertEnvironmentVariable(dir)
    End Sub

    Sub popdir() 'return to a previously stacked directory
        Dim i As Integer = directorystack.GetLength(0)
        ' Restores the most recently pushed directory, which needs at least one earlier pushdir so
        ' that index i - 1 exists; the top entry is then removed.
        If Not IsNothing(directorystack(i - 1)) Then My.Computer.FileSystem.CurrentDirectory = directorystack(i - 1)
        If i = 1 Then
            directorystack = {}
        Else
            ReDim Preserve directorystack(i - 2)
        End If
    End Sub

    ''' <summary>
    ''' Replaces one %[width]d or %[width]x/h specifier in s with val, left-padded with padchar to
    ''' width. "frame%4d.png" with 7: the letter is at offset 2, the width is "4", so the result is
    ''' "frame" &amp; "0007" &amp; ".png".
    ''' </summary>
    Function CFormatting(ByVal s As String, ByVal val As Integer, Optional ByVal padchar As Char = "0"c) As String
        Dim percent As Integer = s.IndexOf("%"c)
        If percent >= 0 Then
            Dim u As String = s.Substring(percent)
            Dim p As Integer() = {u.IndexOf("d"c), u.IndexOf("h"c), u.IndexOf("x"c), u.IndexOf("o"c)}
            Dim i As Integer = 1000000
            Dim j As Integer = -1
            For k As Integer = 0 To p.Length - 1
                ' p(k) > 0 skips offset 0, the percent sign itself, and keeps the earliest letter
                ' among d, h, x and o.
                If p(k) > 0 AndAlso i > p(k) Then
                    j = k
                    i = p(k)
                End If
            Next
            ' No letter follows the percent sign, so s is returned unformatted.
            If j < 0 Then Return s
            Dim form As String = u.Substring(i, 1)
            Dim a As String = s.Substring(0, percent)
            Dim v As String
            Try
                v = s.Substring(percent + i + 1)
            Catch ex As ArgumentOutOfRangeException
                v = ""
            End Try
            Dim res As String
            Select Case form
                Case "d"
                    res = val.ToString
                Case "h", "x"
                    ' Format with "x" gives lowercase hexadecimal for both h and x.
                    res = Format(val, "x")
                Case Else
                    Throw New ArgumentException("Scripting.CFormatting - invalid or no formatting character: " & form)
            End Select
            ' i = 1 means the letter sits right after the percent sign with no width; otherwise
            ' the digits between them set the padded width.
            If i <> 1 Then
                Dim len As Integer = CInt(u.Substring(1, p(j) - 1))
                res = res.PadLeft(len, padchar)
            End If
            Return a & res & v
        Else
            Return s
        End If
    End Function

    Function sprintf(ByVal formatstring As String, ByVal ParamArray values() As Object) As String
        ' mimics C printf() function for dotnet framework..,

        '    Format Specifiers          Conversion
        '    -----------------          ----------
        '    d, i  Signed Long Decimal
        '    h, x  Signed Long Hex.     lower case
        '    H, X  Signed Long Hex.     upper case
        '    o     Signed Long Oct.
        '    s     String
        '    f     Fixed point          "%.Nf" sets the places
        ' Special Chars = "\a", "\b", "\f", "\n", "\c", "\t", "\v", "\p" (all *lower case*)
        Dim templateparts() As String
        Dim tmpstr As String
        Dim resultstring As String
        Dim intcnter As Integer
        ' Each piece after the first starts with one specifier, optionally preceded by flags,
        ' width and places, followed by literal text.
        templateparts = formatstring.Split("%"c)
        If templateparts.Length < 2 Then
            ' With no percent sign the format is returned as it is, and escapes are not processed.
            sprintf = formatstring
            Return sprintf
        End If

        ' Don't lose the beginning part of the phrase..,
        resultstring = templateparts(0)
        ' Runs over the smaller of the piece count and the value count: "a%d b%d" with one value
        ' gives pieces "a", "d b", "d", and only "d b" is processed, so the last specifier is
        ' dropped.
        For intcnter = 1 To Math.Min(templateparts.Length, UBound(values) + 2) - 1
            tmpstr = templateparts(intcnter)
            ' Whichever formatter letter comes earliest in the piece wins, and everything before
            ' it counts as flags, width and precision.
            Static Dim formatters As Char() = {"d"c, "i"c, "h"c, "x"c, "H"c, "X"c, "o"c, "s"c, "f"c}
            Dim pc_posn As Integer = 1000000
            Dim pc_ord As Integer = -1
            For i As Integer = 0 To formatters.Length - 1
                Dim ppos As Integer = tmpstr.IndexOf(formatters(i))
                If ppos >= 0 AndAlso pc_posn > ppos Then
                    pc_ord = i
                    pc_posn = ppos
                End If
            Next
            ' A piece with no formatter letter makes the whole call return the raw format string.
            If pc_ord < 0 Then Return formatstring 'no recognised formatter
            Dim formatter As Char = formatters(pc_ord)

            ' replacements for the fields in the template
            Dim leftjustify As Boolean = True
            Dim positive As Boolean = False 'force sign for numbers
            Dim slen As Integer = 1 'minimum string length
            Dim padchar As Char = " "c  ' <- default pad char.
            Dim places As Integer = -1 'places following "." (for floating point only)
            Dim trailingtext As String

            Dim args As String = Nothing
            Dim leadintext As String

            If pc_posn > 0 Then
                args = tmpstr.Substring(0, pc_posn)
                positive = args.Contains("+")
                leftjustify = Not args.Contains("-")

                ' Stripping the flags leaves width[.places]: "+08.2" gives positive, zero padding,
                ' slen = Int(8.2) = 8, reduced to 7 for the sign, and places = 2.
                Dim cleanstr As String = args.Replace("+", "").Replace("-", "").Replace(" ", "").Replace("#", "")
                If cleanstr.StartsWith("0") Then
                    padchar = "0"c
                End If
                If cleanstr <> "" Then slen = Int(CDbl(cleanstr))
                ' Zero padding leaves one column for the sign that is prepended later.
                If positive AndAlso padchar = "0"c Then slen = slen - 1
                If cleanstr.Contains(".") Then
                    places = CInt(cleanstr.Substring(cleanstr.IndexOf("."c) + 1))
                End If
            End If

            ' Everything after the formatter letter is copied literally.
            trailingtext = tmpstr.Substring(pc_posn + 1)
            leadintext = ""
            Dim zflag As String = ""

            Select Case formatter
                Case "d"c, "i"c 'integers
                    ' Only the magnitude is formatted here; the sign is added later from the
                    ' original value.
                    leadintext = Math.Abs(CLng(values(intcnter - 1))).ToString
                Case "H"c, "X"c, "h"c, "x"c
                    leadintext = Hex(CLng(values(intcnter - 1)))
                    If (formatter = "x"c OrElse formatter = "h"c) Then leadintext = leadintext.ToLower
                    ' A '#' flag adds "0x" for x/X or "&h" for h/H, which is prepended after zero
                    ' padding and so is not counted in the width.
                    If args IsNot Nothing AndAlso args.Contains("#") Then
                        Select Case formatter
                            Case "X"c, "x"c
                                zflag = "0x"
                            Case "H"c, "h"c
                                zflag = "&h"
                        End Select
                    End If
                Case "o"c
                    leadintext = Oct(CInt(values(intcnter - 1)))
                Case "s"c 'string
                    ' simple case!!
                    leadintext = CStr(values(intcnter - 1))
                Case "f"c
                    If args Is Nothing Then
                        leadintext = Math.Abs(CDbl(values(intcnter - 1))).ToString("0.000000")
                    Else
                        ' The places count becomes a .NET pattern of zeros, so places = 2 gives
                        ' "0.00" and 3.14159 becomes "3.14".
                        Dim f As String = If(places < 0, "0.000000", "0.")
                        If places > 0 Then
                            f &= Space(places).Replace(" "c, "0"c)
                        End If
                        ' round to specified places
                        leadintext = Math.Abs(CDbl(values(intcnter - 1))).ToString(f)
                    End If
            End Select

            ' Zero padding happens before the sign is added, so "%05d" with -42 pads "42" to
            ' "00042" and then gives "-00042".
            If padchar = "0"c Then
                leadintext = leadintext.PadLeft(slen, padchar)
            End If
            leadintext = zflag & leadintext

            ' Apply Sign (but not if the value type is String!!)
            If (pc_posn > 0 OrElse formatter <> "s"c) AndAlso (values(intcnter - 1).GetType.Name <> "String") Then
                If values(intcnter - 1) < 0 Then
                    leadintext = "-" & leadintext
                ElseIf positive AndAlso (CDbl(values(intcnter - 1)) >= 0) Then
                    leadintext = "+" & leadintext
                End If
            End If

            ' Apply Text Left / Right Justify (but not if padchar = zero)
            If padchar <> "0"c Then
                ' Without a '-' flag the text is padded on the left, so it is right-aligned; with
                ' '-' it is padded on the right.
                If leftjustify Then
                    leadintext = leadintext.PadLeft(slen)
                Else
                    leadintext = leadintext.PadRight(slen)
                End If
            End If

            resultstring = resultstring & leadintext & trailingtext
        Next

        ' Escapes are replaced after substitution, so they also act on substituted string values;
        ' "\p" gives a literal percent sign, which the template cannot hold directly because it is
        ' split on '%'.
        Static Dim replacees As String() = {"\a", "\b", "\f", "\n", "\c", "\t", "\v", "\p"}
        Static Dim replacers As String() = {Chr(7), Chr(8), Chr(12), vbCrLf, Chr(13), Chr(9), Chr(11), Chr(37)}
        ' Escape replacement - 
        For i As Integer = 0 To replacees.Length - 1
            If resultstring.Contains(replacees(i)) Then
                resultstring = resultstring.Replace(replacees(i), replacers(i))
            End If
        Next
        sprintf = resultstring

    End Function

    Public Sub printf(ByVal formatstring As String, ByVal ParamArray data() As Object)
        ' do nothing
    End Sub

End Module

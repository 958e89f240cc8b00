' Replaces placeholder tokens in template text with a user's out-of-office dates and with month
' names. One method finds oofformat tokens (from, to, at, back), reads the date format written in
' parentheses after each, and puts in the matching user value formatted with it, whether the token
' is written with "@@" or "##". Two other methods turn FuncMonthEN and FuncMonthDE tokens into
' English or German month names, taken either from a supplied date string or from a literal month
' number. Each method loops until no matching token remains or 100 passes have run, and returns
' the rewritten string.
Partial Public Class clsReplacement
    ''' <summary>
    ''' Each pass handles the first occurrence of each of the four token kinds, but Replace swaps
    ''' every copy of that exact token text. A second token of the same kind with a different
    ''' format, such as oofformatfrom(yyyy), is therefore left for a later pass.
    ''' </summary>
    Private Function ReplaceFormattedTXTVariables(ByVal _user As User, ByVal g As String) As String
        ' So ersetzen wir die Benutzereinstellungen:
        ' @@OfficeName(MM/dd/yyyy) // ##OfficeName(MM/dd/yyyy)
        ' oofformat
        Dim x As Integer = 0
        ' The loop ends once "oofformat" no longer appears or after 100 passes. The counter stops
        ' text whose tokens are never consumed from looping forever, for example a token with an
        ' unknown suffix or one that starts before index 2.
        While True
            If g.IndexOf("oofformat") = -1 Or x = 100 Then
                Return g
            Else
                x += 1
                Try
                    Dim dateformat As String = cSettings.DateFormatString
                    If String.IsNullOrEmpty(dateformat) Then
                        dateformat = "dd.MM.yyyy"
                    End If

                    ' The test is "> 1", not "> -1", so this branch runs only when the token
                    ' starts at index 2 or later, for example after a two-character "@@" or "##"
                    ' prefix.
                    If g.IndexOf("oofformatfrom") > 1 Then
                        Dim start As Integer = g.IndexOf("oofformatfrom")
                        ' The length runs to the first ")" after the token. If none follows,
                        ' IndexOf gives -1, the length turns negative, and Substring throws into
                        ' the outer handler.
                        Dim length As Integer = g.IndexOf(")", start) - start + 1
                        Dim variable As String = g.Substring(start, length)
                        start = variable.IndexOf("(") + 1
                        length = variable.IndexOf(")") - start
                        ' Worked example: the variable "oofformatfrom(dd.MM.yyyy)" has "(" at 13,
                        ' so start is 14. The ")" is at 24, so the length is 10 and dateformat
                        ' becomes "dd.MM.yyyy". This format replaces the settings value for this
                        ' token.
                        dateformat = variable.Substring(start, length)
                        ' Wenn die Variable leer ist, schreib Umbruch in Datei
                        If _user.oofFrom = "" Then
                            ' The form with a trailing space is removed first, so the space after
                            ' an empty "@@" token disappears with it. The "##" form is passed to
                            ' ReplaceInTXT before the general replacements below run.
                            g = Replace(g, "@@" & variable & " ", _user.oofFrom)
                            g = ReplaceInTXT(g, "##" & variable)
                        End If

                        Try
                            If String.IsNullOrEmpty(_user.oofFrom) Then
                                g = Replace(g, "@@" & variable, _user.oofFrom)
                            Else
                                ' CDate parses the stored string with the current culture, and
                                ' Format applies the format taken from the token. If either one
                                ' throws, the catch writes the raw stored value in place of the
                                ' formatted date.
                                g = Replace(g, "@@" & variable, Format(CDate(_user.oofFrom), dateformat))
                            End If
                        Catch ex As Exception
                            TraceUtils.WriteLine("ERROR Replace Date ooffrom in ReplaceFormattedVariables" & ex.Message)
                            g = Replace(g, "@@" & variable, _user.oofFrom)
                        End Try

                        Try
                            If String.IsNullOrEmpty(_user.oofFrom) Then
                                g = Replace(g, "##" & variable, _user.oofFrom)
                            Else
                                ' The "##" form is handled on its own, so an error while
                                ' formatting the "@@" form does not stop this replacement.
                                g = Replace(g, "##" & variable, Format(CDate(_user.oofFrom), dateformat))
                            End If
                        Catch ex As Exception
                            TraceUtils.WriteLine("ERROR Replace Date ooffrom in ReplaceFormattedVariables" & ex.Message)
                            g = Replace(g, "##" & variable, _user.oofFrom)
                        End Try
                    End If

                    ' Same steps as the from branch, using the oofTo value. Because it tests the
                    ' already rewritten g, it still finds its token after the earlier
                    ' replacements.
                    If g.IndexOf("oofformatto") > 1 Then
                        Dim start As Integer = g.IndexOf("oofformatto")
                        Dim length As Integer = g.IndexOf(")", start) - start + 1
                        Dim variable As String = g.Substring(start, length)
                        start = variable.IndexOf("(") + 1
                        length = variable.IndexOf(")") - start
                        dateformat = variable.Substring(start, length)
                        ' Wenn die Variable leer ist, schreib Umbruch in Datei
                        If _user.oofTo = "" Then
                            g = Replace(g, "@@" & variable & " ", _user.oofTo)
                            g = ReplaceInTXT(g, "##" & variable)
                        End If

                        Try
                            If String.IsNullOrEmpty(_user.oofTo) Then
                                g = Replace(g, "@@" & variable, _user.oofTo)
                            Else
                                g = Replace(g, "@@" & variable, Format(CDate(_user.oofTo), dateformat))
                            End If
                        Catch ex As Exception
                            TraceUtils.WriteLine("ERROR Replace Date oofto in ReplaceFormattedVariables" & ex.Message)
                            g = Replace(g, "@@" & variable, _user.oofTo)
                        End Try

                        Try
                            If String.IsNullOrEmpty(_user.oofTo) Then
                                g = Replace(g, "##" & variable, _user.oofTo)
                            Else
                                g = Replace(g, "##" & variable, Format(CDate(_user.oofTo), dateformat))
                            End If
                        Catch ex As Exception
                            TraceUtils.WriteLine("ERROR Replace Date oofto in ReplaceFormattedVariables" & ex.Message)
                            g = Replace(g, "##" & variable, _user.oofTo)
                        End Try
                    End If

                    ' Same steps for the oofAt value. "oofformatat" does not contain
                    ' "oofformatfrom" or "oofformatto", so each branch finds only its own tokens.
                    If g.IndexOf("oofformatat") > 1 Then
                        Dim start As Integer = g.IndexOf("oofformatat")
                        Dim length As Integer = g.IndexOf(")", start) - start + 1
                        Dim variable As String = g.Substring(start, length)
                        start = variable.IndexOf("(") + 1
                        length = variable.IndexOf(")") - start
                        dateformat = variable.Substring(start, length)
                        ' Wenn die Variable leer ist, schreib Umbruch in Datei
                        If _user.oofAt = "" Then
                            g = Replace(g, "@@" & variable & " ", _user.oofAt)
                            g = ReplaceInTXT(g, "##" & variable)
                        End If

                        Try
                            If String.IsNullOrEmpty(_user.oofAt) Then
                                g = Replace(g, "@@" & variable, _user.oofAt)
                            Else
                                g = Replace(g, "@@" & variable, Format(CDate(_user.oofAt), dateformat))
                            End If
                        Catch ex As Exception
                            TraceUtils.WriteLine("ERROR Replace Date oofat in ReplaceFormattedVariables" & ex.Message)
                            g = Replace(g, "@@" & variable, _user.oofAt)
                        End Try

                        Try
                            If String.IsNullOrEmpty(_user.oofAt) Then
                                g = Replace(g, "##" & variable, _user.oofAt)
                            Else
                                g = Replace(g, "##" & variable, Format(CDate(_user.oofAt), dateformat))
                            End If
                        Catch ex As Exception
                            TraceUtils.WriteLine("ERROR Replace Date oofat in ReplaceFormattedVariables" & ex.Message)
                            g = Replace(g, "##" & variable, _user.oofAt)
                        End Try

                    End If

                    ' Same steps for the oofBack value. This is the last branch of the pass;
                    ' anything it leaves is checked again by the loop guard.
                    If g.IndexOf("oofformatback") > 1 Then
                        Dim start As Integer = g.IndexOf("oofformatback")
                        Dim length As Integer = g.IndexOf(")", start) - start + 1
                        Dim variable As String = g.Substring(start, length)
                        start = variable.IndexOf("(") + 1
                        length = variable.IndexOf(")") - start
                        dateformat = variable.Substring(start, length)
                        ' Wenn die Variable leer ist, schreib Umbruch in Datei
                        If _user.oofBack = "" Then
                            g = Replace(g, "@@" & variable & " ", _user.oofBack)
                            g = ReplaceInTXT(g, "##" & variable)
                        End If
                        Try
                            If String.IsNullOrEmpty(_user.oofBack) Then
                                g = Replace(g, "@@" & variable, _user.oofBack)
                            Else
                                g = Replace(g, "@@" & variable, Format(CDate(_user.oofBack), dateformat))
                            End If
                        Catch ex As Exception
                            TraceUtils.WriteLine("ERROR Replace Date oofback in ReplaceFormattedVariables" & ex.Message)
                            g = Replace(g, "@@" & variable, _user.oofBack)
                        End Try

                        Try
                            If String.IsNullOrEmpty(_user.oofBack) Then
                                g = Replace(g, "##" & variable, _user.oofBack)
                            Else
                                g = Replace(g, "##" & variable, Format(CDate(_user.oofBack), dateformat))
                            End If
                        Catch ex As Exception
                            TraceUtils.WriteLine("ERROR Replace Date oofback in ReplaceFormattedVariables" & ex.Message)
                            g = Replace(g, "##" & variable, _user.oofBack)
                        End Try
                    End If
                Catch ex As Exception
                    ' Any error not caught by the inner handlers, such as a missing ")", shows the
                    ' full exception in a message box. It then returns the text as rewritten so
                    ' far and ends all further replacement.
                    MessageBox.Show(ex.ToString)
                    TraceUtils.WriteLine("ERROR ReplaceFormattedVariables: " & ex.Message)
                    Return g
                End Try
            End If
        End While
        Return g
    End Function

    ''' <summary>
    ''' Range narrows which tokens match, because the search text is "FuncMonthEN(" followed
    ''' directly by Range. The text inside the parentheses is split on commas, and only its last
    ''' item decides the month: "MM" or "mm" takes the month of xdate, and anything else is read as
    ''' a month number. No Try block is used, so an xdate that cannot be parsed or a last item that
    ''' is not numeric raises an exception to the caller.
    ''' </summary>
    Private Function FuncMonthEN(ByVal Range As String, ByVal g As String, ByVal xdate As String) As String
        Dim m As Integer = 1
        Dim n As Integer = 0
        While True
            ' The counter n limits the loop to 100 passes, so a token that is never replaced
            ' cannot loop forever.
            If g.IndexOf("FuncMonthEN(" & Range) = -1 Or n = 100 Then
                Return g
            End If
            n += 1

            Dim variable As String = String.Empty
            Dim s As Integer = g.IndexOf("FuncMonthEN(" & Range)
            If s > -1 Then
                Dim e As Integer = g.IndexOf(")", s)
                variable = g.Substring(s, e - s + 1)

                ' An xdate of "xx", in any letter case, removes the whole token instead of
                ' resolving a month.
                If xdate.ToLower = "xx" Then
                    g = Replace(g, variable, "")
                    Continue While
                End If

                ' 12 is the length of "FuncMonthEN(", so the substring covers everything between
                ' the opening parenthesis and the ")". Range is part of it. Example:
                ' "FuncMonthEN(q, 3)" gives "q, 3", which splits and trims to "q" and "3".
                Dim parameters As String = g.Substring(s + 12, e - s - 12)
                Dim arr As String()

                arr = parameters.Split(","c)
                For i = 0 To arr.Length - 1
                    arr(i) = arr(i).Trim
                Next

                Dim last As String = arr(arr.Length - 1)

                If last = "MM" OrElse last = "mm" Then
                    ' CDate uses the current culture, so the same xdate string can give a
                    ' different month under different regional settings.
                    m = CDate(xdate).Month
                Else
                    ' Worked example: a last item of "3" gives m = 3, and the token is then
                    ' replaced with "March".
                    m = CInt(arr(arr.Length - 1))
                End If
            End If
            ' A value of m outside 1 to 12 matches no case and leaves the token in place. The loop
            ' then finds it again on every pass until n reaches 100.
            Select Case m
                Case 1
                    g = Replace(g, variable, "January")
                Case 2
                    g = Replace(g, variable, "February")
                Case 3
                    g = Replace(g, variable, "March")
                Case 4
                    g = Replace(g, variable, "April")
                Case 5
                    g = Replace(g, variable, "May")
                Case 6
                    g = Replace(g, variable, "June")
                Case 7
                    g = Replace(g, variable, "July")
                Case 8
                    g = Replace(g, variable, "August")
                Case 9
                    g = Replace(g, variable, "September")
                Case 10
                    g = Replace(g, variable, "October")
                Case 11
                    g = Replace(g, variable, "November")
                Case 12
                    g = Replace(g, variable, "December")
            End Select
        End While
        Return g
    End Function

    ''' <summary>
    ''' Works the same way as FuncMonthEN but produces German month names. "FuncMonthDE(" is also 12
    ''' characters, so the same offset of 12 applies below.
    ''' </summary>
    Private Function FuncMonthDE(ByVal Range As String, ByVal g As String, ByVal xdate As String) As String
        Dim m As Integer = 1
        Dim n As Integer = 0
        While True
            If g.IndexOf("FuncMonthDE(" & Range) = -1 Or n = 100 Then
                Return g
            End If
            n += 1

            Dim variable As String = String.Empty
            Dim s As Integer = g.IndexOf("FuncMonthDE(" & Range)
            If s > -1 Then
                Dim e As Integer = g.IndexOf(")", s)
                variable = g.Substring(s, e - s + 1)

                ' As in the English version, an xdate of "xx" removes the token without resolving
                ' a month.
                If xdate.ToLower = "xx" Then
                    g = Replace(g, variable, "")
                    Continue While
                End If

                ' 12 skips the "FuncMonthDE(" prefix, and the length stops just before the ")"
                ' found above.
                Dim parameters As String = g.Substring(s + 12, e - s - 12)
                Dim arr As String()

                arr = parameters.Split(","c)
                For i = 0 To arr.Length - 1
                    arr(i) = arr(i).Trim
                Next

                Dim last As String = arr(arr.Length - 1)

                ' "MM" or "mm" takes the month from xdate; any other last item must convert to an
                ' integer, otherwise the exception propagates to the caller.
                If last = "MM" OrElse last = "mm" Then
                    m = CDate(xdate).Month
                Else
                    m = CInt(arr(arr.Length - 1))
                End If
            End If
            ' Months 1 to 12 map to German names; any other value leaves the token unchanged for
            ' the next pass.
            Select Case m
                Case 1
                    g = Replace(g, variable, "Januar")
                Case 2
                    g = Replace(g, variable, "Februar")
                Case 3
                    g = Replace(g, variable, "März")
                Case 4
                    g = Replace(g, variable, "April")
                Case 5
                    g = Replace(g, variable, "Mai")
                Case 6
                    g = Replace(g, variable, "Juni")
                Case 7
                    g = Replace(g, variable, "Juli")
                Case 8
                    g = Replace(g, variable, "August")
                Case 9
                    g = Replace(g, variable, "September")
                Case 10
                    g = Replace(g, variable, "Oktober")
                Case 11
                    g = Replace(g, variable, "November")
                Case 12
                    g = Replace(g, variable, "Dezember")
            End Select
        End While
        Return g
    End Function

End Class

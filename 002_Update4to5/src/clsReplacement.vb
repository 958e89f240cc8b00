' Replaces placeholder tokens in template text and returns the rewritten string.
' ReplaceFormattedTXTVariables finds out-of-office date tokens of the form oofformatfrom(pattern),
' oofformatto, oofformatat and oofformatback, each preceded by @@ or ##. It fills them with the
' matching date value from the user, formatted with the pattern written inside the brackets.
' FuncMonthEN and FuncMonthDE replace FuncMonthEN(...) or FuncMonthDE(...) tokens with an English
' or German month name, taken either from a literal number or from the month of a date string.
' Each method works only on the string it is given, and each search loop stops after at most 100
' passes.
Imports SautinSoft

Partial Public Class clsReplacement


#Region "wrk Built  ReplaceFormattedVariables(_user As User, g As String) As String"
    ''' <summary>
    ''' Each pass handles the first oofformatfrom, oofformatto, oofformatat and oofformatback token
    ''' still in g. VB Replace swaps every identical copy of that token at once, so tokens with
    ''' different patterns are picked up on later passes.
    ''' </summary>
    Private Function ReplaceFormattedTXTVariables(_user As User, g As String) As String
        ' "oofformatfrom(dd.MM.yyyy HH:mm)"

        Dim loopcounter As Integer
        ' The counter caps the loop at 100 passes, so a token that no branch removes cannot loop
        ' forever.
        Do Until g.IndexOf("oofformat") = -1 Or loopcounter = 100
            loopcounter = loopcounter + 1
            Try
                Dim dformat As String = modConvert4to5.cSettings.DateFormatString
                If String.IsNullOrEmpty(dformat) Then dformat = "dd.MM.yyyy"
                ' The token must start at index 2 or later, leaving room for the two-character @@
                ' or ## prefix in front of it.
                If g.IndexOf("oofformatfrom") > 1 Then
                    Dim startstring As Integer = g.IndexOf("oofformatfrom")
                    ' Length from the token start through the first closing bracket, inclusive.
                    ' For "Back @@oofformatback(dd.MM.yyyy)", the start is 7 and the bracket is at
                    ' 31, so the length is 31 - 7 + 1 = 25, which is the whole
                    ' "oofformatback(dd.MM.yyyy)".
                    Dim stopstring As Integer = (g.IndexOf(")", startstring) - startstring) + 1
                    Dim fstring As String = g.Substring(startstring, stopstring) 'oofformatfrom(MMMM dd, yyyy)
                    ' doisubstr is the index just after "(" and lastindex is the pattern length.
                    ' In the example above these are 14 and 24 - 14 = 10, giving "dd.MM.yyyy".
                    Dim doisubstr As Integer = fstring.IndexOf("(") + 1
                    Dim lastindex As Integer = fstring.IndexOf(")") - doisubstr
                    dformat = fstring.Substring(doisubstr, lastindex)
                    ' With no value, the @@ token is removed together with its trailing space, so
                    ' the text does not keep a double space. The ## token is passed to
                    ' ReplaceInTXT.
                    If _user.oofFrom = "" Then
                        g = Replace(g, "@@" & fstring & " ", _user.oofFrom)
                        g = ReplaceInTXT(g, "##" & fstring)
                    End If
                    Try
                        ' An @@ token not followed by a space is still replaced here, with the
                        ' empty value.
                        If String.IsNullOrEmpty(_user.oofFrom) Then
                            g = Replace(g, "@@" & fstring, _user.oofFrom)
                        Else
                            ' CDate parses the stored string, and Format applies the custom .NET
                            ' date pattern taken from the token.
                            g = Replace(g, "@@" & fstring, Format(CDate(_user.oofFrom), dformat)) 'Format the date in the given format
                        End If
                    Catch ex As Exception
                        ' If the value cannot be parsed or formatted, the error is logged and the
                        ' raw stored string is inserted unchanged.
                        TraceUtils.WriteLine("ERROR Replace Date ooffrom in ReplaceFormattedVariables" & ex.Message)
                        g = Replace(g, "@@" & fstring, _user.oofFrom)
                    End Try

                    ' The ## form of the same token gets the same treatment in a separate Try, so
                    ' a failure on one prefix does not stop the other.
                    Try
                        If String.IsNullOrEmpty(_user.oofFrom) Then
                            g = Replace(g, "##" & fstring, _user.oofFrom)
                        Else
                            g = Replace(g, "##" & fstring, Format(CDate(_user.oofFrom), dformat)) 'Format the date in the given format
                        End If
                    Catch ex As Exception
                        TraceUtils.WriteLine("ERROR Replace Date ooffrom in ReplaceFormattedVariables" & ex.Message)
                        g = Replace(g, "##" & fstring, _user.oofFrom)
                    End Try

                End If

                ' Same steps as the oofformatfrom branch, but using the user's oofTo value.
                ' dformat is taken from this token's own brackets.
                If g.IndexOf("oofformatto") > 1 Then
                    Dim startstring As Integer = g.IndexOf("oofformatto")
                    Dim stopstring As Integer = (g.IndexOf(")", startstring) - startstring) + 1
                    Dim fstring As String = g.Substring(startstring, stopstring) 'oofformatto(MMMM dd, yyyy)
                    Dim doisubstr As Integer = fstring.IndexOf("(") + 1
                    Dim lastindex As Integer = fstring.IndexOf(")") - doisubstr
                    dformat = fstring.Substring(doisubstr, lastindex)
                    If _user.oofTo = "" Then
                        g = Replace(g, "@@" & fstring & " ", _user.oofTo)
                        g = ReplaceInTXT(g, "##" & fstring)
                    End If
                    Try
                        If String.IsNullOrEmpty(_user.oofTo) Then
                            g = Replace(g, "@@" & fstring, _user.oofTo)
                        Else
                            g = Replace(g, "@@" & fstring, Format(CDate(_user.oofTo), dformat)) 'Format the date in the given format
                        End If
                    Catch ex As Exception
                        TraceUtils.WriteLine("ERROR Replace Date oofto in ReplaceFormattedVariables" & ex.Message)
                        g = Replace(g, "@@" & fstring, _user.oofTo)
                    End Try

                    Try
                        If String.IsNullOrEmpty(_user.oofTo) Then
                            g = Replace(g, "##" & fstring, _user.oofTo)
                        Else
                            g = Replace(g, "##" & fstring, Format(CDate(_user.oofTo), dformat)) 'Format the date in the given format
                        End If
                    Catch ex As Exception
                        TraceUtils.WriteLine("ERROR Replace Date oofto in ReplaceFormattedVariables" & ex.Message)
                        g = Replace(g, "##" & fstring, _user.oofTo)
                    End Try

                End If

                ' Same steps, using oofAt.
                If g.IndexOf("oofformatat") > 1 Then
                    Dim startstring As Integer = g.IndexOf("oofformatat")
                    Dim stopstring As Integer = (g.IndexOf(")", startstring) - startstring) + 1
                    Dim fstring As String = g.Substring(startstring, stopstring) 'oofformatat(MMMM dd, yyyy)
                    Dim doisubstr As Integer = fstring.IndexOf("(") + 1
                    Dim lastindex As Integer = fstring.IndexOf(")") - doisubstr
                    dformat = fstring.Substring(doisubstr, lastindex)
                    If _user.oofAt = "" Then
                        g = Replace(g, "@@" & fstring & " ", _user.oofAt)
                        g = ReplaceInTXT(g, "##" & fstring)
                    End If
                    Try
                        If String.IsNullOrEmpty(_user.oofAt) Then
                            g = Replace(g, "@@" & fstring, _user.oofAt)
                        Else
                            g = Replace(g, "@@" & fstring, Format(CDate(_user.oofAt), dformat)) 'Format the date in the given format
                        End If
                    Catch ex As Exception
                        TraceUtils.WriteLine("ERROR Replace Date oofat in ReplaceFormattedVariables" & ex.Message)
                        g = Replace(g, "@@" & fstring, _user.oofAt)
                    End Try

                    Try
                        If String.IsNullOrEmpty(_user.oofAt) Then
                            g = Replace(g, "##" & fstring, _user.oofAt)
                        Else
                            g = Replace(g, "##" & fstring, Format(CDate(_user.oofAt), dformat)) 'Format the date in the given format
                        End If
                    Catch ex As Exception
                        TraceUtils.WriteLine("ERROR Replace Date oofat in ReplaceFormattedVariables" & ex.Message)
                        g = Replace(g, "##" & fstring, _user.oofAt)
                    End Try

                End If

                ' Same steps, using oofBack.
                If g.IndexOf("oofformatback") > 1 Then
                    Dim startstring As Integer = g.IndexOf("oofformatback")
                    Dim stopstring As Integer = (g.IndexOf(")", startstring) - startstring) + 1
                    Dim fstring As String = g.Substring(startstring, stopstring) 'oofformatback(MMMM dd, yyyy)
                    Dim doisubstr As Integer = fstring.IndexOf("(") + 1
                    Dim lastindex As Integer = fstring.IndexOf(")") - doisubstr
                    dformat = fstring.Substring(doisubstr, lastindex)
                    If _user.oofBack = "" Then
                        g = Replace(g, "@@" & fstring & " ", _user.oofBack)
                        g = ReplaceInTXT(g, "##" & fstring)
                    End If
                    Try
                        If String.IsNullOrEmpty(_user.oofBack) Then
                            g = Replace(g, "@@" & fstring, _user.oofBack)
                        Else
                            g = Replace(g, "@@" & fstring, Format(CDate(_user.oofBack), dformat)) 'Format the date in the given format
                        End If
                    Catch ex As Exception
                        TraceUtils.WriteLine("ERROR Replace Date oofback in ReplaceFormattedVariables" & ex.Message)
                        g = Replace(g, "@@" & fstring, _user.oofBack)
                    End Try

                    Try
                        If String.IsNullOrEmpty(_user.oofBack) Then
                            g = Replace(g, "##" & fstring, _user.oofBack)
                        Else
                            g = Replace(g, "##" & fstring, Format(CDate(_user.oofBack), dformat)) 'Format the date in the given format
                        End If
                    Catch ex As Exception
                        TraceUtils.WriteLine("ERROR Replace Date oofback in ReplaceFormattedVariables" & ex.Message)
                        g = Replace(g, "##" & fstring, _user.oofBack)
                    End Try

                End If
            Catch ex As Exception
                ' Any other failure, such as a token with no closing bracket, makes Substring
                ' throw. It is shown to the user and logged, and the string is returned with
                ' whatever replacements were already done.
                MessageBox.Show(ex.ToString)
                TraceUtils.WriteLine("ERROR ReplaceFormattedVariables: " & ex.Message)
                Return g
            End Try

        Loop
        Return g
    End Function

#End Region


#Region "wrk Built  FuncMonthDE(Range As String, g As String) As String"
    ''' <summary>
    ''' Range narrows the match to tokens that begin with "FuncMonthEN(" followed by that text. The
    ''' last comma-separated argument picks the month. For "FuncMonthEN(A, 3)" the argument list "A,
    ''' 3" splits and trims to "A" and "3", so the token becomes "March".
    ''' </summary>
    Private Function FuncMonthEN(Range As String, g As String, xdate As String) As String
        Dim ToReplace As String
        Dim nummonth As Integer = 1

        Dim loopcounter As Integer
        Dim posi As Integer 'Position in string
        ' Each pass rewrites every copy of the first matching token. The counter stops the loop
        ' after 100 passes.
        Do Until g.IndexOf("FuncMonthEN(" & Range) = -1 Or loopcounter = 100
            loopcounter = loopcounter + 1
            ToReplace = ""
            posi = g.IndexOf("FuncMonthEN(" & Range)
            If posi > -1 Then
                ' The token ends at the first ")" after its start, so arguments cannot contain a
                ' closing bracket.
                Dim position2 As Integer = g.IndexOf(")", posi)
                ToReplace = g.Substring(posi, position2 - posi + 1)
                ' An xdate of "xx", compared case-insensitively, removes the token instead of
                ' naming a month.
                If xdate.ToLower = "xx" Then
                    g = Replace(g, ToReplace, "")
                    Continue Do
                Else
                    ' 12 is the length of "FuncMonthEN(", so this takes only the text between the
                    ' opening and closing brackets.
                    Dim LenSubstr As String = g.Substring(posi + 12, position2 - posi - 12)
                    Dim arrV() As String = LenSubstr.Split(",")

                    For k = 0 To arrV.Length - 1
                        arrV(k) = arrV(k).Trim
                    Next

                    Dim doColumn As String = arrV(arrV.Length - 1)
                    ' A last argument of MM or mm means the month comes from xdate. For example, a
                    ' date string CDate parses as a July date gives 7 and then "July". Anything
                    ' else must convert with CInt, or an exception leaves this method.
                    If doColumn = "MM" OrElse doColumn = "mm" Then
                        Dim mydate As DateTime = CDate(xdate)
                        nummonth = mydate.Month
                    Else
                        nummonth = CInt(arrV(arrV.Length - 1))
                    End If
                End If
            End If

            ' nummonth keeps its value across passes and starts at 1. A number outside 1 to 12
            ' matches no case, so the token stays and the loop runs until the cap.
            Select Case nummonth
                Case 1
                    g = Replace(g, ToReplace, "January")
                Case 2
                    g = Replace(g, ToReplace, "February")
                Case 3
                    g = Replace(g, ToReplace, "March")
                Case 4
                    g = Replace(g, ToReplace, "April")
                Case 5
                    g = Replace(g, ToReplace, "May")
                Case 6
                    g = Replace(g, ToReplace, "June")
                Case 7
                    g = Replace(g, ToReplace, "July")
                Case 8
                    g = Replace(g, ToReplace, "August")
                Case 9
                    g = Replace(g, ToReplace, "September")
                Case 10
                    g = Replace(g, ToReplace, "October")
                Case 11
                    g = Replace(g, ToReplace, "November")
                Case 12
                    g = Replace(g, ToReplace, "December")
            End Select
        Loop
        Return g
    End Function

    ''' <summary>
    ''' German counterpart of FuncMonthEN, with the same argument rules and the same Range matching,
    ''' for tokens that start with "FuncMonthDE(".
    ''' </summary>
    Private Function FuncMonthDE(Range As String, g As String, xdate As String) As String


        Dim ToReplace As String
        Dim nummonth As Integer = 1

        Dim loopcounter As Integer
        Dim posi As Integer 'Position in string
        Do Until g.IndexOf("FuncMonthDE(" & Range) = -1 Or loopcounter = 100
            loopcounter = loopcounter + 1
            ToReplace = ""
            posi = g.IndexOf("FuncMonthDE(" & Range)
            If posi > -1 Then
                Dim position2 As Integer = g.IndexOf(")", posi)
                ToReplace = g.Substring(posi, position2 - posi + 1)
                If xdate.ToLower = "xx" Then
                    g = Replace(g, ToReplace, "")
                    Continue Do
                Else
                    ' "FuncMonthDE(" is also 12 characters long, so the same offset isolates the
                    ' argument list.
                    Dim LenSubstr As String = g.Substring(posi + 12, position2 - posi - 12)
                    Dim arrV() As String = LenSubstr.Split(",")

                    For k = 0 To arrV.Length - 1
                        arrV(k) = arrV(k).Trim
                    Next

                    Dim doColumn As String = arrV(arrV.Length - 1)
                    ' MM or mm takes the month from the parsed xdate. Any other last argument must
                    ' be an integer.
                    If doColumn = "MM" OrElse doColumn = "mm" Then
                        Dim mydate As DateTime = CDate(xdate)
                        nummonth = mydate.Month
                    Else
                        nummonth = CInt(arrV(arrV.Length - 1))
                    End If
                End If
            End If

            ' The numbers 1 to 12 map to German month names. Other values leave the token in place
            ' until the 100-pass cap is reached.
            Select Case nummonth
                Case 1
                    g = Replace(g, ToReplace, "Januar")
                Case 2
                    g = Replace(g, ToReplace, "Februar")
                Case 3
                    g = Replace(g, ToReplace, "März")
                Case 4
                    g = Replace(g, ToReplace, "April")
                Case 5
                    g = Replace(g, ToReplace, "Mai")
                Case 6
                    g = Replace(g, ToReplace, "Juni")
                Case 7
                    g = Replace(g, ToReplace, "Juli")
                Case 8
                    g = Replace(g, ToReplace, "August")
                Case 9
                    g = Replace(g, ToReplace, "September")
                Case 10
                    g = Replace(g, ToReplace, "Oktober")
                Case 11
                    g = Replace(g, ToReplace, "November")
                Case 12
                    g = Replace(g, ToReplace, "Dezember")
            End Select
        Loop
        Return g
    End Function

#End Region


End Class

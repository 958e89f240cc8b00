' Fills out-of-office date placeholders in an HTML template string from a User's oofFrom, oofTo,
' oofAt and oofBack values. Each placeholder carries its own .NET date pattern in parentheses,
' such as oofformatfrom(dd.MM.yyyy), and is written with either an "@@" or a "##" prefix. Each
' loop pass takes the first occurrence of each of the four kinds. It formats the matching user
' value with the extracted pattern and replaces every identical placeholder. Passes repeat while
' any "oofformat" text remains, up to 100 times. A value that cannot be parsed as a date is
' inserted as it stands, and any other error ends processing and returns the string as built so
' far.
Partial Public Class clsReplacement
    Private Function ReplaceFormattedHTMVariables(ByVal _user As User, ByVal g As String) As String

        ' i and ö are reused as start index and length for the two Substring calls in each block,
        ' and l counts loop passes.
        Dim i, l, ö As Integer
        Dim WertFormat, vg As String

        l = 0
        Do
            ' The 100-pass cap is what ends the loop when "oofformat" text stays in g, for
            ' instance when it sits at index 0 or 1, or has no "@@" or "##" prefix, since no block
            ' below removes such text.
            If g.IndexOf("oofformat") = -1 Or l = 100 Then
                'Diese Variable ist nicht Bestandteil des Strings oder wurde 100mal ersetzt
                Exit Do
            Else
                'Wenn die Variable Bestandteil des Strings ist,dann ersetze alle!
                'an gleicher Stelle !!!
                l = l + 1
                Try
                    WertFormat = modConvert4to5.cSettings.DateFormatString

                    If String.IsNullOrEmpty(WertFormat) Then WertFormat = "dd.MM.yyyy"

                    ' The token must start at index 2 or later, which leaves room for the
                    ' two-character prefix. Only the first occurrence is read in this pass, so
                    ' placeholders with a different pattern are handled in later passes.
                    If g.IndexOf("oofformatfrom") > 1 Then
                        'Datumsformat extrahieren
                        i = g.IndexOf("oofformatfrom")
                        ö = g.IndexOf(")", i) - i + 1
                        ' vg runs from the token to the first ")" after it, inclusive. Example: in
                        ' "Hi @@oofformatfrom(dd.MM) x" the token starts at 5 and ")" is at 24, so
                        ' the length is 24-5+1=20 and vg is "oofformatfrom(dd.MM)". If no ")"
                        ' follows, the length is negative, Substring throws and the outer Catch
                        ' returns g.
                        vg = g.Substring(i, ö)
                        i = vg.IndexOf("(") + 1
                        ö = vg.IndexOf(")") - i
                        ' Continuing the example, "(" is at 13 in vg, so the pattern starts at 14
                        ' with length 19-14=5, giving "dd.MM".
                        WertFormat = vg.Substring(i, ö)

                        ' For an empty value, the "@@" form is removed together with one following
                        ' space, and the "##" form is handed to ReplaceInHTM before the general
                        ' replacements below.
                        If _user.oofFrom = "" Then
                            g = Replace(g, "@@" & vg & " ", _user.oofFrom)
                            g = ReplaceInHTM(g, "##" & vg)
                        End If

                        '########################

                        'Alle Raute Variablen ersetzen
                        'Zeichen '@' und dem Text
                        Try
                            ' An empty or Nothing value replaces the placeholder with that empty
                            ' value, so the placeholder disappears without any formatting.
                            If String.IsNullOrEmpty(_user.oofFrom) Then
                                g = Replace(g, "@@" & vg, _user.oofFrom)
                            Else
                                ' CDate parses the stored text under the current culture, and
                                ' Format applies the pattern taken from the placeholder. Replace
                                ' substitutes every occurrence of this exact placeholder, so the
                                ' same pattern written more than once is filled in one step.
                                g = Replace(g, "@@" & vg, Format(CDate(_user.oofFrom), WertFormat))
                            End If
                        Catch ex As Exception
                            TraceUtils.WriteLine("ERROR Replace Date ooffrom in ReplaceFormattedVariables" + ex.Message)
                            ' When CDate or Format fails, the unformatted text is inserted, so the
                            ' placeholder is still consumed and the loop does not keep finding it.
                            g = Replace(g, "@@" & vg, _user.oofFrom)
                        End Try

                        'alle normalen ersetzen
                        'Zeichen '#' und dem Text
                        Try
                            If String.IsNullOrEmpty(_user.oofFrom) Then
                                ' Same handling as the "@@" form, applied to the "##" prefix.
                                g = Replace(g, "##" & vg, _user.oofFrom)
                            Else
                                g = Replace(g, "##" & vg, Format(CDate(_user.oofFrom), WertFormat))
                            End If
                        Catch ex As Exception
                            TraceUtils.WriteLine("ERROR Replace Date ooffrom in ReplaceFormattedVariables" + ex.Message)
                            g = Replace(g, "##" & vg, _user.oofFrom)
                        End Try
                    End If

                    ' Same extraction and replacement as the oofformatfrom block, driven by oofTo.
                    ' It runs in the same pass, so one pass can fill all four kinds.
                    If g.IndexOf("oofformatto") > 1 Then
                        'Datumsformat extrahieren
                        i = g.IndexOf("oofformatto")
                        ö = g.IndexOf(")", i) - i + 1
                        vg = g.Substring(i, ö)
                        i = vg.IndexOf("(") + 1
                        ö = vg.IndexOf(")") - i
                        WertFormat = vg.Substring(i, ö)

                        If _user.oofTo = "" Then
                            g = Replace(g, "@@" & vg & " ", _user.oofTo)
                            g = ReplaceInHTM(g, "##" & vg)
                        End If

                        '########################

                        'Alle Raute Variablen ersetzen
                        'Zeichen '@' und dem Text
                        Try
                            If String.IsNullOrEmpty(_user.oofTo) Then
                                g = Replace(g, "@@" & vg, _user.oofTo)
                            Else
                                g = Replace(g, "@@" & vg, Format(CDate(_user.oofTo), WertFormat))
                            End If
                        Catch ex As Exception
                            TraceUtils.WriteLine("ERROR Replace Date oofto in ReplaceFormattedVariables" + ex.Message)
                            g = Replace(g, "@@" & vg, _user.oofTo)
                        End Try

                        'alle normalen ersetzen
                        'Zeichen '#' und dem Text
                        Try
                            If String.IsNullOrEmpty(_user.oofTo) Then
                                g = Replace(g, "##" & vg, _user.oofTo)
                            Else
                                g = Replace(g, "##" & vg, Format(CDate(_user.oofTo), WertFormat))
                            End If
                        Catch ex As Exception
                            TraceUtils.WriteLine("ERROR Replace Date oofto in ReplaceFormattedVariables" + ex.Message)
                            g = Replace(g, "##" & vg, _user.oofTo)
                        End Try
                    End If

                    ' Same again for oofAt. The token checks do not depend on each other, so a
                    ' string without oofformatfrom still reaches this block.
                    If g.IndexOf("oofformatat") > 1 Then
                        'Datumsformat extrahieren
                        i = g.IndexOf("oofformatat")
                        ö = g.IndexOf(")", i) - i + 1
                        vg = g.Substring(i, ö)
                        i = vg.IndexOf("(") + 1
                        ö = vg.IndexOf(")") - i
                        WertFormat = vg.Substring(i, ö)

                        If _user.oofAt = "" Then
                            g = Replace(g, "@@" & vg & " ", _user.oofAt)
                            g = ReplaceInHTM(g, "##" & vg)
                        End If

                        '########################

                        'Alle Raute Variablen ersetzen
                        'Zeichen '@' und dem Text
                        Try
                            If String.IsNullOrEmpty(_user.oofAt) Then
                                g = Replace(g, "@@" & vg, _user.oofAt)
                            Else
                                g = Replace(g, "@@" & vg, Format(CDate(_user.oofAt), WertFormat))
                            End If
                        Catch ex As Exception
                            TraceUtils.WriteLine("ERROR Replace Date oofat in ReplaceFormattedVariables" + ex.Message)
                            g = Replace(g, "@@" & vg, _user.oofAt)
                        End Try

                        'alle normalen ersetzen
                        'Zeichen '#' und dem Text
                        Try
                            If String.IsNullOrEmpty(_user.oofAt) Then
                                g = Replace(g, "##" & vg, _user.oofAt)
                            Else
                                g = Replace(g, "##" & vg, Format(CDate(_user.oofAt), WertFormat))
                            End If
                        Catch ex As Exception
                            TraceUtils.WriteLine("ERROR Replace Date oofat in ReplaceFormattedVariables" + ex.Message)
                            g = Replace(g, "##" & vg, _user.oofAt)
                        End Try
                    End If

                    ' Last block of the pass, for oofBack.
                    If g.IndexOf("oofformatback") > 1 Then
                        'Datumsformat extrahieren
                        i = g.IndexOf("oofformatback")
                        ö = g.IndexOf(")", i) - i + 1
                        vg = g.Substring(i, ö)
                        i = vg.IndexOf("(") + 1
                        ö = vg.IndexOf(")") - i
                        WertFormat = vg.Substring(i, ö)

                        If _user.oofBack = "" Then
                            g = Replace(g, "@@" & vg & " ", _user.oofBack)
                            g = ReplaceInHTM(g, "##" & vg)
                        End If

                        '########################

                        'Alle Raute Variablen ersetzen
                        'Zeichen '@' und dem Text
                        Try
                            If String.IsNullOrEmpty(_user.oofBack) Then
                                g = Replace(g, "@@" & vg, _user.oofBack)
                            Else
                                g = Replace(g, "@@" & vg, Format(CDate(_user.oofBack), WertFormat))
                            End If
                        Catch ex As Exception
                            TraceUtils.WriteLine("ERROR Replace Date oofback in ReplaceFormattedVariables" + ex.Message)
                            g = Replace(g, "@@" & vg, _user.oofBack)
                        End Try

                        'alle normalen ersetzen
                        'Zeichen '#' und dem Text
                        Try
                            If String.IsNullOrEmpty(_user.oofBack) Then
                                g = Replace(g, "##" & vg, _user.oofBack)
                            Else
                                g = Replace(g, "##" & vg, Format(CDate(_user.oofBack), WertFormat))
                            End If
                        Catch ex As Exception
                            TraceUtils.WriteLine("ERROR Replace Date oofback in ReplaceFormattedVariables" + ex.Message)
                            g = Replace(g, "##" & vg, _user.oofBack)
                        End Try
                    End If

                Catch ex As Exception
                    ' An exception outside the inner Try blocks, such as a missing ")" in a
                    ' placeholder, shows a message box, logs, and returns g with the replacements
                    ' made before the failure.
                    MessageBox.Show(ex.ToString)
                    TraceUtils.WriteLine("ERROR ReplaceFormattedVariables: " + ex.Message)
                    Return g
                End Try
            End If
        Loop

        ' Reached when no "oofformat" text is left or after 100 passes, whichever comes first.
        Return g

    End Function
End Class

' Fills out-of-office date placeholders in an HTML template string with the user's four
' out-of-office values, each rendered in the date format written inside the placeholder. A
' placeholder has the form "@@oofformatfrom(fmt)" or "##oofformatfrom(fmt)", with the same shape
' for to, at and back. The function rescans the text in a loop. Each pass handles the first
' occurrence of each of the four kinds.
Imports Independentsoft.Webdav.Exchange

Partial Public Class clsReplacement

	''' <summary>
	''' Returns the text once no "oofformat" remains. On an unexpected error it shows the error,
	''' logs it and returns the text as processed so far.
	''' </summary>
	Private Function ReplaceFormattedHTMVariables(_user As User, g As String) As String
		Dim maxCounter As Integer = 0

		' Each pass replaces every copy of the first token found for each kind. A later pass picks
		' up occurrences that carry a different format string.
		Do
			' The limit of 100 passes ends the loop even if some "oofformat" text is never
			' removed, for example text at index 0 or 1, which no branch below matches.
			If g.IndexOf("oofformat") = -1 Or maxCounter = 100 Then
				Return g
			Else
				maxCounter += 1
				Try
					Dim formatstring As String = modConvert4to5.cSettings.DateFormatString
					If String.IsNullOrEmpty(formatstring) Then
						formatstring = "dd.MM.yyyy"
					End If
					' The "from" branch; the "to", "at" and "back" branches below repeat the same
					' steps with their own user field.
					If g.IndexOf("oofformatfrom") > 1 Then
						Dim pos As Integer = g.IndexOf("oofformatfrom")
						' Takes the token up to the next ")". With the token at position 10 and
						' ")" at 34, the length is 25, which covers "oofformatfrom(dd.MM.yyyy)".
						' If no ")" follows, IndexOf gives -1, the length goes negative and
						' Substring throws into the outer Catch.
						Dim len As Integer = g.IndexOf(")", pos) - pos + 1
						Dim replaceVar As String = g.Substring(pos, len)
						' Inside the token, "(" sits at index 13, so the format starts at 14. ")"
						' is at 24, giving a length of 10 and the format "dd.MM.yyyy".
						pos = replaceVar.IndexOf("(") + 1
						len = replaceVar.IndexOf(")") - pos
						formatstring = replaceVar.Substring(pos, len)
						' With an empty value, the "@@" placeholder is first removed together with
						' its trailing space, so no double space is left behind.
						If _user.oofFrom = "" Then
							g = Replace(g, "@@" & replaceVar & " ", _user.oofFrom)
							g = ReplaceInHTM(g, "##" & replaceVar)
						End If
						' CDate throws when the stored value is not a parseable date. In that case
						' the raw value is inserted unformatted, and the rest of the template
						' still gets processed.
						Try
							If String.IsNullOrEmpty(_user.oofFrom) Then
								g = Replace(g, "@@" & replaceVar, _user.oofFrom)
							Else
								g = Replace(g, "@@" & replaceVar, Format(CDate(_user.oofFrom), formatstring))
							End If
						Catch ex As Exception
							TraceUtils.WriteLine("ERROR Replace Date ooffrom in ReplaceFormattedVariables" & ex.Message)
							g = Replace(g, "@@" & replaceVar, _user.oofFrom)
						End Try
						' The "##" form is handled separately from "@@", with the same fallback to
						' the raw value.
						Try
							If String.IsNullOrEmpty(_user.oofFrom) Then
								g = Replace(g, "##" & replaceVar, _user.oofFrom)
							Else
								g = Replace(g, "##" & replaceVar, Format(CDate(_user.oofFrom), formatstring))
							End If
						Catch ex As Exception
							TraceUtils.WriteLine("ERROR Replace Date ooffrom in ReplaceFormattedVariables" & ex.Message)
							g = Replace(g, "##" & replaceVar, _user.oofFrom)
						End Try
					End If
					' The "to" placeholder, filled from oofTo.
					If g.IndexOf("oofformatto") > 1 Then
						Dim pos As Integer = g.IndexOf("oofformatto")
						Dim len As Integer = g.IndexOf(")", pos) - pos + 1
						Dim replaceVar As String = g.Substring(pos, len)
						pos = replaceVar.IndexOf("(") + 1
						len = replaceVar.IndexOf(")") - pos
						formatstring = replaceVar.Substring(pos, len)
						If _user.oofTo = "" Then
							g = Replace(g, "@@" & replaceVar & " ", _user.oofTo)
							g = ReplaceInHTM(g, "##" & replaceVar)
						End If
						Try
							If String.IsNullOrEmpty(_user.oofTo) Then
								g = Replace(g, "@@" & replaceVar, _user.oofTo)
							Else
								g = Replace(g, "@@" & replaceVar, Format(CDate(_user.oofTo), formatstring))
							End If
						Catch ex As Exception
							TraceUtils.WriteLine("ERROR Replace Date oofto in ReplaceFormattedVariables" & ex.Message)
							g = Replace(g, "@@" & replaceVar, _user.oofTo)
						End Try
						Try
							If String.IsNullOrEmpty(_user.oofTo) Then
								g = Replace(g, "##" & replaceVar, _user.oofTo)
							Else
								g = Replace(g, "##" & replaceVar, Format(CDate(_user.oofTo), formatstring))
							End If
						Catch ex As Exception
							TraceUtils.WriteLine("ERROR Replace Date oofto in ReplaceFormattedVariables" & ex.Message)
							g = Replace(g, "##" & replaceVar, _user.oofTo)
						End Try
					End If
					' The "at" placeholder, filled from oofAt.
					If g.IndexOf("oofformatat") > 1 Then
						Dim pos As Integer = g.IndexOf("oofformatat")
						Dim len As Integer = g.IndexOf(")", pos) - pos + 1
						Dim replaceVar As String = g.Substring(pos, len)
						pos = replaceVar.IndexOf("(") + 1
						len = replaceVar.IndexOf(")") - pos
						formatstring = replaceVar.Substring(pos, len)
						If _user.oofAt = "" Then
							g = Replace(g, "@@" & replaceVar & " ", _user.oofAt)
							g = ReplaceInHTM(g, "##" & replaceVar)
						End If
						Try
							If String.IsNullOrEmpty(_user.oofAt) Then
								g = Replace(g, "@@" & replaceVar, _user.oofAt)
							Else
								g = Replace(g, "@@" & replaceVar, Format(CDate(_user.oofAt), formatstring))
							End If
						Catch ex As Exception
							TraceUtils.WriteLine("ERROR Replace Date oofat in ReplaceFormattedVariables" & ex.Message)
							g = Replace(g, "@@" & replaceVar, _user.oofAt)
						End Try
						Try
							If String.IsNullOrEmpty(_user.oofAt) Then
								g = Replace(g, "##" & replaceVar, _user.oofAt)
							Else
								g = Replace(g, "##" & replaceVar, Format(CDate(_user.oofAt), formatstring))
							End If
						Catch ex As Exception
							TraceUtils.WriteLine("ERROR Replace Date oofat in ReplaceFormattedVariables" & ex.Message)
							g = Replace(g, "##" & replaceVar, _user.oofAt)
						End Try
					End If
					' The "back" placeholder, filled from oofBack.
					If g.IndexOf("oofformatback") > 1 Then
						Dim pos As Integer = g.IndexOf("oofformatback")
						Dim len As Integer = g.IndexOf(")", pos) - pos + 1
						Dim replaceVar As String = g.Substring(pos, len)
						pos = replaceVar.IndexOf("(") + 1
						len = replaceVar.IndexOf(")") - pos
						formatstring = replaceVar.Substring(pos, len)
						If _user.oofBack = "" Then
							g = Replace(g, "@@" & replaceVar & " ", _user.oofBack)
							g = ReplaceInHTM(g, "##" & replaceVar)
						End If
						Try
							If String.IsNullOrEmpty(_user.oofBack) Then
								g = Replace(g, "@@" & replaceVar, _user.oofBack)
							Else
								g = Replace(g, "@@" & replaceVar, Format(CDate(_user.oofBack), formatstring))
							End If
						Catch ex As Exception
							TraceUtils.WriteLine("ERROR Replace Date oofback in ReplaceFormattedVariables" & ex.Message)
							g = Replace(g, "@@" & replaceVar, _user.oofBack)
						End Try
						Try
							If String.IsNullOrEmpty(_user.oofBack) Then
								g = Replace(g, "##" & replaceVar, _user.oofBack)
							Else
								g = Replace(g, "##" & replaceVar, Format(CDate(_user.oofBack), formatstring))
							End If
						Catch ex As Exception
							TraceUtils.WriteLine("ERROR Replace Date oofback in ReplaceFormattedVariables" & ex.Message)
							g = Replace(g, "##" & replaceVar, _user.oofBack)
						End Try
					End If
				Catch ex As Exception
					' This Catch only sees errors outside the per-placeholder Try blocks, such as
					' a token without a closing parenthesis.
					MessageBox.Show(ex.ToString)
					TraceUtils.WriteLine("ERROR ReplaceFormattedVariables: " & ex.Message)
					Return g
				End Try
			End If
		Loop
	End Function

End Class

' Fills an HTML template with one user's attribute values. Each field has an "@@name" and a
' "##name" token, and ReplaceHTMVariable rewrites one working string block by block in a fixed
' order. When a value is empty, the method first removes "@@name " together with its trailing
' space and passes "##name" to ReplaceInHTM, then replaces both token forms with the value.
' Out-of-office dates are formatted with the configured pattern. Several marker pairs (forwarding
' true/false, internal/external) are settled by sending one side to ReplaceInHTM and deleting the
' other. Tokens that start with the same text are replaced longest first, so the order of the
' blocks is part of the behaviour. Besides the parameters, the method reads cSettings, Demoversion
' and the str_isMailForward fields.
Imports System.ComponentModel
Imports Independentsoft.Webdav


Partial Public Class clsReplacement

#Region "Replace HTM"
    '21.08.2014
    Public Function ReplaceHTMVariable(ByVal _user As User, ByVal s As String, ByVal MessageIsForExternal As Boolean) As String
        ' Everything runs inside one Try. An exception from any property read or helper call is
        ' logged and the original s is returned, so one failure discards every replacement made so
        ' far instead of returning a half-filled template.
        Try
            ' Every step below rewrites this one string in sequence. Replace here is
            ' Microsoft.VisualBasic.Strings.Replace with its default binary comparison, so tokens
            ' match case-sensitively. For example, "@@CO" and "@@company" never match each other.
            Dim strNewContent As String = s
            ' A Nothing or empty template returns String.Empty, not Nothing, so callers always get
            ' a string back.
            If String.IsNullOrEmpty(strNewContent) Then
                Return String.Empty
            End If

            ' In Visual Basic, comparing a string with "" is also true for Nothing, so this branch
            ' covers both. For an empty value, the token is removed together with the space after
            ' it so no double gap remains. Example: with givenName empty and sn "Q", "Hi
            ' @@givenName @@sn" becomes "Hi @@sn" and then "Hi Q". Without this step the result
            ' would be "Hi  Q".
            If _user.givenName = "" Then
                strNewContent = Replace(strNewContent, "@@givenName ", _user.givenName)
                ' Only the "##" form goes to ReplaceInHTM, and only for an empty value. The call
                ' happens while the token is still in the text, before the unconditional
                ' replacement below would remove it.
                strNewContent = ReplaceInHTM(strNewContent, "##givenName")
            End If
            ' Runs whether or not the value is empty. For an empty value it removes any
            ' occurrences the trailing-space step missed, such as a token directly followed by
            ' punctuation or at the end of the text.
            strNewContent = Replace(strNewContent, "@@givenName", _user.givenName)
            strNewContent = Replace(strNewContent, "##givenName", _user.givenName)


            ' Every field block from here on uses the same three steps. A new field needs all of
            ' them, and the trailing-space removal must come before the bare replacement, or the
            ' space would be left behind.
            If _user.initials = "" Then
                strNewContent = Replace(strNewContent, "@@initials ", _user.initials)
                strNewContent = ReplaceInHTM(strNewContent, "##initials")
            End If

            strNewContent = Replace(strNewContent, "@@initials", _user.initials)
            strNewContent = Replace(strNewContent, "##initials", _user.initials)

            If _user.sn = "" Then
                strNewContent = Replace(strNewContent, "@@sn ", _user.sn)
                strNewContent = ReplaceInHTM(strNewContent, "##sn")
            End If

            strNewContent = Replace(strNewContent, "@@sn", _user.sn)
            strNewContent = Replace(strNewContent, "##sn", _user.sn)

            ' personalInfo is the last field filled regardless of Demoversion. The four blocks up
            ' to here are the only substitutions made in demo mode.
            If _user.personalInfo = "" Then
                strNewContent = Replace(strNewContent, "@@personalInfo ", _user.personalInfo)
                strNewContent = ReplaceInHTM(strNewContent, "##personalInfo")
            End If

            strNewContent = Replace(strNewContent, "@@personalInfo", _user.personalInfo)
            strNewContent = Replace(strNewContent, "##personalInfo", _user.personalInfo)


            ' When Demoversion is True, everything from displayName to the end of the xData slots
            ' is skipped. That includes the out-of-office dates, the forwarding markers and the
            ' internal/external choice, so those tokens stay in the output as typed.
            If Not Demoversion Then
                If _user.DisplayName = "" Then
                    strNewContent = Replace(strNewContent, "@@displayName ", _user.DisplayName)
                    strNewContent = ReplaceInHTM(strNewContent, "##displayName")
                End If

                strNewContent = Replace(strNewContent, "@@displayName", _user.DisplayName)
                strNewContent = Replace(strNewContent, "##displayName", _user.DisplayName)

                ' "@@description" and "@@displayName" share only "@@d", so neither is a prefix of
                ' the other and the relative order of these two blocks does not matter.
                If _user.Description = "" Then
                    strNewContent = Replace(strNewContent, "@@description ", _user.Description)
                    strNewContent = ReplaceInHTM(strNewContent, "##description")
                End If

                strNewContent = Replace(strNewContent, "@@description", _user.Description)
                strNewContent = Replace(strNewContent, "##description", _user.Description)


                If _user.PhysicalDeliveryOfficeName = "" Then
                    strNewContent = Replace(strNewContent, "@@PhysicalDeliveryOfficeName ", _user.PhysicalDeliveryOfficeName)
                    strNewContent = ReplaceInHTM(strNewContent, "##PhysicalDeliveryOfficeName")
                End If

                strNewContent = Replace(strNewContent, "@@PhysicalDeliveryOfficeName", _user.PhysicalDeliveryOfficeName)
                strNewContent = Replace(strNewContent, "##PhysicalDeliveryOfficeName", _user.PhysicalDeliveryOfficeName)

                ' "@@otherTelephone" does not start with "@@telephoneNumber", so the two telephone
                ' blocks are independent. The same holds for the other/primary pairs below, such
                ' as homePhone, pager, mobile, fax and ipPhone.
                If _user.TelephoneNumber = "" Then
                    strNewContent = Replace(strNewContent, "@@telephoneNumber ", _user.TelephoneNumber)
                    strNewContent = ReplaceInHTM(strNewContent, "##telephoneNumber")
                End If

                strNewContent = Replace(strNewContent, "@@telephoneNumber", _user.TelephoneNumber)
                strNewContent = Replace(strNewContent, "##telephoneNumber", _user.TelephoneNumber)


                If _user.otherTelephone = "" Then
                    strNewContent = Replace(strNewContent, "@@otherTelephone ", _user.otherTelephone)
                    strNewContent = ReplaceInHTM(strNewContent, "##otherTelephone")
                End If

                strNewContent = Replace(strNewContent, "@@otherTelephone", _user.otherTelephone)
                strNewContent = Replace(strNewContent, "##otherTelephone", _user.otherTelephone)


                ' mailNickname must be handled before mail because "@@mail" and "##mail" are
                ' prefixes of the nickname tokens. In the reverse order, "@@mailNickname" would
                ' turn into the address followed by "Nickname".
                If _user.MailNickName = "" Then
                    strNewContent = Replace(strNewContent, "@@mailNickname ", _user.MailNickName)
                    strNewContent = ReplaceInHTM(strNewContent, "##mailNickname")
                End If

                strNewContent = Replace(strNewContent, "@@mailNickname", _user.MailNickName)
                strNewContent = Replace(strNewContent, "##mailNickname", _user.MailNickName)

                ' With the LowerCaseMail setting on, the lowered text is assigned back to
                ' _user.Mail rather than to a local, so _user keeps the lowercase address after
                ' this call. If Mail were Nothing, ToLower would throw, and the outer Catch would
                ' return the untouched template.
                If cSettings.LowerCaseMail Then
                    _user.Mail = _user.Mail.ToLower
                End If

                ' This check sees the address after any lowercasing above, though lowercasing
                ' cannot change whether it is empty.
                If _user.Mail = "" Then
                    strNewContent = Replace(strNewContent, "@@mail ", _user.Mail)
                    strNewContent = ReplaceInHTM(strNewContent, "##mail")
                End If

                strNewContent = Replace(strNewContent, "@@mail", _user.Mail)
                strNewContent = Replace(strNewContent, "##mail", _user.Mail)


                If _user.wWWHomepage = "" Then
                    strNewContent = Replace(strNewContent, "@@wWWHomepage ", _user.wWWHomepage)
                    strNewContent = ReplaceInHTM(strNewContent, "##wWWHomepage")
                End If

                strNewContent = Replace(strNewContent, "@@wWWHomepage", _user.wWWHomepage)
                strNewContent = Replace(strNewContent, "##wWWHomepage", _user.wWWHomepage)

                ' The url tokens are filled from _user.url and are separate from the wWWHomepage
                ' tokens above; the two share no prefix.
                If _user.url = "" Then
                    strNewContent = Replace(strNewContent, "@@url ", _user.url)
                    strNewContent = ReplaceInHTM(strNewContent, "##url")
                End If

                strNewContent = Replace(strNewContent, "@@url", _user.url)
                strNewContent = Replace(strNewContent, "##url", _user.url)

                ' The empty check and the trailing-space removal use the raw street value. The
                ' line-break conversion below only affects the non-empty case.
                If _user.streetAdress = "" Then
                    strNewContent = Replace(strNewContent, "@@streetAdress ", _user.streetAdress)
                    strNewContent = ReplaceInHTM(strNewContent, "##streetAdress")
                End If

                ' Environment.NewLine becomes "<br>" so a multi-line street value shows as several
                ' lines in HTML. A value with bare line-feed characters that are not the platform
                ' newline would pass through unchanged.
                Dim street As String = Replace(_user.streetAdress, Environment.NewLine, "<br>")
                strNewContent = Replace(strNewContent, "@@streetAdress", street)
                strNewContent = Replace(strNewContent, "##streetAdress", street)

                If _user.postOfficeBox = "" Then
                    strNewContent = Replace(strNewContent, "@@postOfficeBox ", _user.postOfficeBox)
                    strNewContent = ReplaceInHTM(strNewContent, "##postOfficeBox")
                End If

                strNewContent = Replace(strNewContent, "@@postOfficeBox", _user.postOfficeBox)
                strNewContent = Replace(strNewContent, "##postOfficeBox", _user.postOfficeBox)

                ' logonWorkstations must be finished before the single-letter "l" block below,
                ' because "@@l" matches the start of "@@logonWorkstations".
                If _user.logonWorkstations = "" Then
                    strNewContent = Replace(strNewContent, "@@logonWorkstations ", _user.logonWorkstations)
                    strNewContent = ReplaceInHTM(strNewContent, "##logonWorkstations")
                End If

                strNewContent = Replace(strNewContent, "@@logonWorkstations", _user.logonWorkstations)
                strNewContent = Replace(strNewContent, "##logonWorkstations", _user.logonWorkstations)

                ' "@@l" and "##l" match the beginning of any token that starts with l. Any new
                ' token beginning with l must therefore be placed above this block, or its first
                ' characters would be replaced by the l value.
                If _user.l = "" Then
                    strNewContent = Replace(strNewContent, "@@l ", _user.l)
                    strNewContent = ReplaceInHTM(strNewContent, "##l")
                End If

                strNewContent = Replace(strNewContent, "@@l", _user.l)
                strNewContent = Replace(strNewContent, "##l", _user.l)

                ' The same prefix rule applies to "@@st". streetAdress is already done above; a
                ' new token starting with st has to go before this block as well.
                If _user.st = "" Then
                    strNewContent = Replace(strNewContent, "@@st ", _user.st)
                    strNewContent = ReplaceInHTM(strNewContent, "##st")
                End If

                strNewContent = Replace(strNewContent, "@@st", _user.st)
                strNewContent = Replace(strNewContent, "##st", _user.st)


                If _user.postalCode = "" Then
                    strNewContent = Replace(strNewContent, "@@postalCode ", _user.postalCode)
                    strNewContent = ReplaceInHTM(strNewContent, "##postalCode")
                End If

                strNewContent = Replace(strNewContent, "@@postalCode", _user.postalCode)
                strNewContent = Replace(strNewContent, "##postalCode", _user.postalCode)

                ' Because of the binary comparison, "@@CO" leaves the lowercase "@@company" and
                ' "@@cn" tokens further down untouched.
                If _user.CO = "" Then
                    strNewContent = Replace(strNewContent, "@@CO ", _user.CO)
                    strNewContent = ReplaceInHTM(strNewContent, "##CO")
                End If

                strNewContent = Replace(strNewContent, "@@CO", _user.CO)
                strNewContent = Replace(strNewContent, "##CO", _user.CO)


                If _user.UserPrincipalName = "" Then
                    strNewContent = Replace(strNewContent, "@@UserPrincipalName ", _user.UserPrincipalName)
                    strNewContent = ReplaceInHTM(strNewContent, "##UserPrincipalName")
                End If

                strNewContent = Replace(strNewContent, "@@UserPrincipalName", _user.UserPrincipalName)
                strNewContent = Replace(strNewContent, "##UserPrincipalName", _user.UserPrincipalName)


                ' The token is named sAMAccountName, but its value comes from _user.Login. Both
                ' token forms and the empty check all use Login.
                If _user.Login = "" Then
                    strNewContent = Replace(strNewContent, "@@sAMAccountName ", _user.Login)
                    strNewContent = ReplaceInHTM(strNewContent, "##sAMAccountName")
                End If

                strNewContent = Replace(strNewContent, "@@sAMAccountName", _user.Login)
                strNewContent = Replace(strNewContent, "##sAMAccountName", _user.Login)


                If _user.profilePath = "" Then
                    strNewContent = Replace(strNewContent, "@@profilePath ", _user.profilePath)
                    strNewContent = ReplaceInHTM(strNewContent, "##profilePath")
                End If

                strNewContent = Replace(strNewContent, "@@profilePath", _user.profilePath)
                strNewContent = Replace(strNewContent, "##profilePath", _user.profilePath)

                If _user.scriptPath = "" Then
                    strNewContent = Replace(strNewContent, "@@scriptPath ", _user.scriptPath)
                    strNewContent = ReplaceInHTM(strNewContent, "##scriptPath")
                End If

                strNewContent = Replace(strNewContent, "@@scriptPath", _user.scriptPath)
                strNewContent = Replace(strNewContent, "##scriptPath", _user.scriptPath)


                ' "@@homeDirectory" and "@@homeDrive" share "@@homeD" but neither is a prefix of
                ' the other, so these two blocks can be swapped safely.
                If _user.homeDirectory = "" Then
                    strNewContent = Replace(strNewContent, "@@homeDirectory ", _user.homeDirectory)
                    strNewContent = ReplaceInHTM(strNewContent, "##homeDirectory")
                End If

                strNewContent = Replace(strNewContent, "@@homeDirectory", _user.homeDirectory)
                strNewContent = Replace(strNewContent, "##homeDirectory", _user.homeDirectory)


                If _user.homeDrive = "" Then
                    strNewContent = Replace(strNewContent, "@@homeDrive ", _user.homeDrive)
                    strNewContent = ReplaceInHTM(strNewContent, "##homeDrive")
                End If

                strNewContent = Replace(strNewContent, "@@homeDrive", _user.homeDrive)
                strNewContent = Replace(strNewContent, "##homeDrive", _user.homeDrive)

                If _user.homePhone = "" Then
                    strNewContent = Replace(strNewContent, "@@homePhone ", _user.homePhone)
                    strNewContent = ReplaceInHTM(strNewContent, "##homePhone")
                End If

                strNewContent = Replace(strNewContent, "@@homePhone", _user.homePhone)
                strNewContent = Replace(strNewContent, "##homePhone", _user.homePhone)

                If _user.otherHomePhone = "" Then
                    strNewContent = Replace(strNewContent, "@@otherHomePhone ", _user.otherHomePhone)
                    strNewContent = ReplaceInHTM(strNewContent, "##otherHomePhone")
                End If

                strNewContent = Replace(strNewContent, "@@otherHomePhone", _user.otherHomePhone)
                strNewContent = Replace(strNewContent, "##otherHomePhone", _user.otherHomePhone)

                If _user.pager = "" Then
                    strNewContent = Replace(strNewContent, "@@pager ", _user.pager)
                    strNewContent = ReplaceInHTM(strNewContent, "##pager")
                End If

                strNewContent = Replace(strNewContent, "@@pager", _user.pager)
                strNewContent = Replace(strNewContent, "##pager", _user.pager)


                If _user.otherPager = "" Then
                    strNewContent = Replace(strNewContent, "@@otherPager ", _user.otherPager)
                    strNewContent = ReplaceInHTM(strNewContent, "##otherPager")
                End If

                strNewContent = Replace(strNewContent, "@@otherPager", _user.otherPager)
                strNewContent = Replace(strNewContent, "##otherPager", _user.otherPager)

                If _user.mobile = "" Then
                    strNewContent = Replace(strNewContent, "@@mobile ", _user.mobile)
                    strNewContent = ReplaceInHTM(strNewContent, "##mobile")
                End If

                strNewContent = Replace(strNewContent, "@@mobile", _user.mobile)
                strNewContent = Replace(strNewContent, "##mobile", _user.mobile)

                If _user.otherMobile = "" Then
                    strNewContent = Replace(strNewContent, "@@otherMobile ", _user.otherMobile)
                    strNewContent = ReplaceInHTM(strNewContent, "##otherMobile")
                End If

                strNewContent = Replace(strNewContent, "@@otherMobile", _user.otherMobile)
                strNewContent = Replace(strNewContent, "##otherMobile", _user.otherMobile)


                If _user.FacsimileTelephoneNumber = "" Then
                    strNewContent = Replace(strNewContent, "@@facsimileTelephoneNumber ", _user.FacsimileTelephoneNumber)
                    strNewContent = ReplaceInHTM(strNewContent, "##facsimileTelephoneNumber")
                End If

                strNewContent = Replace(strNewContent, "@@facsimileTelephoneNumber", _user.FacsimileTelephoneNumber)
                strNewContent = Replace(strNewContent, "##facsimileTelephoneNumber", _user.FacsimileTelephoneNumber)

                If _user.otherFacsimileTelephoneNumber = "" Then
                    strNewContent = Replace(strNewContent, "@@otherFacsimileTelephoneNumber ", _user.otherFacsimileTelephoneNumber)
                    strNewContent = ReplaceInHTM(strNewContent, "##otherFacsimileTelephoneNumber")
                End If

                strNewContent = Replace(strNewContent, "@@otherFacsimileTelephoneNumber", _user.otherFacsimileTelephoneNumber)
                strNewContent = Replace(strNewContent, "##otherFacsimileTelephoneNumber", _user.otherFacsimileTelephoneNumber)

                If _user.ipPhone = "" Then
                    strNewContent = Replace(strNewContent, "@@ipPhone ", _user.ipPhone)
                    strNewContent = ReplaceInHTM(strNewContent, "##ipPhone")
                End If

                strNewContent = Replace(strNewContent, "@@ipPhone", _user.ipPhone)
                strNewContent = Replace(strNewContent, "##ipPhone", _user.ipPhone)


                If _user.otherIpPhone = "" Then
                    strNewContent = Replace(strNewContent, "@@otherIpPhone ", _user.otherIpPhone)
                    strNewContent = ReplaceInHTM(strNewContent, "##otherIpPhone")
                End If

                strNewContent = Replace(strNewContent, "@@otherIpPhone", _user.otherIpPhone)
                strNewContent = Replace(strNewContent, "##otherIpPhone", _user.otherIpPhone)


                ' info_Enter is handled first because "@@info" and "##info" are prefixes of it.
                ' The empty branch therefore removes both the _Enter form and the plain form, in
                ' that order.
                If _user.info = "" Then
                    strNewContent = Replace(strNewContent, "@@info_Enter ", _user.info)
                    strNewContent = ReplaceInHTM(strNewContent, "##info_Enter")

                    strNewContent = Replace(strNewContent, "@@info ", _user.info)
                    strNewContent = ReplaceInHTM(strNewContent, "##info")
                End If
                ' InfoEnter swaps Environment.NewLine for "<br>". The plain info tokens further
                ' down get the raw value with its line breaks intact, so a template picks the
                ' behaviour by choosing the token.
                Dim InfoEnter As String = Replace(_user.info, Environment.NewLine, "<br>")

                ' This must run before the plain info replacement. Otherwise "@@info_Enter" would
                ' become the info text followed by "_Enter".
                strNewContent = Replace(strNewContent, "@@info_Enter", InfoEnter)
                strNewContent = Replace(strNewContent, "##info_Enter", InfoEnter)

                strNewContent = Replace(strNewContent, "@@info", _user.info)
                strNewContent = Replace(strNewContent, "##info", _user.info)


                ' "@@title" cannot hit "@@personalTitle" or "@@oofforwardtitle", because in those
                ' tokens the "@@" is not directly before "title".
                If _user.title = "" Then
                    strNewContent = Replace(strNewContent, "@@title ", _user.title)
                    strNewContent = ReplaceInHTM(strNewContent, "##title")
                End If
                strNewContent = Replace(strNewContent, "@@title", _user.title)
                strNewContent = Replace(strNewContent, "##title", _user.title)

                If _user.department = "" Then
                    strNewContent = Replace(strNewContent, "@@department ", _user.department)
                    strNewContent = ReplaceInHTM(strNewContent, "##department")
                End If

                strNewContent = Replace(strNewContent, "@@department", _user.department)
                strNewContent = Replace(strNewContent, "##department", _user.department)


                If _user.company = "" Then
                    strNewContent = Replace(strNewContent, "@@company ", _user.company)
                    strNewContent = ReplaceInHTM(strNewContent, "##company")
                End If

                strNewContent = Replace(strNewContent, "@@company", _user.company)
                strNewContent = Replace(strNewContent, "##company", _user.company)

                If _user.manager = "" Then
                    strNewContent = Replace(strNewContent, "@@manager ", _user.manager)
                    strNewContent = ReplaceInHTM(strNewContent, "##manager")
                End If

                strNewContent = Replace(strNewContent, "@@manager", _user.manager)
                strNewContent = Replace(strNewContent, "##manager", _user.manager)


                ' With binary matching, "@@cn" does not collide with "@@CO" above or with
                ' "@@company" just before it.
                If _user.cn = "" Then
                    strNewContent = Replace(strNewContent, "@@cn ", _user.cn)
                    strNewContent = ReplaceInHTM(strNewContent, "##cn")
                End If

                strNewContent = Replace(strNewContent, "@@cn", _user.cn)
                strNewContent = Replace(strNewContent, "##cn", _user.cn)

                If _user.DistinguishedName = "" Then
                    strNewContent = Replace(strNewContent, "@@distinguishedName ", _user.DistinguishedName)
                    strNewContent = ReplaceInHTM(strNewContent, "##distinguishedName")
                End If

                strNewContent = Replace(strNewContent, "@@distinguishedName", _user.DistinguishedName)
                strNewContent = Replace(strNewContent, "##distinguishedName", _user.DistinguishedName)

                If _user.personalTitle = "" Then
                    strNewContent = Replace(strNewContent, "@@personalTitle ", _user.personalTitle)
                    strNewContent = ReplaceInHTM(strNewContent, "##personalTitle")
                End If

                strNewContent = Replace(strNewContent, "@@personalTitle", _user.personalTitle)
                strNewContent = Replace(strNewContent, "##personalTitle", _user.personalTitle)

                ' This is the last plain directory field before the out-of-office section starts.
                If _user.extensionName = "" Then
                    strNewContent = Replace(strNewContent, "@@extensionName ", _user.extensionName)
                    strNewContent = ReplaceInHTM(strNewContent, "##extensionName")
                End If

                strNewContent = Replace(strNewContent, "@@extensionName", _user.extensionName)
                strNewContent = Replace(strNewContent, "##extensionName", _user.extensionName)

                ' If the configured pattern is Nothing or empty, the fallback "dd.MM.yyyy" is
                ' used. With that pattern, the 7th day of month 3 prints as "07.03." followed by
                ' the four-digit year. The same pattern serves all four out-of-office dates.
                Dim strDateFormat As String = cSettings.DateFormatString
                If String.IsNullOrEmpty(strDateFormat) Then
                    strDateFormat = "dd.MM.yyyy"
                End If

                'OutOffice

                If _user.oofFrom = "" Then
                    ' The trailing-space cleanup works as for the plain fields. The formatted
                    ' replacement below then handles the non-empty case.
                    strNewContent = Replace(strNewContent, "@@ooffrom ", _user.oofFrom)
                    strNewContent = ReplaceInHTM(strNewContent, "##ooffrom")
                End If

                ' The "@@" and "##" forms each get their own Try. A conversion failure for one
                ' form is logged and handled locally, and does not reach the outer Catch that
                ' would discard the whole template.
                Try
                    If String.IsNullOrEmpty(_user.oofFrom) Then
                        strNewContent = Replace(strNewContent, "@@ooffrom", _user.oofFrom)
                    Else
                        ' CDate parses the stored text using the current culture. A value it
                        ' cannot read raises an exception here, and the Catch below handles it.
                        strNewContent = Replace(strNewContent, "@@ooffrom", Format(CDate(_user.oofFrom), strDateFormat))

                    End If
                Catch ex As Exception
                    ' On failure, the exception text is appended straight after the message with
                    ' no separator. The token then receives the raw oofFrom text, so the output
                    ' still shows something readable.
                    TraceUtils.WriteLine("ERROR Replace Date ooffrom in ReplaceTxtVariable" & ex.Message)
                    strNewContent = Replace(strNewContent, "@@ooffrom", _user.oofFrom)
                End Try
                ' This repeats the conversion for the "##" form. Because the "@@" form was already
                ' replaced above, a failing value is logged twice, once per form.
                Try
                    If String.IsNullOrEmpty(_user.oofFrom) Then
                        strNewContent = Replace(strNewContent, "##ooffrom", _user.oofFrom)
                    Else
                        strNewContent = Replace(strNewContent, "##ooffrom", Format(CDate(_user.oofFrom), strDateFormat))

                    End If
                Catch ex As Exception
                    TraceUtils.WriteLine("ERROR Replace Date ooffrom in ReplaceTxtVariable" & ex.Message)
                    strNewContent = Replace(strNewContent, "##ooffrom", _user.oofFrom)
                End Try

                ' oofTo follows the oofFrom steps exactly: empty cleanup, then a formatted
                ' replacement for each form, with the raw text as fallback.
                If _user.oofTo = "" Then
                    strNewContent = Replace(strNewContent, "@@oofto ", _user.oofTo)
                    strNewContent = ReplaceInHTM(strNewContent, "##oofto")
                End If

                Try
                    If String.IsNullOrEmpty(_user.oofTo) Then
                        strNewContent = Replace(strNewContent, "@@oofto", _user.oofTo)
                    Else
                        strNewContent = Replace(strNewContent, "@@oofto", Format(CDate(_user.oofTo), strDateFormat))

                    End If
                Catch ex As Exception
                    TraceUtils.WriteLine("ERROR Replace Date oofto in ReplaceTxtVariable" & ex.Message)
                    strNewContent = Replace(strNewContent, "@@oofto", _user.oofTo)
                End Try
                Try
                    If String.IsNullOrEmpty(_user.oofTo) Then
                        strNewContent = Replace(strNewContent, "##oofto", _user.oofTo)
                    Else
                        strNewContent = Replace(strNewContent, "##oofto", Format(CDate(_user.oofTo), strDateFormat))

                    End If
                Catch ex As Exception
                    TraceUtils.WriteLine("ERROR Replace Date oofto in ReplaceTxtVariable" & ex.Message)
                    strNewContent = Replace(strNewContent, "##oofto", _user.oofTo)
                End Try

                ' oofAt uses the same steps and the same date pattern.
                If _user.oofAt = "" Then
                    strNewContent = Replace(strNewContent, "@@oofat ", _user.oofAt)
                    strNewContent = ReplaceInHTM(strNewContent, "##oofat")
                End If

                Try
                    If String.IsNullOrEmpty(_user.oofAt) Then
                        strNewContent = Replace(strNewContent, "@@oofat", _user.oofAt)
                    Else
                        strNewContent = Replace(strNewContent, "@@oofat", Format(CDate(_user.oofAt), strDateFormat))

                    End If
                Catch ex As Exception
                    TraceUtils.WriteLine("ERROR Replace Date oofat in ReplaceTxtVariable" & ex.Message)
                    strNewContent = Replace(strNewContent, "@@oofat", _user.oofAt)
                End Try
                Try
                    If String.IsNullOrEmpty(_user.oofAt) Then
                        strNewContent = Replace(strNewContent, "##oofat", _user.oofAt)
                    Else
                        strNewContent = Replace(strNewContent, "##oofat", Format(CDate(_user.oofAt), strDateFormat))

                    End If
                Catch ex As Exception
                    TraceUtils.WriteLine("ERROR Replace Date oofat in ReplaceTxtVariable" & ex.Message)
                    strNewContent = Replace(strNewContent, "##oofat", _user.oofAt)
                End Try

                ' oofBack is the last date handled this way. The formatted and month-name variants
                ' below work on whatever text remains after these four.
                If _user.oofBack = "" Then
                    strNewContent = Replace(strNewContent, "@@oofback ", _user.oofBack)
                    strNewContent = ReplaceInHTM(strNewContent, "##oofback")
                End If

                Try
                    If String.IsNullOrEmpty(_user.oofBack) Then
                        strNewContent = Replace(strNewContent, "@@oofback", _user.oofBack)
                    Else
                        strNewContent = Replace(strNewContent, "@@oofback", Format(CDate(_user.oofBack), strDateFormat))

                    End If
                Catch ex As Exception
                    TraceUtils.WriteLine("ERROR Replace Date oofback in ReplaceTxtVariable" & ex.Message)
                    strNewContent = Replace(strNewContent, "@@oofback", _user.oofBack)
                End Try
                Try
                    If String.IsNullOrEmpty(_user.oofBack) Then
                        strNewContent = Replace(strNewContent, "##oofback", _user.oofBack)
                    Else
                        strNewContent = Replace(strNewContent, "##oofback", Format(CDate(_user.oofBack), strDateFormat))

                    End If
                Catch ex As Exception
                    TraceUtils.WriteLine("ERROR Replace Date oofback in ReplaceTxtVariable" & ex.Message)
                    strNewContent = Replace(strNewContent, "##oofback", _user.oofBack)
                End Try


                ' ReplaceFormattedHTMVariables runs only when the text "oofformat" appears
                ' anywhere in the content, matched case-sensitively. It receives the content after
                ' all four plain date tokens have been replaced.
                If strNewContent.IndexOf("oofformat") > -1 Then
                    strNewContent = ReplaceFormattedHTMVariables(_user, strNewContent)
                End If

                ' This runs only when the template contains a FuncMonthEN call for from and
                ' oofFrom has a value. With an empty oofFrom, the call text is left in the output.
                If strNewContent.IndexOf("FuncMonthEN(from") > -1 Then
                    If Not String.IsNullOrEmpty(_user.oofFrom) Then
                        strNewContent = FuncMonthEN("from", strNewContent, _user.oofFrom)
                        ' Once a from date is set, the at call receives the literal "xx" instead
                        ' of a date, so from and at act as alternatives. What "xx" produces is
                        ' decided by FuncMonthEN.
                        strNewContent = FuncMonthEN("at", strNewContent, "xx")
                    End If
                End If

                ' to is filled only from oofTo and touches no other slot. It still runs after the
                ' from block, whose "xx" call did not address to.
                If strNewContent.IndexOf("FuncMonthEN(to") > -1 Then
                    If Not String.IsNullOrEmpty(_user.oofTo) Then
                        strNewContent = FuncMonthEN("to", strNewContent, _user.oofTo)
                    End If
                End If

                ' The at branch mirrors the from branch. A set oofAt fills at and sends "xx" to
                ' both from and to. The from block above may already have rewritten the at call,
                ' so this check sees whatever text it left.
                If strNewContent.IndexOf("FuncMonthEN(at") > -1 Then
                    If Not String.IsNullOrEmpty(_user.oofAt) Then
                        strNewContent = FuncMonthEN("at", strNewContent, _user.oofAt)
                        strNewContent = FuncMonthEN("from", strNewContent, "xx")
                        strNewContent = FuncMonthEN("to", strNewContent, "xx")
                    End If
                End If

                ' back is independent of the other three and is filled only when oofBack has a
                ' value.
                If strNewContent.IndexOf("FuncMonthEN(back") > -1 Then
                    If Not String.IsNullOrEmpty(_user.oofBack) Then
                        strNewContent = FuncMonthEN("back", strNewContent, _user.oofBack)
                    End If
                End If

                ' These are the same four checks for FuncMonthDE, with the same from/at/to
                ' exclusions. They run after all the English ones, so a template may use both
                ' languages at once.
                If strNewContent.IndexOf("FuncMonthDE(from") > -1 Then
                    If Not String.IsNullOrEmpty(_user.oofFrom) Then
                        strNewContent = FuncMonthDE("from", strNewContent, _user.oofFrom)
                        strNewContent = FuncMonthDE("at", strNewContent, "xx")
                    End If
                End If

                If strNewContent.IndexOf("FuncMonthDE(to") > -1 Then
                    If Not String.IsNullOrEmpty(_user.oofTo) Then
                        strNewContent = FuncMonthDE("to", strNewContent, _user.oofTo)
                    End If
                End If

                If strNewContent.IndexOf("FuncMonthDE(at") > -1 Then
                    If Not String.IsNullOrEmpty(_user.oofAt) Then
                        strNewContent = FuncMonthDE("at", strNewContent, _user.oofAt)
                        strNewContent = FuncMonthDE("from", strNewContent, "xx")
                        strNewContent = FuncMonthDE("to", strNewContent, "xx")
                    End If
                End If

                If strNewContent.IndexOf("FuncMonthDE(back") > -1 Then
                    If Not String.IsNullOrEmpty(_user.oofBack) Then
                        strNewContent = FuncMonthDE("back", strNewContent, _user.oofBack)
                    End If
                End If

                ' The oofforward tokens are filled from the alt* properties of the same _user. The
                ' earlier "@@givenName" pass does not reach "@@oofforwardgivenName", because there
                ' the "@@" is not directly before givenName.
                If _user.altgivenName = "" Then
                    strNewContent = Replace(strNewContent, "@@oofforwardgivenName ", _user.altgivenName)
                    strNewContent = ReplaceInHTM(strNewContent, "##oofforwardgivenName")
                End If

                strNewContent = Replace(strNewContent, "@@oofforwardgivenName", _user.altgivenName)
                strNewContent = Replace(strNewContent, "##oofforwardgivenName", _user.altgivenName)


                If _user.altsn = "" Then
                    strNewContent = Replace(strNewContent, "@@oofforwardsn ", _user.altsn)
                    strNewContent = ReplaceInHTM(strNewContent, "##oofforwardsn")
                End If

                strNewContent = Replace(strNewContent, "@@oofforwardsn", _user.altsn)
                strNewContent = Replace(strNewContent, "##oofforwardsn", _user.altsn)


                ' The forward title uses the same empty cleanup as the primary title, with
                ' altTitle as its value.
                If _user.altTitle = "" Then
                    strNewContent = Replace(strNewContent, "@@oofforwardtitle ", _user.altTitle)
                    strNewContent = ReplaceInHTM(strNewContent, "##oofforwardtitle")
                End If

                strNewContent = Replace(strNewContent, "@@oofforwardtitle", _user.altTitle)
                strNewContent = Replace(strNewContent, "##oofforwardtitle", _user.altTitle)

                If _user.altDisplayname = "" Then
                    strNewContent = Replace(strNewContent, "@@oofforwarddisplayName ", _user.altDisplayname)
                    strNewContent = ReplaceInHTM(strNewContent, "##oofforwarddisplayName")
                End If

                strNewContent = Replace(strNewContent, "@@oofforwarddisplayName", _user.altDisplayname)
                strNewContent = Replace(strNewContent, "##oofforwarddisplayName", _user.altDisplayname)

                ' This is the marker pair for the forwarding recipient. With no AltRecipient,
                ' "##oofforwardusertrue" goes to ReplaceInHTM and the bare "##oofforwarduserfalse"
                ' marker is deleted; with a recipient, the roles swap. These steps must stay
                ' before the plain "##oofforwarduser" replacement, which would otherwise turn
                ' "##oofforwardusertrue" into the recipient followed by "true".
                If _user.AltRecipient = "" Then
                    strNewContent = ReplaceInHTM(strNewContent, "##oofforwardusertrue")
                    strNewContent = Replace(strNewContent, "##oofforwarduserfalse", "")

                    strNewContent = Replace(strNewContent, "@@oofforwarduser ", _user.AltRecipient)
                    strNewContent = ReplaceInHTM(strNewContent, "##oofforwarduser")
                Else
                    strNewContent = ReplaceInHTM(strNewContent, "##oofforwarduserfalse")
                    strNewContent = Replace(strNewContent, "##oofforwardusertrue", "")
                End If

                ' After the markers are gone, the remaining plain tokens get AltRecipient. In the
                ' no-recipient branch that value is empty, so the tokens simply disappear.
                strNewContent = Replace(strNewContent, "@@oofforwarduser", _user.AltRecipient)
                strNewContent = Replace(strNewContent, "##oofforwarduser", _user.AltRecipient)


                ' The forward contact fields (mail, phone, mobile, fax, home phone) each follow
                ' the standard empty-cleanup pattern with their AltRecipient* value.
                If _user.AltRecipientmail = "" Then
                    strNewContent = Replace(strNewContent, "@@oofforwardmail ", _user.AltRecipientmail)
                    strNewContent = ReplaceInHTM(strNewContent, "##oofforwardmail")
                End If

                strNewContent = Replace(strNewContent, "@@oofforwardmail", _user.AltRecipientmail)
                strNewContent = Replace(strNewContent, "##oofforwardmail", _user.AltRecipientmail)

                If _user.AltRecipienttelephoneNumber = "" Then
                    strNewContent = Replace(strNewContent, "@@oofforwardtelephoneNumber ", _user.AltRecipienttelephoneNumber)
                    strNewContent = ReplaceInHTM(strNewContent, "##oofforwardtelephoneNumber")
                End If

                strNewContent = Replace(strNewContent, "@@oofforwardtelephoneNumber", _user.AltRecipienttelephoneNumber)
                strNewContent = Replace(strNewContent, "##oofforwardtelephoneNumber", _user.AltRecipienttelephoneNumber)


                If _user.AltRecipientMobile = "" Then
                    strNewContent = Replace(strNewContent, "@@oofforwardmobile ", _user.AltRecipientMobile)
                    strNewContent = ReplaceInHTM(strNewContent, "##oofforwardmobile")
                End If

                strNewContent = Replace(strNewContent, "@@oofforwardmobile", _user.AltRecipientMobile)
                strNewContent = Replace(strNewContent, "##oofforwardmobile", _user.AltRecipientMobile)

                If _user.AltRecipientfacsimileTelephoneNumber = "" Then
                    strNewContent = Replace(strNewContent, "@@oofforwardfacsimileTelephoneNumber ", _user.AltRecipientfacsimileTelephoneNumber)
                    strNewContent = ReplaceInHTM(strNewContent, "##oofforwardfacsimileTelephoneNumber")
                End If

                strNewContent = Replace(strNewContent, "@@oofforwardfacsimileTelephoneNumber", _user.AltRecipientfacsimileTelephoneNumber)
                strNewContent = Replace(strNewContent, "##oofforwardfacsimileTelephoneNumber", _user.AltRecipientfacsimileTelephoneNumber)


                If _user.AltRecipienthomePhone = "" Then
                    strNewContent = Replace(strNewContent, "@@oofforwardhomePhone ", _user.AltRecipienthomePhone)
                    strNewContent = ReplaceInHTM(strNewContent, "##oofforwardhomePhone")
                End If

                strNewContent = Replace(strNewContent, "@@oofforwardhomePhone", _user.AltRecipienthomePhone)
                strNewContent = Replace(strNewContent, "##oofforwardhomePhone", _user.AltRecipienthomePhone)


                ' These slots read the User default indexer _user(n), not _user.xData(n), and run
                ' from 14 down to 1. The descending order matters because "@@oofforwardxData1" is
                ' a prefix of the tokens for 10 to 14.
                If _user(14) = "" Then
                    strNewContent = Replace(strNewContent, "@@oofforwardxData14 ", _user(14))
                    strNewContent = ReplaceInHTM(strNewContent, "##oofforwardxData14")
                End If

                strNewContent = Replace(strNewContent, "@@oofforwardxData14", _user(14))
                strNewContent = Replace(strNewContent, "##oofforwardxData14", _user(14))

                If _user(13) = "" Then
                    strNewContent = Replace(strNewContent, "@@oofforwardxData13 ", _user(13))
                    strNewContent = ReplaceInHTM(strNewContent, "##oofforwardxData13")
                End If

                strNewContent = Replace(strNewContent, "@@oofforwardxData13", _user(13))
                strNewContent = Replace(strNewContent, "##oofforwardxData13", _user(13))

                If _user(12) = "" Then
                    strNewContent = Replace(strNewContent, "@@oofforwardxData12 ", _user(12))
                    strNewContent = ReplaceInHTM(strNewContent, "##oofforwardxData12")
                End If

                strNewContent = Replace(strNewContent, "@@oofforwardxData12", _user(12))
                strNewContent = Replace(strNewContent, "##oofforwardxData12", _user(12))

                If _user(11) = "" Then
                    strNewContent = Replace(strNewContent, "@@oofforwardxData11 ", _user(11))
                    strNewContent = ReplaceInHTM(strNewContent, "##oofforwardxData11")
                End If

                strNewContent = Replace(strNewContent, "@@oofforwardxData11", _user(11))
                strNewContent = Replace(strNewContent, "##oofforwardxData11", _user(11))

                ' Slot 10 must be done before slot 1 runs. Otherwise "@@oofforwardxData10" would
                ' become the slot-1 value followed by "0".
                If _user(10) = "" Then
                    strNewContent = Replace(strNewContent, "@@oofforwardxData10 ", _user(10))
                    strNewContent = ReplaceInHTM(strNewContent, "##oofforwardxData10")
                End If

                strNewContent = Replace(strNewContent, "@@oofforwardxData10", _user(10))
                strNewContent = Replace(strNewContent, "##oofforwardxData10", _user(10))

                If _user(9) = "" Then
                    strNewContent = Replace(strNewContent, "@@oofforwardxData9 ", _user(9))
                    strNewContent = ReplaceInHTM(strNewContent, "##oofforwardxData9")
                End If

                strNewContent = Replace(strNewContent, "@@oofforwardxData9", _user(9))
                strNewContent = Replace(strNewContent, "##oofforwardxData9", _user(9))

                If _user(8) = "" Then
                    strNewContent = Replace(strNewContent, "@@oofforwardxData8 ", _user(8))
                    strNewContent = ReplaceInHTM(strNewContent, "##oofforwardxData8")
                End If

                strNewContent = Replace(strNewContent, "@@oofforwardxData8", _user(8))
                strNewContent = Replace(strNewContent, "##oofforwardxData8", _user(8))

                If _user(7) = "" Then
                    strNewContent = Replace(strNewContent, "@@oofforwardxData7 ", _user(7))
                    strNewContent = ReplaceInHTM(strNewContent, "##oofforwardxData7")
                End If

                strNewContent = Replace(strNewContent, "@@oofforwardxData7", _user(7))
                strNewContent = Replace(strNewContent, "##oofforwardxData7", _user(7))

                If _user(6) = "" Then
                    strNewContent = Replace(strNewContent, "@@oofforwardxData6 ", _user(6))
                    strNewContent = ReplaceInHTM(strNewContent, "##oofforwardxData6")
                End If

                strNewContent = Replace(strNewContent, "@@oofforwardxData6", _user(6))
                strNewContent = Replace(strNewContent, "##oofforwardxData6", _user(6))

                If _user(5) = "" Then
                    strNewContent = Replace(strNewContent, "@@oofforwardxData5 ", _user(5))
                    strNewContent = ReplaceInHTM(strNewContent, "##oofforwardxData5")
                End If

                strNewContent = Replace(strNewContent, "@@oofforwardxData5", _user(5))
                strNewContent = Replace(strNewContent, "##oofforwardxData5", _user(5))

                If _user(4) = "" Then
                    strNewContent = Replace(strNewContent, "@@oofforwardxData4 ", _user(4))
                    strNewContent = ReplaceInHTM(strNewContent, "##oofforwardxData4")
                End If

                strNewContent = Replace(strNewContent, "@@oofforwardxData4", _user(4))
                strNewContent = Replace(strNewContent, "##oofforwardxData4", _user(4))

                If _user(3) = "" Then
                    strNewContent = Replace(strNewContent, "@@oofforwardxData3 ", _user(3))
                    strNewContent = ReplaceInHTM(strNewContent, "##oofforwardxData3")
                End If

                strNewContent = Replace(strNewContent, "@@oofforwardxData3", _user(3))
                strNewContent = Replace(strNewContent, "##oofforwardxData3", _user(3))

                If _user(2) = "" Then
                    strNewContent = Replace(strNewContent, "@@oofforwardxData2 ", _user(2))
                    strNewContent = ReplaceInHTM(strNewContent, "##oofforwardxData2")
                End If

                strNewContent = Replace(strNewContent, "@@oofforwardxData2", _user(2))
                strNewContent = Replace(strNewContent, "##oofforwardxData2", _user(2))

                ' Slot 1 is replaced last, when no longer token beginning with
                ' "@@oofforwardxData1" can remain.
                If _user(1) = "" Then
                    strNewContent = Replace(strNewContent, "@@oofforwardxData1 ", _user(1))
                    strNewContent = ReplaceInHTM(strNewContent, "##oofforwardxData1")
                End If

                strNewContent = Replace(strNewContent, "@@oofforwardxData1", _user(1))
                strNewContent = Replace(strNewContent, "##oofforwardxData1", _user(1))


                ' The ol block is gated on whether str_isMailForward is empty, but its tokens are
                ' filled with str_isMailForwardOL. Both values come from outside this method
                ' rather than from _user.
                If str_isMailForward = "" Then
                    strNewContent = Replace(strNewContent, "@@oofforwardornotol ", str_isMailForwardOL)
                    strNewContent = ReplaceInHTM(strNewContent, "##oofforwardornotol")
                End If

                ' This must run before the oofforwardornot replacement below, because
                ' "##oofforwardornot" is a prefix of "##oofforwardornotol". The reverse order
                ' would leave the forward text followed by "ol".
                strNewContent = Replace(strNewContent, "@@oofforwardornotol", str_isMailForwardOL)

                strNewContent = Replace(strNewContent, "##oofforwardornotol", str_isMailForwardOL)


                ' This marker pair is decided by str_isMailForward. When it is empty,
                ' "##oofforwardfalse" goes to ReplaceInHTM and the "##oofforwardtrue" marker is
                ' deleted; otherwise the roles swap. Note the direction: the AltRecipient pair
                ' above sends the true marker when empty.
                If str_isMailForward = "" Then
                    strNewContent = Replace(strNewContent, "@@oofforwardornot ", str_isMailForward)
                    strNewContent = ReplaceInHTM(strNewContent, "##oofforwardornot")

                    strNewContent = ReplaceInHTM(strNewContent, "##oofforwardfalse")
                    strNewContent = Replace(strNewContent, "##oofforwardtrue", "")
                Else
                    strNewContent = ReplaceInHTM(strNewContent, "##oofforwardtrue")
                    strNewContent = Replace(strNewContent, "##oofforwardfalse", "")
                End If


                ' No true/false or ol variants remain at this point, so the plain oofforwardornot
                ' tokens can take str_isMailForward without clipping longer tokens.
                strNewContent = Replace(strNewContent, "@@oofforwardornot", str_isMailForward)
                strNewContent = Replace(strNewContent, "##oofforwardornot", str_isMailForward)


                ' MessageIsForExternal is read only here, so it has no effect in demo mode. For an
                ' external message, "##oofinternal" goes to ReplaceInHTM and the "##oofexternal"
                ' marker is deleted; for an internal one, the reverse. No "@@" forms exist for
                ' this pair.
                If MessageIsForExternal Then
                    strNewContent = ReplaceInHTM(strNewContent, "##oofinternal")
                    strNewContent = Replace(strNewContent, "##oofexternal", "")
                Else
                    strNewContent = ReplaceInHTM(strNewContent, "##oofexternal")
                    strNewContent = Replace(strNewContent, "##oofinternal", "")
                End If


                ' These are the custom data slots from _user.xData, processed from fifteen down to
                ' one. Descending order matters because "@@xData1" is a prefix of "@@xData10" to
                ' "@@xData15". Example: if slot 1 held "A" and ran first, "@@xData12" would become
                ' "A2".
                If _user.xData(15) = "" Then
                    strNewContent = Replace(strNewContent, "@@xData15 ", _user.xData(15))
                    strNewContent = ReplaceInHTM(strNewContent, "##xData15")
                End If

                strNewContent = Replace(strNewContent, "@@xData15", _user.xData(15))
                strNewContent = Replace(strNewContent, "##xData15", _user.xData(15))

                If _user.xData(14) = "" Then
                    strNewContent = Replace(strNewContent, "@@xData14 ", _user.xData(14))
                    strNewContent = ReplaceInHTM(strNewContent, "##xData14")
                End If

                strNewContent = Replace(strNewContent, "@@xData14", _user.xData(14))
                strNewContent = Replace(strNewContent, "##xData14", _user.xData(14))

                If _user.xData(13) = "" Then
                    strNewContent = Replace(strNewContent, "@@xData13 ", _user.xData(13))
                    strNewContent = ReplaceInHTM(strNewContent, "##xData13")
                End If

                strNewContent = Replace(strNewContent, "@@xData13", _user.xData(13))
                strNewContent = Replace(strNewContent, "##xData13", _user.xData(13))

                If _user.xData(12) = "" Then
                    strNewContent = Replace(strNewContent, "@@xData12 ", _user.xData(12))
                    strNewContent = ReplaceInHTM(strNewContent, "##xData12")
                End If

                strNewContent = Replace(strNewContent, "@@xData12", _user.xData(12))
                strNewContent = Replace(strNewContent, "##xData12", _user.xData(12))

                If _user.xData(11) = "" Then
                    strNewContent = Replace(strNewContent, "@@xData11 ", _user.xData(11))
                    strNewContent = ReplaceInHTM(strNewContent, "##xData11")
                End If

                strNewContent = Replace(strNewContent, "@@xData11", _user.xData(11))
                strNewContent = Replace(strNewContent, "##xData11", _user.xData(11))

                ' Slot 10 is the last one sharing the "xData1" prefix. After it, only the
                ' single-digit slots remain, and none of them can clip another.
                If _user.xData(10) = "" Then
                    strNewContent = Replace(strNewContent, "@@xData10 ", _user.xData(10))
                    strNewContent = ReplaceInHTM(strNewContent, "##xData10")
                End If

                strNewContent = Replace(strNewContent, "@@xData10", _user.xData(10))
                strNewContent = Replace(strNewContent, "##xData10", _user.xData(10))

                If _user.xData(9) = "" Then
                    strNewContent = Replace(strNewContent, "@@xData9 ", _user.xData(9))
                    strNewContent = ReplaceInHTM(strNewContent, "##xData9")
                End If

                strNewContent = Replace(strNewContent, "@@xData9", _user.xData(9))
                strNewContent = Replace(strNewContent, "##xData9", _user.xData(9))

                If _user.xData(8) = "" Then
                    strNewContent = Replace(strNewContent, "@@xData8 ", _user.xData(8))
                    strNewContent = ReplaceInHTM(strNewContent, "##xData8")
                End If

                strNewContent = Replace(strNewContent, "@@xData8", _user.xData(8))
                strNewContent = Replace(strNewContent, "##xData8", _user.xData(8))

                If _user.xData(7) = "" Then
                    strNewContent = Replace(strNewContent, "@@xData7 ", _user.xData(7))
                    strNewContent = ReplaceInHTM(strNewContent, "##xData7")
                End If

                strNewContent = Replace(strNewContent, "@@xData7", _user.xData(7))
                strNewContent = Replace(strNewContent, "##xData7", _user.xData(7))

                If _user.xData(6) = "" Then
                    strNewContent = Replace(strNewContent, "@@xData6 ", _user.xData(6))
                    strNewContent = ReplaceInHTM(strNewContent, "##xData6")
                End If

                strNewContent = Replace(strNewContent, "@@xData6", _user.xData(6))
                strNewContent = Replace(strNewContent, "##xData6", _user.xData(6))

                If _user.xData(5) = "" Then
                    strNewContent = Replace(strNewContent, "@@xData5 ", _user.xData(5))
                    strNewContent = ReplaceInHTM(strNewContent, "##xData5")
                End If

                strNewContent = Replace(strNewContent, "@@xData5", _user.xData(5))
                strNewContent = Replace(strNewContent, "##xData5", _user.xData(5))

                If _user.xData(4) = "" Then
                    strNewContent = Replace(strNewContent, "@@xData4 ", _user.xData(4))
                    strNewContent = ReplaceInHTM(strNewContent, "##xData4")
                End If

                strNewContent = Replace(strNewContent, "@@xData4", _user.xData(4))
                strNewContent = Replace(strNewContent, "##xData4", _user.xData(4))

                If _user.xData(3) = "" Then
                    strNewContent = Replace(strNewContent, "@@xData3 ", _user.xData(3))
                    strNewContent = ReplaceInHTM(strNewContent, "##xData3")
                End If

                strNewContent = Replace(strNewContent, "@@xData3", _user.xData(3))
                strNewContent = Replace(strNewContent, "##xData3", _user.xData(3))

                If _user.xData(2) = "" Then
                    strNewContent = Replace(strNewContent, "@@xData2 ", _user.xData(2))
                    strNewContent = ReplaceInHTM(strNewContent, "##xData2")
                End If

                strNewContent = Replace(strNewContent, "@@xData2", _user.xData(2))
                strNewContent = Replace(strNewContent, "##xData2", _user.xData(2))

                ' Slot 1 is handled last, after every longer token that starts with "xData1" has
                ' been replaced.
                If _user.xData(1) = "" Then
                    strNewContent = Replace(strNewContent, "@@xData1 ", _user.xData(1))
                    strNewContent = ReplaceInHTM(strNewContent, "##xData1")
                End If

                strNewContent = Replace(strNewContent, "@@xData1", _user.xData(1))
                strNewContent = Replace(strNewContent, "##xData1", _user.xData(1))

            End If

            ' In demo mode, only givenName, initials, sn and personalInfo have been substituted at
            ' this point. Every other token is still in the returned text.
            Return strNewContent

        Catch ex As Exception
            ' The log line contains the login and the complete input template. The caller gets s
            ' back exactly as it was passed in, without even the empty-string normalisation from
            ' the start.
            TraceUtils.WriteLine("ERROR ReplaceInhtmVariable " & _user.Login & " --- " & s)
            Return s
        End Try

    End Function

#End Region


End Class

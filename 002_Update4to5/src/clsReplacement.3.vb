' Fills a text template with one user's directory attributes, out-of-office dates,
' forwarding-recipient details and numbered extra values, and returns the filled text. Each
' placeholder has two spellings, "@@name" and "##name", and is swapped in turn for the matching
' user value. When a value is empty, the code first removes the "@@name " spelling together with
' its trailing space and passes the "##name" spelling to ReplaceInTXT, and only then does the
' plain substitution. Date placeholders are re-rendered with cSettings.DateFormatString, and
' FuncMonthEN, FuncMonthDE and ReplaceFormattedTXTVariables run only when their markers appear in
' the text. Paired markers choose text by forwarding state and by MessageIsForExternal, the order
' of the blocks matters because some placeholder names are prefixes of others, and any exception
' returns the input unchanged.
Imports Independentsoft.Webdav


Partial Public Class clsReplacement
    ''' <summary>
    ''' Runs one long chain of substitutions over a working copy of s, and each step feeds the next,
    ''' so a value inserted early can itself be matched by a later placeholder. _user supplies every
    ''' value. MessageIsForExternal only decides which of the "##oofinternal" and "##oofexternal"
    ''' markers is kept. The result is either the fully substituted text or, after any exception,
    ''' the original s.
    ''' </summary>
    Public Function ReplaceTxTVariable(ByVal _user As User, ByVal s As String, ByVal MessageIsForExternal As Boolean) As String

        Try
            ' s itself is never modified, so the outer Catch can hand back the untouched template
            ' if any step fails.
            Dim s2 As String = s
            ' Nothing and "" both return String.Empty, so on this path the caller always receives
            ' a string and never Nothing.
            If String.IsNullOrEmpty(s2) Then Return String.Empty

            ' The empty-value handling has to run before the plain substitution below. For
            ' example, with an empty givenName and the template "@@givenName @@sn", the next line
            ' removes "@@givenName " together with the space, so the surname is not left with a
            ' leading blank. With a non-empty value the whole If is skipped and the space stays in
            ' the output.
            If _user.givenName = "" Then
                s2 = Replace(s2, "@@givenName ", _user.givenName)
                ' Only the "##" spelling goes to ReplaceInTXT, and only when the value is empty.
                ' Whatever ReplaceInTXT leaves of "##givenName" is then replaced with the empty
                ' value two lines down.
                s2 = ReplaceInTXT(s2, "##givenName")
            End If
            ' This unconditional pass covers non-empty values and any empty-value "@@givenName"
            ' that was not followed by a space. Every later attribute block repeats the same
            ' three-step pattern.
            s2 = Replace(s2, "@@givenName", _user.givenName)
            s2 = Replace(s2, "##givenName", _user.givenName)
            If _user.initials = "" Then
                s2 = Replace(s2, "@@initials ", _user.initials)
                s2 = ReplaceInTXT(s2, "##initials")
            End If
            s2 = Replace(s2, "@@initials", _user.initials)
            s2 = Replace(s2, "##initials", _user.initials)
            If _user.sn = "" Then
                s2 = Replace(s2, "@@sn ", _user.sn)
                s2 = ReplaceInTXT(s2, "##sn")
            End If
            s2 = Replace(s2, "@@sn", _user.sn)
            s2 = Replace(s2, "##sn", _user.sn)
            If _user.personalInfo = "" Then
                s2 = Replace(s2, "@@personalInfo ", _user.personalInfo)
                s2 = ReplaceInTXT(s2, "##personalInfo")
            End If
            s2 = Replace(s2, "@@personalInfo", _user.personalInfo)
            s2 = Replace(s2, "##personalInfo", _user.personalInfo)
            If _user.DisplayName = "" Then
                s2 = Replace(s2, "@@displayName ", _user.DisplayName)
                s2 = ReplaceInTXT(s2, "##displayName")
            End If
            s2 = Replace(s2, "@@displayName", _user.DisplayName)
            s2 = Replace(s2, "##displayName", _user.DisplayName)
            If _user.Description = "" Then
                s2 = Replace(s2, "@@description ", _user.Description)
                s2 = ReplaceInTXT(s2, "##description")
            End If
            s2 = Replace(s2, "@@description", _user.Description)
            s2 = Replace(s2, "##description", _user.Description)
            If _user.PhysicalDeliveryOfficeName = "" Then
                s2 = Replace(s2, "@@PhysicalDeliveryOfficeName ", _user.PhysicalDeliveryOfficeName)
                s2 = ReplaceInTXT(s2, "##PhysicalDeliveryOfficeName")
            End If
            s2 = Replace(s2, "@@PhysicalDeliveryOfficeName", _user.PhysicalDeliveryOfficeName)
            s2 = Replace(s2, "##PhysicalDeliveryOfficeName", _user.PhysicalDeliveryOfficeName)
            If _user.TelephoneNumber = "" Then
                s2 = Replace(s2, "@@telephoneNumber ", _user.TelephoneNumber)
                s2 = ReplaceInTXT(s2, "##telephoneNumber")
            End If
            s2 = Replace(s2, "@@telephoneNumber", _user.TelephoneNumber)
            s2 = Replace(s2, "##telephoneNumber", _user.TelephoneNumber)
            If _user.otherTelephone = "" Then
                s2 = Replace(s2, "@@otherTelephone ", _user.otherTelephone)
                s2 = ReplaceInTXT(s2, "##otherTelephone")
            End If
            s2 = Replace(s2, "@@otherTelephone", _user.otherTelephone)
            s2 = Replace(s2, "##otherTelephone", _user.otherTelephone)
            If _user.MailNickName = "" Then
                s2 = Replace(s2, "@@mailNickname ", _user.MailNickName)
                s2 = ReplaceInTXT(s2, "##mailNickname")
            End If
            s2 = Replace(s2, "@@mailNickname", _user.MailNickName)
            s2 = Replace(s2, "##mailNickname", _user.MailNickName)
            ' The lowered value is assigned to _user.Mail itself, not to a local, so both mail
            ' substitutions below use it. If Mail is Nothing while the setting is on, ToLower
            ' throws and the outer Catch returns the template unchanged.
            If cSettings.LowerCaseMail Then _user.Mail = _user.Mail.ToLower
            If _user.Mail = "" Then
                s2 = Replace(s2, "@@mail ", _user.Mail)
                s2 = ReplaceInTXT(s2, "##mail")
            End If
            s2 = Replace(s2, "@@mail", _user.Mail)
            s2 = Replace(s2, "##mail", _user.Mail)
            If _user.wWWHomepage = "" Then
                s2 = Replace(s2, "@@wWWHomepage ", _user.wWWHomepage)
                s2 = ReplaceInTXT(s2, "##wWWHomepage")
            End If
            s2 = Replace(s2, "@@wWWHomepage", _user.wWWHomepage)
            s2 = Replace(s2, "##wWWHomepage", _user.wWWHomepage)
            If _user.url = "" Then
                s2 = Replace(s2, "@@url ", _user.url)
                s2 = ReplaceInTXT(s2, "##url")
            End If
            s2 = Replace(s2, "@@url", _user.url)
            s2 = Replace(s2, "##url", _user.url)
            If _user.streetAdress = "" Then
                s2 = Replace(s2, "@@streetAdress ", _user.streetAdress)
                s2 = ReplaceInTXT(s2, "##streetAdress")
            End If
            s2 = Replace(s2, "@@streetAdress", _user.streetAdress)
            s2 = Replace(s2, "##streetAdress", _user.streetAdress)
            If _user.postOfficeBox = "" Then
                s2 = Replace(s2, "@@postOfficeBox ", _user.postOfficeBox)
                s2 = ReplaceInTXT(s2, "##postOfficeBox")
            End If
            s2 = Replace(s2, "@@postOfficeBox", _user.postOfficeBox)
            s2 = Replace(s2, "##postOfficeBox", _user.postOfficeBox)
            ' logonWorkstations is replaced before the one-letter "l" block that follows, for the
            ' same prefix reason.
            If _user.logonWorkstations = "" Then
                s2 = Replace(s2, "@@logonWorkstations ", _user.logonWorkstations)
                s2 = ReplaceInTXT(s2, "##logonWorkstations")
            End If
            s2 = Replace(s2, "@@logonWorkstations", _user.logonWorkstations)
            s2 = Replace(s2, "##logonWorkstations", _user.logonWorkstations)
            ' "@@l" and "##l" match the start of any placeholder beginning with "l". This works
            ' here only because logonWorkstations has already been consumed, so any new
            ' placeholder starting with "l" must be placed above this block.
            If _user.l = "" Then
                s2 = Replace(s2, "@@l ", _user.l)
                s2 = ReplaceInTXT(s2, "##l")
            End If
            s2 = Replace(s2, "@@l", _user.l)
            s2 = Replace(s2, "##l", _user.l)
            ' As with "l", the two-letter "st" placeholders depend on streetAdress having been
            ' handled earlier.
            If _user.st = "" Then
                s2 = Replace(s2, "@@st ", _user.st)
                s2 = ReplaceInTXT(s2, "##st")
            End If
            s2 = Replace(s2, "@@st", _user.st)
            s2 = Replace(s2, "##st", _user.st)
            If _user.postalCode = "" Then
                s2 = Replace(s2, "@@postalCode ", _user.postalCode)
                s2 = ReplaceInTXT(s2, "##postalCode")
            End If
            s2 = Replace(s2, "@@postalCode", _user.postalCode)
            s2 = Replace(s2, "##postalCode", _user.postalCode)
            If _user.CO = "" Then
                s2 = Replace(s2, "@@CO ", _user.CO)
                s2 = ReplaceInTXT(s2, "##CO")
            End If
            s2 = Replace(s2, "@@CO", _user.CO)
            s2 = Replace(s2, "##CO", _user.CO)
            If _user.UserPrincipalName = "" Then
                s2 = Replace(s2, "@@UserPrincipalName ", _user.UserPrincipalName)
                s2 = ReplaceInTXT(s2, "##UserPrincipalName")
            End If
            s2 = Replace(s2, "@@UserPrincipalName", _user.UserPrincipalName)
            s2 = Replace(s2, "##UserPrincipalName", _user.UserPrincipalName)
            ' The sAMAccountName placeholders take their value from _user.Login, not from a member
            ' with the marker's name.
            If _user.Login = "" Then
                s2 = Replace(s2, "@@sAMAccountName ", _user.Login)
                s2 = ReplaceInTXT(s2, "##sAMAccountName")
            End If
            s2 = Replace(s2, "@@sAMAccountName", _user.Login)
            s2 = Replace(s2, "##sAMAccountName", _user.Login)
            If _user.profilePath = "" Then
                s2 = Replace(s2, "@@profilePath ", _user.profilePath)
                s2 = ReplaceInTXT(s2, "##profilePath")
            End If
            s2 = Replace(s2, "@@profilePath", _user.profilePath)
            s2 = Replace(s2, "##profilePath", _user.profilePath)
            If _user.scriptPath = "" Then
                s2 = Replace(s2, "@@scriptPath ", _user.scriptPath)
                s2 = ReplaceInTXT(s2, "##scriptPath")
            End If
            s2 = Replace(s2, "@@scriptPath", _user.scriptPath)
            s2 = Replace(s2, "##scriptPath", _user.scriptPath)
            If _user.homeDirectory = "" Then
                s2 = Replace(s2, "@@homeDirectory ", _user.homeDirectory)
                s2 = ReplaceInTXT(s2, "##homeDirectory")
            End If
            s2 = Replace(s2, "@@homeDirectory", _user.homeDirectory)
            s2 = Replace(s2, "##homeDirectory", _user.homeDirectory)
            If _user.homeDrive = "" Then
                s2 = Replace(s2, "@@homeDrive ", _user.homeDrive)
                s2 = ReplaceInTXT(s2, "##homeDrive")
            End If
            s2 = Replace(s2, "@@homeDrive", _user.homeDrive)
            s2 = Replace(s2, "##homeDrive", _user.homeDrive)
            If _user.homePhone = "" Then
                s2 = Replace(s2, "@@homePhone ", _user.homePhone)
                s2 = ReplaceInTXT(s2, "##homePhone")
            End If
            s2 = Replace(s2, "@@homePhone", _user.homePhone)
            s2 = Replace(s2, "##homePhone", _user.homePhone)
            If _user.otherHomePhone = "" Then
                s2 = Replace(s2, "@@otherHomePhone ", _user.otherHomePhone)
                s2 = ReplaceInTXT(s2, "##otherHomePhone")
            End If
            s2 = Replace(s2, "@@otherHomePhone", _user.otherHomePhone)
            s2 = Replace(s2, "##otherHomePhone", _user.otherHomePhone)
            If _user.pager = "" Then
                s2 = Replace(s2, "@@pager ", _user.pager)
                s2 = ReplaceInTXT(s2, "##pager")
            End If
            s2 = Replace(s2, "@@pager", _user.pager)
            s2 = Replace(s2, "##pager", _user.pager)
            If _user.otherPager = "" Then
                s2 = Replace(s2, "@@otherPager ", _user.otherPager)
                s2 = ReplaceInTXT(s2, "##otherPager")
            End If
            s2 = Replace(s2, "@@otherPager", _user.otherPager)
            s2 = Replace(s2, "##otherPager", _user.otherPager)
            If _user.mobile = "" Then
                s2 = Replace(s2, "@@mobile ", _user.mobile)
                s2 = ReplaceInTXT(s2, "##mobile")
            End If
            s2 = Replace(s2, "@@mobile", _user.mobile)
            s2 = Replace(s2, "##mobile", _user.mobile)
            If _user.otherMobile = "" Then
                s2 = Replace(s2, "@@otherMobile ", _user.otherMobile)
                s2 = ReplaceInTXT(s2, "##otherMobile")
            End If
            s2 = Replace(s2, "@@otherMobile", _user.otherMobile)
            s2 = Replace(s2, "##otherMobile", _user.otherMobile)
            If _user.FacsimileTelephoneNumber = "" Then
                s2 = Replace(s2, "@@facsimileTelephoneNumber ", _user.FacsimileTelephoneNumber)
                s2 = ReplaceInTXT(s2, "##facsimileTelephoneNumber")
            End If
            s2 = Replace(s2, "@@facsimileTelephoneNumber", _user.FacsimileTelephoneNumber)
            s2 = Replace(s2, "##facsimileTelephoneNumber", _user.FacsimileTelephoneNumber)
            If _user.otherFacsimileTelephoneNumber = "" Then
                s2 = Replace(s2, "@@otherFacsimileTelephoneNumber ", _user.otherFacsimileTelephoneNumber)
                s2 = ReplaceInTXT(s2, "##otherFacsimileTelephoneNumber")
            End If
            s2 = Replace(s2, "@@otherFacsimileTelephoneNumber", _user.otherFacsimileTelephoneNumber)
            s2 = Replace(s2, "##otherFacsimileTelephoneNumber", _user.otherFacsimileTelephoneNumber)
            If _user.ipPhone = "" Then
                s2 = Replace(s2, "@@ipPhone ", _user.ipPhone)
                s2 = ReplaceInTXT(s2, "##ipPhone")
            End If
            s2 = Replace(s2, "@@ipPhone", _user.ipPhone)
            s2 = Replace(s2, "##ipPhone", _user.ipPhone)
            If _user.otherIpPhone = "" Then
                s2 = Replace(s2, "@@otherIpPhone ", _user.otherIpPhone)
                s2 = ReplaceInTXT(s2, "##otherIpPhone")
            End If
            s2 = Replace(s2, "@@otherIpPhone", _user.otherIpPhone)
            s2 = Replace(s2, "##otherIpPhone", _user.otherIpPhone)
            ' Both the empty-value handling and the plain substitution handle "info_Enter" before
            ' "info". For example, if "@@info" ran first, "@@info_Enter" would turn into the info
            ' value followed by "_Enter".
            If _user.info = "" Then
                s2 = Replace(s2, "@@info_Enter ", _user.info)
                s2 = ReplaceInTXT(s2, "##info_Enter")
                s2 = Replace(s2, "@@info ", _user.info)
                s2 = ReplaceInTXT(s2, "##info")
            End If
            ' Both spellings are filled with the same info value.
            s2 = Replace(s2, "@@info_Enter", _user.info)
            s2 = Replace(s2, "##info_Enter", _user.info)
            s2 = Replace(s2, "@@info", _user.info)
            s2 = Replace(s2, "##info", _user.info)
            If _user.title = "" Then
                s2 = Replace(s2, "@@title ", _user.title)
                s2 = ReplaceInTXT(s2, "##title")
            End If
            s2 = Replace(s2, "@@title", _user.title)
            s2 = Replace(s2, "##title", _user.title)
            If _user.department = "" Then
                s2 = Replace(s2, "@@department ", _user.department)
                s2 = ReplaceInTXT(s2, "##department")
            End If
            s2 = Replace(s2, "@@department", _user.department)
            s2 = Replace(s2, "##department", _user.department)
            If _user.company = "" Then
                s2 = Replace(s2, "@@company ", _user.company)
                s2 = ReplaceInTXT(s2, "##company")
            End If
            s2 = Replace(s2, "@@company", _user.company)
            s2 = Replace(s2, "##company", _user.company)
            If _user.manager = "" Then
                s2 = Replace(s2, "@@manager ", _user.manager)
                s2 = ReplaceInTXT(s2, "##manager")
            End If
            s2 = Replace(s2, "@@manager", _user.manager)
            s2 = Replace(s2, "##manager", _user.manager)
            ' From here on, each single-value block follows the same shape as the ones above, with
            ' no prefix conflicts among the remaining names.
            If _user.cn = "" Then
                s2 = Replace(s2, "@@cn ", _user.cn)
                s2 = ReplaceInTXT(s2, "##cn")
            End If
            s2 = Replace(s2, "@@cn", _user.cn)
            s2 = Replace(s2, "##cn", _user.cn)
            If _user.DistinguishedName = "" Then
                s2 = Replace(s2, "@@distinguishedName ", _user.DistinguishedName)
                s2 = ReplaceInTXT(s2, "##distinguishedName")
            End If
            s2 = Replace(s2, "@@distinguishedName", _user.DistinguishedName)
            s2 = Replace(s2, "##distinguishedName", _user.DistinguishedName)
            If _user.personalTitle = "" Then
                s2 = Replace(s2, "@@personalTitle ", _user.personalTitle)
                s2 = ReplaceInTXT(s2, "##personalTitle")
            End If
            s2 = Replace(s2, "@@personalTitle", _user.personalTitle)
            s2 = Replace(s2, "##personalTitle", _user.personalTitle)
            If _user.extensionName = "" Then
                s2 = Replace(s2, "@@extensionName ", _user.extensionName)
                s2 = ReplaceInTXT(s2, "##extensionName")
            End If
            s2 = Replace(s2, "@@extensionName", _user.extensionName)
            s2 = Replace(s2, "##extensionName", _user.extensionName)


            ' The default "dd.MM.yyyy" writes a two-digit day, a two-digit month and a four-digit
            ' year separated by dots. It is used when the setting is Nothing or empty.
            Dim DisplayFormat As String = cSettings.DateFormatString
            If String.IsNullOrEmpty(DisplayFormat) Then
                DisplayFormat = "dd.MM.yyyy"
            End If

            '-------OOF
            If _user.oofFrom = "" Then
                ' Empty out-of-office dates get the same space-trimming and ReplaceInTXT treatment
                ' as the attributes, outside the Try blocks, because nothing here can fail on an
                ' empty value.
                s2 = Replace(s2, "@@ooffrom ", _user.oofFrom)
                s2 = ReplaceInTXT(s2, "##ooffrom")
            End If
            ' Each spelling has its own Try, so a failed date conversion for "@@ooffrom" still
            ' lets "##ooffrom" be processed, and neither failure reaches the outer Catch.
            Try
                If String.IsNullOrEmpty(_user.oofFrom) Then
                    s2 = Replace(s2, "@@ooffrom", _user.oofFrom)
                Else
                    ' CDate parses the stored string according to the current culture, and Format
                    ' renders it again with DisplayFormat. A stored value in another layout
                    ' therefore comes out in the configured layout, provided CDate accepts it.
                    s2 = Replace(s2, "@@ooffrom", Format(CDate(_user.oofFrom), DisplayFormat))
                End If
            Catch ex11 As Exception
                ' On a parse failure the error is written to the trace and the next line inserts
                ' the raw oofFrom text unformatted, so the placeholder never stays in the output.
                TraceUtils.WriteLine("ERROR Replace Date ooffrom in ReplaceTxtVariable" & ex11.Message)
                s2 = Replace(s2, "@@ooffrom", _user.oofFrom)
            End Try
            Try
                If String.IsNullOrEmpty(_user.oofFrom) Then
                    s2 = Replace(s2, "##ooffrom", _user.oofFrom)
                Else
                    ' This is the same conversion as for the "@@" spelling; both spellings of
                    ' every date placeholder produce identical text.
                    s2 = Replace(s2, "##ooffrom", Format(CDate(_user.oofFrom), DisplayFormat))
                End If
            Catch ex12 As Exception
                TraceUtils.WriteLine("ERROR Replace Date ooffrom in ReplaceTxtVariable" & ex12.Message)
                s2 = Replace(s2, "##ooffrom", _user.oofFrom)
            End Try

            ' oofTo, oofAt and oofBack repeat the oofFrom sequence: empty handling first, then a
            ' separately guarded formatted substitution for each spelling.
            If _user.oofTo = "" Then
                s2 = Replace(s2, "@@oofto ", _user.oofTo)
                s2 = ReplaceInTXT(s2, "##oofto")
            End If
            Try
                If String.IsNullOrEmpty(_user.oofTo) Then
                    s2 = Replace(s2, "@@oofto", _user.oofTo)
                Else
                    s2 = Replace(s2, "@@oofto", Format(CDate(_user.oofTo), DisplayFormat))
                End If
            Catch ex11 As Exception
                TraceUtils.WriteLine("ERROR Replace Date oofto in ReplaceTxtVariable" & ex11.Message)
                s2 = Replace(s2, "@@oofto", _user.oofTo)
            End Try

            Try
                If String.IsNullOrEmpty(_user.oofTo) Then
                    s2 = Replace(s2, "##oofto", _user.oofTo)
                Else
                    s2 = Replace(s2, "##oofto", Format(CDate(_user.oofTo), DisplayFormat))
                End If
            Catch ex12 As Exception
                TraceUtils.WriteLine("ERROR Replace Date oofto in ReplaceTxtVariable" & ex12.Message)
                s2 = Replace(s2, "##oofto", _user.oofTo)
            End Try

            ' The fallback after a parse failure again inserts the raw stored text, so a malformed
            ' date still reaches the output verbatim.
            If _user.oofAt = "" Then
                s2 = Replace(s2, "@@oofat ", _user.oofAt)
                s2 = ReplaceInTXT(s2, "##oofat")
            End If
            Try
                If String.IsNullOrEmpty(_user.oofAt) Then
                    s2 = Replace(s2, "@@oofat", _user.oofAt)
                Else
                    s2 = Replace(s2, "@@oofat", Format(CDate(_user.oofAt), DisplayFormat))
                End If
            Catch ex11 As Exception
                TraceUtils.WriteLine("ERROR Replace Date oofat in ReplaceTxtVariable" & ex11.Message)
                s2 = Replace(s2, "@@oofat", _user.oofAt)
            End Try

            Try
                If String.IsNullOrEmpty(_user.oofAt) Then
                    s2 = Replace(s2, "##oofat", _user.oofAt)
                Else
                    s2 = Replace(s2, "##oofat", Format(CDate(_user.oofAt), DisplayFormat))
                End If
            Catch ex12 As Exception
                TraceUtils.WriteLine("ERROR Replace Date oofat in ReplaceTxtVariable" & ex12.Message)
                s2 = Replace(s2, "##oofat", _user.oofAt)
            End Try

            ' oofBack is the last of the four dates, and all four use the same DisplayFormat.
            If _user.oofBack = "" Then
                s2 = Replace(s2, "@@oofback ", _user.oofBack)
                s2 = ReplaceInTXT(s2, "##oofback")
            End If
            Try
                If String.IsNullOrEmpty(_user.oofBack) Then
                    s2 = Replace(s2, "@@oofback", _user.oofBack)
                Else
                    s2 = Replace(s2, "@@oofback", Format(CDate(_user.oofBack), DisplayFormat))
                End If
            Catch ex11 As Exception
                TraceUtils.WriteLine("ERROR Replace Date oofback in ReplaceTxtVariable" & ex11.Message)
                s2 = Replace(s2, "@@oofback", _user.oofBack)
            End Try

            Try
                If String.IsNullOrEmpty(_user.oofBack) Then
                    s2 = Replace(s2, "##oofback", _user.oofBack)
                Else
                    ' After this block no "@@"/"##" date placeholders remain, so the
                    ' month-function markers below only see text that the plain date substitution
                    ' has not touched.
                    s2 = Replace(s2, "##oofback", Format(CDate(_user.oofBack), DisplayFormat))
                End If
            Catch ex12 As Exception
                TraceUtils.WriteLine("ERROR Replace Date oofback in ReplaceTxtVariable" & ex12.Message)
                s2 = Replace(s2, "##oofback", _user.oofBack)
            End Try
            'NEU 16.03.06 OOF Format 2-stellig, 4-stellig
            If s2.IndexOf("oofformat") > -1 Then s2 = ReplaceFormattedTXTVariables(_user, s2)
            ' The FuncMonthEN markers are processed only when the matching date is set; with an
            ' empty date their markers stay in the text. The containment tests are case-sensitive,
            ' so markers written in another case are skipped.
            If s2.IndexOf("FuncMonthEN(from") > -1 Then
                If Not String.IsNullOrEmpty(_user.oofFrom) Then
                    s2 = FuncMonthEN("from", s2, _user.oofFrom)
                    ' When a from date exists, the "at" markers are handed to FuncMonthEN with the
                    ' literal "xx" in place of a date, before the "at" check below runs.
                    s2 = FuncMonthEN("at", s2, "xx")
                End If
            End If
            If s2.IndexOf("FuncMonthEN(to") > -1 Then
                If Not String.IsNullOrEmpty(_user.oofTo) Then
                    s2 = FuncMonthEN("to", s2, _user.oofTo)
                End If
            End If
            ' For an at date the reverse applies: FuncMonthEN then processes both the "from" and
            ' the "to" markers with "xx".
            If s2.IndexOf("FuncMonthEN(at") > -1 Then
                If Not String.IsNullOrEmpty(_user.oofAt) Then
                    s2 = FuncMonthEN("at", s2, _user.oofAt)
                    s2 = FuncMonthEN("from", s2, "xx")
                    s2 = FuncMonthEN("to", s2, "xx")
                End If
            End If
            If s2.IndexOf("FuncMonthEN(back") > -1 Then
                If Not String.IsNullOrEmpty(_user.oofBack) Then
                    s2 = FuncMonthEN("back", s2, _user.oofBack)
                End If
            End If
            ' The German variant mirrors the English sequence step for step, including the "xx"
            ' calls between "from" and "at", so the two must be changed together.
            If s2.IndexOf("FuncMonthDE(from") > -1 Then
                If Not String.IsNullOrEmpty(_user.oofFrom) Then
                    s2 = FuncMonthDE("from", s2, _user.oofFrom)
                    s2 = FuncMonthDE("at", s2, "xx")
                End If
            End If
            If s2.IndexOf("FuncMonthDE(to") > -1 Then
                If Not String.IsNullOrEmpty(_user.oofTo) Then
                    s2 = FuncMonthDE("to", s2, _user.oofTo)
                End If
            End If
            If s2.IndexOf("FuncMonthDE(at") > -1 Then
                If Not String.IsNullOrEmpty(_user.oofAt) Then
                    s2 = FuncMonthDE("at", s2, _user.oofAt)
                    s2 = FuncMonthDE("from", s2, "xx")
                    s2 = FuncMonthDE("to", s2, "xx")
                End If
            End If
            If s2.IndexOf("FuncMonthDE(back") > -1 Then
                If Not String.IsNullOrEmpty(_user.oofBack) Then
                    s2 = FuncMonthDE("back", s2, _user.oofBack)
                End If
            End If

            '----------OOF forward
            If _user.altgivenName = "" Then
                ' The forwarding section draws on the alt* members of _user, and the same prefix
                ' rule applies. For example, "@@oofforwardmail" and "@@mail" do not clash, because
                ' the longer name does not contain the shorter one.
                s2 = Replace(s2, "@@oofforwardgivenName ", _user.altgivenName)
                s2 = ReplaceInTXT(s2, "##oofforwardgivenName")
            End If
            s2 = Replace(s2, "@@oofforwardgivenName", _user.altgivenName)
            s2 = Replace(s2, "##oofforwardgivenName", _user.altgivenName)

            If _user.altsn = "" Then
                s2 = Replace(s2, "@@oofforwardsn ", _user.altsn)
                s2 = ReplaceInTXT(s2, "##oofforwardsn")
            End If
            s2 = Replace(s2, "@@oofforwardsn", _user.altsn)
            s2 = Replace(s2, "##oofforwardsn", _user.altsn)

            If _user.altTitle = "" Then
                s2 = Replace(s2, "@@oofforwardtitle ", _user.altTitle)
                s2 = ReplaceInTXT(s2, "##oofforwardtitle")
            End If
            s2 = Replace(s2, "@@oofforwardtitle", _user.altTitle)
            s2 = Replace(s2, "##oofforwardtitle", _user.altTitle)

            If _user.altDisplayname = "" Then
                s2 = Replace(s2, "@@oofforwarddisplayName ", _user.altDisplayname)
                s2 = ReplaceInTXT(s2, "##oofforwarddisplayName")
            End If
            s2 = Replace(s2, "@@oofforwarddisplayName", _user.altDisplayname)
            s2 = Replace(s2, "##oofforwarddisplayName", _user.altDisplayname)

            ' The true/false marker pair is resolved before the plain "##oofforwarduser"
            ' replacement, because that shorter marker is a prefix of both. With no recipient,
            ' "usertrue" goes to ReplaceInTXT and the "userfalse" marker is deleted; with a
            ' recipient, the roles swap. Only the marker text is removed, not any text around it.
            If _user.AltRecipient = "" Then
                s2 = ReplaceInTXT(s2, "##oofforwardusertrue")
                s2 = Replace(s2, "##oofforwarduserfalse", "")
                s2 = Replace(s2, "@@oofforwarduser ", _user.AltRecipient)
                s2 = ReplaceInTXT(s2, "##oofforwarduser")
            Else
                s2 = ReplaceInTXT(s2, "##oofforwarduserfalse")
                s2 = Replace(s2, "##oofforwardusertrue", "")
            End If
            ' This runs on both branches, so "@@oofforwarduser" and any remaining
            ' "##oofforwarduser" get the recipient, or nothing when it is empty.
            s2 = Replace(s2, "@@oofforwarduser", _user.AltRecipient)
            s2 = Replace(s2, "##oofforwarduser", _user.AltRecipient)

            If _user.AltRecipientmail = "" Then
                s2 = Replace(s2, "@@oofforwardmail ", _user.AltRecipientmail)
                s2 = ReplaceInTXT(s2, "##oofforwardmail")
            End If
            s2 = Replace(s2, "@@oofforwardmail", _user.AltRecipientmail)
            s2 = Replace(s2, "##oofforwardmail", _user.AltRecipientmail)

            If _user.AltRecipienttelephoneNumber = "" Then
                s2 = Replace(s2, "@@oofforwardtelephoneNumber ", _user.AltRecipienttelephoneNumber)
                s2 = ReplaceInTXT(s2, "##oofforwardtelephoneNumber")
            End If
            s2 = Replace(s2, "@@oofforwardtelephoneNumber", _user.AltRecipienttelephoneNumber)
            s2 = Replace(s2, "##oofforwardtelephoneNumber", _user.AltRecipienttelephoneNumber)

            If _user.AltRecipientMobile = "" Then
                s2 = Replace(s2, "@@oofforwardmobile ", _user.AltRecipientMobile)
                s2 = ReplaceInTXT(s2, "##oofforwardmobile")
            End If
            s2 = Replace(s2, "@@oofforwardmobile", _user.AltRecipientMobile)
            s2 = Replace(s2, "##oofforwardmobile", _user.AltRecipientMobile)

            If _user.AltRecipientfacsimileTelephoneNumber = "" Then
                s2 = Replace(s2, "@@oofforwardfacsimileTelephoneNumber ", _user.AltRecipientfacsimileTelephoneNumber)
                s2 = ReplaceInTXT(s2, "##oofforwardfacsimileTelephoneNumber")
            End If
            s2 = Replace(s2, "@@oofforwardfacsimileTelephoneNumber", _user.AltRecipientfacsimileTelephoneNumber)
            s2 = Replace(s2, "##oofforwardfacsimileTelephoneNumber", _user.AltRecipientfacsimileTelephoneNumber)

            If _user.AltRecipienthomePhone = "" Then
                s2 = Replace(s2, "@@oofforwardhomePhone ", _user.AltRecipienthomePhone)
                s2 = ReplaceInTXT(s2, "##oofforwardhomePhone")
            End If
            s2 = Replace(s2, "@@oofforwardhomePhone", _user.AltRecipienthomePhone)
            s2 = Replace(s2, "##oofforwardhomePhone", _user.AltRecipienthomePhone)

            ' These values come from the default indexer of _user with the same number. They are
            ' processed from 14 down to 1 because "@@oofforwardxData1" is a prefix of
            ' "@@oofforwardxData10" through "@@oofforwardxData14". Handling 1 first would turn
            ' "@@oofforwardxData12" into the value for 1 followed by "2".
            If _user(14) = "" Then
                s2 = Replace(s2, "@@oofforwardxData14 ", _user(14))
                s2 = ReplaceInTXT(s2, "##oofforwardxData14")
            End If
            s2 = Replace(s2, "@@oofforwardxData14", _user(14))
            s2 = Replace(s2, "##oofforwardxData14", _user(14))
            If _user(13) = "" Then
                s2 = Replace(s2, "@@oofforwardxData13 ", _user(13))
                s2 = ReplaceInTXT(s2, "##oofforwardxData13")
            End If
            s2 = Replace(s2, "@@oofforwardxData13", _user(13))
            s2 = Replace(s2, "##oofforwardxData13", _user(13))
            If _user(12) = "" Then
                s2 = Replace(s2, "@@oofforwardxData12 ", _user(12))
                s2 = ReplaceInTXT(s2, "##oofforwardxData12")
            End If
            s2 = Replace(s2, "@@oofforwardxData12", _user(12))
            s2 = Replace(s2, "##oofforwardxData12", _user(12))
            If _user(11) = "" Then
                s2 = Replace(s2, "@@oofforwardxData11 ", _user(11))
                s2 = ReplaceInTXT(s2, "##oofforwardxData11")
            End If
            s2 = Replace(s2, "@@oofforwardxData11", _user(11))
            s2 = Replace(s2, "##oofforwardxData11", _user(11))
            If _user(10) = "" Then
                s2 = Replace(s2, "@@oofforwardxData10 ", _user(10))
                s2 = ReplaceInTXT(s2, "##oofforwardxData10")
            End If
            s2 = Replace(s2, "@@oofforwardxData10", _user(10))
            s2 = Replace(s2, "##oofforwardxData10", _user(10))
            If _user(9) = "" Then
                s2 = Replace(s2, "@@oofforwardxData9 ", _user(9))
                s2 = ReplaceInTXT(s2, "##oofforwardxData9")
            End If
            s2 = Replace(s2, "@@oofforwardxData9", _user(9))
            s2 = Replace(s2, "##oofforwardxData9", _user(9))
            If _user(8) = "" Then
                s2 = Replace(s2, "@@oofforwardxData8 ", _user(8))
                s2 = ReplaceInTXT(s2, "##oofforwardxData8")
            End If
            s2 = Replace(s2, "@@oofforwardxData8", _user(8))
            s2 = Replace(s2, "##oofforwardxData8", _user(8))
            If _user(7) = "" Then
                s2 = Replace(s2, "@@oofforwardxData7 ", _user(7))
                s2 = ReplaceInTXT(s2, "##oofforwardxData7")
            End If
            s2 = Replace(s2, "@@oofforwardxData7", _user(7))
            s2 = Replace(s2, "##oofforwardxData7", _user(7))
            If _user(6) = "" Then
                s2 = Replace(s2, "@@oofforwardxData6 ", _user(6))
                s2 = ReplaceInTXT(s2, "##oofforwardxData6")
            End If
            s2 = Replace(s2, "@@oofforwardxData6", _user(6))
            s2 = Replace(s2, "##oofforwardxData6", _user(6))
            If _user(5) = "" Then
                s2 = Replace(s2, "@@oofforwardxData5 ", _user(5))
                s2 = ReplaceInTXT(s2, "##oofforwardxData5")
            End If
            s2 = Replace(s2, "@@oofforwardxData5", _user(5))
            s2 = Replace(s2, "##oofforwardxData5", _user(5))
            If _user(4) = "" Then
                s2 = Replace(s2, "@@oofforwardxData4 ", _user(4))
                s2 = ReplaceInTXT(s2, "##oofforwardxData4")
            End If
            s2 = Replace(s2, "@@oofforwardxData4", _user(4))
            s2 = Replace(s2, "##oofforwardxData4", _user(4))
            If _user(3) = "" Then
                s2 = Replace(s2, "@@oofforwardxData3 ", _user(3))
                s2 = ReplaceInTXT(s2, "##oofforwardxData3")
            End If
            s2 = Replace(s2, "@@oofforwardxData3", _user(3))
            s2 = Replace(s2, "##oofforwardxData3", _user(3))
            If _user(2) = "" Then
                s2 = Replace(s2, "@@oofforwardxData2 ", _user(2))
                s2 = ReplaceInTXT(s2, "##oofforwardxData2")
            End If
            s2 = Replace(s2, "@@oofforwardxData2", _user(2))
            s2 = Replace(s2, "##oofforwardxData2", _user(2))
            If _user(1) = "" Then
                s2 = Replace(s2, "@@oofforwardxData1 ", _user(1))
                s2 = ReplaceInTXT(s2, "##oofforwardxData1")
            End If
            ' Index 1 is last, so by now every longer name sharing its prefix has already been
            ' replaced.
            s2 = Replace(s2, "@@oofforwardxData1", _user(1))
            s2 = Replace(s2, "##oofforwardxData1", _user(1))
            'NEU: OOF forward Template 
            If str_isMailForward = "" Then
                ' The empty test here uses str_isMailForward, while the inserted text comes from
                ' str_isMailForwardOL. Both are members of the class declared outside this method.
                ' "ornotol" is handled before "ornot" because the shorter name is its prefix.
                s2 = Replace(s2, "@@oofforwardornotol ", str_isMailForwardOL)
                s2 = ReplaceInTXT(s2, "##oofforwardornotol")
            End If
            s2 = Replace(s2, "@@oofforwardornotol", str_isMailForwardOL)
            s2 = Replace(s2, "##oofforwardornotol", str_isMailForwardOL)
            ' With an empty str_isMailForward, "##oofforwardfalse" goes to ReplaceInTXT and the
            ' "true" marker is deleted; otherwise the roles swap. This is the same scheme as the
            ' recipient pair above.
            If str_isMailForward = "" Then
                s2 = Replace(s2, "@@oofforwardornot ", str_isMailForward)
                s2 = ReplaceInTXT(s2, "##oofforwardornot")
                s2 = ReplaceInTXT(s2, "##oofforwardfalse")
                s2 = Replace(s2, "##oofforwardtrue", "")
            Else
                s2 = ReplaceInTXT(s2, "##oofforwardtrue")
                s2 = Replace(s2, "##oofforwardfalse", "")
            End If
            s2 = Replace(s2, "@@oofforwardornot", str_isMailForward)
            s2 = Replace(s2, "##oofforwardornot", str_isMailForward)
            ' External messages pass "##oofinternal" to ReplaceInTXT and drop the "##oofexternal"
            ' markers; internal messages do the opposite. Only the "##" spelling exists for this
            ' pair.
            If MessageIsForExternal = True Then
                s2 = ReplaceInTXT(s2, "##oofinternal")
                s2 = Replace(s2, "##oofexternal", "")
            Else
                s2 = ReplaceInTXT(s2, "##oofexternal")
                s2 = Replace(s2, "##oofinternal", "")
            End If

            'Neu: xData 16.04.2007
            If _user.xData(15) = "" Then
                s2 = Replace(s2, "@@xData15 ", _user.xData(15))
                s2 = ReplaceInTXT(s2, "##xData15")
            End If
            s2 = Replace(s2, "@@xData15", _user.xData(15))
            s2 = Replace(s2, "##xData15", _user.xData(15))
            If _user.xData(14) = "" Then
                s2 = Replace(s2, "@@xData14 ", _user.xData(14))
                s2 = ReplaceInTXT(s2, "##xData14")
            End If
            s2 = Replace(s2, "@@xData14", _user.xData(14))
            s2 = Replace(s2, "##xData14", _user.xData(14))
            If _user.xData(13) = "" Then
                s2 = Replace(s2, "@@xData13 ", _user.xData(13))
                s2 = ReplaceInTXT(s2, "##xData13")
            End If
            s2 = Replace(s2, "@@xData13", _user.xData(13))
            s2 = Replace(s2, "##xData13", _user.xData(13))
            If _user.xData(12) = "" Then
                s2 = Replace(s2, "@@xData12 ", _user.xData(12))
                s2 = ReplaceInTXT(s2, "##xData12")
            End If
            s2 = Replace(s2, "@@xData12", _user.xData(12))
            s2 = Replace(s2, "##xData12", _user.xData(12))
            If _user.xData(11) = "" Then
                s2 = Replace(s2, "@@xData11 ", _user.xData(11))
                s2 = ReplaceInTXT(s2, "##xData11")
            End If
            s2 = Replace(s2, "@@xData11", _user.xData(11))
            s2 = Replace(s2, "##xData11", _user.xData(11))
            If _user.xData(10) = "" Then
                s2 = Replace(s2, "@@xData10 ", _user.xData(10))
                s2 = ReplaceInTXT(s2, "##xData10")
            End If
            s2 = Replace(s2, "@@xData10", _user.xData(10))
            s2 = Replace(s2, "##xData10", _user.xData(10))
            If _user.xData(9) = "" Then
                s2 = Replace(s2, "@@xData9 ", _user.xData(9))
                s2 = ReplaceInTXT(s2, "##xData9")
            End If
            s2 = Replace(s2, "@@xData9", _user.xData(9))
            s2 = Replace(s2, "##xData9", _user.xData(9))
            If _user.xData(8) = "" Then
                s2 = Replace(s2, "@@xData8 ", _user.xData(8))
                s2 = ReplaceInTXT(s2, "##xData8")
            End If
            s2 = Replace(s2, "@@xData8", _user.xData(8))
            s2 = Replace(s2, "##xData8", _user.xData(8))
            If _user.xData(7) = "" Then
                s2 = Replace(s2, "@@xData7 ", _user.xData(7))
                s2 = ReplaceInTXT(s2, "##xData7")
            End If
            s2 = Replace(s2, "@@xData7", _user.xData(7))
            s2 = Replace(s2, "##xData7", _user.xData(7))
            If _user.xData(6) = "" Then
                s2 = Replace(s2, "@@xData6 ", _user.xData(6))
                s2 = ReplaceInTXT(s2, "##xData6")
            End If
            s2 = Replace(s2, "@@xData6", _user.xData(6))
            s2 = Replace(s2, "##xData6", _user.xData(6))
            If _user.xData(5) = "" Then
                s2 = Replace(s2, "@@xData5 ", _user.xData(5))
                s2 = ReplaceInTXT(s2, "##xData5")
            End If
            s2 = Replace(s2, "@@xData5", _user.xData(5))
            s2 = Replace(s2, "##xData5", _user.xData(5))
            If _user.xData(4) = "" Then
                s2 = Replace(s2, "@@xData4 ", _user.xData(4))
                s2 = ReplaceInTXT(s2, "##xData4")
            End If
            s2 = Replace(s2, "@@xData4", _user.xData(4))
            s2 = Replace(s2, "##xData4", _user.xData(4))
            If _user.xData(3) = "" Then
                s2 = Replace(s2, "@@xData3 ", _user.xData(3))
                s2 = ReplaceInTXT(s2, "##xData3")
            End If
            s2 = Replace(s2, "@@xData3", _user.xData(3))
            s2 = Replace(s2, "##xData3", _user.xData(3))
            If _user.xData(2) = "" Then
                s2 = Replace(s2, "@@xData2 ", _user.xData(2))
                s2 = ReplaceInTXT(s2, "##xData2")
            End If
            s2 = Replace(s2, "@@xData2", _user.xData(2))
            s2 = Replace(s2, "##xData2", _user.xData(2))
            If _user.xData(1) = "" Then
                s2 = Replace(s2, "@@xData1 ", _user.xData(1))
                s2 = ReplaceInTXT(s2, "##xData1")
            End If
            ' xData1 comes last, after all xData10 to xData15 placeholders are gone.
            s2 = Replace(s2, "@@xData1", _user.xData(1))
            s2 = Replace(s2, "##xData1", _user.xData(1))

            ' Only a run with no exception reaches this point and returns the substituted copy.
            Return s2
        Catch ex As Exception
            ' The trace line records the login and the original template, but not the exception
            ' message.
            TraceUtils.WriteLine("ERROR ReplaceInTXTVariable " & _user.Login & " --- " & s)
            ' Any substitutions made so far are discarded and the caller gets s exactly as passed
            ' in, apart from a Mail value already lowercased on _user.
            Return s
        End Try

    End Function

End Class

' Fills a plain-text template with a user's directory attributes, out-of-office dates,
' forwarding-recipient details and numbered extra-data slots, and returns the filled text. Each
' placeholder has two spellings, @@name and ##name. When the value is filled, both spellings are
' swapped for it. When the value is empty, the ## spelling is first handed to ReplaceInTXT. One
' string buffer is threaded through a fixed sequence of Strings.Replace calls, so each step sees
' the output of every earlier step, and the order of the steps decides which of two overlapping
' tokens wins. Besides the User passed in, the result depends on shared settings and forwarding
' flags read from modConvert4to5 and on the helpers ReplaceInTXT, ReplaceFormattedTXTVariables,
' FuncMonthEN and FuncMonthDE.
Partial Public Class clsReplacement

#Region "Txt Placeholder"

    ''' <summary>
    ''' Returns String.Empty for a null or empty template. Otherwise it returns the substituted
    ''' text, or the untouched s if any step throws outside the per-date handlers.
    ''' MessageIsForExternal affects only the ##oofinternal and ##oofexternal markers near the end.
    ''' Every step reads members of _user.
    ''' </summary>
    Public Function ReplaceTxTVariable(ByVal _user As User, ByVal s As String, ByVal MessageIsForExternal As Boolean) As String

        Try
            ' buffer carries the text through every step, while s stays unchanged so the outer
            ' Catch can hand back the template exactly as received.
            Dim buffer As String = s
            ' IsNullOrEmpty treats Nothing the same as an empty string, so a missing template
            ' yields String.Empty rather than Nothing.
            If String.IsNullOrEmpty(buffer) Then
                Return String.Empty

            Else

                ' Pattern repeated for every attribute below. VB's = operator treats Nothing and
                ' "" as equal, so a missing value also takes this branch. Inside it, "@@givenName
                ' " with its trailing space is replaced by the empty value, which removes the
                ' token and one following space together. Example: with givenName empty and sn
                ' "Q", "Dear @@givenName @@sn" becomes "Dear @@sn" here and then "Dear Q" in the
                ' sn block.
                If _user.givenName = "" Then
                    buffer = Replace(buffer, "@@givenName ", _user.givenName)
                    ' ReplaceInTXT receives the ## spelling only when the value is empty. When a
                    ' value is present, the ## spelling is swapped exactly like the @@ one on the
                    ' next lines.
                    buffer = ReplaceInTXT(buffer, "##givenName")
                End If
                ' The plain swaps run whether or not the value was empty. For a filled value, they
                ' insert it and keep any space after the token. After an empty value, they clear
                ' any token text still left, such as a token at the end of a line that has no
                ' trailing space.
                buffer = Replace(buffer, "@@givenName", _user.givenName)
                ' Strings.Replace compares binary by default, so token case must match exactly;
                ' "@@GivenName" in a template is left as it is.
                buffer = Replace(buffer, "##givenName", _user.givenName)

                If _user.initials = "" Then
                    buffer = Replace(buffer, "@@initials ", _user.initials)
                    buffer = ReplaceInTXT(buffer, "##initials")
                End If
                buffer = Replace(buffer, "@@initials", _user.initials)
                buffer = Replace(buffer, "##initials", _user.initials)

                If _user.sn = "" Then
                    buffer = Replace(buffer, "@@sn ", _user.sn)
                    buffer = ReplaceInTXT(buffer, "##sn")
                End If
                buffer = Replace(buffer, "@@sn", _user.sn)
                buffer = Replace(buffer, "##sn", _user.sn)

                If _user.personalInfo = "" Then
                    buffer = Replace(buffer, "@@personalInfo ", _user.personalInfo)
                    buffer = ReplaceInTXT(buffer, "##personalInfo")
                End If
                buffer = Replace(buffer, "@@personalInfo", _user.personalInfo)
                buffer = Replace(buffer, "##personalInfo", _user.personalInfo)

                If _user.DisplayName = "" Then
                    buffer = Replace(buffer, "@@displayName ", _user.DisplayName)
                    buffer = ReplaceInTXT(buffer, "##displayName")
                End If
                buffer = Replace(buffer, "@@displayName", _user.DisplayName)
                buffer = Replace(buffer, "##displayName", _user.DisplayName)

                If _user.Description = "" Then
                    buffer = Replace(buffer, "@@description ", _user.Description)
                    buffer = ReplaceInTXT(buffer, "##description")
                End If
                buffer = Replace(buffer, "@@description", _user.Description)
                buffer = Replace(buffer, "##description", _user.Description)

                ' Tokens are matched exactly as written in these calls, such as the capital P of
                ' @@PhysicalDeliveryOfficeName while most neighbouring tokens start in lower case.
                ' Templates must use these spellings character for character.
                If _user.PhysicalDeliveryOfficeName = "" Then
                    buffer = Replace(buffer, "@@PhysicalDeliveryOfficeName ", _user.PhysicalDeliveryOfficeName)
                    buffer = ReplaceInTXT(buffer, "##PhysicalDeliveryOfficeName")
                End If
                buffer = Replace(buffer, "@@PhysicalDeliveryOfficeName", _user.PhysicalDeliveryOfficeName)
                buffer = Replace(buffer, "##PhysicalDeliveryOfficeName", _user.PhysicalDeliveryOfficeName)

                If _user.TelephoneNumber = "" Then
                    buffer = Replace(buffer, "@@telephoneNumber ", _user.TelephoneNumber)
                    buffer = ReplaceInTXT(buffer, "##telephoneNumber")
                End If
                buffer = Replace(buffer, "@@telephoneNumber", _user.TelephoneNumber)
                buffer = Replace(buffer, "##telephoneNumber", _user.TelephoneNumber)

                If _user.otherTelephone = "" Then
                    buffer = Replace(buffer, "@@otherTelephone ", _user.otherTelephone)
                    buffer = ReplaceInTXT(buffer, "##otherTelephone")
                End If
                buffer = Replace(buffer, "@@otherTelephone", _user.otherTelephone)
                buffer = Replace(buffer, "##otherTelephone", _user.otherTelephone)

                ' mailNickname has to run before mail. "@@mail" is a prefix of "@@mailNickname",
                ' so reversing the two blocks would turn "@@mailNickname" into the address
                ' followed by the literal word "Nickname". The same holds for the ## spellings.
                If _user.MailNickName = "" Then
                    buffer = Replace(buffer, "@@mailNickname ", _user.MailNickName)
                    buffer = ReplaceInTXT(buffer, "##mailNickname")
                End If
                buffer = Replace(buffer, "@@mailNickname", _user.MailNickName)
                buffer = Replace(buffer, "##mailNickname", _user.MailNickName)

                ' With the LowerCaseMail setting on, the address is lowercased with the current
                ' culture and written back into _user.Mail before it is tested or inserted. Every
                ' later read of that member, in this method or after it, sees the lowercased form.
                If modConvert4to5.cSettings.LowerCaseMail Then _user.Mail = _user.Mail.ToLower
                If _user.Mail = "" Then
                    buffer = Replace(buffer, "@@mail ", _user.Mail)
                    buffer = ReplaceInTXT(buffer, "##mail")
                End If
                buffer = Replace(buffer, "@@mail", _user.Mail)
                buffer = Replace(buffer, "##mail", _user.Mail)

                If _user.wWWHomepage = "" Then
                    buffer = Replace(buffer, "@@wWWHomepage ", _user.wWWHomepage)
                    buffer = ReplaceInTXT(buffer, "##wWWHomepage")
                End If
                buffer = Replace(buffer, "@@wWWHomepage", _user.wWWHomepage)
                buffer = Replace(buffer, "##wWWHomepage", _user.wWWHomepage)

                If _user.url = "" Then
                    buffer = Replace(buffer, "@@url ", _user.url)
                    buffer = ReplaceInTXT(buffer, "##url")
                End If
                buffer = Replace(buffer, "@@url", _user.url)
                buffer = Replace(buffer, "##url", _user.url)

                ' streetAdress runs ahead of the st block further down because "@@st" is a prefix
                ' of "@@streetAdress". The token is matched exactly with the spelling written
                ' here.
                If _user.streetAdress = "" Then
                    buffer = Replace(buffer, "@@streetAdress ", _user.streetAdress)
                    buffer = ReplaceInTXT(buffer, "##streetAdress")
                End If
                buffer = Replace(buffer, "@@streetAdress", _user.streetAdress)
                buffer = Replace(buffer, "##streetAdress", _user.streetAdress)

                If _user.postOfficeBox = "" Then
                    buffer = Replace(buffer, "@@postOfficeBox ", _user.postOfficeBox)
                    buffer = ReplaceInTXT(buffer, "##postOfficeBox")
                End If
                buffer = Replace(buffer, "@@postOfficeBox", _user.postOfficeBox)
                buffer = Replace(buffer, "##postOfficeBox", _user.postOfficeBox)

                If _user.logonWorkstations = "" Then
                    buffer = Replace(buffer, "@@logonWorkstations ", _user.logonWorkstations)
                    buffer = ReplaceInTXT(buffer, "##logonWorkstations")
                End If
                buffer = Replace(buffer, "@@logonWorkstations", _user.logonWorkstations)
                buffer = Replace(buffer, "##logonWorkstations", _user.logonWorkstations)

                ' "@@l" is a prefix of "@@logonWorkstations", which is why that token is handled
                ' just above. Any new token starting with @@l or ##l must be placed above this
                ' block, or this replace will cut it apart.
                If _user.l = "" Then
                    buffer = Replace(buffer, "@@l ", _user.l)
                    buffer = ReplaceInTXT(buffer, "##l")
                End If
                buffer = Replace(buffer, "@@l", _user.l)
                buffer = Replace(buffer, "##l", _user.l)

                ' As with l, the short st token only works because its one longer relative,
                ' streetAdress, has already been consumed further up.
                If _user.st = "" Then
                    buffer = Replace(buffer, "@@st ", _user.st)
                    buffer = ReplaceInTXT(buffer, "##st")
                End If
                buffer = Replace(buffer, "@@st", _user.st)
                buffer = Replace(buffer, "##st", _user.st)

                If _user.postalCode = "" Then
                    buffer = Replace(buffer, "@@postalCode ", _user.postalCode)
                    buffer = ReplaceInTXT(buffer, "##postalCode")
                End If
                buffer = Replace(buffer, "@@postalCode", _user.postalCode)
                buffer = Replace(buffer, "##postalCode", _user.postalCode)

                ' Because the default comparison is binary, "@@CO" does not match the lowercase
                ' start of "@@company" further down. The cn block is unaffected by it as well.
                If _user.CO = "" Then
                    buffer = Replace(buffer, "@@CO ", _user.CO)
                    buffer = ReplaceInTXT(buffer, "##CO")
                End If
                buffer = Replace(buffer, "@@CO", _user.CO)
                buffer = Replace(buffer, "##CO", _user.CO)

                If _user.UserPrincipalName = "" Then
                    buffer = Replace(buffer, "@@UserPrincipalName ", _user.UserPrincipalName)
                    buffer = ReplaceInTXT(buffer, "##UserPrincipalName")
                End If
                buffer = Replace(buffer, "@@UserPrincipalName", _user.UserPrincipalName)
                buffer = Replace(buffer, "##UserPrincipalName", _user.UserPrincipalName)

                ' The sAMAccountName tokens are filled from the Login member, so the token name
                ' and the member name differ here.
                If _user.Login = "" Then
                    buffer = Replace(buffer, "@@sAMAccountName ", _user.Login)
                    buffer = ReplaceInTXT(buffer, "##sAMAccountName")
                End If
                buffer = Replace(buffer, "@@sAMAccountName", _user.Login)
                buffer = Replace(buffer, "##sAMAccountName", _user.Login)

                If _user.profilePath = "" Then
                    buffer = Replace(buffer, "@@profilePath ", _user.profilePath)
                    buffer = ReplaceInTXT(buffer, "##profilePath")
                End If
                buffer = Replace(buffer, "@@profilePath", _user.profilePath)
                buffer = Replace(buffer, "##profilePath", _user.profilePath)

                If _user.scriptPath = "" Then
                    buffer = Replace(buffer, "@@scriptPath ", _user.scriptPath)
                    buffer = ReplaceInTXT(buffer, "##scriptPath")
                End If
                buffer = Replace(buffer, "@@scriptPath", _user.scriptPath)
                buffer = Replace(buffer, "##scriptPath", _user.scriptPath)

                If _user.homeDirectory = "" Then
                    buffer = Replace(buffer, "@@homeDirectory ", _user.homeDirectory)
                    buffer = ReplaceInTXT(buffer, "##homeDirectory")
                End If
                buffer = Replace(buffer, "@@homeDirectory", _user.homeDirectory)
                buffer = Replace(buffer, "##homeDirectory", _user.homeDirectory)

                If _user.homeDrive = "" Then
                    buffer = Replace(buffer, "@@homeDrive ", _user.homeDrive)
                    buffer = ReplaceInTXT(buffer, "##homeDrive")
                End If
                buffer = Replace(buffer, "@@homeDrive", _user.homeDrive)
                buffer = Replace(buffer, "##homeDrive", _user.homeDrive)

                If _user.homePhone = "" Then
                    buffer = Replace(buffer, "@@homePhone ", _user.homePhone)
                    buffer = ReplaceInTXT(buffer, "##homePhone")
                End If
                buffer = Replace(buffer, "@@homePhone", _user.homePhone)
                buffer = Replace(buffer, "##homePhone", _user.homePhone)

                If _user.otherHomePhone = "" Then
                    buffer = Replace(buffer, "@@otherHomePhone ", _user.otherHomePhone)
                    buffer = ReplaceInTXT(buffer, "##otherHomePhone")
                End If
                buffer = Replace(buffer, "@@otherHomePhone", _user.otherHomePhone)
                buffer = Replace(buffer, "##otherHomePhone", _user.otherHomePhone)

                If _user.pager = "" Then
                    buffer = Replace(buffer, "@@pager ", _user.pager)
                    buffer = ReplaceInTXT(buffer, "##pager")
                End If
                buffer = Replace(buffer, "@@pager", _user.pager)
                buffer = Replace(buffer, "##pager", _user.pager)

                If _user.otherPager = "" Then
                    buffer = Replace(buffer, "@@otherPager ", _user.otherPager)
                    buffer = ReplaceInTXT(buffer, "##otherPager")
                End If
                buffer = Replace(buffer, "@@otherPager", _user.otherPager)
                buffer = Replace(buffer, "##otherPager", _user.otherPager)

                If _user.mobile = "" Then
                    buffer = Replace(buffer, "@@mobile ", _user.mobile)
                    buffer = ReplaceInTXT(buffer, "##mobile")
                End If
                buffer = Replace(buffer, "@@mobile", _user.mobile)
                buffer = Replace(buffer, "##mobile", _user.mobile)

                If _user.otherMobile = "" Then
                    buffer = Replace(buffer, "@@otherMobile ", _user.otherMobile)
                    buffer = ReplaceInTXT(buffer, "##otherMobile")
                End If
                buffer = Replace(buffer, "@@otherMobile", _user.otherMobile)
                buffer = Replace(buffer, "##otherMobile", _user.otherMobile)

                If _user.FacsimileTelephoneNumber = "" Then
                    buffer = Replace(buffer, "@@facsimileTelephoneNumber ", _user.FacsimileTelephoneNumber)
                    buffer = ReplaceInTXT(buffer, "##facsimileTelephoneNumber")
                End If
                buffer = Replace(buffer, "@@facsimileTelephoneNumber", _user.FacsimileTelephoneNumber)
                buffer = Replace(buffer, "##facsimileTelephoneNumber", _user.FacsimileTelephoneNumber)

                If _user.otherFacsimileTelephoneNumber = "" Then
                    buffer = Replace(buffer, "@@otherFacsimileTelephoneNumber ", _user.otherFacsimileTelephoneNumber)
                    buffer = ReplaceInTXT(buffer, "##otherFacsimileTelephoneNumber")
                End If
                buffer = Replace(buffer, "@@otherFacsimileTelephoneNumber", _user.otherFacsimileTelephoneNumber)
                buffer = Replace(buffer, "##otherFacsimileTelephoneNumber", _user.otherFacsimileTelephoneNumber)

                If _user.ipPhone = "" Then
                    buffer = Replace(buffer, "@@ipPhone ", _user.ipPhone)
                    buffer = ReplaceInTXT(buffer, "##ipPhone")
                End If
                buffer = Replace(buffer, "@@ipPhone", _user.ipPhone)
                buffer = Replace(buffer, "##ipPhone", _user.ipPhone)

                If _user.otherIpPhone = "" Then
                    buffer = Replace(buffer, "@@otherIpPhone ", _user.otherIpPhone)
                    buffer = ReplaceInTXT(buffer, "##otherIpPhone")
                End If
                buffer = Replace(buffer, "@@otherIpPhone", _user.otherIpPhone)
                buffer = Replace(buffer, "##otherIpPhone", _user.otherIpPhone)

                ' info_Enter takes the same value as info and must run first, because "@@info" is
                ' a prefix of "@@info_Enter". Reversing the order would leave "_Enter" stuck after
                ' the inserted info text. With an empty info, both spellings lose a trailing
                ' space, and both ## forms go to ReplaceInTXT, longer one first.
                If _user.info = "" Then
                    buffer = Replace(buffer, "@@info_Enter ", _user.info)
                    buffer = ReplaceInTXT(buffer, "##info_Enter")
                    buffer = Replace(buffer, "@@info ", _user.info)
                    buffer = ReplaceInTXT(buffer, "##info")
                End If
                buffer = Replace(buffer, "@@info_Enter", _user.info)
                buffer = Replace(buffer, "##info_Enter", _user.info)
                buffer = Replace(buffer, "@@info", _user.info)
                buffer = Replace(buffer, "##info", _user.info)


                If _user.title = "" Then
                    buffer = Replace(buffer, "@@title ", _user.title)
                    buffer = ReplaceInTXT(buffer, "##title")
                End If
                buffer = Replace(buffer, "@@title", _user.title)
                buffer = Replace(buffer, "##title", _user.title)

                If _user.department = "" Then
                    buffer = Replace(buffer, "@@department ", _user.department)
                    buffer = ReplaceInTXT(buffer, "##department")
                End If
                buffer = Replace(buffer, "@@department", _user.department)
                buffer = Replace(buffer, "##department", _user.department)

                If _user.company = "" Then
                    buffer = Replace(buffer, "@@company ", _user.company)
                    buffer = ReplaceInTXT(buffer, "##company")
                End If
                buffer = Replace(buffer, "@@company", _user.company)
                buffer = Replace(buffer, "##company", _user.company)

                If _user.manager = "" Then
                    buffer = Replace(buffer, "@@manager ", _user.manager)
                    buffer = ReplaceInTXT(buffer, "##manager")
                End If
                buffer = Replace(buffer, "@@manager", _user.manager)
                buffer = Replace(buffer, "##manager", _user.manager)

                If _user.cn = "" Then
                    buffer = Replace(buffer, "@@cn ", _user.cn)
                    buffer = ReplaceInTXT(buffer, "##cn")
                End If
                buffer = Replace(buffer, "@@cn", _user.cn)
                buffer = Replace(buffer, "##cn", _user.cn)

                If _user.DistinguishedName = "" Then
                    buffer = Replace(buffer, "@@distinguishedName ", _user.DistinguishedName)
                    buffer = ReplaceInTXT(buffer, "##distinguishedName")
                End If
                buffer = Replace(buffer, "@@distinguishedName", _user.DistinguishedName)
                buffer = Replace(buffer, "##distinguishedName", _user.DistinguishedName)

                If _user.personalTitle = "" Then
                    buffer = Replace(buffer, "@@personalTitle ", _user.personalTitle)
                    buffer = ReplaceInTXT(buffer, "##personalTitle")
                End If
                buffer = Replace(buffer, "@@personalTitle", _user.personalTitle)
                buffer = Replace(buffer, "##personalTitle", _user.personalTitle)

                If _user.extensionName = "" Then
                    buffer = Replace(buffer, "@@extensionName ", _user.extensionName)
                    buffer = ReplaceInTXT(buffer, "##extensionName")
                End If
                buffer = Replace(buffer, "@@extensionName", _user.extensionName)
                buffer = Replace(buffer, "##extensionName", _user.extensionName)

                ' The date format comes from the shared settings. When it is unset or empty it
                ' falls back to "dd.MM.yyyy": two-digit day, two-digit month and four-digit year,
                ' separated by dots. All four out-of-office dates below share this one format.
                Dim tmpFormat As String
                tmpFormat = modConvert4to5.cSettings.DateFormatString
                If String.IsNullOrEmpty(tmpFormat) Then tmpFormat = "dd.MM.yyyy"


                ' The four out-of-office dates follow the usual empty-value step. Their filled
                ' values, however, are re-rendered through CDate and Format instead of being
                ' inserted raw.
                If _user.oofFrom = "" Then
                    buffer = Replace(buffer, "@@ooffrom ", _user.oofFrom)
                    buffer = ReplaceInTXT(buffer, "##ooffrom")
                End If
                ' Each spelling gets its own Try, so a value that CDate cannot parse still lets
                ' the other spelling be filled. CDate parses with the current culture, so the same
                ' stored text may convert on one machine and fail on another.
                Try

                    If String.IsNullOrEmpty(_user.oofFrom) Then
                        buffer = Replace(buffer, "@@ooffrom", _user.oofFrom)
                    Else
                        buffer = Replace(buffer, "@@ooffrom", Format(CDate(_user.oofFrom), tmpFormat))
                    End If
                Catch ex As Exception
                    ' On a conversion failure, the error is logged with the exception message
                    ' appended directly after the fixed text. The stored value is then inserted
                    ' exactly as held, without formatting.
                    TraceUtils.WriteLine("ERROR Replace Date ooffrom in ReplaceTxtVariable" & ex.Message)
                    buffer = Replace(buffer, "@@ooffrom", _user.oofFrom)
                End Try
                Try
                    ' The ## spelling repeats the conversion from scratch rather than reusing the
                    ' result above. A value that fails there fails here too, and is logged a
                    ' second time.
                    If String.IsNullOrEmpty(_user.oofFrom) Then
                        buffer = Replace(buffer, "##ooffrom", _user.oofFrom)
                    Else
                        buffer = Replace(buffer, "##ooffrom", Format(CDate(_user.oofFrom), tmpFormat))
                    End If
                Catch ex As Exception
                    TraceUtils.WriteLine("ERROR Replace Date ooffrom in ReplaceTxtVariable" & ex.Message)
                    buffer = Replace(buffer, "##ooffrom", _user.oofFrom)
                End Try

                ' oofto uses the same two-Try conversion, and its failures are logged under the
                ' oofto label.
                If _user.oofTo = "" Then
                    buffer = Replace(buffer, "@@oofto ", _user.oofTo)
                    buffer = ReplaceInTXT(buffer, "##oofto")
                End If
                Try

                    If String.IsNullOrEmpty(_user.oofTo) Then
                        buffer = Replace(buffer, "@@oofto", _user.oofTo)
                    Else
                        buffer = Replace(buffer, "@@oofto", Format(CDate(_user.oofTo), tmpFormat))
                    End If
                Catch ex As Exception
                    TraceUtils.WriteLine("ERROR Replace Date oofto in ReplaceTxtVariable" & ex.Message)
                    buffer = Replace(buffer, "@@oofto", _user.oofTo)
                End Try
                Try
                    If String.IsNullOrEmpty(_user.oofTo) Then
                        buffer = Replace(buffer, "##oofto", _user.oofTo)
                    Else
                        buffer = Replace(buffer, "##oofto", Format(CDate(_user.oofTo), tmpFormat))
                    End If
                Catch ex As Exception
                    TraceUtils.WriteLine("ERROR Replace Date oofto in ReplaceTxtVariable" & ex.Message)
                    buffer = Replace(buffer, "##oofto", _user.oofTo)
                End Try

                ' oofat is handled identically to ooffrom and oofto, with the same fallback to the
                ' raw value.
                If _user.oofAt = "" Then
                    buffer = Replace(buffer, "@@oofat ", _user.oofAt)
                    buffer = ReplaceInTXT(buffer, "##oofat")
                End If
                Try

                    If String.IsNullOrEmpty(_user.oofAt) Then
                        buffer = Replace(buffer, "@@oofat", _user.oofAt)
                    Else
                        buffer = Replace(buffer, "@@oofat", Format(CDate(_user.oofAt), tmpFormat))
                    End If
                Catch ex As Exception
                    TraceUtils.WriteLine("ERROR Replace Date oofat in ReplaceTxtVariable" & ex.Message)
                    buffer = Replace(buffer, "@@oofat", _user.oofAt)
                End Try
                Try
                    If String.IsNullOrEmpty(_user.oofAt) Then
                        buffer = Replace(buffer, "##oofat", _user.oofAt)
                    Else
                        buffer = Replace(buffer, "##oofat", Format(CDate(_user.oofAt), tmpFormat))
                    End If
                Catch ex As Exception
                    TraceUtils.WriteLine("ERROR Replace Date oofat in ReplaceTxtVariable" & ex.Message)
                    buffer = Replace(buffer, "##oofat", _user.oofAt)
                End Try


                ' oofback completes the four date fields. After its second Try, no plain @@ or ##
                ' date token remains in the text.
                If _user.oofBack = "" Then
                    buffer = Replace(buffer, "@@oofback ", _user.oofBack)
                    buffer = ReplaceInTXT(buffer, "##oofback")
                End If

                Try

                    If String.IsNullOrEmpty(_user.oofBack) Then
                        buffer = Replace(buffer, "@@oofback", _user.oofBack)
                    Else
                        buffer = Replace(buffer, "@@oofback", Format(CDate(_user.oofBack), tmpFormat))
                    End If

                Catch ex As Exception
                    TraceUtils.WriteLine("ERROR Replace Date oofback in ReplaceTxtVariable" & ex.Message)
                    buffer = Replace(buffer, "@@oofback", _user.oofBack)
                End Try

                Try
                    If String.IsNullOrEmpty(_user.oofBack) Then
                        buffer = Replace(buffer, "##oofback", _user.oofBack)
                    Else
                        buffer = Replace(buffer, "##oofback", Format(CDate(_user.oofBack), tmpFormat))
                    End If
                Catch ex As Exception
                    TraceUtils.WriteLine("ERROR Replace Date oofback in ReplaceTxtVariable" & ex.Message)
                    buffer = Replace(buffer, "##oofback", _user.oofBack)
                End Try


                ' ReplaceFormattedTXTVariables is called only when "oofformat" still appears
                ' anywhere in the text, after the plain date tokens are gone.
                ' String.IndexOf(String) compares with the current culture and is case-sensitive,
                ' so "OOFFORMAT" does not trigger it.
                If buffer.IndexOf("oofformat") > -1 Then buffer = ReplaceFormattedTXTVariables(_user, buffer)


                ' Each FuncMonth call is gated on both its marker text and a non-empty date, so a
                ' template containing "FuncMonthEN(from" while oofFrom is empty keeps the marker
                ' untouched. This from branch also calls the at form with the literal "xx" in
                ' place of a date.
                If buffer.IndexOf("FuncMonthEN(from") > -1 AndAlso Not String.IsNullOrEmpty(_user.oofFrom) Then
                    buffer = FuncMonthEN("from", buffer, _user.oofFrom)
                    buffer = FuncMonthEN("at", buffer, "xx")
                End If
                ' The to and back branches make one call each and pass no "xx" to any other form.
                If buffer.IndexOf("FuncMonthEN(to") > -1 AndAlso Not String.IsNullOrEmpty(_user.oofTo) Then
                    buffer = FuncMonthEN("to", buffer, _user.oofTo)
                End If
                ' The at branch runs after the from branch has already passed "xx" for at. Whether
                ' this test still finds "FuncMonthEN(at" therefore depends on the text that
                ' earlier call returned. When it runs, it passes "xx" for from and to.
                If buffer.IndexOf("FuncMonthEN(at") > -1 AndAlso Not String.IsNullOrEmpty(_user.oofAt) Then
                    buffer = FuncMonthEN("at", buffer, _user.oofAt)
                    buffer = FuncMonthEN("from", buffer, "xx")
                    buffer = FuncMonthEN("to", buffer, "xx")
                End If
                If buffer.IndexOf("FuncMonthEN(back") > -1 AndAlso Not String.IsNullOrEmpty(_user.oofBack) Then
                    buffer = FuncMonthEN("back", buffer, _user.oofBack)
                End If

                ' The DE family repeats the EN gating and the same "xx" cross-calls, in the same
                ' from, to, at, back order. It works on the text already returned by the EN steps.
                If buffer.IndexOf("FuncMonthDE(from") > -1 AndAlso Not String.IsNullOrEmpty(_user.oofFrom) Then
                    buffer = FuncMonthDE("from", buffer, _user.oofFrom)
                    buffer = FuncMonthDE("at", buffer, "xx")
                End If
                If buffer.IndexOf("FuncMonthDE(to") > -1 AndAlso Not String.IsNullOrEmpty(_user.oofTo) Then
                    buffer = FuncMonthDE("to", buffer, _user.oofTo)
                End If
                If buffer.IndexOf("FuncMonthDE(at") > -1 AndAlso Not String.IsNullOrEmpty(_user.oofAt) Then
                    buffer = FuncMonthDE("at", buffer, _user.oofAt)
                    buffer = FuncMonthDE("from", buffer, "xx")
                    buffer = FuncMonthDE("to", buffer, "xx")
                End If
                If buffer.IndexOf("FuncMonthDE(back") > -1 AndAlso Not String.IsNullOrEmpty(_user.oofBack) Then
                    buffer = FuncMonthDE("back", buffer, _user.oofBack)
                End If


                ' Forwarding-recipient tokens carry the oofforward prefix and read the alt members
                ' of _user. Every token begins with its marker characters, so "@@givenName"
                ' earlier could not have touched "@@oofforwardgivenName".
                If _user.altgivenName = "" Then
                    buffer = Replace(buffer, "@@oofforwardgivenName ", _user.altgivenName)
                    buffer = ReplaceInTXT(buffer, "##oofforwardgivenName")
                End If
                buffer = Replace(buffer, "@@oofforwardgivenName", _user.altgivenName)
                buffer = Replace(buffer, "##oofforwardgivenName", _user.altgivenName)

                If _user.altsn = "" Then
                    buffer = Replace(buffer, "@@oofforwardsn ", _user.altsn)
                    buffer = ReplaceInTXT(buffer, "##oofforwardsn")
                End If
                buffer = Replace(buffer, "@@oofforwardsn", _user.altsn)
                buffer = Replace(buffer, "##oofforwardsn", _user.altsn)

                If _user.altTitle = "" Then
                    buffer = Replace(buffer, "@@oofforwardtitle ", _user.altTitle)
                    buffer = ReplaceInTXT(buffer, "##oofforwardtitle")
                End If
                buffer = Replace(buffer, "@@oofforwardtitle", _user.altTitle)
                buffer = Replace(buffer, "##oofforwardtitle", _user.altTitle)

                If _user.altDisplayname = "" Then
                    buffer = Replace(buffer, "@@oofforwarddisplayName ", _user.altDisplayname)
                    buffer = ReplaceInTXT(buffer, "##oofforwarddisplayName")
                End If
                buffer = Replace(buffer, "@@oofforwarddisplayName", _user.altDisplayname)
                buffer = Replace(buffer, "##oofforwarddisplayName", _user.altDisplayname)


                ' AltRecipient chooses between two paired markers. When it is empty,
                ' ##oofforwardusertrue goes to ReplaceInTXT and the literal ##oofforwarduserfalse
                ' text is deleted. When it is set, the two markers swap roles. Both markers begin
                ' with ##oofforwarduser, so they are handled before the bare token replacements
                ' below.
                If _user.AltRecipient = "" Then
                    buffer = ReplaceInTXT(buffer, "##oofforwardusertrue")
                    buffer = Replace(buffer, "##oofforwarduserfalse", "")
                    buffer = Replace(buffer, "@@oofforwarduser ", _user.AltRecipient)
                    buffer = ReplaceInTXT(buffer, "##oofforwarduser")
                Else
                    buffer = ReplaceInTXT(buffer, "##oofforwarduserfalse")
                    buffer = Replace(buffer, "##oofforwardusertrue", "")
                End If
                ' By this point the true and false markers are gone, so these two lines only hit
                ' the bare oofforwarduser tokens.
                buffer = Replace(buffer, "@@oofforwarduser", _user.AltRecipient)
                buffer = Replace(buffer, "##oofforwarduser", _user.AltRecipient)

                ' AltRecipientmail is inserted as stored. The LowerCaseMail setting applied to
                ' Mail above is not applied here.
                If _user.AltRecipientmail = "" Then
                    buffer = Replace(buffer, "@@oofforwardmail ", _user.AltRecipientmail)
                    buffer = ReplaceInTXT(buffer, "##oofforwardmail")
                End If
                buffer = Replace(buffer, "@@oofforwardmail", _user.AltRecipientmail)
                buffer = Replace(buffer, "##oofforwardmail", _user.AltRecipientmail)

                If _user.AltRecipienttelephoneNumber = "" Then
                    buffer = Replace(buffer, "@@oofforwardtelephoneNumber ", _user.AltRecipienttelephoneNumber)
                    buffer = ReplaceInTXT(buffer, "##oofforwardtelephoneNumber")
                End If
                buffer = Replace(buffer, "@@oofforwardtelephoneNumber", _user.AltRecipienttelephoneNumber)
                buffer = Replace(buffer, "##oofforwardtelephoneNumber", _user.AltRecipienttelephoneNumber)

                If _user.AltRecipientMobile = "" Then
                    buffer = Replace(buffer, "@@oofforwardmobile ", _user.AltRecipientMobile)
                    buffer = ReplaceInTXT(buffer, "##oofforwardmobile")
                End If
                buffer = Replace(buffer, "@@oofforwardmobile", _user.AltRecipientMobile)
                buffer = Replace(buffer, "##oofforwardmobile", _user.AltRecipientMobile)


                If _user.AltRecipientfacsimileTelephoneNumber = "" Then
                    buffer = Replace(buffer, "@@oofforwardfacsimileTelephoneNumber ", _user.AltRecipientfacsimileTelephoneNumber)
                    buffer = ReplaceInTXT(buffer, "##oofforwardfacsimileTelephoneNumber")
                End If
                buffer = Replace(buffer, "@@oofforwardfacsimileTelephoneNumber", _user.AltRecipientfacsimileTelephoneNumber)
                buffer = Replace(buffer, "##oofforwardfacsimileTelephoneNumber", _user.AltRecipientfacsimileTelephoneNumber)


                ' Same empty-value pattern.
                If _user.AltRecipienthomePhone = "" Then
                    buffer = Replace(buffer, "@@oofforwardhomePhone ", _user.AltRecipienthomePhone)
                    buffer = ReplaceInTXT(buffer, "##oofforwardhomePhone")
                End If
                buffer = Replace(buffer, "@@oofforwardhomePhone", _user.AltRecipienthomePhone)
                buffer = Replace(buffer, "##oofforwardhomePhone", _user.AltRecipienthomePhone)

                ' _user(14) down to _user(1) read User's default indexed member, one value per
                ' oofforwardxData token. The descending order matters because "@@oofforwardxData1"
                ' is a prefix of the tokens for 10 to 14. If slot 1 ran first,
                ' "@@oofforwardxData12" would become the slot-1 value followed by a literal "2".
                If _user(14) = "" Then
                    buffer = Replace(buffer, "@@oofforwardxData14 ", _user(14))
                    buffer = ReplaceInTXT(buffer, "##oofforwardxData14")
                End If
                buffer = Replace(buffer, "@@oofforwardxData14", _user(14))
                buffer = Replace(buffer, "##oofforwardxData14", _user(14))

                If _user(13) = "" Then
                    buffer = Replace(buffer, "@@oofforwardxData13 ", _user(13))
                    buffer = ReplaceInTXT(buffer, "##oofforwardxData13")
                End If
                buffer = Replace(buffer, "@@oofforwardxData13", _user(13))
                buffer = Replace(buffer, "##oofforwardxData13", _user(13))

                If _user(12) = "" Then
                    buffer = Replace(buffer, "@@oofforwardxData12 ", _user(12))
                    buffer = ReplaceInTXT(buffer, "##oofforwardxData12")
                End If
                buffer = Replace(buffer, "@@oofforwardxData12", _user(12))
                buffer = Replace(buffer, "##oofforwardxData12", _user(12))

                If _user(11) = "" Then
                    buffer = Replace(buffer, "@@oofforwardxData11 ", _user(11))
                    buffer = ReplaceInTXT(buffer, "##oofforwardxData11")
                End If
                buffer = Replace(buffer, "@@oofforwardxData11", _user(11))
                buffer = Replace(buffer, "##oofforwardxData11", _user(11))

                If _user(10) = "" Then
                    buffer = Replace(buffer, "@@oofforwardxData10 ", _user(10))
                    buffer = ReplaceInTXT(buffer, "##oofforwardxData10")
                End If
                buffer = Replace(buffer, "@@oofforwardxData10", _user(10))
                buffer = Replace(buffer, "##oofforwardxData10", _user(10))

                If _user(9) = "" Then
                    buffer = Replace(buffer, "@@oofforwardxData9 ", _user(9))
                    buffer = ReplaceInTXT(buffer, "##oofforwardxData9")
                End If
                buffer = Replace(buffer, "@@oofforwardxData9", _user(9))
                buffer = Replace(buffer, "##oofforwardxData9", _user(9))

                If _user(8) = "" Then
                    buffer = Replace(buffer, "@@oofforwardxData8 ", _user(8))
                    buffer = ReplaceInTXT(buffer, "##oofforwardxData8")
                End If
                buffer = Replace(buffer, "@@oofforwardxData8", _user(8))
                buffer = Replace(buffer, "##oofforwardxData8", _user(8))

                If _user(7) = "" Then
                    buffer = Replace(buffer, "@@oofforwardxData7 ", _user(7))
                    buffer = ReplaceInTXT(buffer, "##oofforwardxData7")
                End If
                buffer = Replace(buffer, "@@oofforwardxData7", _user(7))
                buffer = Replace(buffer, "##oofforwardxData7", _user(7))

                If _user(6) = "" Then
                    buffer = Replace(buffer, "@@oofforwardxData6 ", _user(6))
                    buffer = ReplaceInTXT(buffer, "##oofforwardxData6")
                End If
                buffer = Replace(buffer, "@@oofforwardxData6", _user(6))
                buffer = Replace(buffer, "##oofforwardxData6", _user(6))

                If _user(5) = "" Then
                    buffer = Replace(buffer, "@@oofforwardxData5 ", _user(5))
                    buffer = ReplaceInTXT(buffer, "##oofforwardxData5")
                End If
                buffer = Replace(buffer, "@@oofforwardxData5", _user(5))
                buffer = Replace(buffer, "##oofforwardxData5", _user(5))

                If _user(4) = "" Then
                    buffer = Replace(buffer, "@@oofforwardxData4 ", _user(4))
                    buffer = ReplaceInTXT(buffer, "##oofforwardxData4")
                End If
                buffer = Replace(buffer, "@@oofforwardxData4", _user(4))
                buffer = Replace(buffer, "##oofforwardxData4", _user(4))

                If _user(3) = "" Then
                    buffer = Replace(buffer, "@@oofforwardxData3 ", _user(3))
                    buffer = ReplaceInTXT(buffer, "##oofforwardxData3")
                End If
                buffer = Replace(buffer, "@@oofforwardxData3", _user(3))
                buffer = Replace(buffer, "##oofforwardxData3", _user(3))

                If _user(2) = "" Then
                    buffer = Replace(buffer, "@@oofforwardxData2 ", _user(2))
                    buffer = ReplaceInTXT(buffer, "##oofforwardxData2")
                End If
                buffer = Replace(buffer, "@@oofforwardxData2", _user(2))
                buffer = Replace(buffer, "##oofforwardxData2", _user(2))

                If _user(1) = "" Then
                    buffer = Replace(buffer, "@@oofforwardxData1 ", _user(1))
                    buffer = ReplaceInTXT(buffer, "##oofforwardxData1")
                End If
                buffer = Replace(buffer, "@@oofforwardxData1", _user(1))
                buffer = Replace(buffer, "##oofforwardxData1", _user(1))

                ' The ornotol pair must run before ornot because "@@oofforwardornot" is a prefix
                ' of "@@oofforwardornotol". The empty-value branch here is decided by
                ' str_isMailForward, while the text inserted is str_isMailForwardOL.
                If modConvert4to5.str_isMailForward = "" Then
                    buffer = Replace(buffer, "@@oofforwardornotol ", modConvert4to5.str_isMailForwardOL)
                    buffer = ReplaceInTXT(buffer, "##oofforwardornotol")
                End If
                buffer = Replace(buffer, "@@oofforwardornotol", modConvert4to5.str_isMailForwardOL)
                buffer = Replace(buffer, "##oofforwardornotol", modConvert4to5.str_isMailForwardOL)

                ' str_isMailForward is module-level state, so the result also depends on what
                ' modConvert4to5 holds at the time of the call. When it is empty, the ornot tokens
                ' lose a trailing space, ##oofforwardornot and ##oofforwardfalse go to
                ' ReplaceInTXT, and the ##oofforwardtrue text is deleted. When it is set, true
                ' goes to ReplaceInTXT and false is deleted.
                If modConvert4to5.str_isMailForward = "" Then
                    buffer = Replace(buffer, "@@oofforwardornot ", modConvert4to5.str_isMailForward)
                    buffer = ReplaceInTXT(buffer, "##oofforwardornot")
                    buffer = ReplaceInTXT(buffer, "##oofforwardfalse")
                    buffer = Replace(buffer, "##oofforwardtrue", "")
                Else
                    buffer = ReplaceInTXT(buffer, "##oofforwardtrue")
                    buffer = Replace(buffer, "##oofforwardfalse", "")
                End If
                buffer = Replace(buffer, "@@oofforwardornot", modConvert4to5.str_isMailForward)
                buffer = Replace(buffer, "##oofforwardornot", modConvert4to5.str_isMailForward)

                ' MessageIsForExternal picks which audience marker is handed on. For an external
                ' message, ##oofinternal goes to ReplaceInTXT and the literal ##oofexternal text
                ' is deleted. For an internal message the roles swap. These markers have no @@
                ' spelling.
                If MessageIsForExternal Then
                    buffer = ReplaceInTXT(buffer, "##oofinternal")
                    buffer = Replace(buffer, "##oofexternal", "")
                Else
                    buffer = ReplaceInTXT(buffer, "##oofexternal")
                    buffer = Replace(buffer, "##oofinternal", "")
                End If

                'xData
                If _user.xData(15) = "" Then
                    ' The xData slots run from 15 down to 1, again so that longer numbered tokens
                    ' are consumed before "@@xData1" can match their prefix. The forwarding slots
                    ' above run from 14 down to 1.
                    buffer = Replace(buffer, "@@xData15 ", _user.xData(15))
                    buffer = ReplaceInTXT(buffer, "##xData15")
                End If
                buffer = Replace(buffer, "@@xData15", _user.xData(15))
                buffer = Replace(buffer, "##xData15", _user.xData(15))

                If _user.xData(14) = "" Then
                    buffer = Replace(buffer, "@@xData14 ", _user.xData(14))
                    buffer = ReplaceInTXT(buffer, "##xData14")
                End If
                buffer = Replace(buffer, "@@xData14", _user.xData(14))
                buffer = Replace(buffer, "##xData14", _user.xData(14))

                If _user.xData(13) = "" Then
                    buffer = Replace(buffer, "@@xData13 ", _user.xData(13))
                    buffer = ReplaceInTXT(buffer, "##xData13")
                End If
                buffer = Replace(buffer, "@@xData13", _user.xData(13))
                buffer = Replace(buffer, "##xData13", _user.xData(13))

                If _user.xData(12) = "" Then
                    buffer = Replace(buffer, "@@xData12 ", _user.xData(12))
                    buffer = ReplaceInTXT(buffer, "##xData12")
                End If
                buffer = Replace(buffer, "@@xData12", _user.xData(12))
                buffer = Replace(buffer, "##xData12", _user.xData(12))

                If _user.xData(11) = "" Then
                    buffer = Replace(buffer, "@@xData11 ", _user.xData(11))
                    buffer = ReplaceInTXT(buffer, "##xData11")
                End If
                buffer = Replace(buffer, "@@xData11", _user.xData(11))
                buffer = Replace(buffer, "##xData11", _user.xData(11))

                If _user.xData(10) = "" Then
                    buffer = Replace(buffer, "@@xData10 ", _user.xData(10))
                    buffer = ReplaceInTXT(buffer, "##xData10")
                End If
                buffer = Replace(buffer, "@@xData10", _user.xData(10))
                buffer = Replace(buffer, "##xData10", _user.xData(10))

                If _user.xData(9) = "" Then
                    buffer = Replace(buffer, "@@xData9 ", _user.xData(9))
                    buffer = ReplaceInTXT(buffer, "##xData9")
                End If
                buffer = Replace(buffer, "@@xData9", _user.xData(9))
                buffer = Replace(buffer, "##xData9", _user.xData(9))

                If _user.xData(8) = "" Then
                    buffer = Replace(buffer, "@@xData8 ", _user.xData(8))
                    buffer = ReplaceInTXT(buffer, "##xData8")
                End If
                buffer = Replace(buffer, "@@xData8", _user.xData(8))
                buffer = Replace(buffer, "##xData8", _user.xData(8))

                If _user.xData(7) = "" Then
                    buffer = Replace(buffer, "@@xData7 ", _user.xData(7))
                    buffer = ReplaceInTXT(buffer, "##xData7")
                End If
                buffer = Replace(buffer, "@@xData7", _user.xData(7))
                buffer = Replace(buffer, "##xData7", _user.xData(7))

                If _user.xData(6) = "" Then
                    buffer = Replace(buffer, "@@xData6 ", _user.xData(6))
                    buffer = ReplaceInTXT(buffer, "##xData6")
                End If
                buffer = Replace(buffer, "@@xData6", _user.xData(6))
                buffer = Replace(buffer, "##xData6", _user.xData(6))

                If _user.xData(5) = "" Then
                    buffer = Replace(buffer, "@@xData5 ", _user.xData(5))
                    buffer = ReplaceInTXT(buffer, "##xData5")
                End If
                buffer = Replace(buffer, "@@xData5", _user.xData(5))
                buffer = Replace(buffer, "##xData5", _user.xData(5))

                If _user.xData(4) = "" Then
                    buffer = Replace(buffer, "@@xData4 ", _user.xData(4))
                    buffer = ReplaceInTXT(buffer, "##xData4")
                End If
                buffer = Replace(buffer, "@@xData4", _user.xData(4))
                buffer = Replace(buffer, "##xData4", _user.xData(4))

                If _user.xData(3) = "" Then
                    buffer = Replace(buffer, "@@xData3 ", _user.xData(3))
                    buffer = ReplaceInTXT(buffer, "##xData3")
                End If
                buffer = Replace(buffer, "@@xData3", _user.xData(3))
                buffer = Replace(buffer, "##xData3", _user.xData(3))

                If _user.xData(2) = "" Then
                    buffer = Replace(buffer, "@@xData2 ", _user.xData(2))
                    buffer = ReplaceInTXT(buffer, "##xData2")
                End If
                buffer = Replace(buffer, "@@xData2", _user.xData(2))
                buffer = Replace(buffer, "##xData2", _user.xData(2))

                If _user.xData(1) = "" Then
                    buffer = Replace(buffer, "@@xData1 ", _user.xData(1))
                    buffer = ReplaceInTXT(buffer, "##xData1")
                End If
                buffer = Replace(buffer, "@@xData1", _user.xData(1))
                buffer = Replace(buffer, "##xData1", _user.xData(1))

                ' Because one buffer is rewritten in sequence, a value inserted early that itself
                ' contains a later token, such as a description holding "@@mail", has that token
                ' replaced too. Values inserted after a token's step stay literal. Assigning to
                ' the function name sets the return value.
                ReplaceTxTVariable = buffer
            End If
        Catch ex As Exception
            ' Any exception not caught by the date handlers ends up here, including ones thrown by
            ' ReplaceInTXT, ReplaceFormattedTXTVariables or the FuncMonth calls. The log line
            ' records the login and the raw template.
            TraceUtils.WriteLine("ERROR ReplaceInTXTVariable " & _user.Login & " --- " & s)
            ' Returning s discards every substitution made so far. The caller gets the template
            ' with all tokens still in place rather than a half-filled text.
            Return s
        End Try
    End Function

#End Region

End Class

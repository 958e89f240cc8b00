' Fills an HTML template with a user's directory attributes, out-of-office dates, forwarding
' details and extra data fields by replacing "@@" and "##" placeholders one after another in a
' single string. ReplaceHTMVariable drives the whole pass. For each placeholder whose value is
' empty, it first deletes the "@@name " form together with its trailing space and hands the
' "##name" form to ReplaceInHTM, then replaces both forms with the value. Dates are rendered with
' the pattern from cSettings, and the text also goes to ReplaceFormattedHTMVariables, FuncMonthEN
' and FuncMonthDE when their markers appear. The class-level Demoversion flag cuts the pass down
' to four name fields, and the class fields str_isMailForward and str_isMailForwardOL supply the
' forwarding status.
Imports System.DirectoryServices
Imports Janus.Windows.GridEX.EditControls
Imports System.Math

Partial Public Class clsReplacement

#Region "Replace HTMVariable"

    Public Function ReplaceHTMVariable(_user As User, s As String, MessageIsForExternal As Boolean) As String

        ' An exception anywhere in the pass lands in the outer handler, which discards every
        ' substitution made so far and hands back the original text.
        Try
            'Usersignatur ersetzen 
            Dim sReturn As String = s
            ' A template that is Nothing or empty yields String.Empty before any user field is
            ' read.
            If String.IsNullOrEmpty(s) Then Return String.Empty

            ' This pattern repeats for every field below. When the value is empty (VB's = also
            ' treats Nothing as equal to ""), the "@@name " form is deleted with its following
            ' space so no doubled gap is left, and the "##name" form goes to ReplaceInHTM before
            ' the generic replacement. Example: with an empty given name and a surname S, the text
            ' "@@givenName @@sn" becomes "@@sn" here and then "S", not " S".
            If (_user.givenName = "") Then
                sReturn = Replace(sReturn, "@@givenName ", _user.givenName)
                ' ReplaceInHTM receives the whole text plus the "##" token, and its return value
                ' replaces sReturn. It is called only in the empty-value branch, so it deals only
                ' with placeholders that have nothing to insert.
                sReturn = ReplaceInHTM(sReturn, "##givenName")
            End If
            ' These two replacements run for filled and empty values alike. With an empty value
            ' they delete any "@@givenName" not followed by a space, and any "##givenName" still
            ' present after ReplaceInHTM.
            sReturn = Replace(sReturn, "@@givenName", _user.givenName)
            sReturn = Replace(sReturn, "##givenName", _user.givenName)



            If (_user.initials = "") Then
                sReturn = Replace(sReturn, "@@initials ", _user.initials)
                sReturn = ReplaceInHTM(sReturn, "##initials")
            End If
            ' Same pattern for initials: the space-suffixed removal must come before this plain
            ' replacement, because the plain form would otherwise match first and leave the
            ' trailing space behind.
            sReturn = Replace(sReturn, "@@initials", _user.initials)
            sReturn = Replace(sReturn, "##initials", _user.initials)

            If (_user.sn = "") Then
                sReturn = Replace(sReturn, "@@sn ", _user.sn)
                sReturn = ReplaceInHTM(sReturn, "##sn")
            End If
            sReturn = Replace(sReturn, "@@sn", _user.sn)
            sReturn = Replace(sReturn, "##sn", _user.sn)

            If (_user.personalInfo = "") Then
                sReturn = Replace(sReturn, "@@personalInfo ", _user.personalInfo)
                sReturn = ReplaceInHTM(sReturn, "##personalInfo")
            End If
            sReturn = Replace(sReturn, "@@personalInfo", _user.personalInfo)
            sReturn = Replace(sReturn, "##personalInfo", _user.personalInfo)
            ' In demo mode only given name, initials, surname and personalInfo are filled in.
            ' Every placeholder below, including dates, forwarding data, the internal/external
            ' markers and the xData fields, stays in the text untouched.
            If Not Demoversion Then


                ' "@@displayName" and "@@oofforwarddisplayName" differ right after the "@@"
                ' marker, so this step cannot split the forwarding token handled further down.
                If (_user.DisplayName = "") Then
                    sReturn = Replace(sReturn, "@@displayName ", _user.DisplayName)
                    sReturn = ReplaceInHTM(sReturn, "##displayName")
                End If
                sReturn = Replace(sReturn, "@@displayName", _user.DisplayName)
                sReturn = Replace(sReturn, "##displayName", _user.DisplayName)

                If (_user.Description = "") Then
                    sReturn = Replace(sReturn, "@@description ", _user.Description)
                    sReturn = ReplaceInHTM(sReturn, "##description")
                End If
                sReturn = Replace(sReturn, "@@description", _user.Description)
                sReturn = Replace(sReturn, "##description", _user.Description)

                If (_user.PhysicalDeliveryOfficeName = "") Then
                    sReturn = Replace(sReturn, "@@PhysicalDeliveryOfficeName ", _user.PhysicalDeliveryOfficeName)
                    sReturn = ReplaceInHTM(sReturn, "##PhysicalDeliveryOfficeName")
                End If
                sReturn = Replace(sReturn, "@@PhysicalDeliveryOfficeName", _user.PhysicalDeliveryOfficeName)
                sReturn = Replace(sReturn, "##PhysicalDeliveryOfficeName", _user.PhysicalDeliveryOfficeName)

                If (_user.TelephoneNumber = "") Then
                    sReturn = Replace(sReturn, "@@telephoneNumber ", _user.TelephoneNumber)
                    sReturn = ReplaceInHTM(sReturn, "##telephoneNumber")
                End If
                sReturn = Replace(sReturn, "@@telephoneNumber", _user.TelephoneNumber)
                sReturn = Replace(sReturn, "##telephoneNumber", _user.TelephoneNumber)

                If (_user.otherTelephone = "") Then
                    sReturn = Replace(sReturn, "@@otherTelephone ", _user.otherTelephone)
                    sReturn = ReplaceInHTM(sReturn, "##otherTelephone")
                End If
                sReturn = Replace(sReturn, "@@otherTelephone", _user.otherTelephone)
                sReturn = Replace(sReturn, "##otherTelephone", _user.otherTelephone)

                ' mailNickname must be handled before mail because "@@mail" is a prefix of
                ' "@@mailNickname". In the reverse order, "@@mailNickname" would turn into the
                ' address followed by the text "Nickname".
                If (_user.MailNickName = "") Then
                    sReturn = Replace(sReturn, "@@mailNickname ", _user.MailNickName)
                    sReturn = ReplaceInHTM(sReturn, "##mailNickname")
                End If
                sReturn = Replace(sReturn, "@@mailNickname", _user.MailNickName)
                sReturn = Replace(sReturn, "##mailNickname", _user.MailNickName)

                ' When the LowerCaseMail setting is on, the address is lowercased and stored back
                ' in _user.Mail before substitution. If Mail is Nothing at this point, ToLower
                ' throws and the outer handler returns s unchanged.
                If cSettings.LowerCaseMail Then _user.Mail = _user.Mail.ToLower

                If (_user.Mail = "") Then
                    sReturn = Replace(sReturn, "@@mail ", _user.Mail)
                    sReturn = ReplaceInHTM(sReturn, "##mail")
                End If
                sReturn = Replace(sReturn, "@@mail", _user.Mail)
                sReturn = Replace(sReturn, "##mail", _user.Mail)

                If (_user.wWWHomepage = "") Then
                    sReturn = Replace(sReturn, "@@wWWHomepage ", _user.wWWHomepage)
                    sReturn = ReplaceInHTM(sReturn, "##wWWHomepage")
                End If
                sReturn = Replace(sReturn, "@@wWWHomepage", _user.wWWHomepage)
                sReturn = Replace(sReturn, "##wWWHomepage", _user.wWWHomepage)

                If (_user.url = "") Then
                    sReturn = Replace(sReturn, "@@url ", _user.url)
                    sReturn = ReplaceInHTM(sReturn, "##url")
                End If
                sReturn = Replace(sReturn, "@@url", _user.url)
                sReturn = Replace(sReturn, "##url", _user.url)

                If (_user.streetAdress = "") Then
                    sReturn = Replace(sReturn, "@@streetAdress ", _user.streetAdress)
                    sReturn = ReplaceInHTM(sReturn, "##streetAdress")
                End If
                ' Line breaks in the street address become <br> so that a multi-line address keeps
                ' its lines in HTML. For example, "line A" + Environment.NewLine + "line B" is
                ' inserted as "line A<br>line B". Only the exact Environment.NewLine sequence is
                ' converted. The empty-value removal above uses the raw value, which is empty
                ' there anyway.
                Dim sDummyStreetAdress As String = Replace(_user.streetAdress, Environment.NewLine, "<br>")
                sReturn = Replace(sReturn, "@@streetAdress", sDummyStreetAdress)
                sReturn = Replace(sReturn, "##streetAdress", sDummyStreetAdress)

                If (_user.postOfficeBox = "") Then
                    sReturn = Replace(sReturn, "@@postOfficeBox ", _user.postOfficeBox)
                    sReturn = ReplaceInHTM(sReturn, "##postOfficeBox")
                End If
                sReturn = Replace(sReturn, "@@postOfficeBox", _user.postOfficeBox)
                sReturn = Replace(sReturn, "##postOfficeBox", _user.postOfficeBox)

                If (_user.logonWorkstations = "") Then
                    sReturn = Replace(sReturn, "@@logonWorkstations ", _user.logonWorkstations)
                    sReturn = ReplaceInHTM(sReturn, "##logonWorkstations")
                End If
                sReturn = Replace(sReturn, "@@logonWorkstations", _user.logonWorkstations)
                sReturn = Replace(sReturn, "##logonWorkstations", _user.logonWorkstations)

                ' The one-letter "@@l" and "##l" tokens match the start of any longer token
                ' beginning with l, so they must stay after logonWorkstations. If moved earlier,
                ' "@@logonWorkstations" would become the l value followed by "ogonWorkstations".
                If (_user.l = "") Then
                    sReturn = Replace(sReturn, "@@l ", _user.l)
                    sReturn = ReplaceInHTM(sReturn, "##l")
                End If
                sReturn = Replace(sReturn, "@@l", _user.l)
                sReturn = Replace(sReturn, "##l", _user.l)

                ' The same prefix rule applies to "@@st": it runs after streetAdress, which it
                ' would otherwise split into the st value followed by "reetAdress".
                If (_user.st = "") Then
                    sReturn = Replace(sReturn, "@@st ", _user.st)
                    sReturn = ReplaceInHTM(sReturn, "##st")
                End If
                sReturn = Replace(sReturn, "@@st", _user.st)
                sReturn = Replace(sReturn, "##st", _user.st)

                If (_user.postalCode = "") Then
                    sReturn = Replace(sReturn, "@@postalCode ", _user.postalCode)
                    sReturn = ReplaceInHTM(sReturn, "##postalCode")
                End If
                sReturn = Replace(sReturn, "@@postalCode", _user.postalCode)
                sReturn = Replace(sReturn, "##postalCode", _user.postalCode)

                ' Because matching is case-sensitive, "@@CO" and "##CO" leave "@@company" and
                ' "##company" intact for their own step further down.
                If (_user.CO = "") Then
                    sReturn = Replace(sReturn, "@@CO ", _user.CO)
                    sReturn = ReplaceInHTM(sReturn, "##CO")
                End If
                sReturn = Replace(sReturn, "@@CO", _user.CO)
                sReturn = Replace(sReturn, "##CO", _user.CO)

                If (_user.UserPrincipalName = "") Then
                    sReturn = Replace(sReturn, "@@UserPrincipalName ", _user.UserPrincipalName)
                    sReturn = ReplaceInHTM(sReturn, "##UserPrincipalName")
                End If
                sReturn = Replace(sReturn, "@@UserPrincipalName", _user.UserPrincipalName)
                sReturn = Replace(sReturn, "##UserPrincipalName", _user.UserPrincipalName)

                ' The sAMAccountName tokens are filled from _user.Login, the same value the outer
                ' handler writes to the trace on failure.
                If (_user.Login = "") Then
                    sReturn = Replace(sReturn, "@@sAMAccountName ", _user.Login)
                    sReturn = ReplaceInHTM(sReturn, "##sAMAccountName")
                End If
                sReturn = Replace(sReturn, "@@sAMAccountName", _user.Login)
                sReturn = Replace(sReturn, "##sAMAccountName", _user.Login)

                If (_user.profilePath = "") Then
                    sReturn = Replace(sReturn, "@@profilePath ", _user.profilePath)
                    sReturn = ReplaceInHTM(sReturn, "##profilePath")
                End If
                sReturn = Replace(sReturn, "@@profilePath", _user.profilePath)
                sReturn = Replace(sReturn, "##profilePath", _user.profilePath)

                If (_user.scriptPath = "") Then
                    sReturn = Replace(sReturn, "@@scriptPath ", _user.scriptPath)
                    sReturn = ReplaceInHTM(sReturn, "##scriptPath")
                End If
                sReturn = Replace(sReturn, "@@scriptPath", _user.scriptPath)
                sReturn = Replace(sReturn, "##scriptPath", _user.scriptPath)

                If (_user.homeDirectory = "") Then
                    sReturn = Replace(sReturn, "@@homeDirectory ", _user.homeDirectory)
                    sReturn = ReplaceInHTM(sReturn, "##homeDirectory")
                End If
                sReturn = Replace(sReturn, "@@homeDirectory", _user.homeDirectory)
                sReturn = Replace(sReturn, "##homeDirectory", _user.homeDirectory)

                If (_user.homeDrive = "") Then
                    sReturn = Replace(sReturn, "@@homeDrive ", _user.homeDrive)
                    sReturn = ReplaceInHTM(sReturn, "##homeDrive")
                End If
                sReturn = Replace(sReturn, "@@homeDrive", _user.homeDrive)
                sReturn = Replace(sReturn, "##homeDrive", _user.homeDrive)

                If (_user.homePhone = "") Then
                    sReturn = Replace(sReturn, "@@homePhone ", _user.homePhone)
                    sReturn = ReplaceInHTM(sReturn, "##homePhone")
                End If
                sReturn = Replace(sReturn, "@@homePhone", _user.homePhone)
                sReturn = Replace(sReturn, "##homePhone", _user.homePhone)

                If (_user.otherHomePhone = "") Then
                    sReturn = Replace(sReturn, "@@otherHomePhone ", _user.otherHomePhone)
                    sReturn = ReplaceInHTM(sReturn, "##otherHomePhone")
                End If
                sReturn = Replace(sReturn, "@@otherHomePhone", _user.otherHomePhone)
                sReturn = Replace(sReturn, "##otherHomePhone", _user.otherHomePhone)
                If (_user.pager = "") Then
                    sReturn = Replace(sReturn, "@@pager ", _user.pager)
                    sReturn = ReplaceInHTM(sReturn, "##pager")
                End If
                sReturn = Replace(sReturn, "@@pager", _user.pager)
                sReturn = Replace(sReturn, "##pager", _user.pager)

                If (_user.otherPager = "") Then
                    sReturn = Replace(sReturn, "@@otherPager ", _user.otherPager)
                    sReturn = ReplaceInHTM(sReturn, "##otherPager")
                End If
                sReturn = Replace(sReturn, "@@otherPager", _user.otherPager)
                sReturn = Replace(sReturn, "##otherPager", _user.otherPager)

                If (_user.mobile = "") Then
                    sReturn = Replace(sReturn, "@@mobile ", _user.mobile)
                    sReturn = ReplaceInHTM(sReturn, "##mobile")
                End If
                sReturn = Replace(sReturn, "@@mobile", _user.mobile)
                sReturn = Replace(sReturn, "##mobile", _user.mobile)

                If (_user.otherMobile = "") Then
                    sReturn = Replace(sReturn, "@@otherMobile ", _user.otherMobile)
                    sReturn = ReplaceInHTM(sReturn, "##otherMobile")
                End If
                sReturn = Replace(sReturn, "@@otherMobile", _user.otherMobile)
                sReturn = Replace(sReturn, "##otherMobile", _user.otherMobile)

                If (_user.FacsimileTelephoneNumber = "") Then
                    sReturn = Replace(sReturn, "@@facsimileTelephoneNumber ", _user.FacsimileTelephoneNumber)
                    sReturn = ReplaceInHTM(sReturn, "##facsimileTelephoneNumber")
                End If
                sReturn = Replace(sReturn, "@@facsimileTelephoneNumber", _user.FacsimileTelephoneNumber)
                sReturn = Replace(sReturn, "##facsimileTelephoneNumber", _user.FacsimileTelephoneNumber)

                If (_user.otherFacsimileTelephoneNumber = "") Then
                    sReturn = Replace(sReturn, "@@otherFacsimileTelephoneNumber ", _user.otherFacsimileTelephoneNumber)
                    sReturn = ReplaceInHTM(sReturn, "##otherFacsimileTelephoneNumber")
                End If
                sReturn = Replace(sReturn, "@@otherFacsimileTelephoneNumber", _user.otherFacsimileTelephoneNumber)
                sReturn = Replace(sReturn, "##otherFacsimileTelephoneNumber", _user.otherFacsimileTelephoneNumber)

                If (_user.ipPhone = "") Then
                    sReturn = Replace(sReturn, "@@ipPhone ", _user.ipPhone)
                    sReturn = ReplaceInHTM(sReturn, "##ipPhone")
                End If
                sReturn = Replace(sReturn, "@@ipPhone", _user.ipPhone)
                sReturn = Replace(sReturn, "##ipPhone", _user.ipPhone)

                If (_user.otherIpPhone = "") Then
                    sReturn = Replace(sReturn, "@@otherIpPhone ", _user.otherIpPhone)
                    sReturn = ReplaceInHTM(sReturn, "##otherIpPhone")
                End If
                sReturn = Replace(sReturn, "@@otherIpPhone", _user.otherIpPhone)
                sReturn = Replace(sReturn, "##otherIpPhone", _user.otherIpPhone)

                ' Both spellings share the "info" prefix, so each step handles "info_Enter" before
                ' plain "info". Otherwise "@@info" would consume the start of "@@info_Enter" and
                ' leave "_Enter" behind in the output.
                If (_user.info = "") Then
                    sReturn = Replace(sReturn, "@@info_Enter ", _user.info)
                    sReturn = ReplaceInHTM(sReturn, "##info_Enter")
                    sReturn = Replace(sReturn, "@@info ", _user.info)
                    sReturn = ReplaceInHTM(sReturn, "##info")
                End If
                Dim sDummyInfo As String
                ' Only the info_Enter tokens get the value with line breaks turned into <br>. The
                ' plain info tokens at the end of this block get the raw value with its line
                ' breaks kept.
                sDummyInfo = Replace(_user.info, Environment.NewLine, "<br>")



                sReturn = Replace(sReturn, "@@info_Enter", sDummyInfo)
                sReturn = Replace(sReturn, "##info_Enter", sDummyInfo)
                sReturn = Replace(sReturn, "@@info", _user.info)
                sReturn = Replace(sReturn, "##info", _user.info)

                If (_user.title = "") Then
                    sReturn = Replace(sReturn, "@@title ", _user.title)
                    sReturn = ReplaceInHTM(sReturn, "##title")
                End If
                sReturn = Replace(sReturn, "@@title", _user.title)
                sReturn = Replace(sReturn, "##title", _user.title)

                If (_user.department = "") Then
                    sReturn = Replace(sReturn, "@@department ", _user.department)
                    sReturn = ReplaceInHTM(sReturn, "##department")
                End If
                sReturn = Replace(sReturn, "@@department", _user.department)
                sReturn = Replace(sReturn, "##department", _user.department)

                If (_user.company = "") Then
                    sReturn = Replace(sReturn, "@@company ", _user.company)
                    sReturn = ReplaceInHTM(sReturn, "##company")
                End If
                sReturn = Replace(sReturn, "@@company", _user.company)
                sReturn = Replace(sReturn, "##company", _user.company)

                If (_user.manager = "") Then
                    sReturn = Replace(sReturn, "@@manager ", _user.manager)
                    sReturn = ReplaceInHTM(sReturn, "##manager")
                End If
                sReturn = Replace(sReturn, "@@manager", _user.manager)
                sReturn = Replace(sReturn, "##manager", _user.manager)

                If (_user.cn = "") Then
                    sReturn = Replace(sReturn, "@@cn ", _user.cn)
                    sReturn = ReplaceInHTM(sReturn, "##cn")
                End If
                sReturn = Replace(sReturn, "@@cn", _user.cn)
                sReturn = Replace(sReturn, "##cn", _user.cn)

                If (_user.DistinguishedName = "") Then
                    sReturn = Replace(sReturn, "@@distinguishedName ", _user.DistinguishedName)
                    sReturn = ReplaceInHTM(sReturn, "##distinguishedName")
                End If
                sReturn = Replace(sReturn, "@@distinguishedName", _user.DistinguishedName)
                sReturn = Replace(sReturn, "##distinguishedName", _user.DistinguishedName)

                If (_user.personalTitle = "") Then
                    sReturn = Replace(sReturn, "@@personalTitle ", _user.personalTitle)
                    sReturn = ReplaceInHTM(sReturn, "##personalTitle")
                End If
                sReturn = Replace(sReturn, "@@personalTitle", _user.personalTitle)
                sReturn = Replace(sReturn, "##personalTitle", _user.personalTitle)

                If (_user.extensionName = "") Then
                    sReturn = Replace(sReturn, "@@extensionName ", _user.extensionName)
                    sReturn = ReplaceInHTM(sReturn, "##extensionName")
                End If
                sReturn = Replace(sReturn, "@@extensionName", _user.extensionName)
                sReturn = Replace(sReturn, "##extensionName", _user.extensionName)


                'Neu hinzugefügt 3.3.1.3 Replace Date 27.04.2009
                'ooffrom, oofto, oofat, oofback, dd.mm.yyyy
                Dim sDateFormatString As String = cSettings.DateFormatString
                ' An unset format falls back to day.month.year with two-digit day and month. For
                ' example, the fifth day of the third month is written "05.03." followed by the
                ' four-digit year.
                If String.IsNullOrEmpty(sDateFormatString) Then sDateFormatString = "dd.MM.yyyy"

                ' The four out-of-office dates follow the usual empty-value step. A filled value
                ' is then parsed with CDate, which reads the stored text according to the current
                ' culture, and rendered again through Format with sDateFormatString.
                If (_user.oofFrom = "") Then
                    sReturn = Replace(sReturn, "@@ooffrom ", _user.oofFrom)
                    sReturn = ReplaceInHTM(sReturn, "##ooffrom")
                End If

                ' The "@@" and "##" forms sit in separate Try blocks, so a failure on one still
                ' lets the other be written. On a parse failure the error is traced and the raw
                ' stored text is inserted instead of a formatted date.
                Try
                    If String.IsNullOrEmpty(_user.oofFrom) Then
                        sReturn = Replace(sReturn, "@@ooffrom", _user.oofFrom)
                    Else
                        ' The value is known to be non-empty here, so only text that CDate cannot
                        ' turn into a date reaches the Catch below.
                        sReturn = Replace(sReturn, "@@ooffrom", Format(CDate(_user.oofFrom), sDateFormatString))
                    End If
                Catch ex As Exception
                    TraceUtils.WriteLine("ERROR Replace Date ooffrom in ReplaceTxtVariable" & ex.Message)
                    sReturn = Replace(sReturn, "@@ooffrom", _user.oofFrom)
                End Try
                ' Repeats the parse for the "##" form instead of reusing the result above, so each
                ' form gets its own fallback to the raw text.
                Try
                    If String.IsNullOrEmpty(_user.oofFrom) Then
                        sReturn = Replace(sReturn, "##ooffrom", _user.oofFrom)
                    Else
                        sReturn = Replace(sReturn, "##ooffrom", Format(CDate(_user.oofFrom), sDateFormatString))
                    End If
                Catch ex As Exception
                    TraceUtils.WriteLine("ERROR Replace Date ooffrom in ReplaceTxtVariable" & ex.Message)
                    sReturn = Replace(sReturn, "##ooffrom", _user.oofFrom)
                End Try
                ' oofto repeats the ooffrom handling exactly: removal when empty, then a guarded,
                ' formatted replacement for each of the two token forms.
                If (_user.oofTo = "") Then
                    sReturn = Replace(sReturn, "@@oofto ", _user.oofTo)
                    sReturn = ReplaceInHTM(sReturn, "##oofto")
                End If
                Try
                    If String.IsNullOrEmpty(_user.oofTo) Then
                        sReturn = Replace(sReturn, "@@oofto", _user.oofTo)
                    Else

                        sReturn = Replace(sReturn, "@@oofto", Format(CDate(_user.oofTo), sDateFormatString))
                    End If


                Catch ex As Exception
                    TraceUtils.WriteLine("ERROR Replace Date oofto in ReplaceTxtVariable" & ex.Message)
                    sReturn = Replace(sReturn, "@@oofto", _user.oofTo)
                End Try
                Try
                    If String.IsNullOrEmpty(_user.oofTo) Then
                        sReturn = Replace(sReturn, "##oofto", _user.oofTo)
                    Else
                        sReturn = Replace(sReturn, "##oofto", Format(CDate(_user.oofTo), sDateFormatString))
                    End If
                Catch ex As Exception
                    TraceUtils.WriteLine("ERROR Replace Date oofto in ReplaceTxtVariable" & ex.Message)
                    sReturn = Replace(sReturn, "##oofto", _user.oofTo)
                End Try
                ' oofat follows the same guarded pattern, using the same date format as the other
                ' three dates.
                If (_user.oofAt = "") Then
                    sReturn = Replace(sReturn, "@@oofat ", _user.oofAt)
                    sReturn = ReplaceInHTM(sReturn, "##oofat")
                End If
                Try
                    If String.IsNullOrEmpty(_user.oofAt) Then
                        sReturn = Replace(sReturn, "@@oofat", _user.oofAt)
                    Else
                        sReturn = Replace(sReturn, "@@oofat", Format(CDate(_user.oofAt), sDateFormatString))
                    End If
                Catch ex As Exception
                    TraceUtils.WriteLine("ERROR Replace Date oofat in ReplaceTxtVariable" & ex.Message)
                    sReturn = Replace(sReturn, "@@oofat", _user.oofAt)
                End Try
                Try
                    If String.IsNullOrEmpty(_user.oofAt) Then
                        sReturn = Replace(sReturn, "##oofat", _user.oofAt)
                    Else
                        sReturn = Replace(sReturn, "##oofat", Format(CDate(_user.oofAt), sDateFormatString))


                    End If
                Catch ex As Exception
                    TraceUtils.WriteLine("ERROR Replace Date oofat in ReplaceTxtVariable" & ex.Message)
                    sReturn = Replace(sReturn, "##oofat", _user.oofAt)
                End Try
                ' oofback is the last of the four plain date tokens, so all of them are resolved
                ' before the formatted and month-name steps below inspect the text.
                If (_user.oofBack = "") Then
                    sReturn = Replace(sReturn, "@@oofback ", _user.oofBack)
                    sReturn = ReplaceInHTM(sReturn, "##oofback")
                End If
                Try
                    If String.IsNullOrEmpty(_user.oofBack) Then
                        sReturn = Replace(sReturn, "@@oofback", _user.oofBack)
                    Else
                        sReturn = Replace(sReturn, "@@oofback", Format(CDate(_user.oofBack), sDateFormatString))


                    End If
                Catch ex As Exception
                    TraceUtils.WriteLine("ERROR Replace Date oofback in ReplaceTxtVariable" & ex.Message)
                    sReturn = Replace(sReturn, "@@oofback", _user.oofBack)
                End Try
                Try
                    If String.IsNullOrEmpty(_user.oofBack) Then
                        sReturn = Replace(sReturn, "##oofback", _user.oofBack)
                    Else
                        sReturn = Replace(sReturn, "##oofback", Format(CDate(_user.oofBack), sDateFormatString))
                    End If
                Catch ex As Exception
                    TraceUtils.WriteLine("ERROR Replace Date oofback in ReplaceTxtVariable" & ex.Message)
                    sReturn = Replace(sReturn, "##oofback", _user.oofBack)
                End Try


                ' Runs only after the plain date tokens are gone. Any text containing the
                ' substring "oofformat" anywhere is passed, with the user, to
                ' ReplaceFormattedHTMVariables, and its return value becomes the new text.
                If sReturn.IndexOf("oofformat") > -1 Then sReturn = ReplaceFormattedHTMVariables(_user, sReturn)

                ' FuncMonthEN is called only when its marker for that date is present and the
                ' matching date is filled; an empty date leaves the marker in place. The blocks
                ' run in the order from, to, at, back, so when both the from and at dates are
                ' filled, the from call runs before the at block.
                If sReturn.IndexOf("FuncMonthEN(from") > -1 AndAlso Not String.IsNullOrEmpty(_user.oofFrom) Then
                    sReturn = FuncMonthEN("from", sReturn, _user.oofFrom)
                    ' When a from date is used, the at marker is handed the literal "xx" instead
                    ' of a date. Together with the at block below, this makes the from/to pair and
                    ' the at date act as alternatives.
                    sReturn = FuncMonthEN("at", sReturn, "xx")
                End If
                If sReturn.IndexOf("FuncMonthEN(to") > -1 AndAlso Not String.IsNullOrEmpty(_user.oofTo) Then
                    sReturn = FuncMonthEN("to", sReturn, _user.oofTo)
                End If
                If sReturn.IndexOf("FuncMonthEN(at") > -1 AndAlso Not String.IsNullOrEmpty(_user.oofAt) Then
                    sReturn = FuncMonthEN("at", sReturn, _user.oofAt)
                    ' The at date's counterpart of the pairing: once at is filled in, the from and
                    ' to markers both receive the literal "xx".
                    sReturn = FuncMonthEN("from", sReturn, "xx")
                    sReturn = FuncMonthEN("to", sReturn, "xx")
                End If
                If sReturn.IndexOf("FuncMonthEN(back") > -1 AndAlso Not String.IsNullOrEmpty(_user.oofBack) Then
                    sReturn = FuncMonthEN("back", sReturn, _user.oofBack)
                End If

                '#Deutsch
                If sReturn.IndexOf("FuncMonthDE(from") > -1 AndAlso Not String.IsNullOrEmpty(_user.oofFrom) Then
                    ' The German variant calls FuncMonthDE with the same markers, the same
                    ' conditions and the same "xx" pairing as the English block above.
                    sReturn = FuncMonthDE("from", sReturn, _user.oofFrom)
                    sReturn = FuncMonthDE("at", sReturn, "xx")
                End If
                If sReturn.IndexOf("FuncMonthDE(to") > -1 AndAlso Not String.IsNullOrEmpty(_user.oofTo) Then
                    sReturn = FuncMonthDE("to", sReturn, _user.oofTo)
                End If
                If sReturn.IndexOf("FuncMonthDE(at") > -1 AndAlso Not String.IsNullOrEmpty(_user.oofAt) Then
                    sReturn = FuncMonthDE("at", sReturn, _user.oofAt)
                    sReturn = FuncMonthDE("from", sReturn, "xx")
                    sReturn = FuncMonthDE("to", sReturn, "xx")
                End If
                If sReturn.IndexOf("FuncMonthDE(back") > -1 AndAlso Not String.IsNullOrEmpty(_user.oofBack) Then
                    sReturn = FuncMonthDE("back", sReturn, _user.oofBack)
                End If
                'Neu hinzugefügt 3.3.1.3 Replace Date

                'ForwardReplace
                If (_user.altgivenName = "") Then
                    ' The forwarding placeholders take the alternate recipient's fields from _user
                    ' and use the same empty-value step as the user's own fields. The "oofforward"
                    ' infix keeps them apart from the user's own tokens, which were replaced
                    ' earlier.
                    sReturn = Replace(sReturn, "@@oofforwardgivenName ", _user.altgivenName)
                    sReturn = ReplaceInHTM(sReturn, "##oofforwardgivenName")
                End If
                sReturn = Replace(sReturn, "@@oofforwardgivenName", _user.altgivenName)
                sReturn = Replace(sReturn, "##oofforwardgivenName", _user.altgivenName)

                If (_user.altsn = "") Then
                    sReturn = Replace(sReturn, "@@oofforwardsn ", _user.altsn)
                    sReturn = ReplaceInHTM(sReturn, "##oofforwardsn")
                End If
                sReturn = Replace(sReturn, "@@oofforwardsn", _user.altsn)
                sReturn = Replace(sReturn, "##oofforwardsn", _user.altsn)

                If (_user.altTitle = "") Then
                    sReturn = Replace(sReturn, "@@oofforwardtitle ", _user.altTitle)
                    sReturn = ReplaceInHTM(sReturn, "##oofforwardtitle")
                End If
                sReturn = Replace(sReturn, "@@oofforwardtitle", _user.altTitle)
                sReturn = Replace(sReturn, "##oofforwardtitle", _user.altTitle)

                If (_user.altDisplayname = "") Then
                    sReturn = Replace(sReturn, "@@oofforwarddisplayName ", _user.altDisplayname)
                    sReturn = ReplaceInHTM(sReturn, "##oofforwarddisplayName")
                End If
                sReturn = Replace(sReturn, "@@oofforwarddisplayName", _user.altDisplayname)
                sReturn = Replace(sReturn, "##oofforwarddisplayName", _user.altDisplayname)

                ' The true/false markers are resolved before the plain "##oofforwarduser" token,
                ' which is their prefix; in the other order "##oofforwardusertrue" would become
                ' the recipient followed by "true". With no alternate recipient, the true marker
                ' goes to ReplaceInHTM and the false marker text is simply deleted.
                If (_user.AltRecipient = "") Then
                    sReturn = ReplaceInHTM(sReturn, "##oofforwardusertrue")
                    sReturn = Replace(sReturn, "##oofforwarduserfalse", "")

                    sReturn = Replace(sReturn, "@@oofforwarduser ", _user.AltRecipient)
                    sReturn = ReplaceInHTM(sReturn, "##oofforwarduser")
                Else
                    ' With an alternate recipient the roles swap: the false marker goes to
                    ' ReplaceInHTM and the bare true marker text is deleted.
                    sReturn = ReplaceInHTM(sReturn, "##oofforwarduserfalse")
                    sReturn = Replace(sReturn, "##oofforwardusertrue", "")
                End If

                ' Runs in both branches. When AltRecipient is empty, it deletes any
                ' "@@oofforwarduser" forms that the space-suffixed removal did not catch.
                sReturn = Replace(sReturn, "@@oofforwarduser", _user.AltRecipient)
                sReturn = Replace(sReturn, "##oofforwarduser", _user.AltRecipient)

                If (_user.AltRecipientmail = "") Then
                    sReturn = Replace(sReturn, "@@oofforwardmail ", _user.AltRecipientmail)
                    sReturn = ReplaceInHTM(sReturn, "##oofforwardmail")
                End If
                sReturn = Replace(sReturn, "@@oofforwardmail", _user.AltRecipientmail)
                sReturn = Replace(sReturn, "##oofforwardmail", _user.AltRecipientmail)

                If (_user.AltRecipienttelephoneNumber = "") Then
                    sReturn = Replace(sReturn, "@@oofforwardtelephoneNumber ", _user.AltRecipienttelephoneNumber)
                    sReturn = ReplaceInHTM(sReturn, "##oofforwardtelephoneNumber")
                End If
                sReturn = Replace(sReturn, "@@oofforwardtelephoneNumber", _user.AltRecipienttelephoneNumber)
                sReturn = Replace(sReturn, "##oofforwardtelephoneNumber", _user.AltRecipienttelephoneNumber)


                If (_user.AltRecipientMobile = "") Then
                    sReturn = Replace(sReturn, "@@oofforwardmobile ", _user.AltRecipientMobile)
                    sReturn = ReplaceInHTM(sReturn, "##oofforwardmobile")
                End If
                sReturn = Replace(sReturn, "@@oofforwardmobile", _user.AltRecipientMobile)
                sReturn = Replace(sReturn, "##oofforwardmobile", _user.AltRecipientMobile)

                If (_user.AltRecipientfacsimileTelephoneNumber = "") Then
                    sReturn = Replace(sReturn, "@@oofforwardfacsimileTelephoneNumber ", _user.AltRecipientfacsimileTelephoneNumber)
                    sReturn = ReplaceInHTM(sReturn, "##oofforwardfacsimileTelephoneNumber")
                End If
                sReturn = Replace(sReturn, "@@oofforwardfacsimileTelephoneNumber", _user.AltRecipientfacsimileTelephoneNumber)
                sReturn = Replace(sReturn, "##oofforwardfacsimileTelephoneNumber", _user.AltRecipientfacsimileTelephoneNumber)

                If (_user.AltRecipienthomePhone = "") Then
                    sReturn = Replace(sReturn, "@@oofforwardhomePhone ", _user.AltRecipienthomePhone)
                    sReturn = ReplaceInHTM(sReturn, "##oofforwardhomePhone")
                End If
                sReturn = Replace(sReturn, "@@oofforwardhomePhone", _user.AltRecipienthomePhone)
                sReturn = Replace(sReturn, "##oofforwardhomePhone", _user.AltRecipienthomePhone)

                ' These values come from _user's default indexer, _user(n), not from
                ' _user.xData(n). Numbers run from 14 down to 1 because "@@oofforwardxData1" is a
                ' prefix of the tokens numbered 10 to 14. Handled first, it would turn
                ' "@@oofforwardxData12" into the value of field 1 followed by "2".
                If (_user(14) = "") Then
                    sReturn = Replace(sReturn, "@@oofforwardxData14 ", _user(14))
                    sReturn = ReplaceInHTM(sReturn, "##oofforwardxData14")
                End If
                sReturn = Replace(sReturn, "@@oofforwardxData14", _user(14))
                sReturn = Replace(sReturn, "##oofforwardxData14", _user(14))

                If (_user(13) = "") Then
                    sReturn = Replace(sReturn, "@@oofforwardxData13 ", _user(13))
                    sReturn = ReplaceInHTM(sReturn, "##oofforwardxData13")
                End If
                sReturn = Replace(sReturn, "@@oofforwardxData13", _user(13))
                sReturn = Replace(sReturn, "##oofforwardxData13", _user(13))

                If (_user(12) = "") Then
                    sReturn = Replace(sReturn, "@@oofforwardxData12 ", _user(12))
                    sReturn = ReplaceInHTM(sReturn, "##oofforwardxData12")
                End If
                sReturn = Replace(sReturn, "@@oofforwardxData12", _user(12))
                sReturn = Replace(sReturn, "##oofforwardxData12", _user(12))

                If (_user(11) = "") Then
                    sReturn = Replace(sReturn, "@@oofforwardxData11 ", _user(11))
                    sReturn = ReplaceInHTM(sReturn, "##oofforwardxData11")
                End If
                sReturn = Replace(sReturn, "@@oofforwardxData11", _user(11))
                sReturn = Replace(sReturn, "##oofforwardxData11", _user(11))

                If (_user(10) = "") Then
                    sReturn = Replace(sReturn, "@@oofforwardxData10 ", _user(10))
                    sReturn = ReplaceInHTM(sReturn, "##oofforwardxData10")
                End If
                sReturn = Replace(sReturn, "@@oofforwardxData10", _user(10))
                sReturn = Replace(sReturn, "##oofforwardxData10", _user(10))

                If (_user(9) = "") Then
                    sReturn = Replace(sReturn, "@@oofforwardxData9 ", _user(9))
                    sReturn = ReplaceInHTM(sReturn, "##oofforwardxData9")
                End If
                sReturn = Replace(sReturn, "@@oofforwardxData9", _user(9))
                sReturn = Replace(sReturn, "##oofforwardxData9", _user(9))

                If (_user(8) = "") Then
                    sReturn = Replace(sReturn, "@@oofforwardxData8 ", _user(8))
                    sReturn = ReplaceInHTM(sReturn, "##oofforwardxData8")
                End If
                sReturn = Replace(sReturn, "@@oofforwardxData8", _user(8))
                sReturn = Replace(sReturn, "##oofforwardxData8", _user(8))

                If (_user(7) = "") Then
                    sReturn = Replace(sReturn, "@@oofforwardxData7 ", _user(7))
                    sReturn = ReplaceInHTM(sReturn, "##oofforwardxData7")
                End If
                sReturn = Replace(sReturn, "@@oofforwardxData7", _user(7))
                sReturn = Replace(sReturn, "##oofforwardxData7", _user(7))


                If (_user(6) = "") Then
                    sReturn = Replace(sReturn, "@@oofforwardxData6 ", _user(6))
                    sReturn = ReplaceInHTM(sReturn, "##oofforwardxData6")
                End If
                sReturn = Replace(sReturn, "@@oofforwardxData6", _user(6))
                sReturn = Replace(sReturn, "##oofforwardxData6", _user(6))


                If (_user(5) = "") Then
                    sReturn = Replace(sReturn, "@@oofforwardxData5 ", _user(5))
                    sReturn = ReplaceInHTM(sReturn, "##oofforwardxData5")
                End If
                sReturn = Replace(sReturn, "@@oofforwardxData5", _user(5))
                sReturn = Replace(sReturn, "##oofforwardxData5", _user(5))

                If (_user(4) = "") Then
                    sReturn = Replace(sReturn, "@@oofforwardxData4 ", _user(4))
                    sReturn = ReplaceInHTM(sReturn, "##oofforwardxData4")
                End If
                sReturn = Replace(sReturn, "@@oofforwardxData4", _user(4))
                sReturn = Replace(sReturn, "##oofforwardxData4", _user(4))

                If (_user(3) = "") Then
                    sReturn = Replace(sReturn, "@@oofforwardxData3 ", _user(3))
                    sReturn = ReplaceInHTM(sReturn, "##oofforwardxData3")
                End If
                sReturn = Replace(sReturn, "@@oofforwardxData3", _user(3))
                sReturn = Replace(sReturn, "##oofforwardxData3", _user(3))

                If (_user(2) = "") Then
                    sReturn = Replace(sReturn, "@@oofforwardxData2 ", _user(2))
                    sReturn = ReplaceInHTM(sReturn, "##oofforwardxData2")
                End If
                sReturn = Replace(sReturn, "@@oofforwardxData2", _user(2))
                sReturn = Replace(sReturn, "##oofforwardxData2", _user(2))

                ' Field 1 comes last in the descending order, when no longer token starting with
                ' the same text is left to split.
                If (_user(1) = "") Then
                    sReturn = Replace(sReturn, "@@oofforwardxData1 ", _user(1))
                    sReturn = ReplaceInHTM(sReturn, "##oofforwardxData1")
                End If
                sReturn = Replace(sReturn, "@@oofforwardxData1", _user(1))
                sReturn = Replace(sReturn, "##oofforwardxData1", _user(1))

                '2.0.0.4 Replace Mailmforwarded
                If str_isMailForward = "" Then
                    ' The empty-value branch for the ol token is chosen by str_isMailForward,
                    ' while the value written is str_isMailForwardOL. Neither class field is
                    ' assigned in this method. The ol token is handled first because
                    ' "oofforwardornot" is its prefix.
                    sReturn = Replace(sReturn, "@@oofforwardornotol ", str_isMailForwardOL)
                    sReturn = ReplaceInHTM(sReturn, "##oofforwardornotol")
                End If
                sReturn = Replace(sReturn, "@@oofforwardornotol", str_isMailForwardOL)
                sReturn = Replace(sReturn, "##oofforwardornotol", str_isMailForwardOL)


                ' With no forwarding status, "##oofforwardfalse" goes to ReplaceInHTM and the true
                ' marker text is deleted; with a status, the roles swap. These markers share no
                ' prefix with "##oofforwardornot", so their position relative to it does not
                ' affect the result.
                If str_isMailForward = "" Then
                    sReturn = Replace(sReturn, "@@oofforwardornot ", str_isMailForward)
                    sReturn = ReplaceInHTM(sReturn, "##oofforwardornot")
                    sReturn = ReplaceInHTM(sReturn, "##oofforwardfalse")
                    sReturn = Replace(sReturn, "##oofforwardtrue", "")
                Else
                    sReturn = ReplaceInHTM(sReturn, "##oofforwardtrue")
                    sReturn = Replace(sReturn, "##oofforwardfalse", "")
                End If
                ' Runs after the ol token, whose name it prefixes, so "@@oofforwardornotol" is
                ' never split into this value plus "ol".
                sReturn = Replace(sReturn, "@@oofforwardornot", str_isMailForward)
                sReturn = Replace(sReturn, "##oofforwardornot", str_isMailForward)

                '2.0.0.4 Replace Mailmforwarded


                If MessageIsForExternal Then
                    ' This choice is not gated on any user value. For an external message,
                    ' "##oofinternal" goes to ReplaceInHTM and the bare "##oofexternal" marker
                    ' text is deleted; an internal message does the reverse.
                    sReturn = ReplaceInHTM(sReturn, "##oofinternal")
                    sReturn = Replace(sReturn, "##oofexternal", "")
                Else
                    sReturn = ReplaceInHTM(sReturn, "##oofexternal")
                    sReturn = Replace(sReturn, "##oofinternal", "")
                End If

                ' The extra data fields run from 15 down to 1 for the same prefix reason as the
                ' forwarding fields: "@@xData1" must come after "@@xData10" through "@@xData15".
                ' These tokens never collide with the "oofforwardxData" ones, which start
                ' differently after the marker and were replaced earlier.
                If (_user.xData(15) = "") Then
                    sReturn = Replace(sReturn, "@@xData15 ", _user.xData(15))
                    sReturn = ReplaceInHTM(sReturn, "##xData15")
                End If
                sReturn = Replace(sReturn, "@@xData15", _user.xData(15))
                sReturn = Replace(sReturn, "##xData15", _user.xData(15))

                If (_user.xData(14) = "") Then
                    sReturn = Replace(sReturn, "@@xData14 ", _user.xData(14))
                    sReturn = ReplaceInHTM(sReturn, "##xData14")
                End If
                sReturn = Replace(sReturn, "@@xData14", _user.xData(14))
                sReturn = Replace(sReturn, "##xData14", _user.xData(14))

                If (_user.xData(13) = "") Then
                    sReturn = Replace(sReturn, "@@xData13 ", _user.xData(13))
                    sReturn = ReplaceInHTM(sReturn, "##xData13")
                End If
                sReturn = Replace(sReturn, "@@xData13", _user.xData(13))
                sReturn = Replace(sReturn, "##xData13", _user.xData(13))

                If (_user.xData(12) = "") Then
                    sReturn = Replace(sReturn, "@@xData12 ", _user.xData(12))
                    sReturn = ReplaceInHTM(sReturn, "##xData12")
                End If
                sReturn = Replace(sReturn, "@@xData12", _user.xData(12))
                sReturn = Replace(sReturn, "##xData12", _user.xData(12))

                If (_user.xData(11) = "") Then
                    sReturn = Replace(sReturn, "@@xData11 ", _user.xData(11))
                    sReturn = ReplaceInHTM(sReturn, "##xData11")
                End If
                sReturn = Replace(sReturn, "@@xData11", _user.xData(11))
                sReturn = Replace(sReturn, "##xData11", _user.xData(11))

                If (_user.xData(10) = "") Then
                    sReturn = Replace(sReturn, "@@xData10 ", _user.xData(10))
                    sReturn = ReplaceInHTM(sReturn, "##xData10")
                End If
                sReturn = Replace(sReturn, "@@xData10", _user.xData(10))
                sReturn = Replace(sReturn, "##xData10", _user.xData(10))

                If (_user.xData(9) = "") Then
                    sReturn = Replace(sReturn, "@@xData9 ", _user.xData(9))
                    sReturn = ReplaceInHTM(sReturn, "##xData9")
                End If
                sReturn = Replace(sReturn, "@@xData9", _user.xData(9))
                sReturn = Replace(sReturn, "##xData9", _user.xData(9))

                If (_user.xData(8) = "") Then
                    sReturn = Replace(sReturn, "@@xData8 ", _user.xData(8))
                    sReturn = ReplaceInHTM(sReturn, "##xData8")
                End If
                sReturn = Replace(sReturn, "@@xData8", _user.xData(8))
                sReturn = Replace(sReturn, "##xData8", _user.xData(8))

                If (_user.xData(7) = "") Then
                    sReturn = Replace(sReturn, "@@xData7 ", _user.xData(7))
                    sReturn = ReplaceInHTM(sReturn, "##xData7")
                End If
                sReturn = Replace(sReturn, "@@xData7", _user.xData(7))
                sReturn = Replace(sReturn, "##xData7", _user.xData(7))

                If (_user.xData(6) = "") Then
                    sReturn = Replace(sReturn, "@@xData6 ", _user.xData(6))
                    sReturn = ReplaceInHTM(sReturn, "##xData6")
                End If
                sReturn = Replace(sReturn, "@@xData6", _user.xData(6))
                sReturn = Replace(sReturn, "##xData6", _user.xData(6))

                If (_user.xData(5) = "") Then
                    sReturn = Replace(sReturn, "@@xData5 ", _user.xData(5))
                    sReturn = ReplaceInHTM(sReturn, "##xData5")
                End If
                sReturn = Replace(sReturn, "@@xData5", _user.xData(5))
                sReturn = Replace(sReturn, "##xData5", _user.xData(5))

                If (_user.xData(4) = "") Then
                    sReturn = Replace(sReturn, "@@xData4 ", _user.xData(4))
                    sReturn = ReplaceInHTM(sReturn, "##xData4")
                End If
                sReturn = Replace(sReturn, "@@xData4", _user.xData(4))
                sReturn = Replace(sReturn, "##xData4", _user.xData(4))

                If (_user.xData(3) = "") Then
                    sReturn = Replace(sReturn, "@@xData3 ", _user.xData(3))
                    sReturn = ReplaceInHTM(sReturn, "##xData3")
                End If
                sReturn = Replace(sReturn, "@@xData3", _user.xData(3))
                sReturn = Replace(sReturn, "##xData3", _user.xData(3))

                If (_user.xData(2) = "") Then
                    sReturn = Replace(sReturn, "@@xData2 ", _user.xData(2))
                    sReturn = ReplaceInHTM(sReturn, "##xData2")
                End If
                sReturn = Replace(sReturn, "@@xData2", _user.xData(2))
                sReturn = Replace(sReturn, "##xData2", _user.xData(2))

                If (_user.xData(1) = "") Then
                    sReturn = Replace(sReturn, "@@xData1 ", _user.xData(1))
                    sReturn = ReplaceInHTM(sReturn, "##xData1")
                End If
                ' Final replacement of the pass. A token numbered above 15 has no step of its own,
                ' so "@@xData16" would come out as the value of field 1 followed by "6".
                sReturn = Replace(sReturn, "@@xData1", _user.xData(1))
                sReturn = Replace(sReturn, "##xData1", _user.xData(1))

            End If
            ' In demo mode this return is reached straight after personalInfo, with every other
            ' placeholder still in the text.
            Return sReturn
        Catch ex As Exception
            ' The trace records the login and the whole original template. The partly substituted
            ' text is discarded, and the caller gets s back exactly as passed in.
            TraceUtils.WriteLine("ERROR ReplaceInhtmVariable " & _user.Login & " --- " & s)
            Return s
        End Try

    End Function

#End Region

End Class

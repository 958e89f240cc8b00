' Loads and saves the program's settings as an XML file. The file has an Optionen root element
' holding one Option element per setting, and each Option element carries a single attribute named
' after its setting. XMLWriter5 takes values from the module-level INI_ variables and the
' cSettings object and writes them to the file. XMLReader5 walks the file and assigns each
' recognised attribute back to the same variables, so both methods share that state and must use
' matching attribute names. The user name, password, domain, EWS mail and EWS server URL go
' through CryptEncrypt in both directions, and every other value is stored as plain text.
Imports System
Imports System.Xml
Imports System.Text
Imports System.IO
''' <summary>
''' Utility module to work with the options xml file
''' </summary>
Module modXML5
    ''' <summary>
    ''' Version of the xml
    ''' </summary>
    Public INI_INIVersion As String = String.Empty

    ''' <summary>
    ''' writes the options xml file
    ''' </summary>
    ''' <param name="IniFile">full path</param>
    Public Sub XMLWriter5(ByVal IniFile As String)
        ' objWriter is declared outside the Try so that the Finally block can still reach it when
        ' an exception is thrown part way through writing.
        Dim objWriter As XmlTextWriter = Nothing
        Try
            ' UnicodeEncoding built with its default constructor gives UTF-16 little-endian with a
            ' byte order mark. XmlTextWriter opened on a path creates or overwrites the file, so
            ' the previous content is gone once this line runs.
            Dim unicode As New UnicodeEncoding()
            objWriter = New XmlTextWriter(IniFile, unicode)
            With objWriter
                .Formatting = Formatting.Indented
                .Indentation = 4
                ' WriteStartDocument emits the XML declaration, and its encoding attribute follows
                ' the UnicodeEncoding passed above.
                .WriteStartDocument()
                ' The Optionen root wraps every setting, and each setting gets its own Option
                ' element with exactly one attribute, which is the layout XMLReader5 matches on.
                .WriteStartElement("Optionen")
                .WriteStartElement("Option")
                ' Attribute names written here must stay identical to the Case labels in
                ' XMLReader5. A renamed attribute would be ignored on reading, and its variable
                ' would keep whatever value it held before.
                .WriteAttributeString("DatabasePath", INI_DatabasePath) '//directory with write/create rights
                .WriteEndElement()
                .WriteStartElement("Option")
                .WriteAttributeString("PathToServerExecutable", INI_PathToServerExecutable) '//path to mail server
                .WriteEndElement()
                .WriteStartElement("Option")
                .WriteAttributeString("StartupLanguage", INI_StartUpLanguage) '//Language File/Startup Language
                .WriteEndElement()
                .WriteStartElement("Option")
                .WriteAttributeString("SQLConnection", INI_SQLConnection)
                .WriteEndElement()
                .WriteStartElement("Option")
                .WriteAttributeString("FormatStringCulture", INI_FormatStringCulture) '//Format of ToString(), default = ""
                .WriteEndElement()
                .WriteStartElement("Option")
                .WriteAttributeString("ForwardTo_DE", INI_ForwardTo_DE) '//Company email address
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("cbDeliverAndRedirect_DE", INI_cbDeliverAndRedirect_DE)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("cbfwdInfoOnly_DE", INI_cbfwdInfoOnly_DE)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("Note_DE", INI_Note_DE)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("ForwardTo_EN", INI_ForwardTo_EN) '//Company email address
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("cbDeliverAndRedirect_EN", INI_cbDeliverAndRedirect_EN)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("cbfwdInfoOnly_EN", INI_cbfwdInfoOnly_EN)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("Note_EN", INI_Note_EN)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("ADController", INI_ADController)
                .WriteEndElement()

                .WriteStartElement("Option")
                ' The version is written as the literal "5" and not taken from INI_INIVersion, so
                ' every file saved here is marked as version 5 whatever version was read earlier.
                .WriteAttributeString("INIVersion", "5")
                .WriteEndElement()

                ' new properties to store:
                .WriteStartElement("Option")
                ' From here on the values come from the cSettings object instead of the INI_
                ' module variables.
                .WriteAttributeString("ExchangeSrvVersion", cSettings.ExchangeSrvVersion)
                .WriteEndElement()

                .WriteStartElement("Option")
                ' Boolean.ToString yields "True" or "False", which Convert.ToBoolean in XMLReader5
                ' parses back.
                .WriteAttributeString("UseFBA2010", cSettings.UseFBA2010.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("UseSSL2010", cSettings.UseSSL2010.ToString)
                .WriteEndElement()

                ' One CryptEncrypt instance serves the four credential attributes and the server
                ' URL below, and each of them is stored as the output of PassWord_Crypt instead of
                ' as given.
                Dim Crypter As New CryptEncrypt

                .WriteStartElement("Option")
                .WriteAttributeString("User", Crypter.PassWord_Crypt(cSettings.User))
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("Password", Crypter.PassWord_Crypt(cSettings.Password))
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("Domain", Crypter.PassWord_Crypt(cSettings.Domain))
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("EWSMail", Crypter.PassWord_Crypt(cSettings.EWSMail))
                .WriteEndElement()

                .WriteStartElement("Option")
                ' When no EWS server URL is set, the ExchangeServer value is used and also
                ' assigned back into cSettings, so saving the file changes the in-memory settings
                ' as a side effect.
                If String.IsNullOrEmpty(cSettings.EWSServerUrl) Then cSettings.EWSServerUrl = cSettings.ExchangeServer
                .WriteAttributeString("EWSServerUrl", Crypter.PassWord_Crypt(cSettings.EWSServerUrl))
                .WriteEndElement()

                .WriteStartElement("Option")
                ' EWSSettingsUrl is written as plain text, unlike the five attributes just above
                ' it.
                .WriteAttributeString("EWSSettingsUrl", cSettings.EWSSettingsUrl)
                .WriteEndElement()

                ' This closes the Optionen root, and Close then flushes the writer and releases
                ' the file.
                .WriteEndElement()
                .Close()
            End With
        Catch ex As Exception
            ' Any failure, such as a missing directory or a denied write, ends up here. The file
            ' may then contain only the elements written before the failure.
            TraceUtils.WriteLine("MBox XMLWriter")
            MessageBox.Show(ex.ToString, ReturnLanguageString("ErrorInfo"), MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            ' This covers the exception path, where the Close inside the With block was never
            ' reached.
            If objWriter IsNot Nothing Then objWriter.Close()
        End Try

    End Sub

    ''' <summary>
    ''' reads the INI/XMl file
    ''' </summary>
    Public Sub XMLReader5(ByVal IniFile As String)

        ' The instance is created once for the whole read and used for the five attributes that
        ' XMLWriter5 stores through PassWord_Crypt.
        Dim Crypter As New CryptEncrypt

        ' DTD content is ignored instead of processed. The reader is built outside the Try, so the
        ' Finally block only runs for a reader that was actually constructed.
        Dim reader As XmlReader = New XmlTextReader(IniFile) With {.DtdProcessing = DtdProcessing.Ignore}
        Try
        ' fldname and fldvalue hold the attribute currently being read, and parent holds the name
        ' of the element whose attributes are being walked.
        Dim fldname As String = ""
        Dim fldvalue As String = ""

        Dim parent As String = ""
        ' Read visits nodes in document order and each setting is assigned as soon as its
        ' attribute is met. If an attribute appears in two Option elements, the one read last
        ' wins.
        While reader.Read()

            Select Case reader.NodeType
                Case XmlNodeType.Element
                    Console.WriteLine("Es folgt ein Element vom Typ " + reader.Name)
                    ' The element name is saved before moving onto its attributes, because after
                    ' MoveToNextAttribute reader.Name returns the attribute name instead.
                    parent = reader.Name

                    ' Elements without attributes, such as the Optionen root, are passed over, so
                    ' they never reach the XML Undefined message.
                    If reader.AttributeCount > 0 Then
                        While reader.MoveToNextAttribute()
                            Console.WriteLine("Feldname: " + reader.Name + " -> Feldwert: " + reader.Value)
                            fldname = reader.Name
                            fldvalue = reader.Value

                            ' The element name is lowercased, so Option, option and OPTION are all
                            ' accepted. Attribute names are then compared against the names
                            ' XMLWriter5 writes, and a name with no matching Case is skipped
                            ' without any action.
                            Select Case parent.ToLower
                                Case "option"
                                    Select Case fldname
                                        Case "DatabasePath"
                                            Try
                                                INI_DatabasePath = Convert.ToString(fldvalue)
                                            Catch ex As Exception
                                                INI_DatabasePath = ""
                                            End Try

                                        Case "PathToServerExecutable"
                                            Try
                                                INI_PathToServerExecutable = Convert.ToString(fldvalue)
                                            Catch ex As Exception
                                                INI_PathToServerExecutable = ""
                                            End Try

                                        ' The value is normalised after reading. An empty value or
                                        ' "deutsch" becomes "de-DE", "english" becomes "en-EN",
                                        ' and any other value, e.g. "fr-FR", is kept unchanged.
                                        Case "StartupLanguage"
                                            Try
                                                INI_StartUpLanguage = Convert.ToString(fldvalue)
                                            Catch ex As Exception
                                                INI_StartUpLanguage = "de-DE"
                                            End Try
                                            If INI_StartUpLanguage = "" Then
                                                INI_StartUpLanguage = "de-DE"
                                            ElseIf INI_StartUpLanguage = "deutsch" Then
                                                INI_StartUpLanguage = "de-DE"
                                            ElseIf INI_StartUpLanguage = "english" Then
                                                INI_StartUpLanguage = "en-EN"
                                            End If


                                        Case "SQLConnection"
                                            Try
                                                INI_SQLConnection = Convert.ToString(fldvalue)
                                            Catch ex As Exception
                                                INI_SQLConnection = ""
                                            End Try


                                        Case "FormatStringCulture"
                                            Try
                                                INI_FormatStringCulture = Convert.ToString(fldvalue)
                                            Catch ex As Exception
                                                INI_FormatStringCulture = ""
                                            End Try


                                        Case "ForwardTo_DE"
                                            Try
                                                INI_ForwardTo_DE = Convert.ToString(fldvalue)
                                            Catch ex As Exception
                                                INI_ForwardTo_DE = ""
                                            End Try


                                        Case "cbDeliverAndRedirect_DE"
                                            Try
                                                INI_cbDeliverAndRedirect_DE = Convert.ToString(fldvalue)
                                            Catch ex As Exception
                                                INI_cbDeliverAndRedirect_DE = ""
                                            End Try


                                        Case "cbfwdInfoOnly_DE"
                                            Try
                                                INI_cbfwdInfoOnly_DE = Convert.ToString(fldvalue)
                                            Catch ex As Exception
                                                INI_cbfwdInfoOnly_DE = ""
                                            End Try

                                        Case "Note_DE"
                                            Try
                                                INI_Note_DE = Convert.ToString(fldvalue)
                                            Catch ex As Exception
                                                INI_Note_DE = ""
                                            End Try


                                        Case "ForwardTo_EN"
                                            Try
                                                INI_ForwardTo_EN = Convert.ToString(fldvalue)
                                            Catch ex As Exception
                                                INI_ForwardTo_EN = ""
                                            End Try


                                        Case "cbDeliverAndRedirect_EN"
                                            Try
                                                INI_cbDeliverAndRedirect_EN = Convert.ToString(fldvalue)
                                            Catch ex As Exception
                                                INI_cbDeliverAndRedirect_EN = ""
                                            End Try


                                        Case "cbfwdInfoOnly_EN"
                                            Try
                                                INI_cbfwdInfoOnly_EN = Convert.ToString(fldvalue)
                                            Catch ex As Exception
                                                INI_cbfwdInfoOnly_EN = ""
                                            End Try

                                        Case "Note_EN"
                                            Try
                                                INI_Note_EN = Convert.ToString(fldvalue)
                                            Catch ex As Exception
                                                INI_Note_EN = ""
                                            End Try


                                        Case "ADController"
                                            Try
                                                INI_ADController = Convert.ToString(fldvalue)
                                            Catch ex As Exception
                                                INI_ADController = ""
                                            End Try

                                        ' This holds whatever version the file carries. XMLWriter5
                                        ' never reads it and always writes "5".
                                        Case "INIVersion"
                                            Try
                                                INI_INIVersion = Convert.ToString(fldvalue)
                                            Catch ex As Exception
                                                INI_INIVersion = ""
                                            End Try

                                        Case "ExchangeSrvVersion"
                                            Try
                                                cSettings.ExchangeSrvVersion = Convert.ToString(fldvalue)
                                            Catch ex As Exception
                                                cSettings.ExchangeSrvVersion = ""
                                            End Try

                                        ' Convert.ToBoolean accepts "True" or "False" in any
                                        ' letter case. A value such as "1" or an empty string
                                        ' throws FormatException, and the setting then falls back
                                        ' to True.
                                        Case "UseFBA2010"
                                            Try
                                                cSettings.UseFBA2010 = Convert.ToBoolean(fldvalue)
                                            Catch ex As Exception
                                                cSettings.UseFBA2010 = True
                                            End Try

                                        ' This uses the same parsing and the same True fallback as
                                        ' UseFBA2010, so for example "yes" in the file ends up as
                                        ' True.
                                        Case "UseSSL2010"
                                            Try
                                                cSettings.UseSSL2010 = Convert.ToBoolean(fldvalue)
                                            Catch ex As Exception
                                                cSettings.UseSSL2010 = True
                                            End Try

                                            ' person
                                        Case "User"
                                            ' User, Password, Domain, EWSMail and EWSServerUrl are
                                            ' the attributes XMLWriter5 passes through
                                            ' PassWord_Crypt. Here each raw attribute value goes
                                            ' through PassWord_EnCrypt before it is stored in
                                            ' cSettings.
                                            Try
                                                cSettings.User = Crypter.PassWord_EnCrypt(fldvalue)
                                            Catch ex As Exception
                                                cSettings.User = ""
                                            End Try

                                        Case "Password"
                                            Try
                                                cSettings.Password = Crypter.PassWord_EnCrypt(fldvalue)
                                            Catch ex As Exception
                                                ' If PassWord_EnCrypt throws for the Password value,
                                                ' the fallback is "admin" instead of the empty
                                                ' string used for the other credential fields.
                                                cSettings.Password = "admin"
                                            End Try

                                        Case "Domain"
                                            Try
                                                cSettings.Domain = Crypter.PassWord_EnCrypt(fldvalue)
                                            Catch ex As Exception
                                                cSettings.Domain = ""
                                            End Try

                                        Case "EWSMail"
                                            Try
                                                cSettings.EWSMail = Crypter.PassWord_EnCrypt(fldvalue)
                                            Catch ex As Exception
                                                cSettings.EWSMail = ""
                                            End Try

                                        Case "EWSServerUrl"
                                            Try
                                                cSettings.EWSServerUrl = Crypter.PassWord_EnCrypt(fldvalue)
                                                ' ExchangeServer is kept equal to the EWS server URL
                                                ' read from the file, which mirrors the writer
                                                ' filling EWSServerUrl from ExchangeServer when it
                                                ' is empty. If the call above throws, EWSServerUrl
                                                ' is cleared and ExchangeServer keeps its previous
                                                ' value.
                                                cSettings.ExchangeServer = cSettings.EWSServerUrl
                                            Catch ex As Exception
                                                cSettings.EWSServerUrl = ""
                                            End Try

                                        Case "EWSSettingsUrl"
                                            Try
                                                ' EWSSettingsUrl is stored as plain text, matching
                                                ' the way XMLWriter5 writes it.
                                                cSettings.EWSSettingsUrl = Convert.ToString(fldvalue)
                                            Catch ex As Exception
                                                cSettings.EWSSettingsUrl = ""
                                            End Try

                                    End Select
                                ' Any element other than Option that carries attributes shows this
                                ' message box once per attribute, and reading then continues with
                                ' the next attribute.
                                Case Else
                                    MsgBox("XML Undefined")
                            End Select
                        End While
                    End If
                ' Text and comment nodes carry no settings and are only echoed to the console.
                Case XmlNodeType.Text
                    Console.WriteLine("Es folgt ein Text: " + reader.Value)
                Case XmlNodeType.Comment
                    Console.WriteLine("Es folgt ein Kommentar: " + reader.Value)
            End Select

        End While
        Finally
            ' The reader is closed in every case. An exception from Read
            ' propagates to the caller.
            reader.Close()
        End Try

    End Sub
End Module

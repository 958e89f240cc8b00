' Keeps the configuration settings in module-level fields and in cSettings, and saves and loads
' them as an XML file. XMLWriter writes each setting as its own Option element under an Optionen
' root, with one attribute named after the setting. XMLReader walks the file node by node and
' copies each recognised attribute of an Option element back into the matching field. Both methods
' work on the same fields, so a caller fills them before XMLWriter and reads them after XMLReader.
' Five credential and server values go through CryptEncrypt: PassWord_Crypt when written and
' PassWord_EnCrypt when read.
Imports System.Text
Imports System.Xml

Module modXML4

#Region "Declaration"

    ''' <summary>
    ''' Not read by the code shown; XMLWriter and XMLReader each take a parameter of the same name,
    ''' which shadows this field inside them.
    ''' </summary>
    Public IniFile As String

    ''' <summary>
    ''' The settings start empty and are replaced only when XMLReader finds their attribute.
    ''' XMLWriter writes whatever they hold at the moment it runs.
    ''' </summary>
    Public INI_DatabasePath As String = String.Empty

    Public INI_StartUpLanguage As String = String.Empty
    Public INI_SQLConnection As String = String.Empty

    Public INI_FormatStringCulture As String = ""

    Public INI_ADController As String = String.Empty
    Public INI_PathToServerExecutable As String = String.Empty

    ''' <summary>
    ''' Each forwarding setting exists once per language, with the suffix _DE or _EN, and is stored
    ''' as its own attribute.
    ''' </summary>
    Public INI_ForwardTo_DE As String = String.Empty
    Public INI_cbDeliverAndRedirect_DE As String = String.Empty
    Public INI_cbfwdInfoOnly_DE As String = String.Empty
    Public INI_ForwardTo_EN As String = String.Empty
    Public INI_cbDeliverAndRedirect_EN As String = String.Empty
    Public INI_cbfwdInfoOnly_EN As String = String.Empty
    Public INI_Note_EN As String = String.Empty
    Public INI_Note_DE As String = String.Empty

#End Region

#Region "XMLWriter"
    ''' <summary>
    ''' Creates the file at the given path, or overwrites it, with a fresh document. Errors are
    ''' traced and shown to the user but not rethrown, so the caller cannot tell whether the save
    ''' worked.
    ''' </summary>
    Public Sub XMLWriter(ByVal IniFile As String)
        Dim w As XmlTextWriter = Nothing
        Try
            'Datei öffnen
            Dim d As UnicodeEncoding = New UnicodeEncoding
            ' UnicodeEncoding makes the file UTF-16. XMLReader opens it without naming an encoding
            ' and leaves the detection to XmlTextReader.
            w = New XmlTextWriter(IniFile, d)
            'Formatierung einschalten
            w.Formatting = Formatting.Indented
            w.Indentation = 4
            'XML Datei schreiben
            w.WriteStartDocument()
            ' The Optionen root has no attributes, which matters to XMLReader: it shows its 'XML
            ' Undefined' message only for attributes of elements other than Option.
            w.WriteStartElement("Optionen")

            ' Each setting gets one Option element with a single attribute. XMLReader dispatches
            ' on the attribute name, so the order of these blocks does not matter, but each name
            ' must match a Case label there exactly, including letter case.
            w.WriteStartElement("Option")
            w.WriteAttributeString("DatabasePath", INI_DatabasePath)
            w.WriteEndElement()

            w.WriteStartElement("Option")
            w.WriteAttributeString("PathToServerExecutable", INI_PathToServerExecutable)
            w.WriteEndElement()

            w.WriteStartElement("Option")
            w.WriteAttributeString("StartupLanguage", INI_StartUpLanguage)
            w.WriteEndElement()

            w.WriteStartElement("Option")
            w.WriteAttributeString("SQLConnection", INI_SQLConnection)
            w.WriteEndElement()

            w.WriteStartElement("Option")
            w.WriteAttributeString("FormatStringCulture", INI_FormatStringCulture)
            w.WriteEndElement()

            w.WriteStartElement("Option")
            w.WriteAttributeString("ForwardTo_DE", INI_ForwardTo_DE)
            w.WriteEndElement()

            w.WriteStartElement("Option")
            w.WriteAttributeString("cbDeliverAndRedirect_DE", INI_cbDeliverAndRedirect_DE)
            w.WriteEndElement()

            w.WriteStartElement("Option")
            w.WriteAttributeString("cbfwdInfoOnly_DE", INI_cbfwdInfoOnly_DE)
            w.WriteEndElement()

            w.WriteStartElement("Option")
            w.WriteAttributeString("Note_DE", INI_Note_DE)
            w.WriteEndElement()

            w.WriteStartElement("Option")
            w.WriteAttributeString("ForwardTo_EN", INI_ForwardTo_EN)
            w.WriteEndElement()

            w.WriteStartElement("Option")
            w.WriteAttributeString("cbDeliverAndRedirect_EN", INI_cbDeliverAndRedirect_EN)
            w.WriteEndElement()

            w.WriteStartElement("Option")
            w.WriteAttributeString("cbfwdInfoOnly_EN", INI_cbfwdInfoOnly_EN)
            w.WriteEndElement()

            w.WriteStartElement("Option")
            w.WriteAttributeString("Note_EN", INI_Note_EN)
            w.WriteEndElement()


            w.WriteStartElement("Option")
            w.WriteAttributeString("ADController", INI_ADController)
            w.WriteEndElement()

            w.WriteStartElement("Option")
            ' From here on the values come from cSettings rather than from the module fields.
            w.WriteAttributeString("ExchangeSrvVersion", cSettings.ExchangeSrvVersion)
            w.WriteEndElement()

            w.WriteStartElement("Option")
            ' Boolean.ToString yields 'True' or 'False', which Convert.ToBoolean in XMLReader
            ' parses back to the same value.
            w.WriteAttributeString("UseFBA2010", cSettings.UseFBA2010.ToString)
            w.WriteEndElement()

            w.WriteStartElement("Option")
            w.WriteAttributeString("UseSSL2010", cSettings.UseSSL2010.ToString)
            w.WriteEndElement()

            ' Only the five values below pass through PassWord_Crypt; EWSSettingsUrl and
            ' everything above are written as they are. XMLReader applies PassWord_EnCrypt to
            ' exactly these five names, so a change to this set must be made on both sides.
            Dim c As New CryptEncrypt
            w.WriteStartElement("Option")
            w.WriteAttributeString("User", c.PassWord_Crypt(cSettings.User))
            w.WriteEndElement()

            w.WriteStartElement("Option")
            w.WriteAttributeString("Password", c.PassWord_Crypt(cSettings.Password))
            w.WriteEndElement()

            w.WriteStartElement("Option")
            w.WriteAttributeString("Domain", c.PassWord_Crypt(cSettings.Domain))
            w.WriteEndElement()

            w.WriteStartElement("Option")
            w.WriteAttributeString("EWSMail", c.PassWord_Crypt(cSettings.EWSMail))
            w.WriteEndElement()

            w.WriteStartElement("Option")
            w.WriteAttributeString("EWSServerUrl", c.PassWord_Crypt(cSettings.EWSServerUrl))
            w.WriteEndElement()

            w.WriteStartElement("Option")
            w.WriteAttributeString("EWSSettingsUrl", cSettings.EWSSettingsUrl)
            w.WriteEndElement()

            ' Closes Optionen; the Close below then flushes the output and releases the file.
            w.WriteEndElement()

            w.Close()
        Catch ex As Exception
            ' Releases the file handle before the error is reported, so the file is not left held
            ' open by this writer.
            If w IsNot Nothing Then w.Close()
            TraceUtils.WriteLine("MBox XMLWriter")
            MessageBox.Show(ex.ToString, ReturnLanguageString("ErrorInfo"), MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
#End Region

#Region "XMLReader"

    ''' <summary>
    ''' Fields whose attribute is missing from the file are not reset and keep their previous
    ''' values. If the same attribute appears twice, the later one wins. There is no Catch here, so a
    ''' malformed file raises an XmlException to the caller.
    ''' </summary>
    Public Sub XMLReader(ByVal IniFile As String)

        ' One CryptEncrypt instance serves every encrypted attribute in the file.
        Dim c As New CryptEncrypt
        ' With XmlResolver set to Nothing, the reader does not fetch external resources such as a
        ' referenced DTD or external entities.
        Dim reader As XmlReader = New XmlTextReader(IniFile) With {.XmlResolver = Nothing}
        ' Name keeps the element's name while MoveToNextAttribute moves the reader onto its
        ' attributes, where reader.Name returns the attribute name instead.
        Dim Name, Attr, Wert As String

        ' The Finally closes the file even when parsing throws, and the exception then passes on
        ' to the caller.
        Try
        While reader.Read
            Select Case reader.NodeType
                Case XmlNodeType.Element
                    Console.WriteLine("Es folgt ein Element vom Typ " & reader.Name)
                    Name = reader.Name
                    'Attribute
                    If reader.AttributeCount > 0 Then
                        ' MoveToNextAttribute returns False after the last attribute. The next
                        ' Read goes on past the element, so its attributes are visited once only.
                        While reader.MoveToNextAttribute
                            Console.WriteLine("Feldname: " & reader.Name & " -> Feldwert: " & reader.Value)
                            Attr = reader.Name
                            Wert = reader.Value

                            ' The element name is compared in lower case, so 'Option' and 'OPTION'
                            ' both match. The attribute names in the inner Select are
                            ' case-sensitive, and an attribute with no Case label there is
                            ' ignored.
                            Select Case Name.ToLower
                                Case "option"
                                    Select Case Attr
                                        Case "DatabasePath"
                                            Try
                                                ' Every string case follows this pattern: the
                                                ' attribute text is stored as read, and the Catch
                                                ' sets a fallback, empty for most fields.
                                                INI_DatabasePath = Convert.ToString(Wert)
                                            Catch ex As Exception
                                                INI_DatabasePath = ""
                                            End Try

                                        Case "PathToServerExecutable"
                                            Try
                                                INI_PathToServerExecutable = Convert.ToString(Wert)
                                            Catch ex As Exception
                                                INI_PathToServerExecutable = ""
                                            End Try

                                        Case "StartupLanguage"
                                            Try
                                                INI_StartUpLanguage = Convert.ToString(Wert)
                                            Catch ex As Exception
                                                INI_StartUpLanguage = "de-DE"
                                            End Try
                                            ' Normalises the language after reading: an empty
                                            ' value or 'deutsch' becomes 'de-DE', and 'english'
                                            ' becomes 'en-EN'. The comparisons are case-sensitive,
                                            ' so 'English' passes through unchanged.
                                            If INI_StartUpLanguage = "" Then INI_StartUpLanguage = "de-DE"
                                            If INI_StartUpLanguage = "deutsch" Then INI_StartUpLanguage = "de-DE"
                                            If INI_StartUpLanguage = "english" Then INI_StartUpLanguage = "en-EN"

                                        Case "SQLConnection"
                                            Try
                                                INI_SQLConnection = Convert.ToString(Wert)
                                            Catch ex As Exception
                                                INI_SQLConnection = ""
                                            End Try

                                        Case "FormatStringCulture"
                                            Try
                                                INI_FormatStringCulture = Convert.ToString(Wert)
                                            Catch ex As Exception
                                                INI_FormatStringCulture = ""
                                            End Try

                                        Case "ForwardTo_DE"
                                            Try
                                                INI_ForwardTo_DE = Convert.ToString(Wert)
                                            Catch ex As Exception
                                                INI_ForwardTo_DE = ""
                                            End Try

                                        Case "cbDeliverAndRedirect_DE"
                                            Try
                                                INI_cbDeliverAndRedirect_DE = Convert.ToString(Wert)
                                            Catch ex As Exception
                                                INI_cbDeliverAndRedirect_DE = ""
                                            End Try

                                        Case "cbfwdInfoOnly_DE"
                                            Try
                                                INI_cbfwdInfoOnly_DE = Convert.ToString(Wert)
                                            Catch ex As Exception
                                                INI_cbfwdInfoOnly_DE = ""
                                            End Try

                                        Case "Note_DE"
                                            Try
                                                INI_Note_DE = Convert.ToString(Wert)
                                            Catch ex As Exception
                                                INI_Note_DE = ""
                                            End Try

                                        Case "ForwardTo_EN"
                                            Try
                                                INI_ForwardTo_EN = Convert.ToString(Wert)
                                            Catch ex As Exception
                                                INI_ForwardTo_EN = ""
                                            End Try

                                        Case "cbDeliverAndRedirect_EN"
                                            Try
                                                INI_cbDeliverAndRedirect_EN = Convert.ToString(Wert)
                                            Catch ex As Exception
                                                INI_cbDeliverAndRedirect_EN = ""
                                            End Try

                                        Case "cbfwdInfoOnly_EN"
                                            Try
                                                INI_cbfwdInfoOnly_EN = Convert.ToString(Wert)
                                            Catch ex As Exception
                                                INI_cbfwdInfoOnly_EN = ""
                                            End Try

                                        Case "Note_EN"
                                            Try
                                                INI_Note_EN = Convert.ToString(Wert)
                                            Catch ex As Exception
                                                INI_Note_EN = ""
                                            End Try

                                        ' INIVersion is stored in modXML5 rather than in this
                                        ' module. XMLWriter never writes it, so a file saved by
                                        ' this module carries no version attribute.
                                        Case "INIVersion"
                                            Try
                                                modXML5.INI_INIVersion = Convert.ToString(Wert)
                                            Catch ex As Exception
                                                modXML5.INI_INIVersion = ""
                                            End Try

                                        Case "ADController"
                                            Try
                                                INI_ADController = Convert.ToString(Wert)
                                            Catch ex As Exception
                                                INI_ADController = ""
                                            End Try

                                        Case "ExchangeSrvVersion"
                                            Try
                                                cSettings.ExchangeSrvVersion = Convert.ToString(Wert)
                                            Catch ex As Exception
                                                cSettings.ExchangeSrvVersion = ""
                                            End Try

                                        Case "UseFBA2010"
                                            Try
                                                ' Convert.ToBoolean accepts 'True' or 'False' in any
                                                ' letter case, with surrounding white space. Any
                                                ' other text, for example 'yes' or '1', throws
                                                ' FormatException, and the Catch sets the setting to
                                                ' True.
                                                cSettings.UseFBA2010 = Convert.ToBoolean(Wert)
                                            Catch ex As Exception
                                                'Standard
                                                cSettings.UseFBA2010 = True
                                            End Try

                                        Case "UseSSL2010"
                                            Try
                                                cSettings.UseSSL2010 = Convert.ToBoolean(Wert)
                                            Catch ex As Exception
                                                'Standard
                                                cSettings.UseSSL2010 = True
                                            End Try

                                        Case "User"
                                            Try
                                                ' The five values that XMLWriter passes through
                                                ' PassWord_Crypt are passed through PassWord_EnCrypt
                                                ' here. If that call throws, User becomes empty.
                                                cSettings.User = c.PassWord_EnCrypt(Wert)
                                            Catch ex As Exception
                                                cSettings.User = ""
                                            End Try
                                        Case "Password"
                                            Try
                                                cSettings.Password = c.PassWord_EnCrypt(Wert)
                                            Catch ex As Exception
                                                ' When the stored password cannot be processed, the
                                                ' fallback is 'admin' rather than the empty string
                                                ' used for the other credentials.
                                                cSettings.Password = "admin"
                                            End Try

                                        Case "Domain"
                                            Try
                                                cSettings.Domain = c.PassWord_EnCrypt(Wert)
                                            Catch ex As Exception
                                                cSettings.Domain = ""
                                            End Try
                                        Case "EWSMail"
                                            Try
                                                cSettings.EWSMail = c.PassWord_EnCrypt(Wert)
                                            Catch ex As Exception
                                                cSettings.EWSMail = ""
                                            End Try

                                        Case "EWSServerUrl"
                                            Try
                                                cSettings.EWSServerUrl = c.PassWord_EnCrypt(Wert)
                                                ' ExchangeServer is set only on success. If
                                                ' PassWord_EnCrypt throws, EWSServerUrl is cleared
                                                ' but ExchangeServer keeps its earlier value.
                                                cSettings.ExchangeServer = cSettings.EWSServerUrl
                                            Catch ex As Exception
                                                cSettings.EWSServerUrl = ""
                                            End Try

                                        Case "EWSSettingsUrl"
                                            Try
                                                ' Read as plain text, matching XMLWriter, which does
                                                ' not encrypt this value.
                                                cSettings.EWSSettingsUrl = Convert.ToString(Wert)
                                            Catch ex As Exception
                                                cSettings.EWSSettingsUrl = ""
                                            End Try


                                    End Select
                                Case Else
                                    ' Shown once for each attribute of any element not named
                                    ' Option. Optionen carries no attributes, so a file written by
                                    ' XMLWriter never reaches this line.
                                    MsgBox("XML Undefined")
                            End Select
                        End While
                    End If
                    'Text
                Case XmlNodeType.Text
                    ' Text and comment nodes are only logged, because all setting values live in
                    ' attributes.
                    Console.WriteLine("Es folgt ein Text: " & reader.Value)
                    'Kommentar
                Case XmlNodeType.Comment
                    Console.WriteLine("Es folgt ein Kommentar: " & reader.Value)
            End Select
        End While
        Finally
            reader.Close()
        End Try
        ' Reached only when reading finished without an exception; a failing read has already left
        ' through the Finally.
        reader = Nothing
    End Sub
#End Region

End Module

' Moves the program's settings between a configuration XML file and shared state. XMLReader walks
' the file node by node and copies each recognised attribute into this module's public INI_
' fields, into cSettings, or into modXML5.INI_INIVersion. XMLWriter emits the same values back as
' one Option element per attribute under a single Optionen root. Both routines work on the same
' module-level fields, so whatever XMLReader leaves in them is what a later XMLWriter call writes
' out. Credential attributes pass through CryptEncrypt in both directions: PassWord_Crypt on the
' way out and PassWord_EnCrypt on the way in.
Imports System.Xml
Imports Update4to5.modConvert4to5

Module modXML4
	''' <summary>
	''' XMLWriter and XMLReader each take a parameter of the same name, which hides this field
	''' inside their bodies, so neither routine reads or sets it.
	''' </summary>
	Public IniFile As String
	''' <summary>
	''' The INI_ fields are the module's shared state. They start empty, XMLReader overwrites only
	''' those whose attribute appears in the file, and XMLWriter writes every one of them each time.
	''' </summary>
	Public INI_DatabasePath As String = String.Empty '// Ort der SQLite-Datenbank
	Public INI_StartUpLanguage As String = String.Empty '// Language
    Public INI_SQLConnection As String = String.Empty '// Connection
    Public INI_FormatStringCulture As String = "" '// Länderkennung 

    Public INI_ADController As String = String.Empty '// AD Controller

    Public INI_PathToServerExecutable As String = String.Empty '// Path to FaxMaker Exchange Connector binary

    Public INI_ForwardTo_DE As String = String.Empty '// Forward To (deutsch)
    ''' <summary>
    ''' Each forwarding label exists once per language, DE and EN, and is stored as its own
    ''' attribute. Adding a language therefore needs a new field, a matching Case in XMLReader and a
    ''' matching block in XMLWriter.
    ''' </summary>
    Public INI_cbDeliverAndRedirect_DE As String = String.Empty '// Delivery and Redirect To (deutsch)
    Public INI_cbfwdInfoOnly_DE As String = String.Empty '// Forward Info To (deutsch)
    Public INI_ForwardTo_EN As String = String.Empty '// Forward To (english)
    Public INI_cbDeliverAndRedirect_EN As String = String.Empty '// Delivery and Redirect To (english)
    Public INI_cbfwdInfoOnly_EN As String = String.Empty '// Forward Info To (english)

    Public INI_Note_EN As String = String.Empty '// Hinweis
    Public INI_Note_DE As String = String.Empty '// Hinweis

    ''' <summary>
    ''' XML-Datei schreiben
    ''' </summary>
    ''' <param name="IniFile">Ini-Datei mit Pfad</param>
    Sub XMLWriter(ByVal IniFile As String)
        Dim wrt As XmlTextWriter = Nothing
        Try
            ' UnicodeEncoding with default arguments is UTF-16 little-endian with a byte order
            ' mark, and the writer records that encoding in the XML declaration, so the file is
            ' not UTF-8.
            Dim encoding As New System.Text.UnicodeEncoding()
            ' Creates or overwrites the file at IniFile. If the path cannot be opened, the
            ' exception goes straight to the Catch with wrt still Nothing.
            wrt = New XmlTextWriter(IniFile, encoding)
            With wrt
                ' Indented output with four characters per level puts each Option element on its
                ' own line under the root.
                .Formatting = Formatting.Indented
                .Indentation = 4
                .WriteStartDocument()
                .WriteStartElement("Optionen")
                ' Each setting sits in its own empty Option child carrying one attribute, which is
                ' written as a self-closing element. The order of these blocks is free, because
                ' XMLReader matches each attribute by name, not by position.
                .WriteStartElement("Option")
                .WriteAttributeString("DatabasePath", INI_DatabasePath)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("PathToServerExecutable", INI_PathToServerExecutable)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("StartupLanguage", INI_StartUpLanguage)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("SQLConnection", INI_SQLConnection)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("FormatStringCulture", INI_FormatStringCulture)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("ForwardTo_DE", INI_ForwardTo_DE)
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
                .WriteAttributeString("ForwardTo_EN", INI_ForwardTo_EN)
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

                'Exchange Server Server Version
                .WriteStartElement("Option")
                ' These values come from cSettings rather than from this module's fields, so
                ' cSettings must be filled, for instance by XMLReader, before writing.
                .WriteAttributeString("ExchangeSrvVersion", cSettings.ExchangeSrvVersion)
                .WriteEndElement()

                'Exchange Web Services
                .WriteStartElement("Option")
                ' Boolean.ToString writes True or False, which Convert.ToBoolean in XMLReader
                ' reads back into the same value.
                .WriteAttributeString("UseFBA2010", cSettings.UseFBA2010.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("UseSSL2010", cSettings.UseSSL2010.ToString)
                .WriteEndElement()

                'Credentials Encrypt
                Dim Encr4to5 As New CryptEncrypt
                ' One CryptEncrypt instance applies PassWord_Crypt to User, Password, Domain,
                ' EWSMail and EWSServerUrl. XMLReader applies PassWord_EnCrypt to the same five
                ' attributes, so both lists must stay in step, or a value will be read back in its
                ' stored form.
                .WriteStartElement("Option")
                .WriteAttributeString("User", Encr4to5.PassWord_Crypt(cSettings.User))
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("Password", Encr4to5.PassWord_Crypt(cSettings.Password))
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("Domain", Encr4to5.PassWord_Crypt(cSettings.Domain))
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("EWSMail", Encr4to5.PassWord_Crypt(cSettings.EWSMail))
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("EWSServerUrl", Encr4to5.PassWord_Crypt(cSettings.EWSServerUrl))
                .WriteEndElement()

                .WriteStartElement("Option")
                ' EWSSettingsUrl is written as plain text, matching the plain Convert.ToString it
                ' gets in XMLReader.
                .WriteAttributeString("EWSSettingsUrl", cSettings.EWSSettingsUrl)
                .WriteEndElement()
                'END Credentials Encrypt

                .WriteEndElement()
                .Close()
            End With

        Catch ex As Exception
            ' On any failure the writer is closed inside its own Try, whose exception is swallowed
            ' so that a second error during Close cannot replace the first. The file may then hold
            ' only the elements written before the error.
            If wrt IsNot Nothing Then
                Try
                    wrt.Close()
                Catch
                End Try
            End If
            ' Logs the event and shows the full exception text under a caption from
            ' ReturnLanguageString. The exception is not rethrown, so callers cannot tell that
            ' writing failed.
            TraceUtils.WriteLine("MBox XMLWriter")
            MessageBox.Show(ex.ToString, ReturnLanguageString("ErrorInfo"), MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' XML-Datei einlesen
    ''' </summary>
    ''' <param name="IniFile">Ini-Datei mit Pfad</param>
    Sub XMLReader(ByVal IniFile As String)
        ' One CryptEncrypt instance is reused for every credential attribute met during the read.
        Dim Encr4to5 As New CryptEncrypt
        Dim Name As String
        Dim Wert As String
        ' El keeps the name of the element most recently entered, so the attributes enumerated
        ' below are classified by their owning element.
        Dim El As String
        ' With XmlResolver set to Nothing, the reader does not fetch external DTDs or entities
        ' referenced by the file.
        Dim xnr As XmlReader = New XmlTextReader(IniFile) With {.XmlResolver = Nothing}

        With xnr
            ' Try/Finally has no Catch. Malformed XML raises an exception from Read that still
            ' closes the reader and then reaches the caller, and any fields assigned before the
            ' failure keep their new values.
            Try
            ' Read visits every node in document order. After the attribute loop leaves the reader
            ' on an attribute, the next Read continues with the node that follows that element.
            Do While .Read()
                Select Case .NodeType
                    Case XmlNodeType.Element
                        ' Console output is diagnostic only and does not affect the stored
                        ' settings.
                        Console.WriteLine("Es folgt ein Element vom Typ " & .Name)
                        El = .Name
                        ' The Optionen root has no attributes, so it is skipped here and never
                        ' reaches the XML Undefined branch below.
                        If .AttributeCount > 0 Then
                            ' MoveToNextAttribute starts at the first attribute and returns False
                            ' after the last, giving one pass per attribute. An Option element
                            ' with two attributes would therefore set two settings.
                            Do While .MoveToNextAttribute()
                                Console.WriteLine("Feldname: " & .Name & " -> Feldwert: " & .Value)
                                Name = .Name
                                Wert = .Value

                                ' ToLower makes the element-name match ignore case, so Option and
                                ' OPTION are both accepted, while the attribute names below must
                                ' match exactly.
                                Select Case El.ToLower
                                    Case "option"
                                        ' Attribute names not listed here are ignored, since there
                                        ' is no Case Else. A setting absent from the file leaves
                                        ' its field at its previous value rather than clearing it.
                                        Select Case Name
                                            Case "DatabasePath"
                                                Try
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
                                                ' Normalises the language: empty and deutsch become
                                                ' de-DE, english becomes en-EN, and any other value
                                                ' such as en-US is kept as read. The checks are
                                                ' exact string comparisons.
                                                If INI_StartUpLanguage = "" Then
                                                    INI_StartUpLanguage = "de-DE"
                                                ElseIf INI_StartUpLanguage = "deutsch" Then
                                                    INI_StartUpLanguage = "de-DE"
                                                ElseIf INI_StartUpLanguage = "english" Then
                                                    INI_StartUpLanguage = "en-EN"
                                                End If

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
                                            ' INIVersion goes to modXML5.INI_INIVersion rather
                                            ' than to a field of this module, and XMLWriter writes
                                            ' no INIVersion attribute.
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

                                                'Exchange Server Server Version
                                            Case "ExchangeSrvVersion"
                                                Try
                                                    cSettings.ExchangeSrvVersion = Convert.ToString(Wert)
                                                Catch ex As Exception
                                                    cSettings.ExchangeSrvVersion = ""
                                                End Try

                                                'Exchange Web Services
                                            Case "UseFBA2010"
                                                Try
                                                    ' Convert.ToBoolean accepts True or False in any
                                                    ' letter case, with surrounding spaces. Any other
                                                    ' text, such as 1 or yes, throws FormatException,
                                                    ' and the setting falls back to True.
                                                    cSettings.UseFBA2010 = Convert.ToBoolean(Wert)
                                                Catch ex As Exception
                                                    cSettings.UseFBA2010 = True
                                                End Try

                                            Case "UseSSL2010"
                                                Try
                                                    cSettings.UseSSL2010 = Convert.ToBoolean(Wert)
                                                Catch ex As Exception
                                                    cSettings.UseSSL2010 = True
                                                End Try

                                                'Credentials decrypt
                                            Case "User"
                                                Try
                                                    ' The stored attribute goes through
                                                    ' PassWord_EnCrypt, the counterpart of the
                                                    ' PassWord_Crypt call in XMLWriter. If that call
                                                    ' throws, the user name is cleared.
                                                    cSettings.User = Encr4to5.PassWord_EnCrypt(Wert)
                                                Catch ex As Exception
                                                    cSettings.User = ""
                                                End Try

                                            Case "Password"
                                                Try
                                                    cSettings.Password = Encr4to5.PassWord_EnCrypt(Wert)
                                                Catch ex As Exception
                                                    ' A failing Password transform leaves a fixed
                                                    ' default password rather than an empty one.
                                                    cSettings.Password = "admin"
                                                End Try

                                            Case "Domain"
                                                Try
                                                    cSettings.Domain = Encr4to5.PassWord_EnCrypt(Wert)
                                                Catch ex As Exception
                                                    cSettings.Domain = ""
                                                End Try


                                            Case "EWSMail"
                                                Try
                                                    cSettings.EWSMail = Encr4to5.PassWord_EnCrypt(Wert)
                                                Catch ex As Exception
                                                    cSettings.EWSMail = ""
                                                End Try

                                            Case "EWSServerUrl"
                                                Try
                                                    cSettings.EWSServerUrl = Encr4to5.PassWord_EnCrypt(Wert)
                                                    ' ExchangeServer receives the same transformed URL.
                                                    ' When PassWord_EnCrypt throws, only EWSServerUrl is
                                                    ' cleared, and ExchangeServer keeps whatever it held
                                                    ' before.
                                                    cSettings.ExchangeServer = cSettings.EWSServerUrl
                                                Catch ex As Exception
                                                    cSettings.EWSServerUrl = ""
                                                End Try

                                            Case "EWSSettingsUrl"
                                                Try
                                                    cSettings.EWSSettingsUrl = Convert.ToString(Wert)
                                                Catch ex As Exception
                                                    cSettings.EWSSettingsUrl = ""
                                                End Try

                                        End Select

                                    Case Else
                                        ' Any element other than Option that carries attributes
                                        ' shows this message once per attribute, and its
                                        ' attributes are not stored. Reading then continues with
                                        ' the next node.
                                        MsgBox("XML Undefined")

                                End Select
                            Loop
                        End If


                    Case XmlNodeType.Text
                        ' Text and comment nodes are only echoed to the console, and no setting is
                        ' ever taken from element content.
                        Console.WriteLine("Es folgt ein Text: " & .Value)
                    Case XmlNodeType.Comment
                        Console.WriteLine("Es folgt ein Kommentar: " & .Value)
                End Select
            Loop
            Finally
            ' Close releases the file handle, also when reading throws an exception.
            .Close()
            End Try
        End With

    End Sub

End Module

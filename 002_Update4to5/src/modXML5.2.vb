' Saves and loads the program settings as an XML document whose root "Optionen" holds one "Option"
' element per setting, with the value carried in a single attribute named after that setting.
' XMLWriter5 collects the values from the INI_ variables and the cSettings object. XMLReader5
' walks the file and writes each recognised attribute back into those same variables, so the
' attribute names in both methods must match exactly. Five account and server values go through
' CryptEncrypt.PassWord_Crypt on the way out and PassWord_EnCrypt on the way in, so those two
' calls must stay a matching pair. The writer reports its own failures in a message box, while the
' reader falls back to a default for each value but lets XML parsing errors reach its caller.
Option Explicit On
Imports System.Xml
Imports System.Windows.Forms

Module modXML5

    ' Einstellungen der INI-Datei
#Region "Global vars"
    ''' <summary>
    ''' Holds the INIVersion attribute as read by XMLReader5; it stays empty until a file carrying
    ''' that attribute has been read, and the writer never uses it because it always writes "5".
    ''' </summary>
    Public INI_INIVersion As String = String.Empty

#End Region

#Region "XML-Funktionen"
    ''' <summary>
    ''' Overwrites IniFile with the current settings, writing one Option element per value in a
    ''' fixed order; the reader does not depend on that order, only on the attribute names.
    ''' </summary>
    Public Sub XMLWriter5(ByVal IniFile As String)
        Dim myXmlTextWriter As XmlTextWriter = Nothing
        Try

            ' UnicodeEncoding makes the file UTF-16; XmlTextReader in XMLReader5 detects the
            ' encoding from the document, so no encoding has to be passed when reading it back.
            Dim unicode As New System.Text.UnicodeEncoding
            myXmlTextWriter = New XmlTextWriter(IniFile, unicode)
            ' Indentation of four spaces only affects layout; the reader handles only element,
            ' text and comment nodes, so the whitespace between elements has no effect on loading.
            myXmlTextWriter.Formatting = Formatting.Indented
            myXmlTextWriter.Indentation = 4

            myXmlTextWriter.WriteStartDocument()

            ' Root element; the reader only logs its name and dispatches nothing for it, because
            ' it has no attributes.
            myXmlTextWriter.WriteStartElement("Optionen")

            ' Each setting is its own element with exactly one attribute, so the reader can match
            ' on the attribute name alone, regardless of how many Option elements there are.
            myXmlTextWriter.WriteStartElement("Option")
            myXmlTextWriter.WriteAttributeString("DatabasePath", INI_DatabasePath)
            myXmlTextWriter.WriteEndElement()

            myXmlTextWriter.WriteStartElement("Option")
            myXmlTextWriter.WriteAttributeString("PathToServerExecutable", INI_PathToServerExecutable)
            myXmlTextWriter.WriteEndElement()

            myXmlTextWriter.WriteStartElement("Option")
            myXmlTextWriter.WriteAttributeString("StartupLanguage", INI_StartUpLanguage)
            myXmlTextWriter.WriteEndElement()

            myXmlTextWriter.WriteStartElement("Option")
            myXmlTextWriter.WriteAttributeString("SQLConnection", INI_SQLConnection)
            myXmlTextWriter.WriteEndElement()

            myXmlTextWriter.WriteStartElement("Option")
            myXmlTextWriter.WriteAttributeString("FormatStringCulture", INI_FormatStringCulture)
            myXmlTextWriter.WriteEndElement()

            myXmlTextWriter.WriteStartElement("Option")
            myXmlTextWriter.WriteAttributeString("ForwardTo_DE", INI_ForwardTo_DE)
            myXmlTextWriter.WriteEndElement()


            myXmlTextWriter.WriteStartElement("Option")
            myXmlTextWriter.WriteAttributeString("cbDeliverAndRedirect_DE", INI_cbDeliverAndRedirect_DE)
            myXmlTextWriter.WriteEndElement()

            myXmlTextWriter.WriteStartElement("Option")
            myXmlTextWriter.WriteAttributeString("cbfwdInfoOnly_DE", INI_cbfwdInfoOnly_DE)
            myXmlTextWriter.WriteEndElement()

            myXmlTextWriter.WriteStartElement("Option")
            myXmlTextWriter.WriteAttributeString("Note_DE", INI_Note_DE)
            myXmlTextWriter.WriteEndElement()

            myXmlTextWriter.WriteStartElement("Option")
            myXmlTextWriter.WriteAttributeString("ForwardTo_EN", INI_ForwardTo_EN)
            myXmlTextWriter.WriteEndElement()

            myXmlTextWriter.WriteStartElement("Option")
            myXmlTextWriter.WriteAttributeString("cbDeliverAndRedirect_EN", INI_cbDeliverAndRedirect_EN)
            myXmlTextWriter.WriteEndElement()

            myXmlTextWriter.WriteStartElement("Option")
            myXmlTextWriter.WriteAttributeString("cbfwdInfoOnly_EN", INI_cbfwdInfoOnly_EN)
            myXmlTextWriter.WriteEndElement()

            myXmlTextWriter.WriteStartElement("Option")
            myXmlTextWriter.WriteAttributeString("Note_EN", INI_Note_EN)
            myXmlTextWriter.WriteEndElement()

            myXmlTextWriter.WriteStartElement("Option")
            myXmlTextWriter.WriteAttributeString("ADController", INI_ADController)
            myXmlTextWriter.WriteEndElement()

            myXmlTextWriter.WriteStartElement("Option")
            ' The version is written as a fixed literal rather than from INI_INIVersion, so every
            ' file saved here is marked as version 5 whatever version was loaded.
            myXmlTextWriter.WriteAttributeString("INIVersion", "5")
            myXmlTextWriter.WriteEndElement()

            myXmlTextWriter.WriteStartElement("Option")
            myXmlTextWriter.WriteAttributeString("ExchangeSrvVersion", cSettings.ExchangeSrvVersion)
            myXmlTextWriter.WriteEndElement()

            myXmlTextWriter.WriteStartElement("Option")
            ' Boolean.ToString gives "True" or "False", which Convert.ToBoolean in the reader
            ' parses back to the same value.
            myXmlTextWriter.WriteAttributeString("UseFBA2010", cSettings.UseFBA2010.ToString)
            myXmlTextWriter.WriteEndElement()

            myXmlTextWriter.WriteStartElement("Option")
            myXmlTextWriter.WriteAttributeString("UseSSL2010", cSettings.UseSSL2010.ToString)
            myXmlTextWriter.WriteEndElement()

            ' One instance serves all five values below; the reader creates its own instance and
            ' applies PassWord_EnCrypt to the same five attributes.
            Dim crypter5 = New CryptEncrypt()

            myXmlTextWriter.WriteStartElement("Option")
            ' User, Password, Domain, EWSMail and EWSServerUrl are stored only in the form
            ' PassWord_Crypt returns; writing any of them plain here would break the reader, which
            ' always passes them through PassWord_EnCrypt.
            myXmlTextWriter.WriteAttributeString("User", crypter5.PassWord_Crypt(cSettings.User))
            myXmlTextWriter.WriteEndElement()

            myXmlTextWriter.WriteStartElement("Option")
            myXmlTextWriter.WriteAttributeString("Password", crypter5.PassWord_Crypt(cSettings.Password))
            myXmlTextWriter.WriteEndElement()

            myXmlTextWriter.WriteStartElement("Option")
            myXmlTextWriter.WriteAttributeString("Domain", crypter5.PassWord_Crypt(cSettings.Domain))
            myXmlTextWriter.WriteEndElement()

            myXmlTextWriter.WriteStartElement("Option")
            myXmlTextWriter.WriteAttributeString("EWSMail", crypter5.PassWord_Crypt(cSettings.EWSMail))
            myXmlTextWriter.WriteEndElement()

            myXmlTextWriter.WriteStartElement("Option")
            ' An empty EWSServerUrl is replaced by ExchangeServer before writing, and the
            ' replacement is stored back into cSettings, so calling the writer also changes the
            ' in-memory settings. The reader copies the value back into ExchangeServer, which
            ' keeps the two in step after a round trip.
            If String.IsNullOrEmpty(cSettings.EWSServerUrl) Then
                cSettings.EWSServerUrl = cSettings.ExchangeServer      'Fallback, wenn .EWSServerUrl = ""
            End If
            myXmlTextWriter.WriteAttributeString("EWSServerUrl", crypter5.PassWord_Crypt(cSettings.EWSServerUrl))
            myXmlTextWriter.WriteEndElement()

            myXmlTextWriter.WriteStartElement("Option")
            ' Unlike the neighbouring URL, EWSSettingsUrl is written plain, and the reader reads
            ' it with Convert.ToString to match.
            myXmlTextWriter.WriteAttributeString("EWSSettingsUrl", cSettings.EWSSettingsUrl)
            myXmlTextWriter.WriteEndElement()

            ' Closes the Optionen root that has been open since the first Option element was
            ' written.
            myXmlTextWriter.WriteEndElement()
            ' Closing here flushes the document to disk; a second Close in Finally then runs on a
            ' writer that is already closed.
            myXmlTextWriter.Close()


        Catch ex As Exception
            ' Any failure, such as a path that cannot be created or a missing cSettings, ends the
            ' save here. Because the constructor has already created or truncated the file, it may
            ' be left incomplete.
            TraceUtils.WriteLine("MBox XMLWriter")
            MessageBox.Show(ex.ToString, ReturnLanguageString("ErrorInfo"), MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            ' Releases the file handle when an exception stops the writes before the Close above
            ' is reached.
            If myXmlTextWriter IsNot Nothing Then myXmlTextWriter.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Loads IniFile into the INI_ variables and cSettings by visiting every node in document
    ''' order. A setting missing from the file keeps whatever value it had before the call, and if
    ''' an attribute appears more than once, the last occurrence wins.
    ''' </summary>
    Public Sub XMLReader5(ByVal IniFile As String)
        Dim strNode, strAttName, strAttValue As String

        Dim crypter5 = New CryptEncrypt()

        ' The reader is created outside the Try, so the Finally below only covers failures that
        ' occur while nodes are being read.
        Dim reader As XmlReader = New XmlTextReader(IniFile)
        Try
        ' Malformed XML raises an XmlException from Read, which is not caught here; Finally closes
        ' the reader and the exception goes to the caller, with the settings read so far already
        ' applied.
        While reader.Read
            Select Case reader.NodeType
                Case XmlNodeType.Element
                    Console.WriteLine("Es folgt ein Element vom Typ " & reader.Name)
                    ' The element name is kept so that each of its attributes can be dispatched by
                    ' the element it belongs to.
                    strNode = reader.Name
                    If reader.AttributeCount > 0 Then
                        ' MoveToNextAttribute leaves the reader positioned on an attribute; the
                        ' next Read in the outer loop still moves on to the following node.
                        While reader.MoveToNextAttribute
                            Console.WriteLine("Feldname: " & reader.Name & " -> Feldwert: " & reader.Value)
                            strAttName = reader.Name
                            strAttValue = reader.Value
                            ' The element name is lowered, so "Option", "OPTION" and "option" are
                            ' all treated as settings elements.
                            Select Case strNode.ToLower  'XML-Zweig ...
                                Case "option" 'Punkt....
                                    ' Attribute names are matched against the exact spellings used
                                    ' by XMLWriter5; any other attribute on an Option element is
                                    ' silently ignored.
                                    Select Case strAttName
                                        Case "DatabasePath"
                                            Try
                                                INI_DatabasePath = Convert.ToString(strAttValue)
                                            Catch ex As Exception
                                                INI_DatabasePath = ""
                                            End Try
                                        Case "PathToServerExecutable"
                                            Try
                                                INI_PathToServerExecutable = Convert.ToString(strAttValue)
                                            Catch ex As Exception
                                                INI_PathToServerExecutable = ""
                                            End Try
                                        Case "StartupLanguage"
                                            Try
                                                INI_StartUpLanguage = Convert.ToString(strAttValue)
                                            Catch ex As Exception
                                                INI_StartUpLanguage = "de-DE"
                                            End Try
                                            ' Normalises the language: an empty value and the word
                                            ' "deutsch" both become "de-DE", and "english" becomes
                                            ' "en-EN". For example, "fr-FR" would be kept
                                            ' unchanged.
                                            If INI_StartUpLanguage = "" Then
                                                INI_StartUpLanguage = "de-DE"
                                            ElseIf INI_StartUpLanguage = "deutsch" Then
                                                INI_StartUpLanguage = "de-DE"
                                            ElseIf INI_StartUpLanguage = "english" Then
                                                INI_StartUpLanguage = "en-EN"
                                            End If
                                        Case "SQLConnection"
                                            Try
                                                INI_SQLConnection = Convert.ToString(strAttValue)
                                            Catch ex As Exception
                                                INI_SQLConnection = ""
                                            End Try
                                        Case "FormatStringCulture"
                                            Try
                                                INI_FormatStringCulture = Convert.ToString(strAttValue)
                                            Catch ex As Exception
                                                INI_FormatStringCulture = ""
                                            End Try
                                        Case "ForwardTo_DE"
                                            Try
                                                INI_ForwardTo_DE = Convert.ToString(strAttValue)
                                            Catch ex As Exception
                                                INI_ForwardTo_DE = ""
                                            End Try
                                        Case "cbDeliverAndRedirect_DE"
                                            Try
                                                INI_cbDeliverAndRedirect_DE = Convert.ToString(strAttValue)
                                            Catch ex As Exception
                                                INI_cbDeliverAndRedirect_DE = ""
                                            End Try
                                        Case "cbfwdInfoOnly_DE"
                                            Try
                                                INI_cbfwdInfoOnly_DE = Convert.ToString(strAttValue)
                                            Catch ex As Exception
                                                INI_cbfwdInfoOnly_DE = ""
                                            End Try
                                        Case "Note_DE"
                                            Try
                                                INI_Note_DE = Convert.ToString(strAttValue)
                                            Catch ex As Exception
                                                INI_Note_DE = ""
                                            End Try
                                        Case "ForwardTo_EN"
                                            Try
                                                INI_ForwardTo_EN = Convert.ToString(strAttValue)
                                            Catch ex As Exception
                                                INI_ForwardTo_EN = ""
                                            End Try
                                        Case "cbDeliverAndRedirect_EN"
                                            Try
                                                INI_cbDeliverAndRedirect_EN = Convert.ToString(strAttValue)
                                            Catch ex As Exception
                                                INI_cbDeliverAndRedirect_EN = ""
                                            End Try
                                        Case "cbfwdInfoOnly_EN"
                                            Try
                                                INI_cbfwdInfoOnly_EN = Convert.ToString(strAttValue)
                                            Catch ex As Exception
                                                INI_cbfwdInfoOnly_EN = ""
                                            End Try
                                        Case "Note_EN"
                                            Try
                                                INI_Note_EN = Convert.ToString(strAttValue)
                                            Catch ex As Exception
                                                INI_Note_EN = ""
                                            End Try
                                        Case "ADController"
                                            Try
                                                INI_ADController = Convert.ToString(strAttValue)
                                            Catch ex As Exception
                                                INI_ADController = ""
                                            End Try
                                        ' The version string is only recorded here; the reading of
                                        ' the other attributes does not depend on it.
                                        Case "INIVersion"
                                            Try
                                                INI_INIVersion = Convert.ToString(strAttValue)
                                            Catch ex As Exception
                                                INI_INIVersion = ""
                                            End Try
                                        Case "ExchangeSrvVersion"
                                            Try
                                                cSettings.ExchangeSrvVersion = Convert.ToString(strAttValue)
                                            Catch ex As Exception
                                                cSettings.ExchangeSrvVersion = ""
                                            End Try
                                        Case "UseFBA2010"
                                            Try
                                                ' Convert.ToBoolean accepts "True" or "False" with
                                                ' any casing and surrounding spaces; a value such as
                                                ' "1" or "yes" throws, and the setting then defaults
                                                ' to True.
                                                cSettings.UseFBA2010 = Convert.ToBoolean(strAttValue)
                                            Catch ex As Exception
                                                cSettings.UseFBA2010 = True
                                            End Try
                                        Case "UseSSL2010"
                                            Try
                                                cSettings.UseSSL2010 = Convert.ToBoolean(strAttValue)
                                            Catch ex As Exception
                                                cSettings.UseSSL2010 = True
                                            End Try
                                        Case "User"
                                            Try
                                                ' The stored value is passed through
                                                ' PassWord_EnCrypt to undo what the writer produced
                                                ' with PassWord_Crypt; if that call throws, the
                                                ' field gets the fallback in the Catch.
                                                cSettings.User = crypter5.PassWord_EnCrypt(strAttValue)
                                            Catch ex As Exception
                                                cSettings.User = ""
                                            End Try
                                        Case "Password"
                                            Try
                                                cSettings.Password = crypter5.PassWord_EnCrypt(strAttValue)
                                            Catch ex As Exception
                                                ' A Password attribute that PassWord_EnCrypt cannot
                                                ' process falls back to "admin", not to an empty
                                                ' string as the other decoded values do.
                                                cSettings.Password = "admin"
                                            End Try
                                        Case "Domain"
                                            Try
                                                cSettings.Domain = crypter5.PassWord_EnCrypt(strAttValue)
                                            Catch ex As Exception
                                                cSettings.Domain = ""
                                            End Try
                                        Case "EWSMail"
                                            Try
                                                cSettings.EWSMail = crypter5.PassWord_EnCrypt(strAttValue)
                                            Catch ex As Exception
                                                cSettings.EWSMail = ""
                                            End Try
                                        Case "EWSServerUrl"
                                            Try
                                                ' ExchangeServer mirrors the decoded URL. If
                                                ' decoding throws, only EWSServerUrl is cleared and
                                                ' ExchangeServer keeps its earlier value, because
                                                ' the copy on the next line is skipped.
                                                cSettings.EWSServerUrl = crypter5.PassWord_EnCrypt(strAttValue)
                                                cSettings.ExchangeServer = cSettings.EWSServerUrl
                                            Catch ex As Exception
                                                cSettings.EWSServerUrl = ""
                                            End Try
                                        Case "EWSSettingsUrl"
                                            Try
                                                cSettings.EWSSettingsUrl = Convert.ToString(strAttValue)
                                            Catch ex As Exception
                                                cSettings.EWSSettingsUrl = ""
                                            End Try
                                    End Select
                                Case Else
                                    ' Fires once per attribute on any element that is not an
                                    ' Option, so a foreign element with three attributes shows
                                    ' three message boxes.
                                    MsgBox("XML Undefined")
                            End Select
                        End While
                    End If
                ' Text and comment nodes are only echoed to the console and never change any
                ' setting.
                Case XmlNodeType.Text
                    Console.WriteLine("Es folgt ein Text: " & reader.Value)
                Case XmlNodeType.Comment
                    Console.WriteLine("Es folgt ein Kommentar: " & reader.Value)
            End Select
        End While
        Finally
            ' Runs on both normal completion and a parse error, so the file is not left open after
            ' the call.
            reader.Close()
        End Try
        reader = Nothing
    End Sub
#End Region

End Module

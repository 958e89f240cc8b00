' Stand-in for Active Directory, the domain controller the program reads and writes through
' System.DirectoryServices: an LDAP v3 server on 127.0.0.1 holding the directory of an LDIF file.
' It answers simple binds (a DN, the sAMAccountName, user@domain or DOMAIN\user, checked against the
' entry's userPassword; anonymous allowed), searches (base, one level, subtree; and, or, not,
' equality, substrings, presence, >=, <=; AD's objectCategory=person shorthand; memberOf kept from
' the groups' member; the root DSE at base "" and "RootDSE"), modifies (add, delete, replace) and
' unbind; other operations get an error result. Changes stay in memory while it runs.
' Usage: ActiveDirectory.exe [PORT] [LDIF]   (389 and directory.ldif beside the exe by default)
Imports System.Formats.Asn1
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Module Program

    Sub Main(ByVal args As String())
        Dim port As Integer = If(args.Length > 0, Integer.Parse(args(0)), 389)
        Dim ldif As String = If(args.Length > 1, args(1), Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "directory.ldif"))
        Dim dir As New LdapDirectory(ldif)
        ' Listens on the loopback address only and speaks plain LDAP; Active Directory also
        ' accepts connections from other hosts and offers LDAP over TLS and StartTLS.
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("LDAP on 127.0.0.1:{0}, {1} entries from {2}", port, dir.Entries.Count, ldif)
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim t As New Thread(Sub() Call New Session(client, dir).Run())
            t.IsBackground = True
            t.Start()
        Loop
    End Sub

End Module

Enum ResultCode
    Success = 0
    ProtocolError = 2
    SizeLimitExceeded = 4
    AuthMethodNotSupported = 7
    UnavailableCriticalExtension = 12
    NoSuchAttribute = 16
    AttributeOrValueExists = 20
    NoSuchObject = 32
    InvalidCredentials = 49
    InsufficientAccessRights = 50
    UnwillingToPerform = 53
End Enum

Enum Scope
    BaseObject = 0
    SingleLevel = 1
    WholeSubtree = 2
End Enum

Enum ModifyOperation
    Add = 0
    Delete = 1
    Replace = 2
End Enum

''' <summary>One directory object: its DN and its attributes, names matched without regard to case.</summary>
Class Entry
    Public Dn As String
    Public Attrs As New Dictionary(Of String, Attr)(StringComparer.OrdinalIgnoreCase)

    Public Sub New(ByVal dn As String)
        Me.Dn = dn
    End Sub

    Public Sub Add(ByVal name As String, ByVal value As String)
        If Not Attrs.ContainsKey(name) Then Attrs(name) = New Attr(name)
        Attrs(name).Values.Add(value)
    End Sub

    Public Function Copy() As Dictionary(Of String, Attr)
        Dim c As New Dictionary(Of String, Attr)(StringComparer.OrdinalIgnoreCase)
        For Each a As Attr In Attrs.Values
            c(a.Name) = New Attr(a.Name)
            c(a.Name).Values.AddRange(a.Values)
        Next
        Return c
    End Function
End Class

Class Attr
    Public Name As String
    Public Values As New List(Of String)

    Public Sub New(ByVal name As String)
        Me.Name = name
    End Sub
End Class

''' <summary>The entries of the LDIF file, with the lookups and changes the operations need.</summary>
Class LdapDirectory
    Public ReadOnly Entries As New List(Of Entry)
    Private ReadOnly byDn As New Dictionary(Of String, Entry)
    Public ReadOnly DomainDn As String
    Public ReadOnly ConfigurationDn As String
    Public ReadOnly DnsDomain As String
    Public ReadOnly NetBiosName As String

    Public Sub New(ByVal ldifFile As String)
        ' Continuation lines start with one space; a blank line ends an entry.
        Dim lines As New List(Of String)
        For Each raw As String In File.ReadAllLines(ldifFile)
            If raw.StartsWith(" ") AndAlso lines.Count > 0 Then
                lines(lines.Count - 1) &= raw.Substring(1)
            Else
                lines.Add(raw)
            End If
        Next
        Dim cur As Entry = Nothing
        For Each line As String In lines
            If line.StartsWith("#") Then Continue For
            If line.Trim = "" Then cur = Nothing : Continue For
            Dim i As Integer = line.IndexOf(":"c)
            If i < 1 Then Continue For
            Dim name As String = line.Substring(0, i)
            Dim value As String
            If line.Length > i + 1 AndAlso line(i + 1) = ":"c Then
                value = Encoding.UTF8.GetString(Convert.FromBase64String(line.Substring(i + 2).Trim))
            Else
                value = line.Substring(i + 1).TrimStart()
            End If
            If String.Equals(name, "dn", StringComparison.OrdinalIgnoreCase) Then
                cur = New Entry(value)
                Entries.Add(cur)
                byDn(Norm(value)) = cur
            ElseIf cur IsNot Nothing Then
                cur.Add(name, value)
            End If
        Next
        For Each e As Entry In Entries
            If Not e.Attrs.ContainsKey("distinguishedName") Then e.Add("distinguishedName", e.Dn)
            If Not e.Attrs.ContainsKey("name") Then e.Add("name", RdnValue(e.Dn))
            If HasValue(e, "objectClass", "domainDNS") Then DomainDn = e.Dn
            If HasValue(e, "objectClass", "configuration") Then ConfigurationDn = e.Dn
        Next
        DnsDomain = String.Join(".", Split(DomainDn).Select(Function(r) RdnValue(r)))
        NetBiosName = DnsDomain.Split("."c)(0).ToUpper
        For Each e As Entry In Entries
            If HasValue(e, "objectClass", "crossRef") AndAlso HasValue(e, "nCName", DomainDn) AndAlso e.Attrs.ContainsKey("nETBIOSName") Then
                NetBiosName = e.Attrs("nETBIOSName").Values(0)
            End If
        Next
    End Sub

    ''' <summary>Splits a DN into its RDNs at the commas that are not escaped.</summary>
    Public Shared Function Split(ByVal dn As String) As List(Of String)
        Dim parts As New List(Of String)
        Dim sb As New StringBuilder
        Dim i As Integer = 0
        While i < dn.Length
            If dn(i) = "\"c AndAlso i + 1 < dn.Length Then
                sb.Append(dn, i, 2)
                i += 2
                Continue While
            End If
            If dn(i) = ","c Then
                parts.Add(sb.ToString.Trim)
                sb.Clear()
            Else
                sb.Append(dn(i))
            End If
            i += 1
        End While
        If sb.Length > 0 OrElse parts.Count > 0 Then parts.Add(sb.ToString.Trim)
        Return parts
    End Function

    ''' <summary>The form DNs are compared in: RDNs trimmed, no spaces around "=", lower case.</summary>
    Public Shared Function Norm(ByVal dn As String) As String
        Return String.Join(",", Split(dn).Select(Function(r)
                                                     Dim k As Integer = r.IndexOf("="c)
                                                     If k < 0 Then Return r.ToLowerInvariant
                                                     Return r.Substring(0, k).Trim.ToLowerInvariant & "=" & r.Substring(k + 1).Trim.ToLowerInvariant
                                                 End Function))
    End Function

    Public Shared Function RdnValue(ByVal dn As String) As String
        Dim first As String = Split(dn)(0)
        Return first.Substring(first.IndexOf("="c) + 1).Trim
    End Function

    Public Function GetEntry(ByVal dn As String) As Entry
        Dim e As Entry = Nothing
        byDn.TryGetValue(Norm(dn), e)
        Return e
    End Function

    ''' <summary>
    ''' The values of one attribute. memberOf is not stored: it lists the groups whose member
    ''' names the entry, as AD keeps it.
    ''' </summary>
    Public Function Values(ByVal e As Entry, ByVal name As String) As List(Of String)
        If String.Equals(name, "memberOf", StringComparison.OrdinalIgnoreCase) Then
            Dim own As String = Norm(e.Dn)
            Return Entries.Where(Function(g) g.Attrs.ContainsKey("member") AndAlso g.Attrs("member").Values.Any(Function(m) Norm(m) = own)).Select(Function(g) g.Dn).ToList
        End If
        Dim a As Attr = Nothing
        If e.Attrs.TryGetValue(name, a) Then Return a.Values
        Return New List(Of String)
    End Function

    Private Function HasValue(ByVal e As Entry, ByVal name As String, ByVal value As String) As Boolean
        Return Values(e, name).Any(Function(v) String.Equals(v, value, StringComparison.OrdinalIgnoreCase))
    End Function

    Private Function FindBy(ByVal name As String, ByVal value As String) As Entry
        Return Entries.FirstOrDefault(Function(e) HasValue(e, name, value))
    End Function

    ''' <summary>
    ''' Checks a simple bind and gives the bound DN: "" for an anonymous bind, Nothing when the
    ''' name or the password is wrong. The name is taken in each form AD takes.
    ''' </summary>
    Public Function Authenticate(ByVal name As String, ByVal password As String) As String
        If name = "" Then Return If(password = "", "", Nothing)
        Dim user As Entry
        Dim k As Integer = name.IndexOf("\"c)
        Dim at As Integer = name.LastIndexOf("@"c)
        If name.Contains("=") Then
            user = GetEntry(name)
        ElseIf k >= 0 Then
            Dim domain As String = name.Substring(0, k)
            If String.Equals(domain, NetBiosName, StringComparison.OrdinalIgnoreCase) OrElse String.Equals(domain, DnsDomain, StringComparison.OrdinalIgnoreCase) Then
                user = FindBy("sAMAccountName", name.Substring(k + 1))
            Else
                user = Nothing
            End If
        ElseIf at >= 0 Then
            user = FindBy("userPrincipalName", name)
            If user Is Nothing AndAlso String.Equals(name.Substring(at + 1), DnsDomain, StringComparison.OrdinalIgnoreCase) Then
                user = FindBy("sAMAccountName", name.Substring(0, at))
            End If
        Else
            user = FindBy("sAMAccountName", name)
        End If
        ' Here the password is compared with the entry's readable userPassword text and account
        ' state is not checked; Active Directory checks binds against its own credential store and
        ' refuses disabled, locked or expired accounts.
        If user Is Nothing OrElse password = "" OrElse Not Values(user, "userPassword").Contains(password) Then Return Nothing
        Return user.Dn
    End Function

    ''' <summary>The entries under base in the given scope, in LDIF order; Nothing when base is missing.</summary>
    Public Function InScope(ByVal base As String, ByVal sc As Scope) As List(Of Entry)
        Dim nb As String = Norm(base)
        If nb <> "" AndAlso Not byDn.ContainsKey(nb) Then Return Nothing
        Return Entries.Where(Function(e)
                                 Dim n As String = Norm(e.Dn)
                                 Select Case sc
                                     Case Scope.BaseObject
                                         Return n = nb
                                     Case Scope.SingleLevel
                                         Dim p As List(Of String) = Split(n)
                                         Return String.Join(",", p.Skip(1)) = nb
                                     Case Else
                                         Return nb = "" OrElse n = nb OrElse n.EndsWith("," & nb)
                                 End Select
                             End Function).ToList
    End Function

    ''' <summary>
    ''' Applies all changes or none. memberOf is kept from the groups and cannot be written.
    ''' whenChanged takes the time of the change.
    ''' </summary>
    Public Function Modify(ByVal dn As String, ByVal changes As List(Of Tuple(Of ModifyOperation, String, List(Of String)))) As ResultCode
        Dim e As Entry = GetEntry(dn)
        If e Is Nothing Then Return ResultCode.NoSuchObject
        Dim attrs As Dictionary(Of String, Attr) = e.Copy()
        For Each c In changes
            Dim name As String = c.Item2
            Dim vals As List(Of String) = c.Item3
            If String.Equals(name, "memberOf", StringComparison.OrdinalIgnoreCase) Then Return ResultCode.UnwillingToPerform
            Dim a As Attr = Nothing
            attrs.TryGetValue(name, a)
            Select Case c.Item1
                Case ModifyOperation.Add
                    If a Is Nothing Then a = New Attr(name) : attrs(name) = a
                    For Each v As String In vals
                        If a.Values.Contains(v, StringComparer.OrdinalIgnoreCase) Then Return ResultCode.AttributeOrValueExists
                        a.Values.Add(v)
                    Next
                Case ModifyOperation.Delete
                    If a Is Nothing Then Return ResultCode.NoSuchAttribute
                    For Each v As String In vals
                        Dim i As Integer = a.Values.FindIndex(Function(x) String.Equals(x, v, StringComparison.OrdinalIgnoreCase))
                        If i < 0 Then Return ResultCode.NoSuchAttribute
                        a.Values.RemoveAt(i)
                    Next
                    If vals.Count = 0 OrElse a.Values.Count = 0 Then attrs.Remove(name)
                Case ModifyOperation.Replace
                    attrs.Remove(name)
                    If vals.Count > 0 Then
                        attrs(name) = New Attr(name)
                        attrs(name).Values.AddRange(vals)
                    End If
                Case Else
                    Return ResultCode.ProtocolError
            End Select
        Next
        attrs.Remove("whenChanged")
        attrs("whenChanged") = New Attr("whenChanged")
        ' Only whenChanged is stamped here; Active Directory also raises uSNChanged on every
        ' modify.
        attrs("whenChanged").Values.Add(Date.UtcNow.ToString("yyyyMMddHHmmss") & ".0Z")
        e.Attrs = attrs
        Return ResultCode.Success
    End Function

    ''' <summary>The root DSE: the naming contexts of the domain and of its configuration.</summary>
    Public Function RootDse() As Entry
        Dim e As New Entry("")
        e.Add("objectClass", "top")
        e.Add("defaultNamingContext", DomainDn)
        e.Add("rootDomainNamingContext", DomainDn)
        e.Add("configurationNamingContext", ConfigurationDn)
        e.Add("namingContexts", DomainDn)
        e.Add("namingContexts", ConfigurationDn)
        e.Add("supportedLDAPVersion", "3")
        ' A fixed host name, and fewer attributes than the Active Directory root DSE, which also
        ' lists values such as schemaNamingContext, supportedControl and supportedSASLMechanisms.
        e.Add("dnsHostName", "127.0.0.1")
        Return e
    End Function
End Class

''' <summary>A search filter (RFC 4511 Filter) read from its BER form.</summary>
Class Filter
    ''' <summary>The context tag: 0 and, 1 or, 2 not, 3 equality, 4 substrings, 5 &gt;=, 6 &lt;=, 7 present, 8 approx, 9 extensible.</summary>
    Public Kind As Integer
    Public Parts As New List(Of Filter)
    Public AttrName As String
    Public Value As String
    Public Initial As String
    Public Final As String
    Public Middle As New List(Of String)

    Public Shared Function Read(ByVal r As AsnReader) As Filter
        Dim tag As Asn1Tag = r.PeekTag()
        Dim f As New Filter With {.Kind = tag.TagValue}
        Select Case f.Kind
            Case 0, 1
                Dim s As AsnReader = r.ReadSetOf(tag)
                While s.HasData
                    f.Parts.Add(Read(s))
                End While
            Case 2
                f.Parts.Add(Read(r.ReadSequence(tag)))
            Case 3, 5, 6, 8
                Dim s As AsnReader = r.ReadSequence(tag)
                f.AttrName = Utf8(s.ReadOctetString())
                f.Value = Utf8(s.ReadOctetString())
            Case 4
                Dim s As AsnReader = r.ReadSequence(tag)
                f.AttrName = Utf8(s.ReadOctetString())
                Dim subs As AsnReader = s.ReadSequence()
                While subs.HasData
                    Dim t As Asn1Tag = subs.PeekTag()
                    Dim v As String = Utf8(subs.ReadOctetString(t))
                    Select Case t.TagValue
                        Case 0 : f.Initial = v
                        Case 1 : f.Middle.Add(v)
                        Case Else : f.Final = v
                    End Select
                End While
            Case 7
                f.AttrName = Utf8(r.ReadOctetString(tag))
            Case Else
                ' Extensible matches (tag 9) are skipped over here rather than evaluated; Active
                ' Directory evaluates them, including its bitwise matching rules used on
                ' userAccountControl.
                r.ReadEncodedValue()
        End Select
        Return f
    End Function

    Public Function Matches(ByVal dir As LdapDirectory, ByVal e As Entry) As Boolean
        Select Case Kind
            Case 0 : Return Parts.All(Function(p) p.Matches(dir, e))
            Case 1 : Return Parts.Any(Function(p) p.Matches(dir, e))
            Case 2 : Return Not Parts(0).Matches(dir, e)
            Case 7
                Return String.Equals(AttrName, "objectClass", StringComparison.OrdinalIgnoreCase) OrElse dir.Values(e, AttrName).Count > 0
        End Select
        Dim vals As List(Of String) = dir.Values(e, AttrName)
        Select Case Kind
            Case 3, 8 : Return vals.Any(Function(v) IsEqual(v))
            Case 4 : Return vals.Any(Function(v) IsLike(v))
            Case 5 : Return vals.Any(Function(v) Compare(v, Value) >= 0)
            Case 6 : Return vals.Any(Function(v) Compare(v, Value) <= 0)
        End Select
        Return False
    End Function

    ''' <summary>
    ''' Case-insensitive. objectCategory holds a schema DN; a bare name such as "person" is
    ''' AD's shorthand for it and matches the DN's first RDN.
    ''' </summary>
    Private Function IsEqual(ByVal v As String) As Boolean
        If String.Equals(v, Value, StringComparison.OrdinalIgnoreCase) Then Return True
        If String.Equals(AttrName, "objectCategory", StringComparison.OrdinalIgnoreCase) AndAlso Not Value.Contains("=") Then
            Return String.Equals(LdapDirectory.RdnValue(v), Value, StringComparison.OrdinalIgnoreCase)
        End If
        Return String.Equals(LdapDirectory.Norm(v), LdapDirectory.Norm(Value)) AndAlso v.Contains("=")
    End Function

    Private Function IsLike(ByVal v As String) As Boolean
        v = v.ToLowerInvariant
        Dim pos As Integer = 0
        If Initial IsNot Nothing Then
            If Not v.StartsWith(Initial.ToLowerInvariant) Then Return False
            pos = Initial.Length
        End If
        For Each m As String In Middle
            Dim i As Integer = v.IndexOf(m.ToLowerInvariant, pos)
            If i < 0 Then Return False
            pos = i + m.Length
        Next
        If Final IsNot Nothing Then Return v.Length - Final.Length >= pos AndAlso v.EndsWith(Final.ToLowerInvariant)
        Return True
    End Function

    ''' <summary>Numbers compare as numbers; other values (and generalized times) as text.</summary>
    Private Shared Function Compare(ByVal a As String, ByVal b As String) As Integer
        Dim x, y As Long
        If Long.TryParse(a, x) AndAlso Long.TryParse(b, y) Then Return x.CompareTo(y)
        Return String.Compare(a, b, StringComparison.OrdinalIgnoreCase)
    End Function

    Public Shared Function Utf8(ByVal b As Byte()) As String
        Return Encoding.UTF8.GetString(b)
    End Function
End Class

''' <summary>One client connection: reads LDAPMessages and answers each in turn.</summary>
Class Session
    Private ReadOnly client As TcpClient
    Private ReadOnly dir As LdapDirectory
    Private stream As NetworkStream
    ''' <summary>"" while anonymous, the DN after a successful bind.</summary>
    Private boundDn As String = ""

    Public Sub New(ByVal client As TcpClient, ByVal dir As LdapDirectory)
        Me.client = client
        Me.dir = dir
    End Sub

    Private Shared Function App(ByVal n As Integer, Optional ByVal constructed As Boolean = True) As Asn1Tag
        Return New Asn1Tag(TagClass.Application, n, constructed)
    End Function

    Public Sub Run()
        Try
            stream = client.GetStream()
            Do
                Dim msg As Byte() = ReadMessage()
                If msg Is Nothing Then Exit Do
                Dim m As AsnReader = New AsnReader(msg, AsnEncodingRules.BER).ReadSequence()
                Dim id As Integer
                m.TryReadInt32(id)
                Dim tag As Asn1Tag = m.PeekTag()
                Dim op As New AsnReader(m.ReadEncodedValue(), AsnEncodingRules.BER)
                Dim op2 As Integer = If(tag.TagClass = TagClass.Application, tag.TagValue, -1)
                ' After an unbind the client closes the connection itself; closing it first here
                ' races the shutdown of Mono's LDAP client.
                If op2 = 2 OrElse op2 = 16 Then Continue Do
                ' Non-critical controls are ignored, so a paged search gets every entry at once
                ' with no paging cookie and sorting is not applied; Active Directory honours such
                ' controls and, without paging, stops at its MaxPageSize limit (1000 by default).
                If HasCriticalControl(m) Then
                    Reply(id, If(op2 = 3, 5, If(op2 Mod 2 = 0 AndAlso op2 <= 14, op2 + 1, 24)), ResultCode.UnavailableCriticalExtension, "critical control not supported")
                    Continue Do
                End If
                Select Case op2
                    Case 0 : Bind(id, op.ReadSequence(App(0)))
                    Case 3 : Search(id, op.ReadSequence(App(3)))
                    Case 6 : Modify(id, op.ReadSequence(App(6)))
                    ' Add, delete, modify DN and compare are refused here; Active Directory
                    ' performs them.
                    Case 8, 10, 12, 14 : Reply(id, op2 + 1, ResultCode.UnwillingToPerform, "operation not supported")
                    ' Extended requests (application tag 23) also end here with a protocol error;
                    ' Active Directory supports extended operations such as StartTLS and Who am I.
                    Case Else : Reply(id, 24, ResultCode.ProtocolError, "unknown operation")
                End Select
            Loop
        Catch ex As Exception
            Console.WriteLine("connection closed: " & ex.Message)
        Finally
            client.Close()
        End Try
    End Sub

    ''' <summary>Controls: none is acted on, so a critical one cannot be honoured.</summary>
    Private Shared Function HasCriticalControl(ByVal m As AsnReader) As Boolean
        If Not m.HasData Then Return False
        Dim cs As AsnReader = m.ReadSequence(New Asn1Tag(TagClass.ContextSpecific, 0, True))
        While cs.HasData
            Dim c As AsnReader = cs.ReadSequence()
            c.ReadOctetString()
            If c.HasData AndAlso c.PeekTag().HasSameClassAndValue(Asn1Tag.Boolean) AndAlso c.ReadBoolean() Then Return True
        End While
        Return False
    End Function

    ''' <summary>One whole LDAPMessage (tag, definite length, contents), or Nothing at the end of the stream.</summary>
    Private Function ReadMessage() As Byte()
        Dim head As New List(Of Byte)
        For k As Integer = 1 To 2
            Dim b As Integer = stream.ReadByte()
            If b < 0 Then Return Nothing
            head.Add(CByte(b))
        Next
        Dim len As Integer = head(1)
        If len >= &H80 Then
            len = 0
            For k As Integer = 1 To head(1) And &H7F
                Dim b As Integer = stream.ReadByte()
                If b < 0 Then Return Nothing
                head.Add(CByte(b))
                len = len * 256 + b
            Next
        End If
        Dim buf(head.Count + len - 1) As Byte
        head.CopyTo(buf)
        Dim pos As Integer = head.Count
        While pos < buf.Length
            Dim n As Integer = stream.Read(buf, pos, buf.Length - pos)
            If n <= 0 Then Return Nothing
            pos += n
        End While
        Return buf
    End Function

    Private Sub Send(ByVal id As Integer, ByVal body As Action(Of AsnWriter))
        Dim w As New AsnWriter(AsnEncodingRules.BER)
        w.PushSequence()
        w.WriteInteger(id)
        body(w)
        w.PopSequence()
        Dim bytes As Byte() = w.Encode()
        stream.Write(bytes, 0, bytes.Length)
    End Sub

    ''' <summary>An LDAPResult under the given application tag.</summary>
    Private Sub Reply(ByVal id As Integer, ByVal tagNo As Integer, ByVal code As ResultCode, Optional ByVal message As String = "", Optional ByVal matched As String = "")
        Send(id, Sub(w)
                     w.PushSequence(App(tagNo))
                     w.WriteEnumeratedValue(Of ResultCode)(code)
                     w.WriteOctetString(Encoding.UTF8.GetBytes(matched))
                     w.WriteOctetString(Encoding.UTF8.GetBytes(message))
                     w.PopSequence(App(tagNo))
                 End Sub)
    End Sub

    Private Sub Bind(ByVal id As Integer, ByVal r As AsnReader)
        Dim version As Integer
        r.TryReadInt32(version)
        Dim name As String = Filter.Utf8(r.ReadOctetString())
        Dim auth As Asn1Tag = r.PeekTag()
        boundDn = ""
        If version <> 3 AndAlso version <> 2 Then
            Reply(id, 1, ResultCode.ProtocolError, "LDAP version 2 or 3 only")
        ElseIf auth.TagClass <> TagClass.ContextSpecific OrElse auth.TagValue <> 0 Then
            Reply(id, 1, ResultCode.AuthMethodNotSupported, "simple bind only")
        Else
            Dim dn As String = dir.Authenticate(name, Filter.Utf8(r.ReadOctetString(auth)))
            Console.WriteLine("bind {0}: {1}", name, If(dn Is Nothing, "invalid credentials", "ok"))
            If dn Is Nothing Then
                Reply(id, 1, ResultCode.InvalidCredentials, "80090308: LdapErr: DSID-0C09042A, comment: AcceptSecurityContext error, data 52e")
            Else
                boundDn = dn
                Reply(id, 1, ResultCode.Success)
            End If
        End If
    End Sub

    Private Sub Search(ByVal id As Integer, ByVal r As AsnReader)
        Dim base As String = Filter.Utf8(r.ReadOctetString())
        Dim sc As Scope = r.ReadEnumeratedValue(Of Scope)()
        r.ReadEnumeratedBytes()
        Dim sizeLimit, timeLimit As Integer
        r.TryReadInt32(sizeLimit)
        ' The time limit is read but never applied; Active Directory stops a search when the
        ' client's time limit runs out.
        r.TryReadInt32(timeLimit)
        Dim typesOnly As Boolean = r.ReadBoolean()
        Dim f As Filter = Filter.Read(r)
        Dim wanted As New List(Of String)
        Dim a As AsnReader = r.ReadSequence()
        While a.HasData
            wanted.Add(Filter.Utf8(a.ReadOctetString()))
        End While

        Dim found As List(Of Entry)
        SyncLock dir
            ' The bound DN is not consulted, so anonymous sessions may search everything; Active
            ' Directory by default refuses anonymous searches other than of the root DSE.
            If sc = Scope.BaseObject AndAlso (base = "" OrElse String.Equals(base, "RootDSE", StringComparison.OrdinalIgnoreCase)) Then
                found = New List(Of Entry) From {dir.RootDse()}
            Else
                found = dir.InScope(base, sc)
            End If
            If found Is Nothing Then
                Console.WriteLine("search {0}: no such object", base)
                ' The matched DN is always the domain DN; Active Directory reports the nearest
                ' existing ancestor of the missing base.
                Reply(id, 5, ResultCode.NoSuchObject, "no such object", dir.DomainDn)
                Return
            End If
            found = found.Where(Function(e) f.Matches(dir, e)).ToList
            Dim code As ResultCode = ResultCode.Success
            If sizeLimit > 0 AndAlso found.Count > sizeLimit Then
                found = found.Take(sizeLimit).ToList
                code = ResultCode.SizeLimitExceeded
            End If
            Console.WriteLine("search {0} scope {1}: {2} entries", base, sc, found.Count)
            For Each e As Entry In found
                Dim attrs As List(Of Attr) = Selected(e, wanted)
                Send(id, Sub(w)
                             w.PushSequence(App(4))
                             w.WriteOctetString(Encoding.UTF8.GetBytes(e.Dn))
                             w.PushSequence()
                             For Each at As Attr In attrs
                                 w.PushSequence()
                                 w.WriteOctetString(Encoding.UTF8.GetBytes(at.Name))
                                 w.PushSetOf()
                                 If Not typesOnly Then
                                     For Each v As String In at.Values
                                         w.WriteOctetString(Encoding.UTF8.GetBytes(v))
                                     Next
                                 End If
                                 w.PopSetOf()
                                 w.PopSequence()
                             Next
                             w.PopSequence()
                             w.PopSequence(App(4))
                         End Sub)
            Next
            Reply(id, 5, code)
        End SyncLock
    End Sub

    ''' <summary>
    ''' The attributes asked for, all of them when none or "*" is asked for ("1.1": none).
    ''' Passwords are never read back, as in AD.
    ''' </summary>
    Private Function Selected(ByVal e As Entry, ByVal wanted As List(Of String)) As List(Of Attr)
        Dim all As Boolean = wanted.Count = 0 OrElse wanted.Contains("*")
        Dim names As New List(Of String)
        If all Then
            names.AddRange(e.Attrs.Keys)
            names.Add("memberOf")
        End If
        names.AddRange(wanted.Where(Function(n) n <> "*" AndAlso n <> "+" AndAlso n <> "1.1"))
        Dim result As New List(Of Attr)
        For Each n As String In names.Distinct(StringComparer.OrdinalIgnoreCase)
            If String.Equals(n, "userPassword", StringComparison.OrdinalIgnoreCase) Then Continue For
            Dim vals As List(Of String) = dir.Values(e, n)
            If vals.Count = 0 Then Continue For
            Dim at As New Attr(If(e.Attrs.ContainsKey(n), e.Attrs(n).Name, n))
            at.Values.AddRange(vals)
            result.Add(at)
        Next
        Return result
    End Function

    Private Sub Modify(ByVal id As Integer, ByVal r As AsnReader)
        Dim dn As String = Filter.Utf8(r.ReadOctetString())
        Dim changes As New List(Of Tuple(Of ModifyOperation, String, List(Of String)))
        Dim cs As AsnReader = r.ReadSequence()
        While cs.HasData
            Dim c As AsnReader = cs.ReadSequence()
            Dim op As ModifyOperation = c.ReadEnumeratedValue(Of ModifyOperation)()
            Dim m As AsnReader = c.ReadSequence()
            Dim name As String = Filter.Utf8(m.ReadOctetString())
            Dim vals As New List(Of String)
            Dim vs As AsnReader = m.ReadSetOf()
            While vs.HasData
                vals.Add(Filter.Utf8(vs.ReadOctetString()))
            End While
            changes.Add(Tuple.Create(op, name, vals))
        End While
        If boundDn = "" Then
            Reply(id, 7, ResultCode.InsufficientAccessRights, "anonymous clients cannot modify")
            Return
        End If
        Dim code As ResultCode
        SyncLock dir
            ' Any bound user may change any entry here; Active Directory checks the entry's access
            ' control list first.
            code = dir.Modify(dn, changes)
        End SyncLock
        Console.WriteLine("modify {0}: {1}", dn, code)
        Reply(id, 7, code)
    End Sub
End Class


' Fetches a network device's configuration over HTTP and saves it as an XML backup file, handing
' the device to TcpLW for lwwd devices or when the HTTP paths fail. All the work happens in the
' constructor, which reads the device name from the version text and tries the node, engine and vx
' paths through runrequest in turn. The first reply that is not a failure is passed to writeXML.
' writeXML adds version and DNS details, writes the file under the target directory and raises the
' Shared FileUpdate event. Log lines leave through the Shared RaiseLogEntry event, so listeners
' must subscribe before an instance is created.
Imports System.Net
Imports System.Text
Imports System.IO
Imports System.Xml
Imports System.Net.Sockets
Imports System.Threading
Public Class http
    Private node As String = "/cgi-bin/cgi_amcconf"
    Private vx As String = "/AMCConfig"
    ''' <summary>
    ''' Basic credentials are the user name with an empty password, Base64-encoded; the constructor
    ''' rebuilds this from its user argument.
    ''' </summary>
    Private mylogin As String = Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes("user" & ":"))
    Private engine As String = "/cgi-prg/tst_amc_config.cgi"
    Private ip As String = ""
    Private user As String = "user"
    Private ver As String = ""
    Private dns As String
    Private devn As String = ""
    Private hwid As String
    ''' <summary>
    ''' Both events are Shared, so one handler hears every instance, and neither event identifies
    ''' which instance raised it.
    ''' </summary>
    Public Shared Event FileUpdate(ByVal file As String, ByVal hwid As String)
    Public Shared Event RaiseLogEntry(ByVal msg As String)
    Private strFile As String
    Sub New(ByVal ip As String, ver As String, dns As String, directory As String, hwid As String, Optional ByVal user As String = "user")

        Me.ip = ip
        Me.user = user
        Me.dns = dns
        Me.hwid = hwid
        mylogin = Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(user & ":"))

        ' For ver text VER DEVN:"abc" the lookup returns "abc" with its quotes, and Replace strips
        ' them to abc.
        devn = get_lwrpquotes(ver, "DEVN").Replace("""", "")

        Dim qxml As String = Nothing
        RaiseEvent RaiseLogEntry($"{ip} - Starting initialization for {devn} (HWID: {hwid})")

        ' === Try 'node' endpoint ===
        RaiseEvent RaiseLogEntry($"{ip} - Sending request to 'node' endpoint")
        ' The node path is tried first for every device, lwwd included, and its reply picks the
        ' branch below.
        qxml = runrequest(node)

        ' A failed request returns the text False, which is not XML: such a node is tried at
        ' 'engine', then 'vx', then over TcpLW.
        If devn <> "lwwd" AndAlso (qxml = "False" OrElse IsValidXml(qxml)) Then
            RaiseEvent RaiseLogEntry($"{ip} - Device is not lwwd and returned valid XML")
            If qxml = "False" Then
                ' === Try 'engine' endpoint ===
                RaiseEvent RaiseLogEntry($"{ip} - 'node' request failed (returned 'False'). Trying 'engine' endpoint")
                ' Replies from engine and vx reach writeXML without an XML check; a non-XML reply
                ' fails inside writeXML and is only logged.
                qxml = runrequest(engine)
                If qxml <> "False" Then
                    RaiseEvent RaiseLogEntry($"{ip} - 'engine' request successful")
                    If qxml IsNot Nothing Then
                        RaiseEvent RaiseLogEntry($"{ip} - Writing XML config from 'engine' request")
                        writeXML(directory, devn, qxml, ip, ver)
                    End If
                Else
                    ' === Try 'vx' endpoint ===
                    RaiseEvent RaiseLogEntry($"{ip} - 'engine' request failed. Trying 'vx' endpoint")
                    qxml = runrequest(vx)
                    If qxml <> "False" Then
                        RaiseEvent RaiseLogEntry($"{ip} - 'vx' request successful")
                        If qxml IsNot Nothing Then
                            RaiseEvent RaiseLogEntry($"{ip} - Writing XML config from 'vx' request")
                            writeXML(directory, devn, qxml, ip, ver)
                        End If
                    Else
                        ' === Fallback to TcpLW (device doesn't respond to any HTTP endpoints) ===
                        RaiseEvent RaiseLogEntry($"{ip} - All HTTP requests failed (node/engine/vx). Falling back to TcpLW")
                        Dim lwrp_client As New TcpLW(ip, directory, devn, dns, hwid)
                        AddHandler lwrp_client.RaiseLogEntry, AddressOf RaiseEntry
                    End If
                End If
            Else
                ' === 'node' request returned valid XML
                RaiseEvent RaiseLogEntry($"{ip} - 'node' request successful. Writing config.")
                writeXML(directory, devn, qxml, ip, ver)
            End If
        Else
            ' === Fallback to TcpLW if device is invalid type or didn't respond to node (lwwd goes here)
            If devn = "lwwd" Then
                RaiseEvent RaiseLogEntry($"{ip} - Device is a Windows driver (lwwd), using TcpLW fallback")
            ElseIf IsValidXml(qxml) = False Then
                RaiseEvent RaiseLogEntry($"{ip} - Invalid XML received. Using TcpLW fallback")
            End If
            ' Reached for lwwd devices, or when node answered with text that is neither XML nor
            ' False; the TcpLW instance is not kept, and its log handler is attached only once its
            ' constructor has returned.
            Dim lwrp_client As New TcpLW(ip, directory, devn, dns, hwid)
            AddHandler lwrp_client.RaiseLogEntry, AddressOf RaiseEntry
        End If
        RaiseEvent RaiseLogEntry($"{ip} - Initialization complete")
    End Sub
    '=======================================================================================

    Private Function IsValidXml(ByVal xmlContent As String) As Boolean
        ' Only an XmlException counts as invalid; the parsed document is discarded.
        Try
            Dim doc As New XmlDocument()
            doc.LoadXml(xmlContent)
            Return True
        Catch ex As XmlException
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Relays TcpLW log entries onto this class's Shared RaiseLogEntry event.
    ''' </summary>
    Sub RaiseEntry(ByVal msg As String)
        RaiseEvent RaiseLogEntry(msg)
    End Sub
    ' TcpLW.FileUpdate is Shared, so one Shared relay hands on each backup file exactly once.
    Shared Sub New()
        AddHandler TcpLW.FileUpdate, AddressOf FileUpdate_
    End Sub
    Shared Sub FileUpdate_(ByVal str As String, ByVal hwid As String)
        RaiseEvent FileUpdate(str, hwid)
    End Sub
    Public Shared Function get_lwrpquotes(ByVal msg As String, ByVal tag As String) As String
        Dim pos As Integer
        Dim taglen As Integer
        Dim substat As Integer
        taglen = tag.Length
        ' IndexOf is 0-based while GetChar and Mid are 1-based, so position pos+taglen+1 below is
        ' the character just after the tag.
        pos = msg.IndexOf(tag)
        If pos > 0 Then
            'FLSH:1\n
            If GetChar(msg, pos + taglen + 1) = ":" Or GetChar(msg, pos + taglen + 1) = "=" Then
                substat = pos + taglen + 3
                Dim num As Integer = 0
                ' Counts value characters from two places past the tag's end up to the next double
                ' quote, line feed or carriage return.
                While (num + substat <= msg.Length) AndAlso GetChar(msg, substat + num) <> """"c And GetChar(msg, substat + num) <> vbLf And GetChar(msg, substat + num) <> vbCr
                    num = num + 1
                End While
                ' For msg VER DEVN:"abc" and a line feed, pos is 4 and taglen 4; position 9 is
                ' ':', substat 11 is a, num stops at 3 on the closing quote, and Mid(msg, 10, 5)
                ' returns "abc" including both quotes.
                Return Mid(msg, pos + taglen + 2, num + 2)
            Else
                Return ""
            End If
        Else
            Return ""
        End If
    End Function
    Sub writeXML(ByVal Directory As String, ByVal devn As String, ByVal sResult As String, ByVal ip As String, ByVal ver As String)
        RaiseEvent RaiseLogEntry(Me.ip & " - Writing XML - " & devn & " " & ip & " " & ver)

        Try
            'xml conversion
            Dim xmldoc As New XmlDocument
            ' The reply must parse as XML whose root is named configuration; otherwise LoadXml, or
            ' the Nothing from SelectSingleNode, throws and the catch below logs it.
            xmldoc.LoadXml(sResult)
            'add vdm entry
            Dim vdmNode As XmlNode = xmldoc.CreateElement("VDM")
            Dim xmlattrib As XmlAttribute = xmldoc.CreateAttribute("description")
            xmlattrib.Value = "Virtual Device Manager"
            vdmNode.Attributes.Append(xmlattrib)

            ' VER and DNS are then added as children of this VDM element; DNS takes the dns field
            ' rather than a parameter.
            xmldoc.SelectSingleNode("configuration").AppendChild(vdmNode)
            'add ver
            Dim verNode As XmlNode = xmldoc.CreateElement("VER")
            verNode.AppendChild(xmldoc.CreateTextNode(ver))
            xmldoc.SelectSingleNode("configuration").SelectSingleNode("VDM").AppendChild(verNode)
            'add dns
            Dim dnsNode As XmlNode = xmldoc.CreateElement("DNS")
            dnsNode.AppendChild(xmldoc.CreateTextNode(dns))
            xmldoc.SelectSingleNode("configuration").SelectSingleNode("VDM").AppendChild(dnsNode)

            'writes out the xml
            Dim xmlWriterSettings As New XmlWriterSettings()
            xmlWriterSettings.Indent = True
            Dim fileDate As DateTime = DateTime.Now
            ' Month has no leading zero while day, hour and minute do, so two backups of one
            ' device and address in the same minute share a name and the later overwrites the
            ' earlier.
            Dim format As String = "yyyy-M-dd_HH-mm"
            Dim fileName As String = fileDate.ToString(format) & " [" & devn & "] " & ip & ".xml"
            Dim baseDir As String = Path.GetFullPath(Directory & "\")
            Dim filePath As String = Path.GetFullPath(Directory & "\" + fileName)
            ' GetFullPath resolves any .. segments carried in devn or ip, so a name that lands
            ' outside Directory is refused with an IOException that the catch below logs.
            If Not filePath.StartsWith(baseDir, StringComparison.OrdinalIgnoreCase) Then
                Throw New IOException("Output path is outside the target directory: " & fileName)
            End If
            Using out As XmlWriter = XmlWriter.Create(filePath, xmlWriterSettings)
                xmldoc.Save(out)
            End Using
            ' The name is rebuilt from the same fileDate, so listeners get the written file name
            ' without the directory.
            RaiseEvent FileUpdate(fileDate.ToString(format) + " [" & devn & "] " & ip & ".xml", hwid)
        Catch ex As Exception
            RaiseEvent RaiseLogEntry(Me.ip & " - Failed to Write XML " & ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Returns the response body, or the text False (the Boolean converted to String) after any
    ''' exception, which the constructor tests for; GetResponse waits up to 12000 ms and every
    ''' request sends the Basic header.
    ''' </summary>
    Function runrequest(ByVal url As String) As String
        RaiseEvent RaiseLogEntry(ip & " - Running URL Request  " & url)
        Try
            Dim wr As WebRequest
            wr = WebRequest.Create("http://" & ip & url)
            If wr IsNot Nothing Then
                wr.Method = "GET"
                wr.Timeout = 12000
                wr.Headers.Add("Authorization", "Basic " + mylogin)
                Dim response As WebResponse = wr.GetResponse
                Using dataStream As Stream = response.GetResponseStream()
                    Using reader As New StreamReader(dataStream)
                        Return reader.ReadToEnd()
                    End Using
                End Using
            End If
        Catch ex As System.Net.WebException
            RaiseEvent RaiseLogEntry(ip & " - URL Failed:  " & url)
            Return False
        Catch ex As Exception
            RaiseEvent RaiseLogEntry(ip & " - Failed:  " & engine.ToString)
            Return False
        End Try
        Return False
    End Function
End Class

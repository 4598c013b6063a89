Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports System.Xml

''' <summary>
''' WS-Discovery client: sends a Probe for network video transmitters over UDP and lists the
''' devices that answer with a ProbeMatch, keyed by their endpoint address. The probe goes to the
''' WS-Discovery group 239.255.255.250:3702 from the given local address. When that address is a
''' loopback address (server.ini MULTICASTSOURCEIP=127.0.0.1), the probe goes to that address
''' itself, so it never leaves the machine.
''' </summary>
Public Class cWSDiscovery
    Public Const DISCOVERYPORT As Integer = 3702
    Private Const DISCOVERYGROUP As String = "239.255.255.250"

    Public Class cDiscoveryEntry
        Public name As String = ""
        Public addresslist As New List(Of String)
    End Class

    Private client As UdpClient
    Private target As IPEndPoint
    Private timeout As Integer
    Private closed As Boolean
    Private ReadOnly entries As New Dictionary(Of String, cDiscoveryEntry)

    ''' <param name="localip">Local address to send from; "" for any.</param>
    ''' <param name="port">Port of the devices (3702).</param>
    ''' <param name="timeout">How long GetWSDictionary collects answers, in ms.</param>
    Public Sub New(ByVal localip As String, Optional ByVal port As Integer = DISCOVERYPORT, Optional ByVal timeout As Integer = 2000)
        Dim local As IPAddress = IPAddress.Any
        If Not String.IsNullOrEmpty(localip) Then IPAddress.TryParse(localip, local)
        Me.timeout = timeout
        client = New UdpClient(New IPEndPoint(local, 0))
        If IPAddress.IsLoopback(local) Then
            target = New IPEndPoint(local, port)
        Else
            target = New IPEndPoint(IPAddress.Parse(DISCOVERYGROUP), port)
            If Not local.Equals(IPAddress.Any) Then client.Client.SetSocketOption(SocketOptionLevel.IP, SocketOptionName.MulticastInterface, local.GetAddressBytes())
        End If
        Dim receiver As New Thread(AddressOf receivework)
        receiver.IsBackground = True
        receiver.Start()
    End Sub

    ''' <summary>Probes, collects the answers for the timeout and returns the devices that answered.</summary>
    Public Function GetWSDictionary() As Dictionary(Of String, cDiscoveryEntry)
        SyncLock entries
            entries.Clear()
        End SyncLock
        Dim probe As Byte() = Encoding.UTF8.GetBytes(createprobe())
        Try
            client.Send(probe, probe.Length, target)
        Catch ex As SocketException
        Catch ex As ObjectDisposedException
            Return New Dictionary(Of String, cDiscoveryEntry)
        End Try
        Thread.Sleep(timeout)
        SyncLock entries
            Return New Dictionary(Of String, cDiscoveryEntry)(entries)
        End SyncLock
    End Function

    Public Sub Close()
        closed = True
        client.Close()
    End Sub

    Private Shared Function createprobe() As String
        Return "<?xml version=""1.0"" encoding=""utf-8""?>" &
            "<s:Envelope xmlns:s=""http://www.w3.org/2003/05/soap-envelope"" xmlns:a=""http://schemas.xmlsoap.org/ws/2004/08/addressing"" xmlns:d=""http://schemas.xmlsoap.org/ws/2005/04/discovery"" xmlns:dn=""http://www.onvif.org/ver10/network/wsdl"">" &
            "<s:Header><a:Action s:mustUnderstand=""1"">http://schemas.xmlsoap.org/ws/2005/04/discovery/Probe</a:Action>" &
            "<a:MessageID>urn:uuid:" & Guid.NewGuid().ToString() & "</a:MessageID>" &
            "<a:ReplyTo><a:Address>http://schemas.xmlsoap.org/ws/2004/08/addressing/role/anonymous</a:Address></a:ReplyTo>" &
            "<a:To s:mustUnderstand=""1"">urn:schemas-xmlsoap-org:ws:2005:04:discovery</a:To></s:Header>" &
            "<s:Body><d:Probe><d:Types>dn:NetworkVideoTransmitter</d:Types></d:Probe></s:Body></s:Envelope>"
    End Function

    Private Sub receivework()
        Dim remote As New IPEndPoint(IPAddress.Any, 0)
        Do
            Dim data As Byte()
            Try
                data = client.Receive(remote)
            Catch ex As SocketException
                If closed Then Exit Do
                Continue Do
            Catch ex As ObjectDisposedException
                Exit Do
            End Try
            parsematches(data)
        Loop
    End Sub

    ''' <summary>Stores each ProbeMatch: endpoint address, name scope and service addresses.</summary>
    Private Sub parsematches(ByVal data As Byte())
        Dim document As New XmlDocument
        Try
            document.LoadXml(Encoding.UTF8.GetString(data))
        Catch ex As XmlException
            Return
        End Try
        For Each match As XmlElement In document.GetElementsByTagName("ProbeMatch", "*")
            Dim key As String = innertext(match, "Address")
            If key = "" Then Continue For
            Dim entry As New cDiscoveryEntry
            For Each scope As String In innertext(match, "Scopes").Split(New Char() {" "c, ChrW(9), ChrW(10), ChrW(13)}, StringSplitOptions.RemoveEmptyEntries)
                Const NAMESCOPE As String = "onvif://www.onvif.org/name/"
                If scope.StartsWith(NAMESCOPE, StringComparison.OrdinalIgnoreCase) Then entry.name = Uri.UnescapeDataString(scope.Substring(NAMESCOPE.Length))
            Next
            entry.addresslist.AddRange(innertext(match, "XAddrs").Split(New Char() {" "c, ChrW(9), ChrW(10), ChrW(13)}, StringSplitOptions.RemoveEmptyEntries))
            SyncLock entries
                entries(key) = entry
            End SyncLock
        Next
    End Sub

    Private Shared Function innertext(ByVal parent As XmlElement, ByVal localname As String) As String
        Dim nodes As XmlNodeList = parent.GetElementsByTagName(localname, "*")
        If nodes.Count = 0 Then Return ""
        Return nodes(0).InnerText.Trim()
    End Function
End Class

Imports System.Globalization
Imports System.IO

''' <summary>
''' Shared helpers: parsing, media type data, event source ids, dates and multicast groups.
''' Event source ids are positive Integers in three disjoint ranges: a device source has bit 30
''' set (server id 13 bits, device id 9 bits, source 8 bits, so the 256 sources of one device are
''' contiguous); a time source has bit 29 as its highest bit (server id 13 bits, time id 16 bits);
''' an external source has bit 28 as its highest bit (group * 100 + element).
''' </summary>
Public NotInheritable Class cCommon
    Private Const DEVICEFLAG As Integer = &H40000000
    Private Const TIMEFLAG As Integer = &H20000000
    Private Const EXTERNALFLAG As Integer = &H10000000
    Private Const EXTERNALELEMENTS As Integer = 100

    Private Sub New()
    End Sub

#Region " Parsing "

    Public Shared Function ParseValue(ByVal text As String, ByRef value As Integer) As Boolean
        Return Integer.TryParse(text, NumberStyles.Integer, CultureInfo.InvariantCulture, value)
    End Function

    Public Shared Function ParseValue(ByVal text As String, ByRef value As Short) As Boolean
        Return Short.TryParse(text, NumberStyles.Integer, CultureInfo.InvariantCulture, value)
    End Function

    ''' <summary>
    ''' Splits "host:port". Returns the port, or 0 when there is none; host always gets the host
    ''' part ("[v6]:port" keeps its brackets).
    ''' </summary>
    Public Shared Function GetNetworkPort(ByVal address As String, ByRef host As String) As Integer
        Dim port As Integer
        If address Is Nothing Then address = ""
        host = address
        Dim index As Integer = address.LastIndexOf(":"c)
        If index < 0 Then Return 0
        ' A bare IPv6 address holds several colons and no port.
        If address.IndexOf(":"c) <> index AndAlso Not address.Substring(0, index).EndsWith("]") Then Return 0
        If Not Integer.TryParse(address.Substring(index + 1), NumberStyles.None, CultureInfo.InvariantCulture, port) Then Return 0
        host = address.Substring(0, index)
        Return port
    End Function

    Public Shared Function IsHex(ByVal text As String) As Boolean
        If String.IsNullOrEmpty(text) Then Return False
        For Each c As Char In text
            If Not Uri.IsHexDigit(c) Then Return False
        Next
        Return True
    End Function

    ''' <summary>The byte written by the two hex digits at index.</summary>
    Public Shared Function FromHex(ByVal text As String, ByVal index As Integer) As Byte
        Return Byte.Parse(text.Substring(index, 2), NumberStyles.AllowHexSpecifier, CultureInfo.InvariantCulture)
    End Function

    ''' <summary>The value of the line "key=value" of an ini text, or "" when the key is absent.</summary>
    Public Shared Function ConfigExtract(ByVal data As String, ByVal key As String) As String
        If data Is Nothing Then Return ""
        For Each line As String In data.Split(New Char() {ChrW(13), ChrW(10)}, StringSplitOptions.RemoveEmptyEntries)
            Dim index As Integer = line.IndexOf("="c)
            If index > 0 AndAlso String.Equals(line.Substring(0, index).Trim(), key, StringComparison.OrdinalIgnoreCase) Then
                Return line.Substring(index + 1).Trim()
            End If
        Next
        Return ""
    End Function

#End Region

#Region " Media "

    ''' <summary>
    ''' Writes the short media type record of a video stream: Int32 type, width and height in host
    ''' byte order. Returns its size (12).
    ''' </summary>
    Public Shared Function CreateShortMediaTypeData(ByRef data As Byte(), ByVal type As VideoTypeEnum, ByVal width As Integer, ByVal height As Integer) As Integer
        data = New Byte(11) {}
        Buffer.BlockCopy(BitConverter.GetBytes(CInt(type)), 0, data, 0, 4)
        Buffer.BlockCopy(BitConverter.GetBytes(width), 0, data, 4, 4)
        Buffer.BlockCopy(BitConverter.GetBytes(height), 0, data, 8, 4)
        Return 12
    End Function

    Public Shared Function IsKeyFrame(ByVal subtype As VideoSubTypeEnum) As Boolean
        Return subtype = VideoSubTypeEnum.JPEG OrElse subtype = VideoSubTypeEnum.MPEG4I OrElse subtype = VideoSubTypeEnum.H264I
    End Function

#End Region

#Region " Event sources "

    Public Shared Function IsEventSourceDevice(ByVal id As Integer) As Boolean
        Return (id And DEVICEFLAG) <> 0 AndAlso id > 0
    End Function

    Public Shared Function IsEventSourceTime(ByVal id As Integer) As Boolean
        Return id > 0 AndAlso (id And (DEVICEFLAG Or TIMEFLAG)) = TIMEFLAG
    End Function

    Public Shared Function IsEventSourceExternal(ByVal id As Integer) As Boolean
        Return id > 0 AndAlso (id And (DEVICEFLAG Or TIMEFLAG Or EXTERNALFLAG)) = EXTERNALFLAG
    End Function

    Public Shared Function GetDeviceEventSource(ByVal serverid As Short, ByVal deviceid As Short, ByVal source As DeviceSource) As Integer
        Return DEVICEFLAG Or ((serverid And &H1FFF) << 17) Or ((deviceid And &H1FF) << 8) Or (source And &HFF)
    End Function

    Public Shared Sub ParseDeviceEventSource(ByVal id As Integer, ByRef serverid As Short, ByRef deviceid As Short, ByRef source As DeviceSource)
        serverid = CShort((id >> 17) And &H1FFF)
        deviceid = CShort((id >> 8) And &H1FF)
        source = CType(id And &HFF, DeviceSource)
    End Sub

    Public Shared Function GetTimeEventSource(ByVal serverid As Short, ByVal timeid As Integer) As Integer
        Return TIMEFLAG Or ((serverid And &H1FFF) << 16) Or (timeid And &HFFFF)
    End Function

    Public Shared Sub ParseTimeEventSource(ByVal id As Integer, ByRef serverid As Short, ByRef timeid As Integer)
        serverid = CShort((id >> 16) And &H1FFF)
        timeid = id And &HFFFF
    End Sub

    Public Shared Function GetExternalEventSource(ByVal groupid As Integer, ByVal elementid As Integer) As Integer
        Return EXTERNALFLAG + groupid * EXTERNALELEMENTS + elementid
    End Function

    Public Shared Sub ParseExternalEventSource(ByVal id As Integer, ByRef groupid As Integer, ByRef elementid As Integer)
        groupid = (id - EXTERNALFLAG) \ EXTERNALELEMENTS
        elementid = (id - EXTERNALFLAG) Mod EXTERNALELEMENTS
    End Sub

#End Region

#Region " Dates and times "

    ''' <summary>The day of value (without its time) as a date literal for a DataTable filter expression.</summary>
    Public Shared Function JETDateSQL(ByVal value As Date) As String
        Return "#" & value.ToString("MM/dd/yyyy", CultureInfo.InvariantCulture) & "#"
    End Function

    ''' <summary>
    ''' Splits a UTC file time into its UTC day (yyyyMMdd as a number), hour, minute and second.
    ''' </summary>
    Public Shared Sub ConvertTimestamp(ByVal timestamp As Long, ByRef day As Integer, ByRef hour As Integer, Optional ByRef minutes As Integer = 0, Optional ByRef seconds As Integer = 0)
        ConvertLocalDate(Date.FromFileTimeUtc(timestamp), day, hour, minutes, seconds)
    End Sub

    ''' <summary>The same split, of a date as it is given (day as yyyyMMdd).</summary>
    Public Shared Sub ConvertLocalDate(ByVal value As Date, ByRef day As Integer, ByRef hour As Integer, ByRef minutes As Integer, ByRef seconds As Integer)
        day = value.Year * 10000 + value.Month * 100 + value.Day
        hour = value.Hour
        minutes = value.Minute
        seconds = value.Second
    End Sub

#End Region

#Region " Other "

    ''' <summary>
    ''' The number of device licences that the devices of the dataset take: one per distinct
    ''' address and port, as a device add on an address and port already present is not counted.
    ''' </summary>
    Public Shared Function GetLicensedNumber(ByVal dataset As cServerDataSet) As Integer
        Dim used As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For i As Integer = 0 To dataset.DEVICES.Count - 1
            used.Add(dataset.DEVICES(i).address & ChrW(0) & dataset.DEVICES(i).port.ToString(CultureInfo.InvariantCulture))
        Next
        Return used.Count
    End Function

    ''' <summary>
    ''' The multicast groups of a device's three streams: 239.(server).(device high).(device low),
    ''' the stream told apart by the port offset.
    ''' </summary>
    Public Shared Function GetMulticastAddressesIPv4(ByVal serverid As Short, ByVal deviceid As Short) As String()
        Dim group As String = "239." & (serverid And &HFF).ToString(CultureInfo.InvariantCulture) & "." & ((deviceid >> 8) And &HFF).ToString(CultureInfo.InvariantCulture) & "." & (deviceid And &HFF).ToString(CultureInfo.InvariantCulture)
        Return New String() {group, group, group}
    End Function

    ''' <summary>A port offset unique per device (1..1000) and stream (0..2).</summary>
    Public Shared Function GetMulticastPortOffset(ByVal deviceid As Short, ByVal stream As Integer) As Integer
        Return ((deviceid - 1) Mod 1000) * 3 + stream
    End Function

    ''' <summary>Appends a time-stamped line; failures are ignored.</summary>
    Public Shared Sub LogToFile(ByVal path As String, ByVal text As String)
        Try
            File.AppendAllText(path, Date.Now.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) & " " & text & Environment.NewLine)
        Catch ex As Exception
        End Try
    End Sub

#End Region
End Class

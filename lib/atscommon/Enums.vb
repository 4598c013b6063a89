' Enumerations and delegates shared by the parts of the server.

''' <summary>
''' Metadata text handed from a parser (context, device) to its consumer.
''' </summary>
Public Delegate Sub MetaDataCallback(ByVal context As Short, ByVal deviceid As Short, ByVal data As String)

''' <summary>
''' Event sources of one device (0..255). Motion and ping are raised and scheduled under the same
''' number. Direction up to Virtualline - 1 are the server-side video analytics, the last of them
''' the server motion (Event_motion_2). 7..11 are the licence plate sources, Lineinputnumbers up to
''' Regionofinterest the camera's own analytics (the tags its I/O parser reports), 32..39 the
''' inputs, 51..100 the device's own event engine (DEVICEEVENTSOURCES id = source - 50) and 110
''' the manual recording.
''' </summary>
Public Enum DeviceSource As Integer
    Motion = 1
    Motion1 = 1
    Ping = 2
    Event_ping = 2
    Direction = 3
    Event_motion_2 = 4
    Virtualline = 5
    Lineinputnumbersrecognition = 7
    Xmllineinputnumbersrecognition = 11
    Lineinputnumbers = 20
    Regionofinterest = 31
    Input1 = 32
    Input8 = 39
    intrusion = 51
    tripwire = 52
    fence = 53
    unattended = 54
    removedobject = 55
    stoppedvehicle = 56
    loitering = 57
    camerashift = 58
    camerafailure = 59
    tracking = 60
    badlight = 61
    Encoder_MotionDetected = 110
End Enum

Public Enum MediaTypeEnum As Short
    VIDEO = 0
    AUDIO = 1
End Enum

''' <summary>
''' Video subtypes: 1 JPEG; 11-13 MPEG-4 I, P, B; 21-25 H.264 I (IDR), parameter sets, P, B and
''' other slices. Keyframes are 1, 11 and 21.
''' </summary>
Public Enum VideoSubTypeEnum As Short
    JPEG = 1
    MPEG4I = 11
    MPEG4P = 12
    MPEG4B = 13
    H264I = 21
    H264PARAMETERS = 22
    H264P = 23
    H264B = 24
    H264OTHER = 25
End Enum

Public Enum AudioSubTypeEnum As Short
    Undefined = 0
    m_d_S_PCMAXLAW = 1
    m_d_S_PCMULAW = 2
    m_d_S_L16PCM = 3
    m_d_S_PCMAAC_8000 = 4
    m_d_S_PCMAAC_12000 = 5
    m_d_S_PCMAAC_16000 = 6
    m_d_S_PCMAAC_24000 = 7
    m_d_S_PCMAAC_32000 = 8
    m_d_S_PCMAAC_12000_1408 = 9
    m_d_S_PCMAAC_16000_1408 = 10
    m_d_S_PCMAAC_24000_1408 = 11
    m_d_S_PCMAAC_32000_1408 = 12
    m_d_S_PCMAAC_48000_1408 = 13
    m_d_S_PCMAAC_64000_1408 = 14
    m_d_S_PCMAAC_16000_1288 = 15
    m_d_S_PCMAAC_24000_1288 = 16
    m_d_S_PCMAAC_32000_1288 = 17
    m_d_S_PCMAAC_48000_1288 = 18
    m_d_S_PCMAAC_64000_1288 = 19
    m_d_S_PCMAAC_128000_1288 = 20
    Pcma = 21
    Pcmu = 22
    G711_64k_PCM = 23
    G726_ADPCM = 24
End Enum

Public Enum VideoTypeEnum As Integer
    jpeg = 1
    mpeg4 = 2
    h264 = 3
End Enum

Public Enum Motiondetection As Integer
    None = 0
End Enum

Public Enum MotionStatus As Integer
    MotionOFF = 0
    MotionON = 1
End Enum

Public Enum InputStatus As Integer
    InputOFF = 0
    InputON = 1
End Enum

Public Enum PingStatus As Integer
    PingOFF = 0
    PingON = 1
End Enum

''' <summary>Kind of a command connection (atscomm.cCommander).</summary>
Public Enum ConnectionType As Integer
    Administrator = 0
    Client = 1
End Enum

''' <summary>Group of a connection accepted by the master listener.</summary>
Public Enum eConnectionGroup As Integer
    Client = 1
    CustomClient = 2
    Matrix = 3
    MediaSender = 4
    CustomSender = 5
    MediaUpload = 6
    Proxy = 7
End Enum

Public Enum secureprotocoltype As Integer
    DISABLED = 0
End Enum

''' <summary>Scope of a state broadcast; Apply (0) means all devices.</summary>
Public Enum cMode As Short
    Apply = 0
End Enum

''' <summary>Low 16 bits of a media load request.</summary>
Public Enum mediaoptimizelow As Integer
    SAMPLE = 0
    ONLYKEYFRAME = 1
    ATOMOPTIMIZED = 2
End Enum

''' <summary>High 16 bits of a media load request.</summary>
Public Enum mediaoptimizehigh As Integer
    NONE = 0
    ONLYAUDIO = 1
End Enum

Public Enum mediatimelapse As Integer
    INPUT_NONE = 0
    INPUT_1MIN = 1
    INPUT_15MIN = 2
    INPUT_60MIN = 3
    INPUT_6H = 4
    INPUT_24H = 5
End Enum

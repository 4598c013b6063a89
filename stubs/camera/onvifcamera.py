#!/usr/bin/python3
"""Stand-in for an ONVIF network camera (a device outside the program).

Answers on 127.0.0.1:--port, over SOAP 1.2 (document/literal), the operations that the program's
ONVIF proxies send: the device service (/onvif/device_service: device information, capabilities,
clock, users, relay outputs), the media service (/onvif/media_service: profiles, the
configuration lists, add/remove, video encoder options, stream URI), the PTZ service
(/onvif/ptz_service: the ver10 PTZ of ONVIF 1.01 devices or the ver20 one of 1.02 devices, by
--version) and the event service (/onvif/event_service, pull point at /onvif/subscription).
Requests need a WS-Security UsernameToken (PasswordDigest, or PasswordText unless --auth digest)
of a known user; GetSystemDateAndTime is open, as the standard wants. Without --user the device
has no users, so everything is open until CreateUsers makes one. Profiles, configurations,
presets, relay states and the clock are kept in memory; the machine's clock is never touched.
The stream URI points at the RTSP stand-in (rtspcamera.py on --rtsp-port: /h264, /mjpeg).
A pull point is named by the SubscriptionId reference parameter (sent back as a SOAP header);
PullMessages waits at most --pull-wait seconds for a message, and each pull keeps it alive.
WS-Discovery: Probe messages sent to 127.0.0.1:--discovery-port (unicast UDP) get a ProbeMatch
with this device's address and scopes; when another process holds that port, this one goes on
without it. Requests and what they change are printed on stdout and appended to --log.

Control (no authentication), on the same port:
  /control                           state as text (clock, relays, presets, profiles,
                                     subscriptions, and each recorded action in order)
  /control?input=N&state=0|1         digital input N changes: tns1:Device/Trigger/DigitalInput
  /control?motion=0|1                motion starts or stops: tns1:VideoSource/MotionAlarm
Events go to the pull-point subscriptions open at that moment.
"""
import argparse, base64, calendar, hashlib, io, re, socket, threading, time, uuid
import xml.etree.ElementTree as ET
from http.server import BaseHTTPRequestHandler, ThreadingHTTPServer
from urllib.parse import urlsplit, parse_qs, quote
from xml.sax.saxutils import escape

SOAP = 'http://www.w3.org/2003/05/soap-envelope'
TT = 'http://www.onvif.org/ver10/schema'
DEVICE, MEDIA = 'http://www.onvif.org/ver10/device/wsdl', 'http://www.onvif.org/ver10/media/wsdl'
PTZ = {'1.01': 'http://www.onvif.org/ver10/ptz/wsdl', '1.02': 'http://www.onvif.org/ver20/ptz/wsdl'}
EVENTS, WSNT = 'http://www.onvif.org/ver10/events/wsdl', 'http://docs.oasis-open.org/wsn/b-2'
WSA = 'http://www.w3.org/2005/08/addressing'
SUBID = 'urn:onvifcamera:subscription'
XMLNS = ('xmlns:s="%s" xmlns:tt="%s" xmlns:wsnt="%s" xmlns:wstop="http://docs.oasis-open.org/wsn/t-1" '
         'xmlns:wsa="%s" xmlns:tns1="http://www.onvif.org/ver10/topics" xmlns:ter="http://www.onvif.org/ver10/error" '
         'xmlns:xs="http://www.w3.org/2001/XMLSchema"' % (SOAP, TT, WSNT, WSA))
ENVELOPE = '<?xml version="1.0" encoding="UTF-8"?><s:Envelope %s><s:Body>%s</s:Body></s:Envelope>'
FAULT = ('<s:Fault><s:Code><s:Value>s:{code}</s:Value>{subcodes}</s:Code>'
         '<s:Reason><s:Text xml:lang="en">{reason}</s:Text></s:Reason></s:Fault>')
SPACE = 'http://www.onvif.org/ver10/tptz/'
VELOCITY, ZOOMVELOCITY = SPACE + 'PanTiltSpaces/VelocityGenericSpace', SPACE + 'ZoomSpaces/VelocityGenericSpace'
SPEED, ZOOMSPEED = SPACE + 'PanTiltSpaces/GenericSpeedSpace', SPACE + 'ZoomSpaces/ZoomGenericSpeedSpace'
RANGE = '<tt:{0}><tt:Min>{1}</tt:Min><tt:Max>{2}</tt:Max></tt:{0}>'
SPACES = ''.join('<tt:%s><tt:URI>%s</tt:URI>%s</tt:%s>' % (n, uri, r, n) for n, uri, r in (
    ('ContinuousPanTiltVelocitySpace', VELOCITY, RANGE.format('XRange', -1, 1) + RANGE.format('YRange', -1, 1)),
    ('ContinuousZoomVelocitySpace', ZOOMVELOCITY, RANGE.format('XRange', -1, 1)),
    ('PanTiltSpeedSpace', SPEED, RANGE.format('XRange', 0, 1)),
    ('ZoomSpeedSpace', ZOOMSPEED, RANGE.format('XRange', 0, 1))))
PTZTIMEOUT = (1, 120)
MULTICAST = ('<tt:Multicast><tt:Address><tt:Type>IPv4</tt:Type><tt:IPv4Address>0.0.0.0</tt:IPv4Address></tt:Address>'
             '<tt:Port>0</tt:Port><tt:TTL>1</tt:TTL><tt:AutoStart>false</tt:AutoStart></tt:Multicast>')
# Configurations of each kind, in the order a profile holds them, with the fixed ones' bodies.
KINDS = ('VideoSource', 'AudioSource', 'VideoEncoder', 'AudioEncoder', 'VideoAnalytics', 'PTZ')
BODIES = {
    'VideoSource': '<tt:SourceToken>VideoSource_1</tt:SourceToken><tt:Bounds x="0" y="0" width="320" height="240"/>',
    'AudioSource': '<tt:SourceToken>AudioSource_1</tt:SourceToken>',
    'AudioEncoder': '<tt:Encoding>G711</tt:Encoding><tt:Bitrate>64</tt:Bitrate><tt:SampleRate>8</tt:SampleRate>%s'
                    '<tt:SessionTimeout>PT60S</tt:SessionTimeout>' % MULTICAST,
    'VideoAnalytics': '<tt:AnalyticsEngineConfiguration><tt:AnalyticsModule Name="MotionDetector" Type="tt:CellMotionEngine">'
                      '<tt:Parameters><tt:SimpleItem Name="Sensitivity" Value="50"/></tt:Parameters></tt:AnalyticsModule>'
                      '</tt:AnalyticsEngineConfiguration><tt:RuleEngineConfiguration/>',
    'PTZ': '<tt:NodeToken>PTZNode_1</tt:NodeToken><tt:DefaultContinuousPanTiltVelocitySpace>%s</tt:DefaultContinuousPanTiltVelocitySpace>'
           '<tt:DefaultContinuousZoomVelocitySpace>%s</tt:DefaultContinuousZoomVelocitySpace><tt:DefaultPTZSpeed>'
           '<tt:PanTilt x="0.5" y="0.5" space="%s"/><tt:Zoom x="0.5" space="%s"/></tt:DefaultPTZSpeed>'
           '<tt:DefaultPTZTimeout>PT5S</tt:DefaultPTZTimeout>' % (VELOCITY, ZOOMVELOCITY, SPEED, ZOOMSPEED),
}
ENCODER = ('<tt:Encoding>{Encoding}</tt:Encoding><tt:Resolution><tt:Width>{Width}</tt:Width><tt:Height>{Height}</tt:Height>'
           '</tt:Resolution><tt:Quality>{Quality}</tt:Quality><tt:RateControl><tt:FrameRateLimit>{FrameRateLimit}'
           '</tt:FrameRateLimit><tt:EncodingInterval>{EncodingInterval}</tt:EncodingInterval><tt:BitrateLimit>{BitrateLimit}'
           '</tt:BitrateLimit></tt:RateControl>{h264}' + MULTICAST + '<tt:SessionTimeout>PT60S</tt:SessionTimeout>')
RESOLUTIONS = ((320, 240), (640, 480))
OPTIONS = ('<Options>' + RANGE.format('QualityRange', 1, 100) + '<tt:JPEG>{res}' + RANGE.format('FrameRateRange', 1, 30)
           + RANGE.format('EncodingIntervalRange', 1, 1) + '</tt:JPEG><tt:H264>{res}' + RANGE.format('GovLengthRange', 1, 60)
           + RANGE.format('FrameRateRange', 1, 30) + RANGE.format('EncodingIntervalRange', 1, 1)
           + '<tt:H264ProfilesSupported>Baseline</tt:H264ProfilesSupported><tt:H264ProfilesSupported>Main'
           '</tt:H264ProfilesSupported></tt:H264></Options>').format(res=''.join(
               '<tt:ResolutionsAvailable><tt:Width>%d</tt:Width><tt:Height>%d</tt:Height></tt:ResolutionsAvailable>' % r
               for r in RESOLUTIONS))
# Event topics: (path, source item, data item); the topic set and the messages are made from them.
TOPICS = {'input': ('Device/Trigger/DigitalInput', 'InputToken', 'LogicalState'),
          'motion': ('VideoSource/MotionAlarm', 'Source', 'State')}
DESCRIPTION = ('<tt:MessageDescription IsProperty="true"><tt:Source><tt:SimpleItemDescription Name="{0}" '
               'Type="tt:ReferenceToken"/></tt:Source><tt:Data><tt:SimpleItemDescription Name="{1}" Type="xs:boolean"/>'
               '</tt:Data></tt:MessageDescription>')
NOTIFICATION = ('<wsnt:NotificationMessage><wsnt:Topic Dialect="http://www.onvif.org/ver10/tev/topicExpression/ConcreteSet">'
                'tns1:{topic}</wsnt:Topic><wsnt:Message><tt:Message UtcTime="{time}" PropertyOperation="Changed">'
                '<tt:Source><tt:SimpleItem Name="{sname}" Value="{svalue}"/></tt:Source><tt:Data><tt:SimpleItem '
                'Name="{dname}" Value="{dvalue}"/></tt:Data></tt:Message></wsnt:Message></wsnt:NotificationMessage>')
PROBEMATCH = ('<?xml version="1.0" encoding="UTF-8"?><s:Envelope xmlns:s="%s" xmlns:a="http://schemas.xmlsoap.org/ws/2004/08/addressing" '
              'xmlns:d="http://schemas.xmlsoap.org/ws/2005/04/discovery" xmlns:dn="http://www.onvif.org/ver10/network/wsdl">'
              '<s:Header><a:MessageID>urn:uuid:{id}</a:MessageID><a:RelatesTo>{relates}</a:RelatesTo>'
              '<a:To>http://schemas.xmlsoap.org/ws/2004/08/addressing/role/anonymous</a:To>'
              '<a:Action>http://schemas.xmlsoap.org/ws/2005/04/discovery/ProbeMatches</a:Action></s:Header><s:Body>'
              '<d:ProbeMatches><d:ProbeMatch><a:EndpointReference><a:Address>urn:uuid:{device}</a:Address></a:EndpointReference>'
              '<d:Types>dn:NetworkVideoTransmitter</d:Types><d:Scopes>{scopes}</d:Scopes><d:XAddrs>{xaddr}</d:XAddrs>'
              '<d:MetadataVersion>1</d:MetadataVersion></d:ProbeMatch></d:ProbeMatches></s:Body></s:Envelope>' % SOAP)


class Fault(Exception):
    def __init__(self, reason, *subcodes, code='Sender'):
        super().__init__(reason)
        self.code, self.subcodes = code, subcodes

    def xml(self):
        subcodes = ''.join('<s:Subcode><s:Value>ter:%s</s:Value>' % c for c in self.subcodes) + '</s:Subcode>' * len(self.subcodes)
        return FAULT.format(code=self.code, subcodes=subcodes, reason=escape(str(self)))


def attr(value):
    return escape(value, {'"': '&quot;'})


def name(e):
    return e.tag.rsplit('}', 1)[-1]


def get(e, *path):
    for n in path:
        e = next((c for c in e if name(c) == n), None) if e is not None else None
    return e


def text(e, *path, default=''):
    e = get(e, *path)
    return default if e is None or e.text is None else e.text.strip()


def seconds(duration, default):
    m = re.fullmatch(r'P(?:(\d+)D)?(?:T(?:(\d+)H)?(?:(\d+)M)?(?:([\d.]+)S)?)?', duration or '')
    if not m or not any(m.groups()):
        return default
    d, h, mi, s = m.groups()
    return int(d or 0) * 86400 + int(h or 0) * 3600 + int(mi or 0) * 60 + float(s or 0)


LOGLOCK = threading.Lock()


class Camera:
    def __init__(self, args):
        self.args, self.lock = args, threading.Condition()
        self.users = {args.user: (args.password, 'Administrator')} if args.user else {}
        self.ptz = PTZ[args.version]
        self.offset, self.clock = 0.0, {'type': 'Manual', 'dst': 'false', 'tz': args.tz}
        self.relays = {'relay%d' % i: 'inactive' for i in range(1, args.outputs + 1)}
        self.configs = {k: {} for k in KINDS}
        for kind in KINDS:
            if kind != 'VideoEncoder':
                self.configs[kind]['%s_1' % kind.lower()] = {'Name': kind + 'Config'}
        for token, encoding in (('videoencoder_1', 'H264'), ('videoencoder_2', 'JPEG')):
            self.configs['VideoEncoder'][token] = dict(Name=encoding + 'Encoder', Encoding=encoding, Width=320, Height=240,
                                                       Quality=50, FrameRateLimit=10, EncodingInterval=1, BitrateLimit=512,
                                                       GovLength=10, H264Profile='Baseline')
        full = {k: '%s_1' % k.lower() for k in KINDS}
        self.profiles = {'profile_1': dict(full, Name='MainStream', fixed='true'),
                         'profile_2': dict({k: None for k in KINDS}, Name='JPEGStream', fixed='true', VideoSource='videosource_1',
                                           VideoEncoder='videoencoder_2', PTZ='ptz_1')}
        self.presets = {}          # profile token -> {preset token: name}
        self.subscriptions = {}    # id -> {'queue': [...], 'end': time, 'life': seconds}
        self.serial = 0
        self.recorded = []
        self.device = uuid.uuid5(uuid.NAMESPACE_URL, 'onvifcamera:%d' % args.port)

    def log(self, line):
        line = time.strftime('%H:%M:%S ') + line
        with LOGLOCK:  # lines from several threads stay whole
            print(line, flush=True)
            if self.args.log:
                with open(self.args.log, 'a') as f:
                    f.write(line + '\n')

    def record(self, line):
        with self.lock:
            self.recorded.append(line)
        self.log('DO ' + line)

    def now(self):
        return time.time() + self.offset

    def stamp(self, t=None):
        return time.strftime('%Y-%m-%dT%H:%M:%SZ', time.gmtime(self.now() if t is None else t))

    def xaddr(self, service):
        return 'http://127.0.0.1:%d/onvif/%s' % (self.args.port, service)

    # ---- authentication ----
    def authenticate(self, header):
        if not self.users:
            return '-'
        token = get(header, 'Security', 'UsernameToken')
        user = text(token, 'Username')
        password, kind = get(token, 'Password'), ''
        if user in self.users and password is not None:
            secret = self.users[user][0]
            kind = password.get('Type', '').rsplit('#', 1)[-1]
            if kind == 'PasswordDigest':
                try:
                    nonce = base64.b64decode(text(token, 'Nonce'), validate=True)
                except ValueError:
                    nonce = None
                digest = hashlib.sha1((nonce or b'') + (text(token, 'Created') + secret).encode()).digest()
                if nonce and base64.b64encode(digest).decode() == (password.text or '').strip():
                    return user
            elif kind in ('PasswordText', '') and self.args.auth == 'both' and (password.text or '') == secret:
                return user
        raise Fault('Sender not authorized (%s %s)' % (user or 'no token', kind), 'NotAuthorized')

    # ---- rendering ----
    def config(self, kind, token, tag):
        c = self.configs[kind][token]
        uses = sum(1 for p in self.profiles.values() if p[kind] == token)
        body = BODIES.get(kind)
        if kind == 'VideoEncoder':
            h264 = ('<tt:H264><tt:GovLength>{GovLength}</tt:GovLength><tt:H264Profile>{H264Profile}</tt:H264Profile>'
                    '</tt:H264>'.format(**c) if c['Encoding'] == 'H264' else '')
            body = ENCODER.format(h264=h264, **c)
        return '<%s token="%s"><tt:Name>%s</tt:Name><tt:UseCount>%d</tt:UseCount>%s</%s>' % (
            tag, token, escape(c['Name']), uses, body, tag)

    def profile(self, token, tag):
        p = self.profiles[token]
        configs = ''.join(self.config(k, p[k], 'tt:%sConfiguration' % k) for k in KINDS if p[k])
        return '<%s token="%s" fixed="%s"><tt:Name>%s</tt:Name>%s</%s>' % (tag, attr(token), p['fixed'], escape(p['Name']), configs, tag)

    def findprofile(self, token, ptz=False):
        if token not in self.profiles:
            raise Fault('No such profile: ' + token, 'InvalidArgVal', 'NoProfile')
        if ptz and not self.profiles[token]['PTZ']:
            raise Fault('Profile has no PTZ configuration', 'InvalidArgVal', 'NoPTZProfile')
        return self.profiles[token]

    # ---- device service ----
    def op_GetDeviceInformation(self, req):
        return ('<Manufacturer>%s</Manufacturer><Model>%s</Model><FirmwareVersion>%s</FirmwareVersion><SerialNumber>%s'
                '</SerialNumber><HardwareId>%s</HardwareId>') % (escape(self.args.manufacturer), escape(self.args.model),
                                                                 self.args.version, self.args.port, self.device.hex[:8])

    def op_GetCapabilities(self, req):
        wanted = [c.text.strip() for c in req if name(c) == 'Category'] or ['All']
        versions = ''.join('<tt:SupportedVersions><tt:Major>1</tt:Major><tt:Minor>%d</tt:Minor></tt:SupportedVersions>' % m
                           for m in range(0, int(self.args.version[-1]) + 1))
        parts = {
            'Device': '<tt:Device><tt:XAddr>%s</tt:XAddr><tt:System><tt:DiscoveryResolve>false</tt:DiscoveryResolve><tt:DiscoveryBye>'
                      'false</tt:DiscoveryBye><tt:RemoteDiscovery>false</tt:RemoteDiscovery><tt:SystemBackup>false</tt:SystemBackup>'
                      '<tt:SystemLogging>false</tt:SystemLogging><tt:FirmwareUpgrade>false</tt:FirmwareUpgrade>%s</tt:System><tt:IO>'
                      '<tt:InputConnectors>%d</tt:InputConnectors><tt:RelayOutputs>%d</tt:RelayOutputs></tt:IO></tt:Device>'
                      % (self.xaddr('device_service'), versions, self.args.inputs, self.args.outputs),
            'Events': '<tt:Events><tt:XAddr>%s</tt:XAddr><tt:WSSubscriptionPolicySupport>false</tt:WSSubscriptionPolicySupport>'
                      '<tt:WSPullPointSupport>true</tt:WSPullPointSupport><tt:WSPausableSubscriptionManagerInterfaceSupport>false'
                      '</tt:WSPausableSubscriptionManagerInterfaceSupport></tt:Events>' % self.xaddr('event_service'),
            'Media': '<tt:Media><tt:XAddr>%s</tt:XAddr><tt:StreamingCapabilities><tt:RTPMulticast>false</tt:RTPMulticast>'
                     '<tt:RTP_TCP>true</tt:RTP_TCP><tt:RTP_RTSP_TCP>true</tt:RTP_RTSP_TCP></tt:StreamingCapabilities></tt:Media>'
                     % self.xaddr('media_service'),
            'PTZ': '<tt:PTZ><tt:XAddr>%s</tt:XAddr></tt:PTZ>' % self.xaddr('ptz_service')}
        body = ''.join(v for k, v in parts.items() if k in wanted or 'All' in wanted)
        if not body:
            raise Fault('No such capability', 'ActionNotSupported', 'NoSuchService', code='Receiver')
        return '<Capabilities>%s</Capabilities>' % body

    def op_GetSystemDateAndTime(self, req):
        utc = self.now()
        m = re.match(r'[A-Za-z]+([+-]?)(\d+)(?::(\d+))?', self.clock['tz'])  # POSIX TZ: the standard offset, west positive
        local = utc - ((int(m.group(2)) * 3600 + int(m.group(3) or 0) * 60) * (-1 if m.group(1) == '-' else 1) if m else 0)
        when = lambda t: ('<tt:Time><tt:Hour>%d</tt:Hour><tt:Minute>%d</tt:Minute><tt:Second>%d</tt:Second></tt:Time><tt:Date>'
                          '<tt:Year>%d</tt:Year><tt:Month>%d</tt:Month><tt:Day>%d</tt:Day></tt:Date>') % (
            t.tm_hour, t.tm_min, t.tm_sec, t.tm_year, t.tm_mon, t.tm_mday)
        return ('<SystemDateAndTime><tt:DateTimeType>{type}</tt:DateTimeType><tt:DaylightSavings>{dst}</tt:DaylightSavings>'
                '<tt:TimeZone><tt:TZ>{tz}</tt:TZ></tt:TimeZone><tt:UTCDateTime>{utc}</tt:UTCDateTime><tt:LocalDateTime>{local}'
                '</tt:LocalDateTime></SystemDateAndTime>').format(utc=when(time.gmtime(utc)), local=when(time.gmtime(local)),
                                                                   **{k: escape(v) for k, v in self.clock.items()})

    def op_SetSystemDateAndTime(self, req):
        kind, dst, tz = text(req, 'DateTimeType'), text(req, 'DaylightSavings'), text(req, 'TimeZone', 'TZ', default=None)
        if kind not in ('Manual', 'NTP'):
            raise Fault('Bad DateTimeType', 'InvalidArgVal', 'InvalidDateTime')
        utc = get(req, 'UTCDateTime')
        if kind == 'Manual':
            try:
                t = [int(text(utc, *p)) for p in (('Date', 'Year'), ('Date', 'Month'), ('Date', 'Day'), ('Time', 'Hour'),
                                                   ('Time', 'Minute'), ('Time', 'Second'))]
                time.strptime('%04d-%02d-%02d %02d:%02d:%02d' % tuple(t), '%Y-%m-%d %H:%M:%S')  # a date that exists
                self.offset = calendar.timegm(tuple(t)) - time.time()
            except ValueError:
                raise Fault('Bad UTCDateTime', 'InvalidArgVal', 'InvalidDateTime')
        self.clock.update(type=kind, dst=dst or 'false', tz=self.clock['tz'] if tz is None else tz)
        self.record('clock {type} dst={dst} tz={tz} utc='.format(**self.clock) + (self.stamp() if kind == 'Manual' else '-'))
        return ''

    def op_CreateUsers(self, req, user):
        if self.users and self.users[user][1] != 'Administrator':
            raise Fault('Not an administrator', 'NotAuthorized')
        new = [(text(u, 'Username'), text(u, 'Password'), text(u, 'UserLevel')) for u in req if name(u) == 'User']
        for n, p, level in new:
            if n in self.users or not n:
                raise Fault('Username exists: ' + n, 'OperationProhibited', 'UsernameClash')
        for n, p, level in new:
            self.users[n] = (p, level)
            self.record('user %s %s' % (n, level))
        return ''

    def op_GetRelayOutputs(self, req):
        return ''.join('<RelayOutputs token="%s"><tt:Properties><tt:Mode>Bistable</tt:Mode><tt:DelayTime>PT1S</tt:DelayTime>'
                       '<tt:IdleState>closed</tt:IdleState></tt:Properties></RelayOutputs>' % t for t in self.relays)

    def op_SetRelayOutputState(self, req):
        token, state = text(req, 'RelayOutputToken'), text(req, 'LogicalState')
        if token not in self.relays:
            raise Fault('No such relay output: ' + token, 'InvalidArgVal', 'RelayToken')
        if state not in ('active', 'inactive'):
            raise Fault('Bad LogicalState', 'InvalidArgVal', 'ModeError')
        self.relays[token] = state
        self.record('relay %s %s' % (token, state))
        return ''

    # ---- media service ----
    def op_GetProfiles(self, req):
        return ''.join(self.profile(t, 'Profiles') for t in self.profiles)

    def op_GetProfile(self, req):
        token = text(req, 'ProfileToken')
        self.findprofile(token)
        return self.profile(token, 'Profile')

    def op_CreateProfile(self, req):
        pname, token = text(req, 'Name'), text(req, 'Token')
        if not pname:
            raise Fault('Profile name missing', 'InvalidArgVal', 'ConfigModify')
        token = token or 'profile_%s' % uuid.uuid4().hex[:8]
        if token in self.profiles:
            raise Fault('Profile exists: ' + token, 'InvalidArgVal', 'ProfileExists')
        if len(self.profiles) >= 8:
            raise Fault('Too many profiles', 'Action', 'MaxNVTProfiles', code='Receiver')
        self.profiles[token] = dict({k: None for k in KINDS}, Name=pname, fixed='false')
        self.record('createprofile %s %s' % (token, pname))
        return self.profile(token, 'Profile')

    def op_DeleteProfile(self, req):
        token = text(req, 'ProfileToken')
        if self.findprofile(token)['fixed'] == 'true':
            raise Fault('Fixed profile', 'Action', 'DeletionOfFixedProfile')
        del self.profiles[token]
        self.presets.pop(token, None)
        self.record('deleteprofile %s' % token)
        return ''

    def configurations(self, kind, req):
        """Get<Kind>Configurations, or GetCompatible<Kind>Configurations of a profile."""
        if get(req, 'ProfileToken') is not None:
            self.findprofile(text(req, 'ProfileToken'))
        return ''.join(self.config(kind, t, 'Configurations') for t in self.configs[kind])

    def change(self, kind, add, req):
        """Add<Kind>Configuration or Remove<Kind>Configuration."""
        token, ctoken = text(req, 'ProfileToken'), text(req, 'ConfigurationToken')
        p = self.findprofile(token)
        if add and ctoken not in self.configs[kind]:
            raise Fault('No such configuration: ' + ctoken, 'InvalidArgVal', 'NoConfig')
        p[kind] = ctoken if add else None
        self.record('%s%sconfiguration %s%s' % ('add' if add else 'remove', kind.lower(), token, ' ' + ctoken if add else ''))
        return ''

    def op_GetVideoEncoderConfigurationOptions(self, req):
        if text(req, 'ConfigurationToken') and text(req, 'ConfigurationToken') not in self.configs['VideoEncoder']:
            raise Fault('No such configuration', 'InvalidArgVal', 'NoConfig')
        if text(req, 'ProfileToken'):
            self.findprofile(text(req, 'ProfileToken'))
        return OPTIONS

    def op_SetVideoEncoderConfiguration(self, req):
        c = get(req, 'Configuration')
        token = c.get('token', '') if c is not None else ''
        if token not in self.configs['VideoEncoder']:
            raise Fault('No such configuration: ' + token, 'InvalidArgVal', 'NoConfig')
        try:
            new = dict(Name=text(c, 'Name'), Encoding=text(c, 'Encoding'), Width=int(text(c, 'Resolution', 'Width')),
                       Height=int(text(c, 'Resolution', 'Height')), Quality=float(text(c, 'Quality')),
                       FrameRateLimit=int(text(c, 'RateControl', 'FrameRateLimit', default='10')),
                       EncodingInterval=int(text(c, 'RateControl', 'EncodingInterval', default='1')),
                       BitrateLimit=int(text(c, 'RateControl', 'BitrateLimit', default='512')),
                       GovLength=int(text(c, 'H264', 'GovLength', default='10')),
                       H264Profile=text(c, 'H264', 'H264Profile', default='Baseline'))
            assert new['Encoding'] in ('JPEG', 'H264') and (new['Width'], new['Height']) in RESOLUTIONS
            assert 1 <= new['Quality'] <= 100 and 1 <= new['FrameRateLimit'] <= 30 and new['EncodingInterval'] == 1
            assert 1 <= new['GovLength'] <= 60 and new['H264Profile'] in ('Baseline', 'Main')
        except (ValueError, AssertionError):
            raise Fault('Configuration not supported', 'InvalidArgVal', 'ConfigModify')
        self.configs['VideoEncoder'][token] = new
        self.record('setvideoencoderconfiguration %s %s %dx%d quality=%g fps=%d' % (
            token, new['Encoding'], new['Width'], new['Height'], new['Quality'], new['FrameRateLimit']))
        return ''

    def op_GetStreamUri(self, req):
        p = self.findprofile(text(req, 'ProfileToken'))
        if text(req, 'StreamSetup', 'Stream') != 'RTP-Unicast':
            raise Fault('Only RTP-Unicast', 'InvalidArgVal', 'InvalidStreamSetup')
        if not p['VideoEncoder']:
            raise Fault('Profile has no video encoder', 'Action', 'IncompleteConfiguration', code='Receiver')
        path = 'h264' if self.configs['VideoEncoder'][p['VideoEncoder']]['Encoding'] == 'H264' else 'mjpeg'
        return ('<MediaUri><tt:Uri>rtsp://127.0.0.1:%d/%s</tt:Uri><tt:InvalidAfterConnect>false</tt:InvalidAfterConnect>'
                '<tt:InvalidAfterReboot>false</tt:InvalidAfterReboot><tt:Timeout>PT60S</tt:Timeout></MediaUri>') % (
            self.args.rtsp_port, path)

    # ---- PTZ service ----
    def speed(self, e, spaces, low):
        """Checks a PTZSpeed: its space (when given) and the range of each value."""
        values = []
        for part, space in zip(('PanTilt', 'Zoom'), spaces):
            v = get(e, part)
            if v is None:
                values.append('-')
                continue
            if v.get('space', space) != space:
                raise Fault('Space not supported: ' + v.get('space'), 'InvalidArgVal', 'SpaceNotSupported')
            xy = [float(v.get(a, '0')) for a in (('x', 'y') if part == 'PanTilt' else ('x',))]
            if any(not low <= f <= 1 for f in xy):
                raise Fault('Speed out of range', 'InvalidArgVal', 'InvalidVelocity' if low else 'InvalidSpeed')
            values.append(','.join('%g' % f for f in xy))
        return 'pantilt=%s zoom=%s' % tuple(values)

    def op_ContinuousMove(self, req):
        token = text(req, 'ProfileToken')
        self.findprofile(token, True)
        timeout = text(req, 'Timeout')
        if timeout and not PTZTIMEOUT[0] <= seconds(timeout, 0) <= PTZTIMEOUT[1]:
            raise Fault('Timeout out of range', 'InvalidArgVal', 'TimeoutNotSupported')
        speed = self.speed(get(req, 'Velocity'), (VELOCITY, ZOOMVELOCITY), -1)
        self.record('move %s %s timeout=%s' % (token, speed, timeout or '-'))
        return ''

    def op_GetPresets(self, req):
        token = text(req, 'ProfileToken')
        self.findprofile(token, True)
        return ''.join('<Preset token="%s"><tt:Name>%s</tt:Name></Preset>' % (attr(t), escape(n))
                       for t, n in self.presets.get(token, {}).items())

    def op_SetPreset(self, req):
        token, pname, ptoken = text(req, 'ProfileToken'), text(req, 'PresetName'), text(req, 'PresetToken')
        self.findprofile(token, True)
        presets = self.presets.setdefault(token, {})
        if ptoken and ptoken not in presets:
            raise Fault('No such preset: ' + ptoken, 'InvalidArgVal', 'NoToken')
        if not ptoken and pname in presets.values():
            raise Fault('Preset name exists: ' + pname, 'InvalidArgVal', 'PresetExist')
        if not ptoken:
            self.serial += 1
            ptoken = 'preset_%d' % self.serial
        presets[ptoken] = pname or presets.get(ptoken) or ptoken
        self.record('setpreset %s %s name=%s' % (token, ptoken, presets[ptoken]))
        return '<PresetToken>%s</PresetToken>' % escape(ptoken)

    def preset(self, req):
        token, ptoken = text(req, 'ProfileToken'), text(req, 'PresetToken')
        self.findprofile(token, True)
        if ptoken not in self.presets.get(token, {}):
            raise Fault('No such preset: ' + ptoken, 'InvalidArgVal', 'NoToken')
        return token, ptoken

    def op_GotoPreset(self, req):
        token, ptoken = self.preset(req)
        speed = self.speed(get(req, 'Speed'), (SPEED, ZOOMSPEED), 0)
        self.record('gotopreset %s %s name=%s %s' % (token, ptoken, self.presets[token][ptoken], speed))
        return ''

    def op_RemovePreset(self, req):
        token, ptoken = self.preset(req)
        self.record('removepreset %s %s name=%s' % (token, ptoken, self.presets[token].pop(ptoken)))
        return ''

    def op_GetConfigurationOptions(self, req):
        if text(req, 'ConfigurationToken') not in self.configs['PTZ']:
            raise Fault('No such configuration', 'InvalidArgVal', 'NoConfig')
        return '<PTZConfigurationOptions><tt:Spaces>%s</tt:Spaces>%s</PTZConfigurationOptions>' % (
            SPACES, RANGE.format('PTZTimeout', 'PT%dS' % PTZTIMEOUT[0], 'PT%dS' % PTZTIMEOUT[1]))

    def op_GetConfigurations(self, req):
        return ''.join(self.config('PTZ', t, 'PTZConfiguration') for t in self.configs['PTZ'])

    # ---- event service ----
    def op_GetEventProperties(self, req):
        tree = {}
        for path, source, data in TOPICS.values():
            *branches, leaf = path.split('/')
            node = tree
            for b in branches:
                node = node.setdefault(b, {})
            node[leaf] = DESCRIPTION.format(source, data)
        topics = lambda node: ''.join('<tns1:%s>%s</tns1:%s>' % (k, topics(v), k) if isinstance(v, dict) else
                                      '<tns1:%s wstop:topic="true">%s</tns1:%s>' % (k, v, k) for k, v in node.items())
        return ('<TopicNamespaceLocation>http://www.onvif.org/onvif/ver10/topics/topicns.xml</TopicNamespaceLocation>'
                '<wsnt:FixedTopicSet>true</wsnt:FixedTopicSet><wstop:TopicSet>%s</wstop:TopicSet>'
                '<wsnt:TopicExpressionDialect>http://www.onvif.org/ver10/tev/topicExpression/ConcreteSet</wsnt:TopicExpressionDialect>'
                '<MessageContentFilterDialect>http://www.onvif.org/ver10/tev/messageContentFilter/ItemFilter</MessageContentFilterDialect>'
                '<MessageContentSchemaLocation>http://www.onvif.org/onvif/ver10/schema/onvif.xsd</MessageContentSchemaLocation>'
                % topics(tree))

    def op_CreatePullPointSubscription(self, req):
        life = seconds(text(req, 'InitialTerminationTime'), 60)
        with self.lock:
            self.serial += 1
            sid = str(self.serial)
            self.subscriptions[sid] = {'queue': [], 'end': time.time() + life, 'life': life}
        self.record('subscribe %s' % sid)
        return ('<SubscriptionReference><wsa:Address>%s</wsa:Address><wsa:ReferenceParameters><sub:SubscriptionId xmlns:sub="%s">%s'
                '</sub:SubscriptionId></wsa:ReferenceParameters></SubscriptionReference><wsnt:CurrentTime>%s</wsnt:CurrentTime>'
                '<wsnt:TerminationTime>%s</wsnt:TerminationTime>') % (
            self.xaddr('subscription'), SUBID, sid, self.stamp(), self.stamp(self.now() + life))

    def live(self):
        """The subscriptions whose termination time has not passed (the others are dropped)."""
        for k in [k for k, s in self.subscriptions.items() if s['end'] < time.time()]:
            del self.subscriptions[k]
        return self.subscriptions

    def subscription(self, header):
        """The subscription that the reference parameter in the SOAP header names, if it is still alive."""
        sid = text(get(header, 'SubscriptionId'))
        with self.lock:
            if sid not in self.live():
                raise Fault('No such subscription: ' + (sid or 'none'), 'ResourceUnknownFault', code='Receiver')
            return sid, self.subscriptions[sid]

    def op_PullMessages(self, req, header):
        sid, sub = self.subscription(header)
        limit = max(1, int(text(req, 'MessageLimit', default='1')))
        wait = min(seconds(text(req, 'Timeout'), 10), self.args.pull_wait)
        with self.lock:
            self.lock.wait_for(lambda: sub['queue'], wait)
            messages, sub['queue'] = sub['queue'][:limit], sub['queue'][limit:]
            sub['end'] = time.time() + sub['life']  # each pull keeps the pull point alive
        for m in messages:
            self.log('PULL %s %s' % (sid, re.search(r'tns1:[^<]*', m).group()))
        return '<CurrentTime>%s</CurrentTime><TerminationTime>%s</TerminationTime>%s' % (
            self.stamp(), self.stamp(sub['end'] + self.offset), ''.join(messages))

    def op_Unsubscribe(self, req, header):
        sid, sub = self.subscription(header)
        with self.lock:
            self.subscriptions.pop(sid, None)
        self.record('unsubscribe %s' % sid)
        return ''

    def notify(self, kind, source, state):
        path, sname, dname = TOPICS[kind]
        message = NOTIFICATION.format(topic=path, time=self.stamp(), sname=sname, svalue=attr(source), dname=dname,
                                      dvalue='true' if state else 'false')
        with self.lock:
            for sub in self.live().values():
                sub['queue'].append(message)
            self.lock.notify_all()
            count = len(self.subscriptions)
        self.log('EVENT %s %s %s -> %d subscription(s)' % (path, source, state, count))

    # ---- dispatch ----
    def soap(self, path, data):
        """Answers one request: (HTTP status, response envelope)."""
        services = {'/onvif/device_service': (DEVICE,), '/onvif/media_service': (MEDIA,), '/onvif/ptz_service': (self.ptz,),
                    '/onvif/event_service': (EVENTS,), '/onvif/subscription': (EVENTS, WSNT)}
        op, user = '?', '?'
        try:
            try:
                envelope = ET.fromstring(data)
                header, req = get(envelope, 'Header'), get(envelope, 'Body')[0]
            except (ET.ParseError, IndexError, TypeError):
                raise Fault('Not a SOAP 1.2 message', 'WellFormed')
            ns, op = req.tag[1:].split('}') if req.tag.startswith('{') else ('', req.tag)
            if ns not in services.get(path, ()):
                raise Fault('%s {%s} not served at %s' % (op, ns, path), 'ActionNotSupported', code='Receiver')
            user = '-' if op == 'GetSystemDateAndTime' else self.authenticate(header)
            # Media's configuration lists (Get..., GetCompatible...: not for PTZ) and Add/Remove..., by kind
            m = re.fullmatch(r'(GetCompatible|Get|Add|Remove)(\w+?)(Configurations|Configuration)', op) if ns == MEDIA else None
            listing = m and m.group(1).startswith('Get')
            try:
                if m and m.group(2) in KINDS and listing == (m.group(3) == 'Configurations') and not (listing and m.group(2) == 'PTZ'):
                    with self.lock:
                        inner = self.configurations(m.group(2), req) if listing else self.change(m.group(2), m.group(1) == 'Add', req)
                elif op in ('PullMessages', 'Unsubscribe'):
                    inner = getattr(self, 'op_' + op)(req, header)  # these wait or lock for themselves
                elif hasattr(self, 'op_' + op):
                    with self.lock:
                        inner = getattr(self, 'op_' + op)(*((req, user) if op == 'CreateUsers' else (req,)))
                else:
                    raise Fault('Operation not supported: ' + op, 'ActionNotSupported', code='Receiver')
            except ValueError as e:
                raise Fault('Bad value: %s' % e, 'InvalidArgVal')
            self.log('SOAP %s %s user=%s ok' % (path, op, user))
            return 200, ENVELOPE % (XMLNS, '<%sResponse xmlns="%s">%s</%sResponse>' % (op, ns, inner, op))
        except Fault as f:
            self.log('SOAP %s %s user=%s fault %s: %s' % (path, op, user, '/'.join(f.subcodes), f))
            return 400 if f.code == 'Sender' else 500, ENVELOPE % (XMLNS, f.xml())

    def control(self, q):
        if 'input' in q:
            self.notify('input', q['input'], q.get('state', '1') == '1')
        if 'motion' in q:
            self.notify('motion', 'VideoSource_1', q['motion'] == '1')
        with self.lock:
            lines = ['model=%s' % self.args.model, 'version=%s' % self.args.version, 'users=%s' % ','.join(self.users),
                     'clock=%s dst=%s tz=%s utc=%s' % (self.clock['type'], self.clock['dst'], self.clock['tz'], self.stamp()),
                     'relays=%s' % ' '.join('%s:%s' % kv for kv in self.relays.items()),
                     'subscriptions=%s' % ' '.join('%s:%d' % (k, len(s['queue'])) for k, s in self.live().items())]
            lines += ['profile %s name=%s %s' % (t, p['Name'], ' '.join('%s=%s' % (k, p[k]) for k in KINDS if p[k]))
                      for t, p in self.profiles.items()]
            lines += ['preset %s %s name=%s' % (t, pt, n) for t, ps in self.presets.items() for pt, n in ps.items()]
            lines += ['recorded %s' % r for r in self.recorded]
        return '\r\n'.join(lines) + '\r\n'

    def discovery(self):
        """WS-Discovery: answers each Probe (for NetworkVideoTransmitter or any type) with a ProbeMatch."""
        sock = socket.socket(socket.AF_INET, socket.SOCK_DGRAM)
        try:
            sock.bind(('127.0.0.1', self.args.discovery_port))
        except OSError as e:
            self.log('DISCOVERY not answering on 127.0.0.1:%d (%s)' % (self.args.discovery_port, e))
            return
        scopes = ['onvif://www.onvif.org/type/video_encoder', 'onvif://www.onvif.org/type/ptz',
                  'onvif://www.onvif.org/hardware/' + quote(self.args.model, safe=''),
                  'onvif://www.onvif.org/name/' + quote(self.args.name or self.args.model, safe=''),
                  'onvif://www.onvif.org/location/127.0.0.1']
        while True:
            data, sender = sock.recvfrom(65536)
            try:
                nsmap, parser = {}, ET.iterparse(io.BytesIO(data), ('start-ns', 'end'))
                for event, item in parser:
                    if event == 'start-ns':
                        nsmap.setdefault(*item)
                root = parser.root
                probe = get(root, 'Body', 'Probe')
            except ET.ParseError:
                continue
            if probe is None:
                continue
            types = [t.split(':')[-1] + '@' + nsmap.get(t.split(':')[0] if ':' in t else '', '') for t in text(probe, 'Types').split()]
            wanted = text(probe, 'Scopes').split()
            matches = all(t in ('NetworkVideoTransmitter@http://www.onvif.org/ver10/network/wsdl',
                                'Device@http://www.onvif.org/ver10/device/wsdl') for t in types) and \
                all(any(s == w or s.startswith(w.rstrip('/') + '/') for s in scopes) for w in wanted)
            self.log('PROBE from %s:%d types=%s scopes=%s -> %s' % (sender + (types, wanted, 'match' if matches else 'no match')))
            if matches:
                reply = PROBEMATCH.format(id=uuid.uuid4(), relates=escape(text(root, 'Header', 'MessageID')), device=self.device,
                                          scopes=' '.join(scopes), xaddr=self.xaddr('device_service'))
                sock.sendto(reply.encode(), sender)


class Handler(BaseHTTPRequestHandler):
    protocol_version = 'HTTP/1.0'

    def log_message(self, *args):
        pass

    def reply(self, status, body, ctype):
        body = body.encode()
        self.send_response(status)
        self.send_header('Content-Type', ctype)
        self.send_header('Content-Length', str(len(body)))
        self.send_header('Connection', 'close')
        self.end_headers()
        self.wfile.write(body)

    def do_GET(self):
        url = urlsplit(self.path)
        if url.path != '/control':
            self.server.camera.log('HTTP %s %s -> 404' % (self.command, self.path))
            return self.reply(404, 'not found\r\n', 'text/plain')
        q = {k: v[0] for k, v in parse_qs(url.query, keep_blank_values=True).items()}
        self.reply(200, self.server.camera.control(q), 'text/plain')

    def do_POST(self):
        data = self.rfile.read(int(self.headers.get('Content-Length', 0)))
        status, body = self.server.camera.soap(urlsplit(self.path).path, data)
        self.reply(status, body, 'application/soap+xml; charset=utf-8')


def main():
    p = argparse.ArgumentParser(description='ONVIF camera stand-in (127.0.0.1 only)')
    p.add_argument('--port', type=int, default=8000)
    p.add_argument('--user', default='', help='the first user (an administrator); none: open until CreateUsers')
    p.add_argument('--password', default='')
    p.add_argument('--auth', choices=('both', 'digest'), default='both', help='digest: refuse PasswordText tokens')
    p.add_argument('--version', choices=sorted(PTZ), default='1.02',
                   help='ONVIF version: 1.01 serves the ver10 PTZ service, 1.02 the ver20 one')
    p.add_argument('--model', default='ONVIF-Camera')
    p.add_argument('--manufacturer', default='Stand-in')
    p.add_argument('--name', help='name scope in WS-Discovery (default: the model)')
    p.add_argument('--inputs', type=int, default=2)
    p.add_argument('--outputs', type=int, default=2)
    p.add_argument('--tz', default='UTC0', help='POSIX TZ string the clock reports')
    p.add_argument('--rtsp-port', type=int, default=554, help='port of rtspcamera.py that stream URIs point at')
    p.add_argument('--discovery-port', type=int, default=3702, help='UDP port for WS-Discovery probes; 0: none')
    p.add_argument('--pull-wait', type=float, default=5, help='longest a PullMessages waits for a message (s)')
    p.add_argument('--log', help='file the requests and what they change are appended to')
    args = p.parse_args()
    camera = Camera(args)
    server = ThreadingHTTPServer(('127.0.0.1', args.port), Handler)
    server.daemon_threads, server.camera = True, camera
    if args.discovery_port:
        threading.Thread(target=camera.discovery, daemon=True).start()
    camera.log('UP onvif %s port %d' % (args.version, args.port))
    try:
        server.serve_forever()
    except KeyboardInterrupt:
        pass


if __name__ == '__main__':
    main()

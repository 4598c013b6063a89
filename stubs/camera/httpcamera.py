#!/usr/bin/python3
"""Stand-in for an HTTP network camera (a device outside the program), one brand per process.

Serves on 127.0.0.1 the pages the service's HTTP camera parsers, PTZ drivers and device detector
ask for (--brand axis|iqeye|ioimage|sanyo|panasonic|panasonic2|own): MJPEG streams cut from the
JPEG files in media/, audio streams (a 440 Hz tone: G.711 made here, G.726 and AAC from media/),
input status, output switching, motion data, event notifications, PTZ commands, talk-back POSTs
and the detection probe of its brand. HTTP Basic or Digest when --user/--password are given.

Everything it is asked to do (outputs, PTZ, talk-back, every request) is printed on stdout and
appended to --log. Talk-back audio is appended to --talkback as it arrives.

Control (no authentication), on the same port:
  /control                           state as text
  /control?input=N&state=0|1         set a digital input
  /control?motion=0|1                motion seen or not (motion streams, JPEG comments, polls)
  /control?event=NAME[&channel=N]    send an event notification (ioimage)
  /control?down=SECONDS              close every connection and refuse new ones for SECONDS
--down-after S --down-for D does the same once, S seconds after the start.
With --rtsp PORT, RTSP-over-HTTP tunnel requests (they carry x-sessioncookie) are relayed to the
RTSP stand-in (rtspcamera.py) on PORT, as a camera serves both on its HTTP port.
Axis edge storage, with --replay PORT: the SD card holds one recording, from the camera's start to
now (/axis-cgi/record/list.cgi), replayed over RTSP on PORT (554 for the service) at
/axis-media/media.amp?recordingid=ID&pull=0|1 with "Range: clock=START-[STOP]": RTP/JPEG
(RFC 2435) interleaved on the RTSP connection, the frames of media/replay*.jpg (standard Huffman
tables, which RTP/JPEG leaves out) at --replay-fps, stamped from START; pull sends them as fast as
it can up to STOP, else in real time until the connection closes. No authentication on PORT.
"""
import argparse, base64, datetime, hashlib, math, os, queue, random, re, secrets, socket, struct, threading, time
from http.server import BaseHTTPRequestHandler
from urllib.parse import urlsplit, parse_qs

MEDIA = os.path.join(os.path.dirname(os.path.abspath(__file__)), 'media')
MODELS = {'axis': 'M3004', 'iqeye': 'IQeye511', 'ioimage': 'ioimage A1', 'sanyo': 'VCC-HD3400',
          'panasonic': 'BB-HCM331', 'panasonic2': 'BB-HCM735', 'own': 'MJPEG-1'}


def ulaw(sample):
    sign = 0x80 if sample < 0 else 0
    sample = min(abs(sample), 32635) + 0x84
    exponent = max(sample.bit_length() - 8, 0)
    return ~(sign | (exponent << 4) | ((sample >> (exponent + 3)) & 0x0F)) & 0xFF


TONE = bytes(ulaw(int(8000 * math.sin(2 * math.pi * 440 * i / 8000))) for i in range(8000))


def aac_frames(data):
    """Raw AAC frames of an ADTS file."""
    frames, i = [], 0
    while i + 7 <= len(data):
        length = ((data[i + 3] & 3) << 11) | (data[i + 4] << 3) | (data[i + 5] >> 5)
        header = 7 if data[i + 1] & 1 else 9
        frames.append(data[i + header:i + length])
        i += length
    return frames


class Camera:
    def __init__(self, args):
        self.args, self.lock = args, threading.Lock()
        self.model = args.model or MODELS[args.brand]
        self.inputs, self.outputs, self.motion = [0] * 9, [0] * 9, 0
        self.frames = [open(os.path.join(MEDIA, 'frame%d.jpg' % i), 'rb').read() for i in (1, 2, 3)]
        self.g726 = open(os.path.join(MEDIA, 'tone.g726'), 'rb').read()
        self.aac = aac_frames(open(os.path.join(MEDIA, 'tone.aac'), 'rb').read())
        self.nonce, self.uids, self.cookies = secrets.token_hex(16), set(), set()
        self.connections, self.eventqueues, self.up = set(), [], threading.Event()
        self.up.set()
        self.started = time.time()

    def log(self, line):
        line = time.strftime('%H:%M:%S ') + line
        with self.lock:
            print(line, flush=True)
            if self.args.log:
                with open(self.args.log, 'a') as f:
                    f.write(line + '\n')

    def down(self, seconds):
        self.log('DOWN %d' % seconds)
        self.up.clear()
        with self.lock:
            for c in list(self.connections):
                try:
                    c.shutdown(socket.SHUT_RDWR)
                except OSError:
                    pass
        threading.Timer(seconds, self.up.set).start()

    def serve(self):
        while True:
            self.up.wait()
            listener = socket.socket()
            listener.setsockopt(socket.SOL_SOCKET, socket.SO_REUSEADDR, 1)
            listener.bind(('127.0.0.1', self.args.port))
            listener.listen(64)
            listener.settimeout(0.2)
            self.log('UP %s port %d' % (self.args.brand, self.args.port))
            while self.up.is_set():
                try:
                    conn, address = listener.accept()
                except socket.timeout:
                    continue
                threading.Thread(target=self.connection, args=(conn, address), daemon=True).start()
            listener.close()

    def connection(self, conn, address):
        with self.lock:
            self.connections.add(conn)
        try:
            Handler(conn, address, self)
        except OSError:
            pass
        finally:
            with self.lock:
                self.connections.discard(conn)
            conn.close()


class Handler(BaseHTTPRequestHandler):
    protocol_version = 'HTTP/1.0'

    def log_message(self, *args):
        pass

    def do_GET(self):
        cam = self.server
        url = urlsplit(self.path)
        self.query = {k: v[0] for k, v in parse_qs(url.query, keep_blank_values=True).items()}
        cam.log('REQ %s %s' % (self.command, self.path))
        if url.path == '/control':
            return self.control()
        if 'x-sessioncookie' in self.headers and cam.args.rtsp:
            return self.tunnel()
        if not self.authorized():
            return
        for pattern, action in TABLES[cam.args.brand]:
            if re.fullmatch(pattern, url.path):
                return action(self)
        self.reply(b'not found\r\n', status=404)

    do_POST = do_GET

    def authorized(self):
        cam = self.server
        user, password = cam.args.user, cam.args.password
        if cam.args.brand == 'own' or not user and not password:
            return True  # the own type checks the password's hash in the URL instead
        given = self.headers.get('Authorization', '')
        if cam.args.auth == 'basic' and given.startswith('Basic '):
            if base64.b64decode(given[6:]) == ('%s:%s' % (user, password)).encode():
                return True
        if cam.args.auth == 'digest' and given.startswith('Digest '):
            p = {k: a or b for k, a, b in re.findall(r'(\w+)=(?:"([^"]*)"|([^,\s]*))', given)}
            md5 = lambda s: hashlib.md5(s.encode()).hexdigest()
            ha1 = md5('%s:%s:%s' % (user, 'camera', password))
            ha2 = md5('%s:%s' % (self.command, p.get('uri', '')))
            if p.get('qop'):
                expected = md5(':'.join((ha1, p.get('nonce', ''), p.get('nc', ''), p.get('cnonce', ''), p['qop'], ha2)))
            else:
                expected = md5('%s:%s:%s' % (ha1, p.get('nonce', ''), ha2))
            if p.get('username') == user and p.get('nonce') == cam.nonce and p.get('response') == expected:
                return True
        if cam.args.auth == 'basic':
            challenge = 'Basic realm="camera"'
        else:
            challenge = 'Digest realm="camera", nonce="%s", qop="auth", algorithm=MD5' % cam.nonce
        self.reply(b'unauthorized\r\n', status=401, headers={'WWW-Authenticate': challenge})
        return False

    def reply(self, body, ctype='text/plain', status=200, headers=None):
        if isinstance(body, str):
            body = body.encode()
        self.send_response(status)
        self.send_header('Content-Type', ctype)
        for k, v in (headers or {}).items():
            self.send_header(k, v)
        self.send_header('Content-Length', str(len(body)))
        self.send_header('Connection', 'close')
        self.end_headers()
        self.wfile.write(body)

    def stream(self, ctype, parts):
        """Sends (bytes, seconds to wait) from parts until the client or the camera goes away."""
        self.send_response(200)
        self.send_header('Content-Type', ctype)
        self.send_header('Cache-Control', 'no-cache')
        self.send_header('Connection', 'close')
        self.end_headers()
        for data, wait in parts:
            if not self.server.up.is_set():
                return
            self.wfile.write(data)
            time.sleep(wait)

    # ---- control ----
    def control(self):
        cam, q = self.server, self.query
        if 'input' in q:
            cam.inputs[int(q['input'])] = int(q.get('state', '1'))
            cam.log('INPUT %s %s' % (q['input'], q.get('state', '1')))
        if 'motion' in q:
            cam.motion = int(q['motion'])
            cam.log('MOTION %d' % cam.motion)
        if 'event' in q:
            with cam.lock:
                for eq in cam.eventqueues:
                    eq.put((q['event'], q.get('channel', '1')))
            cam.log('EVENT %s %s' % (q['event'], q.get('channel', '1')))
        self.reply('brand=%s\r\nmodel=%s\r\ninputs=%s\r\noutputs=%s\r\nmotion=%d\r\n' % (
            cam.args.brand, cam.model, cam.inputs[1:], cam.outputs[1:], cam.motion))
        if 'down' in q:
            cam.down(int(q['down']))

    def tunnel(self):
        """RTSP over HTTP (GET/POST with x-sessioncookie): relayed as it is to the RTSP stand-in."""
        upstream = socket.create_connection(('127.0.0.1', self.server.args.rtsp))
        head = self.requestline + '\r\n' + ''.join('%s: %s\r\n' % kv for kv in self.headers.items()) + '\r\n'
        upstream.sendall(head.encode('latin-1'))

        def pump(read, write):
            try:
                while True:
                    data = read(65536)
                    if not data:
                        break
                    write(data)
            except OSError:
                pass
            for sock in (upstream, self.connection):
                try:
                    sock.shutdown(socket.SHUT_RDWR)
                except OSError:
                    pass
        threading.Thread(target=pump, args=(self.rfile.read1, upstream.sendall), daemon=True).start()
        pump(upstream.recv, self.wfile.write)
        upstream.close()

    # ---- helpers ----
    def output(self, number, state, extra=''):
        self.server.outputs[number] = state
        self.server.log('OUTPUT %d %d%s' % (number, state, extra))
        self.reply('OK\r\n')

    def ptz(self):
        self.server.log('PTZ %s' % self.path)
        self.reply('OK\r\n')

    def rate(self, value, default=5.0):
        try:
            return min(max(float(value), 0.1), 30.0)
        except (TypeError, ValueError):
            return default

    def jpegs(self, fps):
        i = 0
        while True:
            yield self.server.frames[i % 3], 1.0 / fps
            i += 1

    def mjpeg(self, head, tail, fps, comment=False):
        def parts():
            for jpeg, wait in self.jpegs(fps):
                if comment:
                    # Panasonic: a COM segment with one motion record (type 0x10), text at +20.
                    record = struct.pack('>HH4xH10x4s', 0x10, 24, 4, bytes([self.server.motion, 0, 0, 0]))
                    jpeg = jpeg[:2] + b'\xff\xfe' + struct.pack('>H', 2 + len(record)) + record + jpeg[2:]
                yield (head % len(jpeg)).encode() + jpeg + tail, wait
        self.stream('multipart/x-mixed-replace; boundary=' + head.split('\r\n')[0][2:], parts())

    def tone(self, size, codec):
        """Audio chunks of size bytes, G.711 mu-law (8000 B/s) or G.726-32 (4000 B/s)."""
        source, rate = (TONE, 8000) if codec == 'g711' else (self.server.g726, 4000)
        i = 0
        while True:
            yield (source[i:] + source)[:size], size / rate
            i = (i + size) % len(source)

    def cookie(self):
        m = re.search(r'NOBSESS=([^;]+)', self.headers.get('Cookie', ''))
        if m and m.group(1) in self.server.cookies:
            return True
        self.reply(b'no session\r\n', status=403)
        return False

    def uid(self):
        if self.query.get('UID') in self.server.uids:
            return True
        self.reply(b'bad UID\r\n', status=403)
        return False

    def talkback(self):
        cam, total = self.server, 0
        cam.log('TALKBACK start %s' % self.headers.get('Content-Type', ''))
        out = open(cam.args.talkback, 'ab') if cam.args.talkback else None
        length = self.headers.get('Content-Length')
        chunked = 'chunked' in self.headers.get('Transfer-Encoding', '').lower()
        left = int(length) if length and not chunked else -1
        try:
            while left != 0:
                if chunked:
                    size = int(self.rfile.readline().split(b';')[0], 16)
                    data = self.rfile.read(size) if size else b''
                    self.rfile.readline()
                    if not size:
                        break
                else:
                    data = self.rfile.read1(4096 if left < 0 else min(left, 4096))
                    if not data:
                        break
                    left -= len(data) if left > 0 else 0
                total += len(data)
                if out:
                    out.write(data)
                    out.flush()
        finally:
            if out:
                out.close()
            cam.log('TALKBACK %d bytes' % total)
        self.reply('OK\r\n')

    # ---- Axis ----
    def axis_probe(self):
        if self.path.startswith('/axis-cgi/admin/'):
            return self.reply('root.BRAND.PRODNBR=%s\r\n' % self.server.model)
        if self.query.get('group') == 'root.Brand.ProdNbr':
            return self.reply('root.Brand.ProdNbr=%s\r\n' % self.server.model)
        self.reply('# Error: unknown group\r\n')

    def axis_video(self):
        fps = self.rate(self.query.get('fps'))
        self.mjpeg('--myboundary\r\nContent-Type: image/jpeg\r\nContent-Length: %d\r\n\r\n', b'\r\n', fps)

    def axis_audio(self):
        codec = self.server.args.audio
        if codec == 'aac':
            def parts():
                while True:
                    for frame in self.server.aac:
                        yield b'\x00\x10' + struct.pack('>H', len(frame) << 3) + frame, 0.128
            return self.stream('audio/mpeg4-generic;config=1588;sizeLength=13;bitrate=8000', parts())
        self.stream('audio/basic' if codec == 'g711' else 'audio/G726-32', self.tone(400, codec))

    def axis_input(self):
        inputs = [int(i) for i in self.query.get('check', '1').split(',') if i.isdigit()]
        self.reply(''.join('input%d=%d\n' % (i, self.server.inputs[i]) for i in inputs))

    def axis_output(self):
        m = re.match(r'(\d+):([/\\])(\d*)', self.query.get('action', ''))
        if not m:
            return self.reply('# Error\r\n', status=400)
        self.output(int(m.group(1)), 1 if m.group(2) == '/' else 0,
                    ' pulse=%s' % m.group(3) if m.group(3) else '')

    def axis_motion(self):
        def parts():
            while True:
                level = 80 if self.server.motion else 5
                yield ('--axismdb\r\nContent-Type: text/plain\r\n\r\ngroup=X;level=%d;threshold=50;time=%d\n'
                       % (level, int(time.time()))).encode(), 0.5
        self.stream('multipart/x-mixed-replace; boundary=axismdb', parts())

    def axis_recordings(self):
        recording = ''
        if self.server.args.replay:
            stamp = lambda t: datetime.datetime.fromtimestamp(t, datetime.timezone.utc).strftime('%Y-%m-%dT%H:%M:%S.%fZ')
            recording = ('<recording diskid="SD_DISK" recordingid="%d" starttime="%s" stoptime="%s" source="1"/>'
                         % (int(self.server.started), stamp(self.server.started), stamp(time.time())))
        count = 1 if recording else 0
        self.reply('<?xml version="1.0"?><root><recordings totalnumberofrecordings="%d" numberofrecordings="%d">%s'
                   '</recordings></root>' % (count, count, recording), 'text/xml')

    # ---- IQeye ----
    def iqeye_video(self):
        snap = self.query.get('snap', 'spush')
        fps = 1.0 / float(snap[5:]) if re.fullmatch(r'spush\d*\.?\d+', snap) and float(snap[5:]) > 0 else 5.0
        if self.query.get('pragma') == 'motion':
            head = '--ImageSeparator\r\nContent-Type: image/jpeg\r\nContent-Length: %d\r\nPragma: trigger={}\r\n\r\n'
            def parts():
                for jpeg, wait in self.jpegs(self.rate(fps)):
                    trigger = 'motion 1' if self.server.motion else 'none'
                    yield (head.format(trigger) % len(jpeg)).encode() + jpeg + b'\r\n', wait
            return self.stream('multipart/x-mixed-replace; boundary=ImageSeparator', parts())
        self.mjpeg('--ImageSeparator\r\nContent-Type: image/jpeg\r\nContent-Length: %d\r\n\r\n', b'\r\n', self.rate(fps))

    def iqeye_oid(self):
        if self.path.startswith('/set.oid'):
            return self.output(1, 1 if self.query.get('OidTR1.3.5.1') == 'CLOSED' else 0)
        if '1.3.15' in self.query:
            return self.reply('<html><body><b>%s</b></body></html>' % ('CLOSED' if self.server.inputs[1] else 'OPEN'), 'text/html')
        if '2.8' in self.query:
            return self.reply('<html><head><title>%s</title></head></html>' % self.server.model, 'text/html')
        self.reply('<html></html>', 'text/html')

    def iqeye_motion(self):
        def parts():
            while True:
                yield b'--iqeyemd\r\nwindow=1;level=%d;threshold=50\r\n' % (80 if self.server.motion else 5), 0.5
        self.stream('multipart/x-mixed-replace; boundary=iqeyemd', parts())

    # ---- ioimage ----
    def ioimage_execute(self):
        q, cam = self.query, self.server
        op = q.get('opname')
        if op == 'get_unit_info':
            return self.reply('box_type: %s\r\nversion: 1.0\r\n' % cam.model)
        if op == 'get_dry_contact_status':
            state = cam.inputs[int(q.get('pin_id', '1'))]
            return self.reply('pin_id: %s\r\nstatus: %s\r\n' % (q.get('pin_id', '1'), 'TTDryContactState_Close' if state else 'TTDryContactState_Open'))
        if op == 'set_relay_status':
            return self.output(int(q.get('pin_id', '1')), 1 if q.get('relay_status') == 'TTRelayState_On' else 0)
        if op == 'get_notifications':
            events = queue.Queue()
            with cam.lock:
                cam.eventqueues.append(events)
            def parts():
                while True:
                    try:
                        name, channel = events.get(timeout=20)
                        yield ('notification start:\r\nnotification: %s\r\nchannel: %s\r\ntime: %d\r\n'
                               'notification end:\r\n' % (name, channel, int(time.time()))).encode(), 0
                    except queue.Empty:
                        yield b'\r\n', 0
            try:
                return self.stream('text/plain', parts())
            finally:
                with cam.lock:
                    cam.eventqueues.remove(events)
        self.reply('error: unknown opname\r\n', status=400)

    # ---- Sanyo ----
    def sanyo_index(self):
        value = secrets.token_hex(8)
        self.server.cookies.add(value)
        self.reply('<html><body>camera</body></html>', 'text/html', headers={'Set-Cookie': 'NOBSESS=%s; path=/' % value})

    def sanyo_status(self):
        self.reply('model_name:%s\r\nversion:1.00\r\n' % self.server.model)

    def sanyo_liveimg(self):
        if not self.cookie():
            return
        q, cam = self.query, self.server
        if q.get('pol') == '1':
            body = bytearray(48)
            body[33] = sum(1 << (i - 1) for i in range(1, 9) if cam.inputs[i])
            if q.get('motion') == '1':
                body += struct.pack('<8I', cam.motion, 0, 0, 0, 0, 0, 0, 0)
            if q.get('face') == '1':
                body += bytes(32)
            if q.get('analytics') == '1':
                body += bytes([cam.motion, 0])
            return self.reply(bytes(body), 'application/octet-stream')
        self.mjpeg('--myboundary\r\nContent-Type: image/jpeg\r\nContent-Length: %d\r\n\r\n', b'\r\n', self.rate(q.get('framerate')))

    def sanyo_audio(self):
        if not self.cookie():
            return
        def parts():
            yield bytes(15) + b'\x08' + bytes(30), 0
            for chunk, wait in self.tone(320, 'g711'):
                yield bytes(18) + struct.pack('>H', len(chunk)) + chunk, wait
        self.stream('application/octet-stream', parts())

    def sanyo_pantilt(self):
        if self.cookie():
            self.ptz()

    def sanyo_opecmd(self):
        if self.query.get('ope') == '53':
            return self.output(int(self.query.get('port', '0')) + 1, int(self.query.get('num', '0')))
        self.ptz()

    # ---- Panasonic ----
    def panasonic_info(self):
        self.reply('CPU=FFFA\r\nNAME=%s\r\nMODEL=11\r\nDATE=2008.09.03\r\n' % self.server.model)

    def panasonic_getuid(self):
        value = secrets.token_hex(6).upper()
        self.server.uids.add(value)
        self.reply('UID=%s\r\n' % value)

    def panasonic_mjpeg(self):
        self.mjpeg('--myboundary\r\nContent-type: image/jpeg\r\nContent-length: %d\r\n\r\n', b'\r\n',
                   self.rate(self.query.get('framerate')), comment=True)

    def panasonic_jpeg(self):
        if self.uid():
            self.mjpeg('--myboundary\r\nContent-length: %d\r\nContent-type:image/jpeg\r\n\r\n', b'\r\n',
                       self.rate(self.query.get('framerate')), comment=True)

    def panasonic_audio(self):
        if not self.uid():
            return
        if self.server.args.brand == 'panasonic2':
            def parts():
                for chunk, wait in self.tone(160, 'g726'):
                    if chunk[0] in (10, 13):
                        chunk = bytes([chunk[0] ^ 1]) + chunk[1:]
                    yield b'--myboundary\r\nContent-length: %d\r\nContent-type: audio/g726\r\n\r\n%s\r\n' % (len(chunk), chunk), wait
        else:
            codec = 'g726' if self.server.args.audio == 'g726' else 'g711'
            ctype = 'audio/g.726-32k' if codec == 'g726' else 'audio/g.711-64k'
            def parts():
                for chunk, wait in self.tone(160 if codec == 'g726' else 320, codec):
                    yield b'--myboundary\r\nContent-Type: %s\r\nContent-Length: %d\r\n\r\n\x00%s\r\n' % (ctype.encode(), len(chunk) + 1, chunk), wait
        self.stream('multipart/x-mixed-replace; boundary=myboundary', parts())

    def panasonic_io(self):
        self.reply(''.join('terminal %d: %s\r\n' % (i, 'low' if self.server.inputs[i] else 'high') for i in (1, 2, 3)))

    def panasonic_output(self):
        self.output(int(self.query.get('almtrmno', '1')), 1 if self.query.get('almtrm') == 'nc' else 0)

    def keepalive(self):
        self.reply('OK\r\n')

    # ---- own MJPEG type ----
    def own_hash(self):
        expected = base64.b64encode(self.server.args.password.encode()).decode() if self.server.args.password else ''
        if self.query.get('hash', '') == expected:
            return True
        self.reply(b'bad hash\r\n', status=401)
        return False

    def own_detect(self):
        if self.own_hash():
            self.reply('devicetype=%s\r\n' % self.server.model)

    def own_stream(self):
        if self.own_hash():
            self.mjpeg('--ateasboundary\r\nContent-Length:%d\r\n', b'', self.rate(self.query.get('fps')))


class Replay:
    """The RTSP replay of the Axis edge recording (see the top), one thread a connection."""

    def __init__(self, cam):
        self.cam = cam
        self.frames = [self.rtpjpeg(open(os.path.join(MEDIA, 'replay%d.jpg' % i), 'rb').read()) for i in (1, 2, 3)]
        self.listener = socket.socket()
        self.listener.setsockopt(socket.SOL_SOCKET, socket.SO_REUSEADDR, 1)
        self.listener.bind(('127.0.0.1', cam.args.replay))
        self.listener.listen(16)
        cam.log('UP replay port %d' % cam.args.replay)
        threading.Thread(target=self.serve, daemon=True).start()

    def serve(self):
        while True:
            threading.Thread(target=self.session, args=(self.listener.accept()[0],), daemon=True).start()

    @staticmethod
    def rtpjpeg(jpeg):
        """What RTP/JPEG carries of a baseline JPEG: type, width / 8, height / 8, the two quantization
        tables (one table serves both when the file has one) and the scan data."""
        i, tables = 2, b''
        while True:
            marker, length = jpeg[i + 1], struct.unpack('>H', jpeg[i + 2:i + 4])[0]
            body = jpeg[i + 4:i + 2 + length]
            if marker == 0xDB:
                tables += body[1:65]
            elif marker == 0xC0:
                height, width = struct.unpack('>HH', body[1:5])
                kind = 1 if body[7] == 0x22 else 0
            elif marker == 0xDA:
                return kind, width // 8, height // 8, (tables * 2)[:128], jpeg[i + 2 + length:-2]
            i += 2 + length

    def session(self, conn):
        reader, session, lock = conn.makefile('rb'), '%08X' % random.getrandbits(32), threading.Lock()
        try:
            while True:
                lines = [reader.readline().decode('latin-1').strip()]
                while lines[-1]:
                    lines.append(reader.readline().decode('latin-1').strip())
                if len(lines) < 2:
                    return
                method, url = lines[0].split()[:2]
                headers = {k.strip().lower(): v.strip() for k, _, v in (l.partition(':') for l in lines[1:-1])}
                self.cam.log('REPLAY %s %s %s' % (method, url, headers.get('range', '')))
                extra, body, play = '', '', None
                if parse_qs(urlsplit(url).query).get('recordingid', [''])[0] != str(int(self.cam.started)):
                    extra = None
                elif method == 'DESCRIBE':
                    body = ('v=0\r\no=- 0 0 IN IP4 127.0.0.1\r\ns=Replay\r\nt=0 0\r\nm=video 0 RTP/AVP 26\r\n'
                            'a=rtpmap:26 JPEG/90000\r\na=control:trackID=1\r\n')
                    extra = 'Content-Base: %s/\r\nContent-Type: application/sdp\r\n' % url
                elif method == 'SETUP':
                    extra = 'Transport: RTP/AVP/TCP;unicast;interleaved=0-1\r\nSession: %s;timeout=60\r\n' % session
                elif method == 'PLAY':
                    clock = re.findall(r'(\d{8}T\d{6})', headers.get('range', ''))
                    times = [datetime.datetime.strptime(c, '%Y%m%dT%H%M%S').replace(tzinfo=datetime.timezone.utc).timestamp() for c in clock]
                    play = (times + [self.cam.started])[0], (times[1:] + [time.time()])[0], re.search(r'pull=(1|true)', url, re.I) is not None
                    extra = 'Session: %s\r\nRange: %s\r\n' % (session, headers.get('range', 'npt=0-'))
                cseq = headers.get('cseq', '0')
                with lock:  # the replies and the frames of play share the connection
                    if extra is None:
                        conn.sendall(('RTSP/1.0 404 Not Found\r\nCSeq: %s\r\n\r\n' % cseq).encode())
                    else:
                        conn.sendall(('RTSP/1.0 200 OK\r\nCSeq: %s\r\n%sContent-Length: %d\r\n\r\n%s' % (cseq, extra, len(body), body)).encode())
                if play:
                    threading.Thread(target=self.play, args=(conn, lock) + play, daemon=True).start()
                if method == 'TEARDOWN':
                    return
        except (OSError, ValueError):
            pass
        finally:
            conn.close()

    def play(self, conn, lock, start, stop, pull):
        """Frames stamped start, start + 1/fps, ... up to stop (without pull: as time goes on); then
        the connection idles until it is closed."""
        fps, base, sequence, n = self.cam.args.replay_fps, random.getrandbits(31) | 1, random.getrandbits(16), 0
        self.cam.log('REPLAY frames from %.1f to %.1f%s' % (start, stop, ' pull' if pull else ''))
        try:
            while start + n / fps <= (stop if pull else time.time()):
                kind, width, height, tables, scan = self.frames[n % 3]
                stamp = (base + n * 90000 // fps) & 0xFFFFFFFF
                for offset in range(0, len(scan), 1400):
                    header = struct.pack('>I', offset) + bytes((kind, 255, width, height))
                    if offset == 0:
                        header += struct.pack('>BBH', 0, 0, len(tables)) + tables
                    marker = 0x80 if offset + 1400 >= len(scan) else 0
                    packet = struct.pack('>BBHII', 0x80, marker | 26, sequence, stamp, 0x4A504547) + header + scan[offset:offset + 1400]
                    with lock:
                        conn.sendall(b'$\x00' + struct.pack('>H', len(packet)) + packet)
                    sequence = (sequence + 1) & 0xFFFF
                n += 1
                time.sleep(0.01 if pull else 1.0 / fps)
        except OSError:
            pass


H = Handler
PANASONIC = [
    (r'/cgi-bin/getinfo', H.panasonic_info), (r'/cgi-bin/getuid', H.panasonic_getuid),
    (r'/cgi-bin/mjpeg', H.panasonic_mjpeg), (r'/cgi-bin/jpeg', H.panasonic_jpeg),
    (r'/cgi-bin/audio', H.panasonic_audio), (r'/cgi-bin/keep_alive', H.keepalive),
    (r'/cgi-bin/get_io', H.panasonic_io), (r'/cgi-bin/pioctrl', H.panasonic_output),
    (r'/cgi-bin/(directctrl|camposiset|camctrl)', H.ptz)]
TABLES = {
    'axis': [
        (r'/axis-cgi/view/param\.cgi|/axis-cgi/admin/getparam\.cgi', H.axis_probe),
        (r'/mjpg(/\d+)?/video\.mjpg|/axis-cgi/mjpg/video\.cgi', H.axis_video),
        (r'/axis-cgi/audio/receive\.cgi', H.axis_audio), (r'/axis-cgi/audio/transmit\.cgi', H.talkback),
        (r'/axis-cgi/io/input\.cgi', H.axis_input), (r'/axis-cgi/io/output\.cgi', H.axis_output),
        (r'/axis-cgi/motion/motiondata\.cgi', H.axis_motion),
        (r'/axis-cgi/com/ptz\.cgi|/axis-cgi/com/ptzconfig\.cgi|/axis-cgi/operator/param\.cgi', H.ptz),
        (r'/axis-cgi/record/list\.cgi', H.axis_recordings)],
    'iqeye': [(r'/now\.jpg', H.iqeye_video), (r'/get\.oid|/set\.oid', H.iqeye_oid),
              (r'/now\.motiondata', H.iqeye_motion)],
    'ioimage': [(r'/execute\.cgi', H.ioimage_execute)],
    'sanyo': [(r'/index\.html', H.sanyo_index), (r'/cgi-bin/cam_set\.cgi', H.sanyo_status),
              (r'/liveimg\.cgi', H.sanyo_liveimg), (r'/cgi-bin/get_audio\.cgi', H.sanyo_audio),
              (r'/cgi-bin/put_audio\.cgi', H.talkback), (r'/cgi-bin/opecmd\.cgi', H.sanyo_opecmd),
              (r'/cgi-bin/pan_tilt\.cgi', H.sanyo_pantilt)],
    'panasonic': PANASONIC,
    'panasonic2': PANASONIC,
    'own': [(r'/ateasdetect', H.own_detect), (r'/ateasstream', H.own_stream)],
}


def main():
    p = argparse.ArgumentParser(description='HTTP camera stand-in (127.0.0.1 only)')
    p.add_argument('--brand', required=True, choices=sorted(TABLES))
    p.add_argument('--port', type=int, default=8080)
    p.add_argument('--user', default='')
    p.add_argument('--password', default='')
    p.add_argument('--auth', choices=('basic', 'digest'), default='basic')
    p.add_argument('--model', help='name the detection probe answers (default per brand)')
    p.add_argument('--audio', choices=('g711', 'g726', 'aac'), default='g711', help='axis: all three; panasonic: g711/g726')
    p.add_argument('--log', help='file the requests, outputs, PTZ commands and talk-back are appended to')
    p.add_argument('--talkback', help='file the talk-back audio is appended to')
    p.add_argument('--rtsp', type=int, default=0, help='port of rtspcamera.py that RTSP-over-HTTP tunnel requests go to')
    p.add_argument('--replay', type=int, default=0, help='axis: port of the edge recording\'s RTSP replay (554 for the service)')
    p.add_argument('--replay-fps', type=int, default=5)
    p.add_argument('--down-after', type=float, default=0)
    p.add_argument('--down-for', type=int, default=10)
    args = p.parse_args()
    cam = Camera(args)
    if args.replay and args.brand == 'axis':
        Replay(cam)
    if args.down_after > 0:
        threading.Timer(args.down_after, cam.down, (args.down_for,)).start()
    try:
        cam.serve()
    except KeyboardInterrupt:
        pass


if __name__ == '__main__':
    main()

#!/usr/bin/python3
"""Stand-in for the RTSP side of network cameras (devices outside the program).

GStreamer's RTSP server (Debian: python3-gst-1.0, gir1.2-gst-rtsp-server-1.0,
gstreamer1.0-plugins-base/-good/-ugly) on 127.0.0.1:--port, answering the stream paths the
service composes per brand: Axis /axis-media/media.amp?videocodec=h264..., IQeye /now.mp4 and
/rtsp/now.mp4, ioImage /ioImage[/S]/N, Sanyo /VideoInput/N/h264/S and /VideoInput/N/jpeg/S (MJPEG),
Panasonic [/Src]/MediaInput/h264[/stream_2][/ch_N], the bare address (other brands), plus /h264
and /mjpeg. The query does not change the stream but stays part of its path, so a client must PLAY
the URL it described (as the service does; clients that PLAY the Content-Base instead, such as
ffmpeg's, get 460 on URLs with a query). Video is a test pattern (H.264 or JPEG), with an audio
track (PCMU or PCMA). RTP goes over UDP or interleaved on the RTSP connection, and RTSP
over HTTP (the GET/POST tunnel) is answered on the same port. Basic or Digest authentication
when --user/--password are given. Requests are printed on stdout.
"""
import argparse, re, sys, threading
import gi
gi.require_version('Gst', '1.0')
gi.require_version('GstRtsp', '1.0')
gi.require_version('GstRtspServer', '1.0')
from gi.repository import GLib, Gst, GstRtsp, GstRtspServer

VIDEO = {
    'h264': 'videotestsrc is-live=true pattern={pattern} ! video/x-raw,width=320,height=240,framerate={fps}/1 '
            '! x264enc tune=zerolatency speed-preset=ultrafast key-int-max={fps} threads=1 ! video/x-h264,profile=baseline '
            '! rtph264pay name=pay0 pt=96 config-interval=1',
    'mjpeg': 'videotestsrc is-live=true pattern={pattern} ! video/x-raw,width=320,height=240,framerate={fps}/1,format=I420 '
             '! jpegenc quality=50 ! rtpjpegpay name=pay0 pt=26',
}
AUDIO = {
    'pcmu': 'audiotestsrc is-live=true freq=440 ! audio/x-raw,rate=8000,channels=1 ! mulawenc ! rtppcmupay name=pay1 pt=0',
    'pcma': 'audiotestsrc is-live=true freq=440 ! audio/x-raw,rate=8000,channels=1 ! alawenc ! rtppcmapay name=pay1 pt=8',
}
# Stream paths (cURLHelper's per brand) and the video each one carries.
ROUTES = [
    (r'/axis-media/media\.amp', 'h264'),
    (r'(/rtsp)?/now\.mp4', 'h264'),
    (r'/ioImage(/S)?/\d+', 'h264'),
    (r'/VideoInput/\d+/h264/\d+', 'h264'),
    (r'/VideoInput/\d+/jpeg/\d+', 'mjpeg'),
    (r'(/Src)?/MediaInput/h264(/stream_2)?(/ch_\d+)?', 'h264'),
    (r'/', 'h264'),
    (r'/h264', 'h264'),
    (r'/mjpeg', 'mjpeg'),
]


class Mounts(GstRtspServer.RTSPMountPoints):
    """Gives DESCRIBE the path the other requests use (with the query) and mounts it on first use."""

    def do_make_path(self, url):
        path = url.abspath or '/'
        for pattern, codec in ROUTES:
            if re.fullmatch(pattern, path):
                path += '?' + url.query if url.query else ''
                self.server.mount(path, codec)
                return path
        return 'not-found'


class Server(GstRtspServer.RTSPServer):
    def __init__(self, args):
        super().__init__()
        self.args, self.mounted, self.lock = args, set(), threading.Lock()
        self.pool = GstRtspServer.RTSPAddressPool()  # server-side RTP/RTCP ports on 127.0.0.1 too
        self.pool.add_range('127.0.0.1', '127.0.0.1', args.udp_ports, args.udp_ports + 999, 0)
        self.set_address('127.0.0.1')
        self.set_service(str(args.port))
        mounts = Mounts()
        mounts.server = self
        self.set_mount_points(mounts)
        if args.user or args.password:
            auth = GstRtspServer.RTSPAuth()
            token = GstRtspServer.RTSPToken.new()
            token.set_string('media.factory.role', 'user')
            if args.auth == 'digest':
                auth.add_digest(args.user, args.password, token)
                auth.set_supported_methods(GstRtsp.RTSPAuthMethod.DIGEST)
            else:
                auth.add_basic(GstRtspServer.RTSPAuth.make_basic(args.user, args.password), token)
            self.set_auth(auth)
        self.connect('client-connected', self.connected)
        GLib.timeout_add_seconds(2, lambda: self.get_session_pool().cleanup() >= 0)

    def mount(self, path, codec):
        with self.lock:
            if path in self.mounted:
                return
            self.mounted.add(path)
        factory = GstRtspServer.RTSPMediaFactory()
        launch = VIDEO[codec].format(pattern=self.args.pattern, fps=self.args.fps)
        if self.args.audio != 'none':
            launch += ' ' + AUDIO[self.args.audio]
        factory.set_launch('( %s )' % launch)
        # One pipeline per viewer: a viewer that sets up the video alone leaves the audio branch
        # unlinked, which puts a shared pipeline in error and turns every later viewer away (503).
        factory.set_shared(False)
        factory.set_address_pool(self.pool)
        factory.add_role_from_structure(Gst.Structure.from_string(
            'user, media.factory.access=(boolean)true, media.factory.construct=(boolean)true')[0])
        self.get_mount_points().add_factory(path, factory)
        print('MOUNT %s %s' % (path, codec), flush=True)

    def connected(self, server, client):
        client.connect('new-session', lambda c, session: session.set_timeout(self.args.session_timeout))
        for name in ('options', 'describe', 'setup', 'play', 'teardown', 'get-parameter', 'set-parameter'):
            client.connect('pre-%s-request' % name, self.request, name.upper())

    def request(self, client, ctx, name):
        transport = ctx.request.get_header(GstRtsp.RTSPHeaderField.TRANSPORT, 0)[1] if name == 'SETUP' else None
        print('RTSP %s %s%s%s' % (name, ctx.uri.get_request_uri() if ctx.uri else '',
                                  ' (HTTP tunnel)' if client.get_connection().is_tunneled() else '',
                                  ' Transport: ' + transport if transport else ''), flush=True)
        return GstRtsp.RTSPStatusCode.OK


def main():
    p = argparse.ArgumentParser(description='RTSP camera stand-in (127.0.0.1 only)')
    p.add_argument('--port', type=int, default=554)
    p.add_argument('--user', default='')
    p.add_argument('--password', default='')
    p.add_argument('--auth', choices=('basic', 'digest'), default='basic')
    p.add_argument('--audio', choices=('pcmu', 'pcma', 'none'), default='pcmu')
    p.add_argument('--fps', type=int, default=10)
    p.add_argument('--pattern', default='ball', help="videotestsrc pattern, e.g. ball, smpte, snow")
    p.add_argument('--session-timeout', type=int, default=60)
    p.add_argument('--udp-ports', type=int, default=31000, help='first of the 1000 UDP ports RTP and RTCP are sent from')
    args = p.parse_args()
    Gst.init(None)
    server = Server(args)
    if server.attach(None) == 0:
        sys.exit('cannot listen on 127.0.0.1:%d' % args.port)
    print('UP rtsp port %d' % args.port, flush=True)
    try:
        GLib.MainLoop().run()
    except KeyboardInterrupt:
        pass


if __name__ == '__main__':
    main()

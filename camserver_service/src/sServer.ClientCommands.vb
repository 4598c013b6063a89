' Routes each text command a connected client sends to the handler that carries it out. A command
' arrives as an array of strings: values(2) names a command group, values(3) names the action (for
' some groups values(4) or values(5) narrows it further), and the later positions hold that
' action's arguments in a fixed order. The routine first takes the central lock and drops the
' command if the client has already disconnected. It then converts the positional strings to typed
' values with cConvert and calls the matching handle method, passing the client context first. The
' Finally block releases the lock whether the handler returns or throws.
Imports atscomm

Partial Public Class sServer : Inherits System.ServiceProcess.ServiceBase

    ''' <summary>
    ''' Raised by the commander for each command a client sends; values holds the command fields.
    ''' clientcontext identifies the sending connection to the commander and is passed unchanged to
    ''' every handler, so each handler can act for that client. Dispatch is purely positional: a
    ''' field's meaning comes from its index, so a client and this routine must agree on each layout
    ''' exactly.
    ''' </summary>
    Private Sub clientcommander_Command(ByVal sender As atscomm.cCommander, ByVal values() As String, ByVal clientcontext As Short, ByVal servercontext As Short) Handles clientcommander.Command
        ' Each successful centrallock is paired with exactly one centralunlock below. When
        ' centrallock reports failure, the routine returns without unlocking and the command is
        ' dropped unprocessed.
        If (Not (centrallock())) Then
            Return
        End If
        ' The disconnect check runs after the lock is taken, so the connection state is read under
        ' the same lock the handlers run under.
        If (Not sender.ClientConnected(clientcontext)) Then
            'client has disconnected - dont process event
            centralunlock()
            ' The Try has not started yet, so this early exit has to release the lock itself; the
            ' Finally block below does not cover it.
            Return
        End If

        ' Everything inside this Try runs while the lock is held, so a slow or blocking handler
        ' keeps it held until it returns. An exception escaping from a conversion or a handler is
        ' not caught here; the Finally still releases the lock, and the exception then propagates
        ' to the code that raised the Command event.
        Try
        ' No Select in this routine has a Case Else, so an unknown group or action word matches
        ' nothing: no handler runs and the lock is simply released. Each case reads every field it
        ' needs before calling its handler. A message with too few fields raises
        ' IndexOutOfRangeException at the first missing index, before the handler has done
        ' anything.
        Select Case values(2)
            Case "ptz"
                ' Every ptz action reads the device id from values(4) as a Short. The later fields
                ' differ by action, so the same index means different things from one case to the
                ' next.
                Select Case values(3)
                    Case "pantilt"
                        ' pantilt reads up to values(9), so the message needs at least ten
                        ' elements. The three command words occupy indexes 0 to 3, the device id
                        ' is at 4, and the pan, tilt and zoom fields follow at 5 to 9.
                        Dim iDeviceID As Short = cConvert.ToShort(values(4))
                        Dim ipan As Integer = cConvert.ToInteger(values(5))
                        Dim ipanvalue As Integer = cConvert.ToInteger(values(6))
                        Dim itilt As Integer = cConvert.ToInteger(values(7))
                        Dim itiltvalue As Integer = cConvert.ToInteger(values(8))
                        Dim izoom As Integer = cConvert.ToInteger(values(9))
                        ' The pan and tilt values are passed as separate pairs (ipan with
                        ' ipanvalue, itilt with itiltvalue), each in the order it was read.
                        handleptzpantilt(clientcontext, iDeviceID, ipan, ipanvalue, itilt, itiltvalue, izoom)
                    ' zoom reads the direction as a Short but the speed fields as Integer. It
                    ' needs values(8), so at least nine elements.
                    Case "zoom"
                        Dim iDeviceID As Short = cConvert.ToShort(values(4))
                        Dim idirection As Short = cConvert.ToShort(values(5))
                        Dim ispeed As Integer = cConvert.ToInteger(values(6))
                        Dim ipantilt As Integer = cConvert.ToInteger(values(7))
                        Dim izoomspeed As Integer = cConvert.ToInteger(values(8))
                        handleptzzoom(clientcontext, iDeviceID, idirection, ispeed, ipantilt, izoomspeed)
                    ' gotopreset is the longest ptz layout: seven fields after the device id, at
                    ' values(4) to values(10), so it needs eleven elements.
                    Case "gotopreset"
                        Dim iDeviceID As Short = cConvert.ToShort(values(4))
                        Dim ipantilt As Integer = cConvert.ToInteger(values(5))
                        Dim izoom As Integer = cConvert.ToInteger(values(6))
                        Dim ipantiltposition As Integer = cConvert.ToInteger(values(7))
                        Dim izoomposition As Integer = cConvert.ToInteger(values(8))
                        Dim ipresetposition As Integer = cConvert.ToInteger(values(9))
                        ' The tour resume interval is the last field in gotopreset, runtour and
                        ' noop, but it sits at a different index in each: 10, 8 and 7.
                        Dim itourresumetimeinterval As Integer = cConvert.ToInteger(values(10))
                        handleptzgotopreset(clientcontext, iDeviceID, ipantilt, izoom, ipantiltposition, izoomposition, ipresetposition, itourresumetimeinterval)
                    ' runtour puts the tour id at values(5), directly after the device id, which
                    ' moves the pantilt and zoom fields one place later than in noop.
                    Case "runtour"
                        Dim iDeviceID As Short = cConvert.ToShort(values(4))
                        Dim iPtzTourID As Integer = cConvert.ToInteger(values(5))
                        Dim ipantilt As Integer = cConvert.ToInteger(values(6))
                        Dim izoom As Integer = cConvert.ToInteger(values(7))
                        Dim itourresumetimeinterval As Integer = cConvert.ToInteger(values(8))
                        handleptzruntour(clientcontext, iDeviceID, iPtzTourID, ipantilt, izoom, itourresumetimeinterval)
                    ' noop carries only the device id, the pantilt and zoom values and the resume
                    ' interval, and passes them to its own handler.
                    Case "noop"
                        Dim iDeviceID As Short = cConvert.ToShort(values(4))
                        Dim ipantilt As Integer = cConvert.ToInteger(values(5))
                        Dim izoom As Integer = cConvert.ToInteger(values(6))
                        Dim itourresumetimeinterval As Integer = cConvert.ToInteger(values(7))
                        handleptznoop(clientcontext, iDeviceID, ipantilt, izoom, itourresumetimeinterval)
                End Select

            ' ptzconfig has a single action. The preset name at values(7) stays a raw string, and
            ' the two coordinates come after it at values(8) and values(9).
            Case "ptzconfig"
                Select Case values(3)
                    Case "setpreset"
                        Dim deviceid As Short = cConvert.ToShort(values(4))
                        Dim pantilt As Integer = cConvert.ToInteger(values(5))
                        Dim zoom As Integer = cConvert.ToInteger(values(6))
                        ' The preset name is not converted, so the handler receives whatever text
                        ' the client sent, including an empty string.
                        Dim presetname As String = values(7)
                        Dim presetx As Integer = cConvert.ToInteger(values(8))
                        Dim presety As Integer = cConvert.ToInteger(values(9))
                        handleptzconfigsetpreset(clientcontext, deviceid, pantilt, zoom, presetname, presetx, presety)
                End Select

            ' dataset get narrows the action a third time, on values(4), choosing between the
            ' server and mserver layouts.
            Case "dataset"
                Select Case values(3)
                    Case "get"
                        Select Case values(4)
                            Case "server"
                                ' These defaults stand whenever the client sends fewer fields, so
                                ' a short server request is valid. Every trailing field is
                                ' optional here.
                                Dim logonstatus As String = ""
                                Dim ntevents As Short = 0
                                Dim ntpendingevents As Integer = 0
                                Dim uid As Long = 0
                                ' Each trailing field is read only if the array reaches its index.
                                ' Example: for an array whose UBound is 6, logonstatus comes from
                                ' values(5) and ntevents from values(6), while ntpendingevents
                                ' stays 0 and uid stays 0. With UBound 4 all four keep their
                                ' defaults.
                                If (UBound(values) >= 5) Then logonstatus = values(5)
                                If (UBound(values) >= 6) Then ntevents = cConvert.ToShort(values(6))
                                If (UBound(values) >= 7) Then ntpendingevents = cConvert.ToInteger(values(7))
                                ' The checks are independent, but each one tests a higher index
                                ' than the one before. In practice a client can only leave fields
                                ' off the end; it cannot skip one in the middle.
                                If (UBound(values) >= 8) Then uid = cConvert.ToLong(values(8))
                                handledatasetgetserver(clientcontext, logonstatus, ntevents, ntpendingevents, uid)
                            ' mserver requires values(5) to values(8); only the uid at values(9)
                            ' is optional.
                            Case "mserver"
                                Dim macaddress As String = values(5)
                                Dim deviceid As Short = cConvert.ToShort(values(6))
                                Dim sensorindex As Integer = cConvert.ToInteger(values(7))
                                Dim sensornumber As Integer = cConvert.ToInteger(values(8))
                                Dim uid As Long = 0
                                ' When values(9) is absent, the uid passed on is 0.
                                If (UBound(values) >= 9) Then uid = cConvert.ToLong(values(9))
                                handledatasetgetmserver(clientcontext, macaddress, deviceid, sensorindex, sensornumber, uid)
                        End Select
                End Select

            ' media has the most actions. Several pairs share a layout and differ only in which
            ' handler they call, and the device id, media id and resume interval move between
            ' positions from one action to another.
            Case "media"
                Select Case values(3)
                    ' loadsample needs values(9); the resume interval at values(10) is optional
                    ' and defaults to 0.
                    Case "loadsample"
                        Dim deviceid As Short = cConvert.ToShort(values(4))
                        Dim mediaid As Long = cConvert.ToLong(values(5))
                        Dim sample As Long = cConvert.ToLong(values(6))
                        Dim top As Integer = cConvert.ToInteger(values(7))
                        Dim left As Integer = cConvert.ToInteger(values(8))
                        Dim rgnsize As Integer = cConvert.ToInteger(values(9))
                        ' The default of 0 is what the handler receives whenever the client stops
                        ' at values(9).
                        Dim tourresumetimeinterval As Integer = 0
                        If (UBound(values) >= 10) Then tourresumetimeinterval = cConvert.ToInteger(values(10))
                        handlemedialoadsample(clientcontext, deviceid, mediaid, sample, top, left, rgnsize, tourresumetimeinterval)
                    ' open puts the two codec values before the device id, so here the device id
                    ' is at values(6) rather than values(4).
                    Case "open"
                        Dim codec As Integer = cConvert.ToInteger(values(4))
                        Dim audiocodec As Integer = cConvert.ToInteger(values(5))
                        Dim deviceid As Short = cConvert.ToShort(values(6))
                        Dim mediaid As Long = cConvert.ToLong(values(7))
                        Dim size As Integer = cConvert.ToInteger(values(8))
                        Dim samplefrequency As Integer = cConvert.ToInteger(values(9))
                        handlemediaopen(clientcontext, codec, audiocodec, deviceid, mediaid, size, samplefrequency)
                    ' close and loadpreview both begin with a handle and a result code at
                    ' values(4) and values(5), which pushes the device id to values(6).
                    Case "close"
                        Dim handle As Integer = cConvert.ToInteger(values(4))
                        Dim resultcode As Integer = cConvert.ToInteger(values(5))
                        Dim deviceid As Short = cConvert.ToShort(values(6))
                        Dim mediaid As Long = cConvert.ToLong(values(7))
                        Dim medialength As Integer = cConvert.ToInteger(values(8))
                        handlemediaclose(clientcontext, handle, resultcode, deviceid, mediaid, medialength)
                    Case "loadpreview"
                        Dim handle As Integer = cConvert.ToInteger(values(4))
                        Dim resultcode As Integer = cConvert.ToInteger(values(5))
                        Dim deviceid As Short = cConvert.ToShort(values(6))
                        Dim previewid As Long = cConvert.ToLong(values(7))
                        Dim mediaid As Long = cConvert.ToLong(values(8))
                        Dim previewsampleoffset As Integer = cConvert.ToInteger(values(9))
                        ' The resume interval is converted to Long here, while the other media
                        ' actions read it as Integer.
                        Dim tourresumetimeinterval As Long = cConvert.ToLong(values(10))
                        handlemedialoadpreview(clientcontext, handle, resultcode, deviceid, previewid, mediaid, previewsampleoffset, tourresumetimeinterval)
                    ' loadsamplem has the same positions as loadsample, except that values(5) is a
                    ' MAC address converted to Long instead of a media id. Its resume interval at
                    ' values(10) is required, not optional.
                    Case "loadsamplem"
                        Dim deviceid As Short = cConvert.ToShort(values(4))
                        ' The MAC address is parsed as a number here. The device detect and
                        ' dataset mserver actions keep their MAC address as a string.
                        Dim macaddress As Long = cConvert.ToLong(values(5))
                        Dim sample As Long = cConvert.ToLong(values(6))
                        Dim top As Integer = cConvert.ToInteger(values(7))
                        Dim left As Integer = cConvert.ToInteger(values(8))
                        Dim rgnsize As Integer = cConvert.ToInteger(values(9))
                        Dim tourresumetimeinterval As Integer = cConvert.ToInteger(values(10))
                        handlemedialoadsamplem(clientcontext, deviceid, macaddress, sample, top, left, rgnsize, tourresumetimeinterval)
                    ' loadsample2 replaces loadsample's top and left fields with a resample width
                    ' and height, adds a Boolean at values(10), and needs twelve elements in all.
                    Case "loadsample2"
                        Dim deviceid As Short = cConvert.ToShort(values(4))
                        Dim mediaid As Long = cConvert.ToLong(values(5))
                        Dim sample As Long = cConvert.ToLong(values(6))
                        Dim resamplewidth As Integer = cConvert.ToInteger(values(7))
                        Dim resampleheight As Integer = cConvert.ToInteger(values(8))
                        Dim cropregionsize As Integer = cConvert.ToInteger(values(9))
                        ' cConvert.ToBool decides how the client's text is turned into a Boolean;
                        ' this routine accepts whatever it returns.
                        Dim pan As Boolean = cConvert.ToBool(values(10))
                        Dim tourresumetimeinterval As Integer = cConvert.ToInteger(values(11))
                        handlemedialoadsample2(clientcontext, deviceid, mediaid, sample, resamplewidth, resampleheight, cropregionsize, pan, tourresumetimeinterval)
                    ' load and load2 read identical positions, values(4) to values(11), and differ
                    ' only in the handler they call. The begin and end values are Long; end2 holds
                    ' the end value because End is a reserved word in Visual Basic.
                    Case "load"
                        Dim handle As Integer = cConvert.ToInteger(values(4))
                        Dim resultcode As Integer = cConvert.ToInteger(values(5))
                        Dim deviceid As Short = cConvert.ToShort(values(6))
                        Dim mediaid As Long = cConvert.ToLong(values(7))
                        Dim begin As Long = cConvert.ToLong(values(8))
                        Dim end2 As Long = cConvert.ToLong(values(9))
                        Dim tourresumetimeinterval As Integer = cConvert.ToInteger(values(10))
                        Dim includeaudio As Integer = cConvert.ToInteger(values(11))
                        handlemediaload(clientcontext, handle, resultcode, deviceid, mediaid, begin, end2, tourresumetimeinterval, includeaudio)
                    ' Same layout as load; only the handler differs.
                    Case "load2"
                        Dim handle As Integer = cConvert.ToInteger(values(4))
                        Dim resultcode As Integer = cConvert.ToInteger(values(5))
                        Dim deviceid As Short = cConvert.ToShort(values(6))
                        Dim mediaid As Long = cConvert.ToLong(values(7))
                        Dim begin As Long = cConvert.ToLong(values(8))
                        Dim end2 As Long = cConvert.ToLong(values(9))
                        Dim tourresumetimeinterval As Integer = cConvert.ToInteger(values(10))
                        Dim includeaudio As Integer = cConvert.ToInteger(values(11))
                        handlemediaload2(clientcontext, handle, resultcode, deviceid, mediaid, begin, end2, tourresumetimeinterval, includeaudio)
                    ' loadevents and loadbookmarks share one layout: a device id followed by a
                    ' begin and end value at values(5) and values(6).
                    Case "loadevents"
                        Dim deviceid As Short = cConvert.ToShort(values(4))
                        Dim begin As Long = cConvert.ToLong(values(5))
                        Dim end2 As Long = cConvert.ToLong(values(6))
                        handlemedialoadevents(clientcontext, deviceid, begin, end2)
                    ' Same three fields as loadevents, passed to the bookmark handler.
                    Case "loadbookmarks"
                        Dim deviceid As Short = cConvert.ToShort(values(4))
                        Dim begin As Long = cConvert.ToLong(values(5))
                        Dim end2 As Long = cConvert.ToLong(values(6))
                        handlemedialoadbookmarks(clientcontext, deviceid, begin, end2)
                    ' loadeventsm puts a numeric MAC address between the device id and the range,
                    ' so begin and end move to values(6) and values(7).
                    Case "loadeventsm"
                        Dim deviceid As Short = cConvert.ToShort(values(4))
                        Dim macaddress As Long = cConvert.ToLong(values(5))
                        Dim begin As Long = cConvert.ToLong(values(6))
                        Dim end2 As Long = cConvert.ToLong(values(7))
                        handlemedialoadeventsm(clientcontext, deviceid, macaddress, begin, end2)
                    ' The three loadstats variants order their fields differently. loadstats
                    ' starts with the handle, loadstatsm with the device id, and loadstats2 with
                    ' the uid string, so each must be read by its own index list.
                    Case "loadstats"
                        Dim handle As Integer = cConvert.ToInteger(values(4))
                        Dim size As Long = cConvert.ToLong(values(5))
                        Dim assembled As Boolean = cConvert.ToBool(values(6))
                        ' The uid and the bookmark uid are passed through as strings, without
                        ' conversion.
                        Dim uid As String = values(7)
                        Dim bookmarkuid As String = values(8)
                        handlemedialoadstats(clientcontext, handle, size, assembled, uid, bookmarkuid)
                    ' loadstatsm has no bookmark uid and no assembled flag.
                    Case "loadstatsm"
                        Dim deviceid As Short = cConvert.ToShort(values(4))
                        Dim handle As Integer = cConvert.ToInteger(values(5))
                        Dim size As Long = cConvert.ToLong(values(6))
                        Dim uid As String = values(7)
                        handlemedialoadstatsm(clientcontext, deviceid, handle, size, uid)
                    ' loadstats2 reads the uid first, at values(4), then the handle and size.
                    Case "loadstats2"
                        Dim uid As String = values(4)
                        Dim handle As Integer = cConvert.ToInteger(values(5))
                        Dim size As Long = cConvert.ToLong(values(6))
                        Dim bookmarkuid As String = values(7)
                        handlemedialoadstats2(clientcontext, uid, handle, size, bookmarkuid)
                    ' upload takes only a device id and a size.
                    Case "upload"
                        Dim deviceid As Short = cConvert.ToShort(values(4))
                        Dim size As Long = cConvert.ToLong(values(5))
                        handlemediaupload(clientcontext, deviceid, size)
                End Select

            ' device actions mostly start with a Short device id at values(4). The update and
            ' motionconfiguration groups narrow again on values(4), which moves their fields to
            ' start at values(5).
            Case "device"
                Select Case values(3)
                    ' detect is the one device action with no device id. It passes a uid, an
                    ' address, a MAC address, a port and two Boolean flags.
                    Case "detect"
                        Dim uid As String = values(4)
                        Dim ipaddress As String = values(5)
                        Dim macaddress As String = values(6)
                        Dim port As Integer = cConvert.ToInteger(values(7))
                        Dim onvif As Boolean = cConvert.ToBool(values(8))
                        Dim many As Boolean = cConvert.ToBool(values(9))
                        handledevicedetect(clientcontext, uid, ipaddress, macaddress, port, onvif, many)
                    ' add reads eight fields after the device id. The media handler and media port
                    ' stay strings, while the event handler and media system address are converted
                    ' to numbers.
                    Case "add"
                        Dim deviceid As Short = cConvert.ToShort(values(4))
                        Dim name As String = values(5)
                        Dim license As Integer = cConvert.ToInteger(values(6))
                        Dim mediahandler As String = values(7)
                        Dim eventhandler As Integer = cConvert.ToInteger(values(8))
                        Dim mediaport As String = values(9)
                        Dim assignedipaddress As String = values(10)
                        Dim mediasystemaddress As Long = cConvert.ToLong(values(11))
                        handledeviceadd(clientcontext, deviceid, name, license, mediahandler, eventhandler, mediaport, assignedipaddress, mediasystemaddress)
                    ' removebatch passes a single string holding the whole device list; it is not
                    ' split here, so the handler receives it exactly as sent.
                    Case "removebatch"
                        Dim devices As String = values(4)
                        handleserverdeviceremovebatch(clientcontext, devices)
                    Case "update"
                        ' Every update sub-action has its own fixed layout, starting at values(5).
                        Select Case values(4)
                            Case "symbolicnames"
                                Dim deviceid As Short = cConvert.ToShort(values(5))
                                Dim symbolicname As String = values(6)
                                Dim tourname As String = values(7)
                                handledeviceupdatesymbolicnames(clientcontext, deviceid, symbolicname, tourname)
                            ' videostream needs indexes up to values(21), so the message must have
                            ' at least twenty-two elements. The url at values(13) and the
                            ' resolution at values(20) stay strings.
                            Case "videostream"
                                ' In this sub-action the device id is converted to Integer, not
                                ' Short as in most device actions, and is passed on as Integer.
                                Dim deviceid As Integer = cConvert.ToInteger(values(5))
                                Dim name As String = values(6)
                                Dim physicaldeviceid As Integer = cConvert.ToInteger(values(7))
                                Dim channel As Integer = cConvert.ToInteger(values(8))
                                Dim left As Integer = cConvert.ToInteger(values(9))
                                Dim top As Integer = cConvert.ToInteger(values(10))
                                Dim width As Integer = cConvert.ToInteger(values(11))
                                Dim height As Integer = cConvert.ToInteger(values(12))
                                Dim url As String = values(13)
                                Dim autodetectionindex As Integer = cConvert.ToInteger(values(14))
                                Dim stream As Integer = cConvert.ToInteger(values(15))
                                Dim fps As Integer = cConvert.ToInteger(values(16))
                                Dim keyframeinterval As Integer = cConvert.ToInteger(values(17))
                                Dim videobitrate As Integer = cConvert.ToInteger(values(18))
                                Dim nocuts As Integer = cConvert.ToInteger(values(19))
                                Dim resolution As String = values(20)
                                Dim outputall As Integer = cConvert.ToInteger(values(21))
                                handledeviceupdatevideostream(clientcontext, deviceid, name, physicaldeviceid, channel, left, top, width, height, url, autodetectionindex, stream, fps, keyframeinterval, videobitrate, nocuts, resolution, outputall)
                            ' configuration also reads up to values(20). The supports fields from
                            ' values(13) onward are each passed on as an Integer, exactly as
                            ' parsed.
                            Case "configuration"
                                Dim deviceid As Integer = cConvert.ToInteger(values(5))
                                Dim streams As String = values(6)
                                Dim serialnumber As String = values(7)
                                Dim autodetectionsystemid As Integer = cConvert.ToInteger(values(8))
                                Dim autodetectiondeviceid As Integer = cConvert.ToInteger(values(9))
                                Dim codec As Integer = cConvert.ToInteger(values(10))
                                Dim vendorid As Integer = cConvert.ToInteger(values(11))
                                Dim autodetectionlicense As String = values(12)
                                Dim supportsptz As Integer = cConvert.ToInteger(values(13))
                                Dim supportsinput As Integer = cConvert.ToInteger(values(14))
                                Dim supportsoutput As Integer = cConvert.ToInteger(values(15))
                                Dim supportsaudio As Integer = cConvert.ToInteger(values(16))
                                Dim supportsserver As Integer = cConvert.ToInteger(values(17))
                                Dim supportstime As Integer = cConvert.ToInteger(values(18))
                                Dim supportsmetadata As Integer = cConvert.ToInteger(values(19))
                                Dim supportslib As Integer = cConvert.ToInteger(values(20))
                                handledeviceupdateconfiguration(clientcontext, deviceid, streams, serialnumber, autodetectionsystemid, autodetectiondeviceid, codec, vendorid, autodetectionlicense, supportsptz, supportsinput, supportsoutput, supportsaudio, supportsserver, supportstime, supportsmetadata, supportslib)
                            ' eventsource reads up to values(21). Its several code lists stay as
                            ' raw strings for the handler to interpret.
                            Case "eventsource"
                                Dim deviceid As Short = cConvert.ToShort(values(5))
                                ' The source is parsed as an Integer and cast to the DeviceSource
                                ' enumeration. CType performs no range check on an enum, so a
                                ' number with no named member still passes through unchanged.
                                Dim source As atscommon.DeviceSource = CType(cConvert.ToInteger(values(6)), atscommon.DeviceSource)
                                Dim eventhandler As Integer = cConvert.ToInteger(values(7))
                                Dim eventsource As String = values(8)
                                Dim eventtopic As String = values(9)
                                Dim description As String = values(10)
                                Dim codes As String = values(11)
                                Dim motioncodes As String = values(12)
                                Dim inputcodes As String = values(13)
                                Dim outputcodes As String = values(14)
                                Dim analyticscodes As String = values(15)
                                Dim inputcount As Integer = cConvert.ToInteger(values(16))
                                Dim outputcount As Integer = cConvert.ToInteger(values(17))
                                Dim audiocount As Integer = cConvert.ToInteger(values(18))
                                Dim videoinput As Integer = cConvert.ToInteger(values(19))
                                Dim hassensor As Integer = cConvert.ToInteger(values(20))
                                Dim sensorcount As Integer = cConvert.ToInteger(values(21))
                                handledeviceupdateeventsource(clientcontext, deviceid, source, eventhandler, eventsource, eventtopic, description, codes, motioncodes, inputcodes, outputcodes, analyticscodes, inputcount, outputcount, audiocount, videoinput, hassensor, sensorcount)
                            ' geolocation is the only action in this routine that parses Double
                            ' values, which it uses for latitude and longitude.
                            Case "geolocation"
                                Dim deviceid As Short = cConvert.ToShort(values(5))
                                Dim autodetectionindex As Integer = cConvert.ToInteger(values(6))
                                Dim latitude As Double = cConvert.ToDouble(values(7))
                                Dim longitude As Double = cConvert.ToDouble(values(8))
                                handledeviceupdategeolocation(clientcontext, deviceid, autodetectionindex, latitude, longitude)
                            ' address keeps the auto-detection index as a string at values(6),
                            ' while geolocation converts its auto-detection index to Integer.
                            Case "address"
                                Dim deviceid As Short = cConvert.ToShort(values(5))
                                Dim autodetectionindexstr As String = values(6)
                                Dim ipaddress As String = values(7)
                                Dim macaddress As String = values(8)
                                handledeviceupdateaddress(clientcontext, deviceid, autodetectionindexstr, ipaddress, macaddress)
                            Case "recordingrules"
                                ' recordingrules passes the device id as an unconverted string,
                                ' unlike the other update sub-actions.
                                Dim deviceid As String = values(5)
                                Dim eventseverity As Integer = cConvert.ToInteger(values(6))
                                Dim eventprerecopwindow As Integer = cConvert.ToInteger(values(7))
                                Dim eventpostrecopwindow As Integer = cConvert.ToInteger(values(8))
                                Dim notificationevents As Integer = cConvert.ToInteger(values(9))
                                handledeviceupdaterecordingrules(clientcontext, deviceid, eventseverity, eventprerecopwindow, eventpostrecopwindow, notificationevents)
                        End Select
                    ' lockevents and unlockevents each take only a device id and call paired
                    ' handlers.
                    Case "lockevents"
                        Dim deviceid As Short = cConvert.ToShort(values(4))
                        handledevicelockevents(clientcontext, deviceid)
                    Case "unlockevents"
                        Dim deviceid As Short = cConvert.ToShort(values(4))
                        handledeviceunlockevents(clientcontext, deviceid)
                    ' virtualport and reattach also take only the device id.
                    Case "virtualport"
                        Dim deviceid As Short = cConvert.ToShort(values(4))
                        handledevicevirtualport(clientcontext, deviceid)
                    Case "reattach"
                        Dim deviceid As Short = cConvert.ToShort(values(4))
                        handledevicereattach(clientcontext, deviceid)
                    ' manualrecordingstart reads a frequency, two window values and a media
                    ' details value, at values(5) to values(8).
                    Case "manualrecordingstart"
                        Dim deviceid As Short = cConvert.ToShort(values(4))
                        Dim frequency As Integer = cConvert.ToInteger(values(5))
                        Dim prerecopwindow As Integer = cConvert.ToInteger(values(6))
                        Dim postrecopwindow As Integer = cConvert.ToInteger(values(7))
                        Dim mediadetails As Integer = cConvert.ToInteger(values(8))
                        handledevicemanualrecordingstart(clientcontext, deviceid, frequency, prerecopwindow, postrecopwindow, mediadetails)
                    ' manualrecordingstop identifies the recording by the event id at values(5),
                    ' then repeats the two window values.
                    Case "manualrecordingstop"
                        Dim deviceid As Short = cConvert.ToShort(values(4))
                        Dim eventid As Integer = cConvert.ToInteger(values(5))
                        Dim prerecopwindow As Integer = cConvert.ToInteger(values(6))
                        Dim postrecopwindow As Integer = cConvert.ToInteger(values(7))
                        handledevicemanualrecordingstop(clientcontext, deviceid, eventid, prerecopwindow, postrecopwindow)
                    ' motionconfiguration narrows again on values(4); only update is recognized,
                    ' and its fields start at values(5).
                    Case "motionconfiguration"
                        Select Case values(4)
                            Case "update"
                                Dim deviceid As Short = cConvert.ToShort(values(5))
                                Dim motionconfigurationid As Integer = cConvert.ToInteger(values(6))
                                Dim threshold As Integer = cConvert.ToInteger(values(7))
                                Dim mincount As Integer = cConvert.ToInteger(values(8))
                                Dim completetimeout As Integer = cConvert.ToInteger(values(9))
                                ' The command is passed as a raw string at values(10), after the
                                ' numeric thresholds.
                                Dim command As String = values(10)
                                handledevicemotionconfigurationupdate(clientcontext, deviceid, motionconfigurationid, threshold, mincount, completetimeout, command)
                        End Select
                    ' dynamicevent narrows on values(4), so its device id is at values(5) in every
                    ' sub-action.
                    Case "dynamicevent"
                        Select Case values(4)
                            Case "load"
                                Dim deviceid As Short = cConvert.ToShort(values(5))
                                ' load converts the event id to Long, while add, update and remove
                                ' convert it to Integer.
                                Dim eventid As Long = cConvert.ToLong(values(6))
                                handledevicedynamiceventload(clientcontext, deviceid, eventid)
                            Case "add"
                                Dim deviceid As Short = cConvert.ToShort(values(5))
                                ' add reads seven fields, up to values(11). Description,
                                ' additional info, detail and source are all passed through as
                                ' strings.
                                Dim eventid As Integer = cConvert.ToInteger(values(6))
                                Dim description As String = values(7)
                                Dim aditionalinfo As String = values(8)
                                Dim detail As String = values(9)
                                Dim source As String = values(10)
                                Dim monitorduration As Integer = cConvert.ToInteger(values(11))
                                handledevicedynamiceventadd(clientcontext, deviceid, eventid, description, aditionalinfo, detail, source, monitorduration)
                            Case "update"
                                Dim deviceid As Short = cConvert.ToShort(values(5))
                                Dim eventid As Integer = cConvert.ToInteger(values(6))
                                Dim description As String = values(7)
                                Dim detail As String = values(8)
                                Dim resettime As Integer = cConvert.ToInteger(values(9))
                                handledevicedynamiceventupdate(clientcontext, deviceid, eventid, description, detail, resettime)
                            ' remove adds a third numeric field at values(7) after the device and
                            ' event ids.
                            Case "remove"
                                Dim deviceID As Short = cConvert.ToShort(values(5))
                                Dim eventID As Integer = cConvert.ToInteger(values(6))
                                Dim demodulatorID As Integer = cConvert.ToInteger(values(7))
                                Call handledevicedynamiceventremove(clientcontext, deviceID, eventID, demodulatorID)
                        End Select
                End Select

            ' dynamicprofile actions all put the device id at values(4), but the order of their
            ' type and token strings varies.
            Case "dynamicprofile"
                Select Case values(3)
                    Case "refresh"
                        Dim deviceid As Short = cConvert.ToShort(values(4))
                        handledynamicprofilerefresh(clientcontext, deviceid)
                    ' create passes the name, the description and the type as strings.
                    Case "create"
                        Dim deviceID As Short = cConvert.ToShort(values(4))
                        Dim name As String = values(5)
                        Dim description As String = values(6)
                        Dim type As String = values(7)
                        handledynamicprofilecreate(clientcontext, deviceID, name, description, type)
                    ' remove reads the type before the token.
                    Case "remove"
                        Dim deviceid As Short = cConvert.ToShort(values(4))
                        Dim type As String = values(5)
                        Dim token As String = values(6)
                        handledynamicprofileremove(clientcontext, deviceid, type, token)
                    ' load reads the token before the type, the reverse of remove. A client must
                    ' send them in that order for this action.
                    Case "load"
                        Dim deviceid As Short = cConvert.ToShort(values(4))
                        Dim token As String = values(5)
                        Dim type As String = values(6)
                        handledynamicprofileload(clientcontext, deviceid, token, type)
                    ' list passes the userdefined and tokens fields as strings and converts only
                    ' the recurse flag at values(8).
                    Case "list"
                        Dim deviceid As Short = cConvert.ToShort(values(4))
                        Dim type As String = values(5)
                        Dim userdefined As String = values(6)
                        Dim tokens As String = values(7)
                        ' The recurse flag is the only Boolean conversion in dynamicprofile.
                        Dim listrecurse As Boolean = cConvert.ToBool(values(8))
                        handledynamicprofilelist(clientcontext, deviceid, type, userdefined, tokens, listrecurse)
                    ' update passes the XML and the options as raw strings, exactly as the client
                    ' sent them.
                    Case "update"
                        Dim deviceid As Short = cConvert.ToShort(values(4))
                        Dim type As String = values(5)
                        Dim token As String = values(6)
                        Dim xml As String = values(7)
                        Dim options As String = values(8)
                        handledynamicprofileupdate(clientcontext, deviceid, type, token, xml, options)
                    ' options passes three tokens as strings: profile, configuration and PTZ.
                    Case "options"
                        Dim deviceid As Short = cConvert.ToShort(values(4))
                        Dim profiletoken As String = values(5)
                        Dim configurationtoken As String = values(6)
                        Dim ptztoken As String = values(7)
                        handledynamicprofileoptions(clientcontext, deviceid, profiletoken, configurationtoken, ptztoken)
                    ' modify passes the profile token followed by three tokens for video output,
                    ' video source and audio source.
                    Case "modify"
                        Dim deviceid As Short = cConvert.ToShort(values(4))
                        Dim token As String = values(5)
                        Dim voutputtoken As String = values(6)
                        Dim vsourcetoken As String = values(7)
                        Dim asourcetoken As String = values(8)
                        handledynamicprofilemodify(clientcontext, deviceid, token, voutputtoken, vsourcetoken, asourcetoken)
                End Select

            ' getdrives takes no arguments beyond the command words.
            Case "storage"
                Select Case values(3)
                    Case "getdrives"
                        handlestoragegetdrives(clientcontext)
                End Select

            ' recordingrule add needs indexes up to values(19), so at least twenty elements. The
            ' start and end values and the timezone stay strings.
            Case "recordingrule"
                Select Case values(3)
                    Case "add"
                        Dim name As String = values(4)
                        Dim deviceid As Integer = cConvert.ToInteger(values(5))
                        Dim eventseverity As Integer = cConvert.ToInteger(values(6))
                        Dim preeventwindow As Integer = cConvert.ToInteger(values(7))
                        Dim posteventwindow As Integer = cConvert.ToInteger(values(8))
                        Dim mediatokentemplate As String = values(9)
                        Dim objecttypes As String = values(10)
                        Dim lines As String = values(11)
                        Dim areas As String = values(12)
                        Dim startts As String = values(13)
                        Dim endts As String = values(14)
                        Dim timezone As String = values(15)
                        Dim mediasystemid As Integer = cConvert.ToInteger(values(16))
                        Dim timeformat As Integer = cConvert.ToInteger(values(17))
                        Dim medialimitstreams As Integer = cConvert.ToInteger(values(18))
                        Dim medialimitduration As Integer = cConvert.ToInteger(values(19))
                        handlerecordingruleadd(clientcontext, name, deviceid, eventseverity, preeventwindow, posteventwindow, mediatokentemplate, objecttypes, lines, areas, startts, endts, timezone, mediasystemid, timeformat, medialimitstreams, medialimitduration)
                    Case "remove"
                        ' remove identifies the rule by an Integer id.
                        Dim id As Integer = cConvert.ToInteger(values(4))
                        handlerecordingruleremove(clientcontext, id)
                    ' exceptions keeps its id as a string, so it can carry any text, including a
                    ' list, without conversion.
                    Case "exceptions"
                        Dim id As String = values(4)
                        handlerecordingruleexceptions(clientcontext, id)
                End Select

            ' mediastore create and update share their last three fields, at values(5) to
            ' values(7). They differ only at values(4), which is a path string for create and an
            ' Integer id for update.
            Case "mediastore"
                Select Case values(3)
                    ' create takes a path string, a Long stream size, an Integer creation value
                    ' and a Boolean auto-create flag.
                    Case "create"
                        Dim path As String = values(4)
                        Dim streamsize As Long = cConvert.ToLong(values(5))
                        Dim timecreated As Integer = cConvert.ToInteger(values(6))
                        Dim autocreate As Boolean = cConvert.ToBool(values(7))
                        handlemediastorecreate(clientcontext, path, streamsize, timecreated, autocreate)
                    Case "update"
                        Dim id As Integer = cConvert.ToInteger(values(4))
                        Dim streamsize As Long = cConvert.ToLong(values(5))
                        Dim timecreated As Integer = cConvert.ToInteger(values(6))
                        Dim autocreate As Boolean = cConvert.ToBool(values(7))
                        handlemediastoreupdate(clientcontext, id, streamsize, timecreated, autocreate)
                    Case "remove"
                        Dim id As Integer = cConvert.ToInteger(values(4))
                        handlemediastoreremove(clientcontext, id)
                    ' map passes the id list as one string, without splitting it.
                    Case "map"
                        Dim ids As String = values(4)
                        handlemediastoremap(clientcontext, ids)
                    ' stats pairs an Integer id with the current category string and a Long stream
                    ' size.
                    Case "stats"
                        Dim id As Integer = cConvert.ToInteger(values(4))
                        Dim currentcategory As String = values(5)
                        Dim currentstreamsize As Long = cConvert.ToLong(values(6))
                        handlemediastorestats(clientcontext, id, currentcategory, currentstreamsize)
                End Select

            ' motiondetection add, reset and remove start with the device id at values(4).
            Case "motiondetection"
                Select Case values(3)
                    Case "add"
                        Dim deviceid As Short = cConvert.ToShort(values(4))
                        handlemotiondetectionadd(clientcontext, deviceid)
                    Case "reset"
                        Dim deviceid As Short = cConvert.ToShort(values(4))
                        handlemotiondetectionreset(clientcontext, deviceid)
                    ' update needs indexes up to values(12): eight numeric fields follow the
                    ' device id, ending with the grid width and height.
                    Case "update"
                        Dim deviceid As Short = cConvert.ToShort(values(4))
                        Dim pdm As Integer = cConvert.ToInteger(values(5))
                        Dim tollerance As Integer = cConvert.ToInteger(values(6))
                        Dim triggerlowthreshold As Integer = cConvert.ToInteger(values(7))
                        Dim triggerhighthreshold As Integer = cConvert.ToInteger(values(8))
                        Dim recoverlowthreshold As Integer = cConvert.ToInteger(values(9))
                        Dim recoverhighthreshold As Integer = cConvert.ToInteger(values(10))
                        Dim gridwidth As Integer = cConvert.ToInteger(values(11))
                        Dim gridheight As Integer = cConvert.ToInteger(values(12))
                        handlemotiondetectionupdate(clientcontext, deviceid, pdm, tollerance, triggerlowthreshold, triggerhighthreshold, recoverlowthreshold, recoverhighthreshold, gridwidth, gridheight)
                    ' remove also carries an event id at values(5).
                    Case "remove"
                        Dim deviceid As Short = cConvert.ToShort(values(4))
                        Dim eventid As Integer = cConvert.ToInteger(values(5))
                        handlemotiondetectionremove(clientcontext, deviceid, eventid)
                End Select

            ' pulse passes an output number and a duration after the device id.
            Case "output"
                Select Case values(3)
                    Case "pulse"
                        Dim deviceid As Short = cConvert.ToShort(values(4))
                        Dim output As Integer = cConvert.ToInteger(values(5))
                        Dim duration As Integer = cConvert.ToInteger(values(6))
                        handleoutputpulse(clientcontext, deviceid, output, duration)
                End Select

            ' restrict converts the mode and level to Integer and passes the four restriction
            ' lists as raw strings.
            Case "system"
                Select Case values(3)
                    Case "restrict"
                        Dim restrictmode As Integer = cConvert.ToInteger(values(4))
                        Dim restrictlevel As Integer = cConvert.ToInteger(values(5))
                        Dim restrictusers As String = values(6)
                        Dim restrictgroups As String = values(7)
                        Dim restrictdevices As String = values(8)
                        Dim restrictfeatures As String = values(9)
                        handlesystemrestrict(clientcontext, restrictmode, restrictlevel, restrictusers, restrictgroups, restrictdevices, restrictfeatures)
                End Select

            ' ping carries no arguments; the handler receives only the client context.
            Case "net"
                Select Case values(3)
                    Case "ping"
                        handlenetping(clientcontext)
                End Select

            ' The metadata actions do not agree on the device id type: attach and detach use
            ' Short, loadstats uses Long, and loaddetails reads a Short device id at values(5).
            Case "metadata"
                Select Case values(3)
                    Case "attach"
                        Dim deviceid As Short = cConvert.ToShort(values(4))
                        Dim name As String = values(5)
                        handlemetadataattach(clientcontext, deviceid, name)
                    Case "detach"
                        Dim deviceid As Short = cConvert.ToShort(values(4))
                        Dim streamname As String = values(5)
                        handlemetadatadetach(clientcontext, deviceid, streamname)
                    Case "loadstats"
                        ' loadstats reads the device id as Long and needs indexes up to
                        ' values(11).
                        Dim deviceid As Long = cConvert.ToLong(values(4))
                        Dim dataset As String = values(5)
                        Dim name As String = values(6)
                        Dim path As String = values(7)
                        Dim assembled As Integer = cConvert.ToInteger(values(8))
                        Dim size As Integer = cConvert.ToInteger(values(9))
                        Dim code As Integer = cConvert.ToInteger(values(10))
                        Dim handle As Integer = cConvert.ToInteger(values(11))
                        handlemetadataloadstats(clientcontext, deviceid, dataset, name, path, assembled, size, code, handle)
                    ' loaddetails puts a Long utcvalid value before the device id, so the device
                    ' id is at values(5).
                    Case "loaddetails"
                        Dim utcvalid As Long = cConvert.ToLong(values(4))
                        Dim deviceid As Short = cConvert.ToShort(values(5))
                        Dim dataset As String = values(6)
                        Dim name As String = values(7)
                        Dim tags As Integer = cConvert.ToInteger(values(8))
                        Dim size As Integer = cConvert.ToInteger(values(9))
                        Dim code As Integer = cConvert.ToInteger(values(10))
                        Dim handle As Integer = cConvert.ToInteger(values(11))
                        handlemetadataloaddetails(clientcontext, utcvalid, deviceid, dataset, name, tags, size, code, handle)
                End Select

            ' systemcode has no action word: values(3) itself is the code, and it is passed
            ' through as a string.
            Case "systemcode"
                Dim code As String = values(3)
                handlesystemcode(clientcontext, code)

            ' ptztour add takes the device id first, while remove and update take the tour id
            ' first and the device id second.
            Case "ptztour"
                Select Case values(3)
                    Case "add"
                        Dim deviceid As Short = cConvert.ToShort(values(4))
                        Dim name As String = values(5)
                        handleptztouradd(clientcontext, deviceid, name)
                    ' remove reads the tour id at values(4) and the device id at values(5).
                    Case "remove"
                        Dim tourid As Integer = cConvert.ToInteger(values(4))
                        Dim deviceid As Short = cConvert.ToShort(values(5))
                        handleptztourremove(clientcontext, tourid, deviceid)
                    Case "update"
                        Dim tourid As Integer = cConvert.ToInteger(values(4))
                        Dim deviceid As Short = cConvert.ToShort(values(5))
                        Dim name As String = values(6)
                        Dim duration As Integer = cConvert.ToInteger(values(7))
                        Dim randomize As Integer = cConvert.ToInteger(values(8))
                        handleptztourupdate(clientcontext, tourid, deviceid, name, duration, randomize)
                End Select

            ' addon lpr goes four words deep (values(2) to values(5)) for the configuration,
            ' device and plate groups. list and export stop at values(4) and read their fields
            ' from values(5).
            Case "addon"
                Select Case values(3)
                    Case "lpr"
                        ' values(4) chooses the lpr area. Each of the nested Selects below works
                        ' the same way: an unknown word at any level does nothing.
                        Select Case values(4)
                            Case "configuration"
                                Select Case values(5)
                                    Case "read"
                                        handleaddonlprconfigurationread(clientcontext)
                                    ' save reads seven fields, at values(6) to values(12). Only pi
                                    ' stays a string; the rest are converted to Integer.
                                    Case "save"
                                        Dim haid As Integer = cConvert.ToInteger(values(6))
                                        Dim fps As Integer = cConvert.ToInteger(values(7))
                                        Dim cdc As Integer = cConvert.ToInteger(values(8))
                                        Dim mpc As Integer = cConvert.ToInteger(values(9))
                                        Dim sc As Integer = cConvert.ToInteger(values(10))
                                        Dim pi As String = values(11)
                                        Dim dw As Integer = cConvert.ToInteger(values(12))
                                        handleaddonlprconfigurationsave(clientcontext, haid, fps, cdc, mpc, sc, pi, dw)
                                End Select
                            ' The lpr device actions all read the device id at values(6).
                            Case "device"
                                Select Case values(5)
                                    Case "add"
                                        Dim deviceid As Short = cConvert.ToShort(values(6))
                                        handleaddonlprdeviceadd(clientcontext, deviceid)
                                    Case "remove"
                                        Dim deviceid As Short = cConvert.ToShort(values(6))
                                        handleaddonlprdeviceremove(clientcontext, deviceid)
                                    Case "options"
                                        Dim deviceid As Short = cConvert.ToShort(values(6))
                                        Dim pmjd As Integer = cConvert.ToInteger(values(7))
                                        Dim pid As Integer = cConvert.ToInteger(values(8))
                                        handleaddonlprdeviceoptions(clientcontext, deviceid, pmjd, pid)
                                End Select
                            ' Every plate action except test starts with a numeric id at
                            ' values(6). test passes only a string.
                            Case "plate"
                                Select Case values(5)
                                    Case "test"
                                        Dim pi As String = values(6)
                                        handleaddonlprplatetest(clientcontext, pi)
                                    Case "add"
                                        Dim plid As Integer = cConvert.ToInteger(values(6))
                                        Dim pois As String = values(7)
                                        handleaddonlprplateadd(clientcontext, plid, pois)
                                    Case "update"
                                        Dim plid As Integer = cConvert.ToInteger(values(6))
                                        Dim pois As String = values(7)
                                        Dim lc As Integer = cConvert.ToInteger(values(8))
                                        Dim lois As String = values(9)
                                        handleaddonlprplateupdate(clientcontext, plid, pois, lc, lois)
                                    ' import reads a Long row id first, then the plate list id and
                                    ' a name.
                                    Case "import"
                                        Dim rowid As Long = cConvert.ToLong(values(6))
                                        Dim plid As Integer = cConvert.ToInteger(values(7))
                                        Dim name As String = values(8)
                                        handleaddonlprplateimport(clientcontext, rowid, plid, name)
                                    Case "remove"
                                        Dim plid As Integer = cConvert.ToInteger(values(6))
                                        Dim pois As String = values(7)
                                        handleaddonlprplateremove(clientcontext, plid, pois)
                                    Case "removeall"
                                        Dim plid As Integer = cConvert.ToInteger(values(6))
                                        handleaddonlprplateremoveall(clientcontext, plid)
                                End Select
                            ' list and export share their layout: a Long at values(5), then the
                            ' page, limit and isnew values. They differ only in the handler they
                            ' call.
                            Case "list"
                                Dim incatimeout As Long = cConvert.ToLong(values(5))
                                Dim page As Integer = cConvert.ToInteger(values(6))
                                Dim limit As Integer = cConvert.ToInteger(values(7))
                                Dim isnew As Integer = cConvert.ToInteger(values(8))
                                handleaddonlprlist(clientcontext, incatimeout, page, limit, isnew)
                            Case "export"
                                Dim incathreshold As Long = cConvert.ToLong(values(5))
                                Dim page As Integer = cConvert.ToInteger(values(6))
                                Dim limit As Integer = cConvert.ToInteger(values(7))
                                Dim isnew As Integer = cConvert.ToInteger(values(8))
                                handleaddonlprexport(clientcontext, incathreshold, page, limit, isnew)
                        End Select
                End Select

            ' update places the id at values(4), so its server, address, name, user and password
            ' fields sit one index later than in add.
            Case "adminemail"
                Select Case values(3)
                    Case "add"
                        Dim server As String = values(4)
                        Dim address As String = values(5)
                        Dim name As String = values(6)
                        Dim alertuser As String = values(7)
                        ' The credential fields are passed through as raw strings, exactly as
                        ' received.
                        Dim alertpassword As String = values(8)
                        handleadminemailadd(clientcontext, server, address, name, alertuser, alertpassword)
                    Case "update"
                        Dim id As Integer = cConvert.ToInteger(values(4))
                        Dim server As String = values(5)
                        Dim address As String = values(6)
                        Dim name As String = values(7)
                        Dim alertuser As String = values(8)
                        Dim alertpassword As String = values(9)
                        handleadminemailupdate(clientcontext, id, server, address, name, alertuser, alertpassword)
                    Case "remove"
                        Dim id As Integer = cConvert.ToInteger(values(4))
                        handleadminemailremove(clientcontext, id)
                    ' test takes no arguments beyond the command words.
                    Case "test"
                        handleadminemailtest(clientcontext)
                End Select

            ' define passes the device id list as one unsplit string.
            Case "notification"
                Select Case values(3)
                    Case "define"
                        Dim deviceids As String = values(4)
                        handlenotificationdefine(clientcontext, deviceids)
                End Select

            ' set passes a name and a value, both as strings, so the handler decides how to
            ' interpret the value.
            Case "system2"
                Select Case values(3)
                    Case "set"
                        Dim name As String = values(4)
                        Dim value As String = values(5)
                        handlesystem2set(clientcontext, name, value)
                End Select

            ' function reads a Short device id and five Integer values, up to values(9).
            Case "ptzspecial"
                Select Case values(3)
                    Case "function"
                        Dim ptzsdeviceid As Short = cConvert.ToShort(values(4))
                        Dim ptzsmode As Integer = cConvert.ToInteger(values(5))
                        Dim ptzspantilt As Integer = cConvert.ToInteger(values(6))
                        Dim ptzszoom As Integer = cConvert.ToInteger(values(7))
                        Dim ptzspattern As Integer = cConvert.ToInteger(values(8))
                        Dim ptzsspeed As Integer = cConvert.ToInteger(values(9))
                        handleptzspecialfunction(clientcontext, ptzsdeviceid, ptzsmode, ptzspantilt, ptzszoom, ptzspattern, ptzsspeed)
                End Select

            ' timesource update places the id at values(4), so each of add's fields moves one
            ' index later.
            Case "timesource"
                Select Case values(3)
                    Case "add"
                        Dim name As String = values(4)
                        ' The date string is turned into a Date by cConvert.ToDate, whose parsing
                        ' rules apply to the text the client sends.
                        Dim dt As Date = cConvert.ToDate(values(5))
                        Dim dlocal As Integer = cConvert.ToInteger(values(6))
                        Dim withgps As Integer = cConvert.ToInteger(values(7))
                        Dim source As Integer = cConvert.ToInteger(values(8))
                        Dim typ As Integer = cConvert.ToInteger(values(9))
                        handletimesourceadd(clientcontext, name, dt, dlocal, withgps, source, typ)
                    Case "update"
                        Dim id As Integer = cConvert.ToInteger(values(4))
                        Dim name As String = values(5)
                        Dim dt As Date = cConvert.ToDate(values(6))
                        Dim dlocal As Integer = cConvert.ToInteger(values(7))
                        Dim withgps As Integer = cConvert.ToInteger(values(8))
                        Dim source As Integer = cConvert.ToInteger(values(9))
                        Dim typ As Integer = cConvert.ToInteger(values(10))
                        handletimesourceupdate(clientcontext, id, name, dt, dlocal, withgps, source, typ)
                    Case "remove"
                        Dim id As Integer = cConvert.ToInteger(values(4))
                        ' The remove action calls handleservertimesourceremove, whose name differs
                        ' from its add and update counterparts.
                        handleservertimesourceremove(clientcontext, id)
                End Select

            ' getall takes no arguments.
            Case "discovery"
                Select Case values(3)
                    Case "getall"
                        handlediscoverygetall(clientcontext)
                End Select

            Case "bookmark"
                Select Case values(3)
                    Case "create"
                        Dim deviceid As Short = cConvert.ToShort(values(4))
                        ' The timestamp is read as a Long, not converted to a Date.
                        Dim dt As Long = cConvert.ToLong(values(5))
                        Dim clid As Integer = cConvert.ToInteger(values(6))
                        Dim title As String = values(7)
                        Dim notes As String = values(8)
                        Dim erid As Integer = cConvert.ToInteger(values(9))
                        handlebookmarkcreate(clientcontext, deviceid, dt, clid, title, notes, erid)
                    Case "delete"
                        ' delete reads its id first, as Long, then the device id and timestamp.
                        ' create reads the device id first and its id as Integer.
                        Dim clid As Long = cConvert.ToLong(values(4))
                        Dim deviceid As Short = cConvert.ToShort(values(5))
                        Dim dt As Long = cConvert.ToLong(values(6))
                        handlebookmarkdelete(clientcontext, clid, deviceid, dt)
                End Select

            ' backuptask update places the id at values(4), shifting create's twelve fields one
            ' index later, so update needs indexes up to values(15).
            Case "backuptask"
                Select Case values(3)
                    Case "create"
                        Dim name As String = values(4)
                        Dim description As String = values(5)
                        Dim encrypt As String = values(6)
                        Dim password As String = values(7)
                        Dim targetid As Integer = cConvert.ToInteger(values(8))
                        Dim startdt As Date = cConvert.ToDate(values(9))
                        Dim repeatinterval As Integer = cConvert.ToInteger(values(10))
                        ' The frequency field is converted to a Date, the same as the start value.
                        Dim frequency As Date = cConvert.ToDate(values(11))
                        Dim actions As Integer = cConvert.ToInteger(values(12))
                        Dim targetstatus As Integer = cConvert.ToInteger(values(13))
                        Dim enabled As Integer = cConvert.ToInteger(values(14))
                        handlebackuptaskcreate(clientcontext, name, description, encrypt, password, targetid, startdt, repeatinterval, frequency, actions, targetstatus, enabled)
                    ' update's fields match create's one position later, from values(5) to
                    ' values(15).
                    Case "update"
                        Dim id As Integer = cConvert.ToInteger(values(4))
                        Dim name As String = values(5)
                        Dim description As String = values(6)
                        Dim encrypt As String = values(7)
                        Dim password As String = values(8)
                        Dim targetid As Integer = cConvert.ToInteger(values(9))
                        Dim startdt As Date = cConvert.ToDate(values(10))
                        Dim repeatinterval As Integer = cConvert.ToInteger(values(11))
                        Dim frequency As Date = cConvert.ToDate(values(12))
                        Dim actions As Integer = cConvert.ToInteger(values(13))
                        Dim targetstatus As Integer = cConvert.ToInteger(values(14))
                        Dim enabled As Integer = cConvert.ToInteger(values(15))
                        handlebackuptaskupdate(clientcontext, id, name, description, encrypt, password, targetid, startdt, repeatinterval, frequency, actions, targetstatus, enabled)
                    Case "remove"
                        Dim id As Integer = cConvert.ToInteger(values(4))
                        handlebackuptaskremove(clientcontext, id)
                End Select

            ' Each camera action passes its own command string from values(4); open and close add
            ' a Short handle at values(5).
            Case "camera"
                Select Case values(3)
                    Case "prepare"
                        Dim camprepcommand As String = values(4)
                        handlecameraprepare(clientcontext, camprepcommand)
                    Case "open"
                        Dim camopencommand As String = values(4)
                        ' open also reads a Long media id and a raw payload string, at values(6)
                        ' and values(7).
                        Dim camopenhandle As Short = cConvert.ToShort(values(5))
                        Dim camopenmediaid As Long = cConvert.ToLong(values(6))
                        Dim camopenpayload As String = values(7)
                        handlecameraopen(clientcontext, camopencommand, camopenhandle, camopenmediaid, camopenpayload)
                    Case "close"
                        Dim camclosecommand As String = values(4)
                        Dim camclosehandle As Short = cConvert.ToShort(values(5))
                        handlecameraclose(clientcontext, camclosecommand, camclosehandle)
                End Select

        End Select
        Finally
            ' The lock is released on every path that entered the Try: after a normal handler
            ' return, after an unmatched command word, and before any exception propagates.
            centralunlock()
        End Try

    End Sub


End Class

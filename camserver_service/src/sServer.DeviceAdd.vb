' Manages the server's device and recording-rule records and loads the system settings. Each
' handler first writes to the database through serverdata, grouping related writes between
' EnsureAtomicStart and EnsureAtomicStop. It then reloads the affected tables into the cached
' serverdataset with refreshserverdataset. Next it broadcasts the change to every client through
' clientcommander and answers the requesting client context with a result message. Device adds
' also depend on the detection results held in detectorparams, and readsystem fills the shared
' atssystem settings that the add path later reads for frame rates.
Imports atscomm.cConvert
Imports System.Net.Sockets
Imports System.Threading
Imports priraren
Imports atscommon
Imports atscomm
Imports atsupdate
Imports dalvenia
Imports atsasqlnet
Imports atsva
Imports atsnet
Imports atstiming
Imports privaza
Imports selrorex
Imports drasario
Imports zalvatra
Imports System.Convert
Imports System.Math

Partial Public Class sServer
    Inherits System.ServiceProcess.ServiceBase


#Region "Members"


#End Region

    ''' <summary>
    ''' Adds one device and replies "ok", "error" or "refused" to clientcontext; a rejection writes
    ''' nothing. An accepted add writes the device with its first stream, motion configuration and
    ''' recording-rule slots. For a detected device (devicetypeid 0) it also copies the detected
    ''' type, profiles, versions and service addresses under the same id. It then reloads the cache,
    ''' broadcasts, and attaches the device.
    ''' </summary>
    Private Sub handledeviceadd(ByVal clientcontext As Short, ByVal deviceid As Short, ByVal devicename As String, ByVal devicetypeid As Integer, ByVal address As String, ByVal port As Integer, ByVal username As String, ByVal password As String, ByVal dynamicid As Long)

        ' A positive dynamicid must equal detectordynamicid, so the detected data read from
        ' detectorparams further down belongs to the detection the client asked about. For
        ' example, dynamicid 7 while detectordynamicid is 8 gives "error". A dynamicid of 0 or
        ' less skips this check.
        If dynamicid > 0 AndAlso dynamicid <> detectordynamicid Then
            clientcommander.SendCommand(New String() {"device", "addresult", cConvert.ToString(deviceid), "error"}, clientcontext, False, 0, False)
            Exit Sub
        End If

        ' Searches the cached DEVICES table for a row with the same address and port. Single
        ' quotes are doubled so an address containing an apostrophe stays one literal in the
        ' filter. serverrow is reused at the end for the new device's own row.
        Dim serverrow As cServerDataSet.DEVICESRow() = serverdataset.DEVICES.Select("address='" & address.Replace("'", "''") & "' AND port=" & cConvert.ToString(port))

        ' The license limit applies only to a new address and port pair. For example, with
        ' serverdevices 16 and 16 licensed devices, a new address is refused. A device at an
        ' address and port already stored gets past this check.
        If UBound(serverrow) < 0 AndAlso cCommon.GetLicensedNumber(serverdataset) >= serverdevices Then
            clientcommander.SendCommand(New String() {"device", "addresult", cConvert.ToString(deviceid), "refused"}, clientcontext, False, 0, False)
            Exit Sub
        End If


        Dim devicetyperow As cDeviceType
        ' Written unchanged into the profile column of the new stream row.
        Dim rtype As String = "axrtpu"

        Dim devicemediatyperow As cAdministratorDataSet.DEVICETYPEMEDIATYPESRow()
        Dim devicemediatypeid As Integer
        Dim dynamicprofile As String

        ' A positive devicetypeid takes the static type and the mediatypeid of the first
        ' DEVICETYPEMEDIATYPES row for its sharedtypeid, and leaves the stream token empty.
        ' Otherwise the detected type is used, mediatypeid is 0, and the first detected profile's
        ' token becomes the stream token. Index 0 requires at least one matching row or detected
        ' profile.
        If devicetypeid > 0 Then
            devicetyperow = getstaticdevicetype(devicetypeid)
            devicemediatyperow = administratordataset.DEVICETYPEMEDIATYPES.Select("devicetypeid=" & cConvert.ToString(devicetyperow.sharedtypeid))
            devicemediatypeid = devicemediatyperow(0).mediatypeid

            dynamicprofile = ""
        Else

            devicetyperow = detectorparams.outdynamictype
            devicemediatypeid = 0

            dynamicprofile = detectorparams.outdynamicprofiles(0).token
        End If

        ' Comes from the chosen type's autptz. It is stored in DEVICES.ptz and repeated in the
        ' broadcast.
        Dim devicemotionptz = devicetyperow.autptz

        ' Every insert for the device, including the symbolic names, lies between this call and
        ' EnsureAtomicStop. The cache is refreshed only after that bracket closes.
        serverdata.EnsureAtomicStart()

        ' Only the identity and connection fields come from the caller. Most other columns get
        ' fixed defaults: recordingruleid 0, persistent 1, mediastoreid 1, fixed geo font, symbol
        ' and color, and 0 for the remaining flags.
        serverdata.RunOnce("INSERT INTO DEVICES(id,name,devicetypeid,address,port,username,password," &
                                       "ptz,recordingruleid,audiomode,persistent," &
                                       "tourid,geolevel,geocoorx,geocoory,geofontset,geosymbol,geocolor,lpr,usessl,mediastoreid,audiodeviceid,lprrepeat,detailoffset,recordoffset,encrypt,timesync) " &
                           "VALUES(" & cConvert.ToString(deviceid) & ",'" & devicename.Replace("'", "''") & "'," & cConvert.ToString(devicetypeid) & ",'" & address.Replace("'", "''") & "'," & cConvert.ToString(port) & ",'" & username.Replace("'", "''") & "','" & password.Replace("'", "''") & "'," &
                                    cConvert.ToString(devicemotionptz) & ",0,0,1," &
                                    "0,0,0,0,'Webdings',78,9109504,0,0,1,0,0,0,0,0,0)")

        ' Creates a single stream with streamid 1. Its frame rates are copied from atssystem as
        ' they stand at add time, so later system changes do not alter this row.
        serverdata.RunOnce("INSERT INTO STREAMS(deviceid,streamid,mediatypeid,resolutionid,framerate,primaryframerate,secondaryframerate,compression,profile,bitrate,maxbitrate,bitratepriority,rotation,custom,virtual,token,buffer) " &
                           "VALUES(" & cConvert.ToString(deviceid) & ",1," & cConvert.ToString(devicemediatypeid) & ",0,0," & cConvert.ToString(atssystem.primaryframerate) & "," & cConvert.ToString(atssystem.secondaryframerate) & ",0" &
                                     ",'" & rtype & "',0,0" &
                                     ",0,0,1,0,'" & dynamicprofile.Replace("'", "''") & "',0)")

        ' Default motion settings with the mask from getdefaultmotionmask, keyed by the device id.
        serverdata.RunOnce("INSERT INTO MOTIONCONFIGURATION(id,sensitivity,history,objectsize,fpm,mask) " &
                           "VALUES(" & cConvert.ToString(deviceid) & ",60,30,20,60,'" & getdefaultmotionmask() & "')")

        ' All four extra recording-rule slots start at -1. handlerecordingruleremove later sets to
        ' 0 any slot that points at a removed rule.
        serverdata.RunOnce("INSERT INTO DEVICERECORDINGRULE(deviceid,recordingruleid2,recordingruleid3,recordingruleid4,recordingruleid5) " &
                           "VALUES(" & cConvert.ToString(deviceid) & ",-1,-1,-1,-1)")

        ' Only a detected device gets its own type row, keyed by the device id itself, so each
        ' detected device carries a private copy of its type. The analytics column is written as 0
        ' here.
        If devicetypeid = 0 Then

            serverdata.RunOnce("INSERT INTO DYNAMICTYPES(id,typename,autptz,ports,brandid,motiondetection,inputs,outputs,audiomode,friendname,customstreams,autotracking,patrolling,relativezoom,fakevideo,virtualports,sharedtypeid,analytics,authtype) " &
                               "VALUES(" & cConvert.ToString(deviceid) & ",'" & devicetyperow.typename.Replace("'", "''") & "'," & cConvert.ToString(devicetyperow.autptz) & "," & cConvert.ToString(devicetyperow.ports) & "," & cConvert.ToString(devicetyperow.brandid) & "," & cConvert.ToString(devicetyperow.motiondetection) & "," & cConvert.ToString(devicetyperow.inputs) & "," & cConvert.ToString(devicetyperow.outputs) & "," & cConvert.ToString(devicetyperow.audiomode) & ",'" & devicetyperow.friendname.Replace("'", "''") & "'," & cConvert.ToString(devicetyperow.customstreams) & "," & cConvert.ToString(devicetyperow.autotracking) & "," & cConvert.ToString(devicetyperow.patrolling) & "," & cConvert.ToString(devicetyperow.relativezoom) & "," & cConvert.ToString(devicetyperow.fakevideo) & "," & cConvert.ToString(devicetyperow.virtualports) & "," & cConvert.ToString(devicetyperow.sharedtypeid) & ",0," & cConvert.ToString(devicetyperow.authtype) & ")")

            ' Writes one row per detected profile with removed=0, which matches the filter used
            ' when DYNAMICPROFILE is reloaded below.
            For profilenr As Integer = 0 To UBound(detectorparams.outdynamicprofiles)
                serverdata.RunOnce("INSERT INTO DYNAMICPROFILE(deviceid,profileid,token,name,removed) " &
                                   "VALUES(" & cConvert.ToString(deviceid) & "," & cConvert.ToString(detectorparams.outdynamicprofiles(profilenr).id) & ",'" & detectorparams.outdynamicprofiles(profilenr).token.Replace("'", "''") & "','" & detectorparams.outdynamicprofiles(profilenr).name.Replace("'", "''") & "',0)")
            Next

            serverdata.RunOnce("INSERT INTO DYNAMICVERSION(id,versions) " &
                                           "VALUES(" & cConvert.ToString(deviceid) & ",'" & detectorparams.outdynamicversions.Replace("'", "''") & "')")

            ' Stores the detected service addresses. getdynamicaddressrow reads them back at
            ' attach time using the same device id.
            serverdata.RunOnce("INSERT INTO DYNAMICADDRESS(id,deviceservice,mediaservice,ptzservice,eventservice,analyticsservice,imagingservice) " &
                                           "VALUES(" & cConvert.ToString(deviceid) & ",'" & detectorparams.outdynamicdeviceaddress.Replace("'", "''") & "','" & detectorparams.outdynamicmediaaddress.Replace("'", "''") & "','" & detectorparams.outdynamicptzaddress.Replace("'", "''") & "','" & detectorparams.outdynamiceventaddress.Replace("'", "''") & "','" & detectorparams.outdynamicanalyticsaddress.Replace("'", "''") & "','" & detectorparams.outdynamicimagingservice.Replace("'", "''") & "')")
        End If

        ' Input and output names are registered only when port equals 1, still inside the atomic
        ' bracket.
        If port = 1 Then registersymbolicnames(deviceid, devicetyperow)

        serverdata.EnsureAtomicStop()

        ' These reloads must come before the broadcasts and the Selects below. Those Selects index
        ' element 0 of the cached rows, which exist only after the new rows are loaded.
        refreshserverdataset("DEVICES", "id", "")
        refreshserverdataset("STREAMS", "deviceid,streamid", "")
        refreshserverdataset("MOTIONCONFIGURATION", "id", "")
        refreshserverdataset("DYNAMICTYPES", "id", "")
        refreshserverdataset("DYNAMICPROFILE", "deviceid,profileid", "removed=0")
        refreshserverdataset("DYNAMICVERSION", "id", "")
        refreshserverdataset("DYNAMICADDRESS", "id", "")
        refreshserverdataset("SYMBOLICNAMES", "id", "")
        refreshserverdataset("DEVICERECORDINGRULE", "deviceid", "")

        ' For a detected device, the dynamic type and its profiles are broadcast before the device
        ' add message. Clients therefore already hold the type by the time the device that uses it
        ' arrives.
        If devicetypeid = 0 Then
            With devicetyperow
                clientcommander.SendCommandToAll(New String() {"dynamictype", "add", cConvert.ToString(deviceid), .typename, cConvert.ToString(.autptz), cConvert.ToString(.ports), cConvert.ToString(.brandid), cConvert.ToString(.motiondetection), cConvert.ToString(.inputs), cConvert.ToString(.outputs), cConvert.ToString(.audiomode), .friendname, cConvert.ToString(.customstreams), cConvert.ToString(.autotracking), cConvert.ToString(.patrolling), cConvert.ToString(.relativezoom), cConvert.ToString(.fakevideo), cConvert.ToString(.virtualports), cConvert.ToString(.sharedtypeid), cConvert.ToString(.analytics), cConvert.ToString(.authtype)})

                For profilenr As Integer = 0 To UBound(detectorparams.outdynamicprofiles)
                    With detectorparams.outdynamicprofiles(profilenr)
                        clientcommander.SendCommandToAll(New String() {"dynamicprofile", "add", cConvert.ToString(deviceid), cConvert.ToString(.id), cConvert.ToString(.token), cConvert.ToString(.name)})
                    End With
                Next
            End With
        End If

        ' Every client receives the full device record, including the stored credentials and the
        ' applied frame rates. After that, only the requester receives "ok".
        clientcommander.SendCommandToAll(New String() {"device", "add", cConvert.ToString(deviceid), devicename, cConvert.ToString(devicetypeid), address, cConvert.ToString(port), username, password, cConvert.ToString(devicemotionptz), cConvert.ToString(devicemediatypeid), cConvert.ToString(atssystem.primaryframerate), cConvert.ToString(atssystem.secondaryframerate), dynamicprofile})
        clientcommander.SendCommand(New String() {"device", "addresult", cConvert.ToString(deviceid), "ok"}, clientcontext, False, 0, False)

        ' Reads the new device and its stream 1 back from the refreshed cache, so attachdevice
        ' works on the same row objects the rest of the server uses.
        serverrow = serverdataset.DEVICES.Select("id=" & cConvert.ToString(deviceid))
        Dim streamrows As cServerDataSet.STREAMSRow() = serverdataset.STREAMS.Select("deviceid=" & cConvert.ToString(deviceid) & " AND streamid=1")

        Dim audiorow As cServerDataSet.DEVICESRow = getaudiodevicerow(serverrow(0), serverdataset)

        ' Starts handling the device with its stream, its audio device row and that row's type,
        ' and its dynamic address row.
        attachdevice(serverrow(0), streamrows(0), audiorow, getdevicetype(audiorow, False), getdynamicaddressrow(CShort(serverrow(0).id), serverdataset), Nothing, False)

        ' Pushes the recorder and live states for the new device id to clients.
        sendrecorderstates(-1, deviceid)
        sendlivestates(-1, deviceid)
    End Sub

    ''' <summary>
    ''' Inserts one empty name per input and then one per output, with consecutive ids starting from
    ''' a single getnewvalue call. nameid restarts at 1 in each group. For example, 2 inputs, 1
    ''' output and a starting id of 50 give 50 INPUT 1, 51 INPUT 2, 52 OUTPUT 1. A type with no
    ''' inputs and no outputs inserts nothing.
    ''' </summary>
    Private Sub registersymbolicnames(ByVal deviceid As Short, ByVal devicetype As cDeviceType)

        Dim symbolicnameid As Integer = getnewvalue("SYMBOLICNAMES", "id", "")

        For nameid As Integer = 0 To devicetype.inputs - 1
            serverdata.RunOnce("INSERT INTO SYMBOLICNAMES(id,deviceid,[group],nameid,name) " &
                                       "VALUES(" & cConvert.ToString(symbolicnameid) & "," & cConvert.ToString(deviceid) & ",'INPUT'," & cConvert.ToString(nameid + 1) & ",'')")

            symbolicnameid = symbolicnameid + 1
        Next

        For nameid As Integer = 0 To devicetype.outputs - 1
            serverdata.RunOnce("INSERT INTO SYMBOLICNAMES(id,deviceid,[group],nameid,name) " &
                                       "VALUES(" & cConvert.ToString(symbolicnameid) & "," & cConvert.ToString(deviceid) & ",'OUTPUT'," & cConvert.ToString(nameid + 1) & ",'')")

            symbolicnameid = symbolicnameid + 1
        Next

    End Sub

    ''' <summary>
    ''' Reloads every cached table that removedevicedata changes, so the cache matches the database
    ''' after deletions. The batch handler calls it once after all devices are deleted rather than
    ''' once per device. EVENTSOURCES reloads only active rows.
    ''' </summary>
    Private Sub removedevicedataset()

        refreshserverdataset("DYNAMICADDRESS", "id", "")
        refreshserverdataset("DYNAMICVERSION", "id", "")
        refreshserverdataset("DYNAMICTYPES", "id", "")
        refreshserverdataset("DYNAMICPROFILE", "deviceid,profileid", "removed=0")
        refreshserverdataset("DYNAMICEVENT", "deviceid,sourceid", "")
        refreshserverdataset("PRESETS", "deviceid,id", "")
        refreshserverdataset("MOTIONCONFIGURATION", "id", "")
        refreshserverdataset("TOURS", "id", "")
        refreshserverdataset("TOURACTIONS", "tourid,actionid", "")
        refreshserverdataset("MOTIONWINDOWS", "deviceid,windowid", "")
        refreshserverdataset("EVENTSOURCES", "id", "active=1")
        refreshserverdataset("SYMBOLICNAMES", "id", "")
        refreshserverdataset("STREAMS", "deviceid,streamid", "")
        refreshserverdataset("DEVICERECORDINGRULE", "deviceid", "")
        refreshserverdataset("DEVICES", "id", "")

    End Sub

    ''' <summary>
    ''' Deletes all stored data for one device inside one atomic bracket and leaves the cache
    ''' untouched. It first clears audiodeviceid on any other device that used this one as its audio
    ''' source, so no row keeps pointing at the removed id. The DEVICES row is deleted last.
    ''' </summary>
    Private Sub removedevicedata(ByVal deviceid As Short)

        serverdata.EnsureAtomicStart()

        serverdata.RunOnce("UPDATE DEVICES SET audiodeviceid=0 WHERE audiodeviceid=" & cConvert.ToString(deviceid))

        serverdata.RunOnce("DELETE FROM DYNAMICADDRESS WHERE id=" & cConvert.ToString(deviceid))
        serverdata.RunOnce("DELETE FROM DYNAMICVERSION WHERE id=" & cConvert.ToString(deviceid))
        serverdata.RunOnce("DELETE FROM DYNAMICTYPES WHERE id=" & cConvert.ToString(deviceid))
        serverdata.RunOnce("DELETE FROM DYNAMICPROFILE WHERE deviceid=" & cConvert.ToString(deviceid))
        serverdata.RunOnce("DELETE FROM DYNAMICEVENT WHERE deviceid=" & cConvert.ToString(deviceid))

        serverdata.RunOnce("DELETE FROM PRESETS WHERE deviceid=" & cConvert.ToString(deviceid))

        serverdata.RunOnce("DELETE FROM MOTIONCONFIGURATION WHERE id=" & cConvert.ToString(deviceid))

        serverdata.RunOnce("DELETE FROM TOURS WHERE deviceid=" & cConvert.ToString(deviceid))

        serverdata.RunOnce("DELETE FROM TOURACTIONS WHERE deviceid=" & cConvert.ToString(deviceid))

        serverdata.RunOnce("DELETE FROM MOTIONWINDOWS WHERE deviceid=" & cConvert.ToString(deviceid))

        serverdata.RunOnce("DELETE FROM EVENTSOURCES WHERE deviceid=" & cConvert.ToString(deviceid))

        serverdata.RunOnce("DELETE FROM SYMBOLICNAMES WHERE deviceid=" & cConvert.ToString(deviceid))

        serverdata.RunOnce("DELETE FROM STREAMS WHERE deviceid=" & cConvert.ToString(deviceid))

        serverdata.RunOnce("DELETE FROM DEVICERECORDINGRULE WHERE deviceid=" & cConvert.ToString(deviceid))

        serverdata.RunOnce("DELETE FROM DEVICES WHERE id=" & cConvert.ToString(deviceid))

        serverdata.EnsureAtomicStop()

    End Sub

    ''' <summary>
    ''' Accepts a comma-separated id list. For example, "3,7" detaches, deletes and marks offline
    ''' device 3, then device 7. After the loop it refreshes the cache once, updates the license
    ''' status, broadcasts the original list unchanged, and replies "ok".
    ''' </summary>
    Private Sub handleserverdeviceremovebatch(ByVal clientcontext As Short, ByVal deviceids As String)

        Dim msg As String() = New String(2) {}

        Dim deviceidvalues As String() = deviceids.Split(","c)

        Dim deviceid As Short
        For itemnr As Integer = 0 To UBound(deviceidvalues)
            deviceid = toShort(deviceidvalues(itemnr))

            ' Detaching comes before the database deletion, so the running device is stopped while
            ' its rows still exist.
            detachdevice(deviceid, False)

            removedevicedata(deviceid)

            updatedevicelivestatus(deviceid, 0)
        Next

        ' License status is recomputed only after the cache no longer contains the removed
        ' devices.
        removedevicedataset()

        updatelicensestatus()

        msg(0) = "device"
        msg(1) = "removebatch"
        msg(2) = deviceids
        clientcommander.SendCommandToAll(msg)

        msg = New String(3) {}
        msg(0) = "device"
        msg(1) = "removebatchresult"
        msg(2) = deviceids
        msg(3) = "ok"
        clientcommander.SendCommand(msg, clientcontext, False, 0, False)

    End Sub

    ''' <summary>
    ''' Adds or updates a recording rule, using the rule name as the key. An existing name keeps its
    ''' id and all fields are overwritten; a new name gets an id from getnewvalue. Both cases
    ''' broadcast "add" with the id, and the requester gets "addresult" keyed by name.
    ''' </summary>
    Private Sub handlerecordingruleadd(ByVal clientcontext As Short, ByVal rulename As String, ByVal fpslow As Integer, ByVal fpsaverage As Integer, ByVal fpshigh As Integer, ByVal fpsspeedup As Integer, ByVal schedule0 As String, ByVal schedule1 As String, ByVal schedule2 As String, ByVal schedule3 As String, ByVal schedule4 As String, ByVal schedule5 As String, ByVal schedule6 As String, ByVal audio As Integer, ByVal prealarm As Integer, ByVal prealarmduration As Integer, ByVal prealarmrate As Integer)

        Dim noinstance As Boolean
        Dim recordingruleid As Integer

        Dim sqlstring As String

        ' The first column of the matching row is taken as the rule id. The shared serverset field
        ' holds the reader.
        serverset = serverdata.RunResult("SELECT * FROM RECORDINGRULES WHERE name='" & rulename.Replace("'", "''") & "'")

        If serverset.Read Then
            recordingruleid = toInteger(serverset.Item(0))
            noinstance = False
        Else
            noinstance = True
            recordingruleid = getnewvalue("RECORDINGRULES", "id", "")
        End If

        If noinstance Then
            sqlstring = "INSERT INTO RECORDINGRULES(id,name,low,average,high,speedup,schedule0,schedule1,schedule2,schedule3,schedule4,schedule5,schedule6,audio,prealarm,prealarmduration,prealarmrate) " &
                        "VALUES (" & cConvert.ToString(recordingruleid) & ",'" & rulename.Replace("'", "''") & "'," & cConvert.ToString(fpslow) & "," & cConvert.ToString(fpsaverage) & "," & cConvert.ToString(fpshigh) & "," & cConvert.ToString(fpsspeedup) & ",'" & schedule0.Replace("'", "''") & "','" & schedule1.Replace("'", "''") & "','" & schedule2.Replace("'", "''") & "','" & schedule3.Replace("'", "''") & "','" & schedule4.Replace("'", "''") & "','" & schedule5.Replace("'", "''") & "','" & schedule6.Replace("'", "''") & "'," & cConvert.ToString(audio) & "," & cConvert.ToString(prealarm) & "," & cConvert.ToString(prealarmduration) & "," & cConvert.ToString(prealarmrate) & ")"
        Else
            sqlstring = "UPDATE RECORDINGRULES SET name='" & rulename.Replace("'", "''") & "',low=" & cConvert.ToString(fpslow) & ",average=" & cConvert.ToString(fpsaverage) & ",high=" & cConvert.ToString(fpshigh) & ",speedup=" & cConvert.ToString(fpsspeedup) & ",schedule0='" & schedule0.Replace("'", "''") & "',schedule1='" & schedule1.Replace("'", "''") & "',schedule2='" & schedule2.Replace("'", "''") & "',schedule3='" & schedule3.Replace("'", "''") & "',schedule4='" & schedule4.Replace("'", "''") & "',schedule5='" & schedule5.Replace("'", "''") & "',schedule6='" & schedule6.Replace("'", "''") & "',audio=" & cConvert.ToString(audio) & ",prealarm=" & cConvert.ToString(prealarm) & ",prealarmduration=" & cConvert.ToString(prealarmduration) & ",prealarmrate=" & cConvert.ToString(prealarmrate) & " WHERE id=" & cConvert.ToString(recordingruleid)
        End If
        serverdata.RunOnce(sqlstring)

        refreshserverdataset("RECORDINGRULES", "id", "")

        ' Indexes 0 to 18 carry the id, the name, four frame rates, seven schedules and four audio
        ' or prealarm values, in the same order as the insert.
        Dim msg As String() = New String(18) {}
        msg(0) = "recordingrule"
        msg(1) = "add"
        msg(2) = cConvert.ToString(recordingruleid)
        msg(3) = rulename
        msg(4) = cConvert.ToString(fpslow)
        msg(5) = cConvert.ToString(fpsaverage)
        msg(6) = cConvert.ToString(fpshigh)
        msg(7) = cConvert.ToString(fpsspeedup)
        msg(8) = schedule0
        msg(9) = schedule1
        msg(10) = schedule2
        msg(11) = schedule3
        msg(12) = schedule4
        msg(13) = schedule5
        msg(14) = schedule6
        msg(15) = cConvert.ToString(audio)
        msg(16) = cConvert.ToString(prealarm)
        msg(17) = cConvert.ToString(prealarmduration)
        msg(18) = cConvert.ToString(prealarmrate)
        clientcommander.SendCommandToAll(msg)

        msg = New String(3) {}
        msg(0) = "recordingrule"
        msg(1) = "addresult"
        msg(2) = rulename
        msg(3) = "ok"
        clientcommander.SendCommand(msg, clientcontext, False, 0, False)

        ' Only an update causes record streams to be recomputed for every cached device at the
        ' current day and quarter index. After a plain insert, no device is refreshed.
        If Not noinstance Then

            For devicenr As Integer = 0 To serverdataset.DEVICES.Rows.Count - 1
                managerecordstreams(serverdataset.DEVICES(devicenr), timer.GetDayIndex, timer.GetQuarterIndex, False, False)
            Next

            sendrecorderstates(-1, 0)
        End If

    End Sub

    ''' <summary>
    ''' Clears every reference to the rule before deleting it: DEVICES.recordingruleid and the four
    ''' DEVICERECORDINGRULE slots are set to 0, all within one atomic bracket. The three affected
    ''' tables are then reloaded, the removal is broadcast, and the requester gets "ok".
    ''' </summary>
    Private Sub handlerecordingruleremove(ByVal clientcontext As Short, ByVal recordingruleid As Integer)

        serverdata.EnsureAtomicStart()
        serverdata.RunOnce("UPDATE DEVICES SET recordingruleid=0 WHERE recordingruleid=" & cConvert.ToString(recordingruleid))
        serverdata.RunOnce("UPDATE DEVICERECORDINGRULE SET recordingruleid2=0 WHERE recordingruleid2=" & cConvert.ToString(recordingruleid))
        serverdata.RunOnce("UPDATE DEVICERECORDINGRULE SET recordingruleid3=0 WHERE recordingruleid3=" & cConvert.ToString(recordingruleid))
        serverdata.RunOnce("UPDATE DEVICERECORDINGRULE SET recordingruleid4=0 WHERE recordingruleid4=" & cConvert.ToString(recordingruleid))
        serverdata.RunOnce("UPDATE DEVICERECORDINGRULE SET recordingruleid5=0 WHERE recordingruleid5=" & cConvert.ToString(recordingruleid))
        serverdata.RunOnce("DELETE FROM RECORDINGRULES WHERE id=" & cConvert.ToString(recordingruleid))
        serverdata.EnsureAtomicStop()

        refreshserverdataset("DEVICES", "id", "")
        refreshserverdataset("DEVICERECORDINGRULE", "deviceid", "")
        refreshserverdataset("RECORDINGRULES", "id", "")

        Dim msg As String() = New String(2) {}
        msg(0) = "recordingrule"
        msg(1) = "remove"
        msg(2) = cConvert.ToString(recordingruleid)
        clientcommander.SendCommandToAll(msg)

        msg = New String(2) {}
        msg(0) = "recordingrule"
        msg(1) = "removeresult"
        msg(2) = "ok"
        clientcommander.SendCommand(msg, clientcontext, False, 0, False)

        Dim deviceid As Short
        ' Recomputes record streams for every device, because any of them may have just lost its
        ' rule. States are then pushed with 0 as the device argument.
        For devicenr As Integer = 0 To serverdataset.DEVICES.Rows.Count - 1
            deviceid = CShort(serverdataset.DEVICES(devicenr).id)
            managerecordstreams(serverdataset.DEVICES(devicenr), timer.GetDayIndex, timer.GetQuarterIndex, False, False)
        Next

        sendrecorderstates(-1, 0)

    End Sub

    ''' <summary>
    ''' Reads SYSTEM as key/value rows, with column 0 as the key and column 1 as the value, into the
    ''' shared atssystem settings. Keys not listed here are ignored. If a key appears twice, the
    ''' later row wins. VERSION is kept as text and the other values are converted to integers.
    ''' </summary>
    Private Sub readsystem()
        serverset = serverdata.RunResult("SELECT * FROM SYSTEM")
        Dim sid As String
        While serverset.Read
            sid = serverset.Item(0)
            If sid = "ADMINISTRATORPORT" Then
                atssystem.administratorport = toInteger(serverset.Item(1))
            ElseIf sid = "SERVERPORT" Then
                atssystem.serverport = toInteger(serverset.Item(1))
            ElseIf sid = "MULTICASTMEDIAPORT" Then
                atssystem.multicastmediaport = toInteger(serverset.Item(1))
            ElseIf sid = "PRIMARYFRAMERATE" Then
                atssystem.primaryframerate = toInteger(serverset.Item(1))
            ElseIf sid = "SECONDARYFRAMERATE" Then
                atssystem.secondaryframerate = toInteger(serverset.Item(1))
            ElseIf sid = "VERSION" Then
                atssystem.version = serverset.Item(1)
            ElseIf sid = "EVENTPORT" Then
                atssystem.eventport = toInteger(serverset.Item(1))
            ElseIf sid = "EVENTENCODING" Then
                atssystem.eventencoding = toInteger(serverset.Item(1))
            ElseIf sid = "LPRTHRESHOLD" Then
                atssystem.lprthreshold = toInteger(serverset.Item(1))
            ElseIf sid = "LPRUNKNOWNCHARS" Then
                atssystem.lprunknownchars = toInteger(serverset.Item(1))
            ElseIf sid = "VIRTUALPORT" Then
                atssystem.virtualport = toInteger(serverset.Item(1))
            ElseIf sid = "FEATURELEVEL" Then
                atssystem.featurelevel = toInteger(serverset.Item(1))
            ElseIf sid = "LPRGRAMMARFILTER" Then
                atssystem.lprgrammarfilter = toInteger(serverset.Item(1))
            End If
        End While

        ' The control code is computed after all SYSTEM rows have been read.
        atssystem.controlcode = getcontrolcode()

    End Sub

End Class

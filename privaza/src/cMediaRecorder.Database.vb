Imports atscomm
Imports atsasqlnet

Partial Public Class cMediaRecorder

    ''' <summary>
    ''' Creates the recorder tables that are missing and registers the numbered statements on them.
    ''' data is one recorder's own database: atom (the first sample of each device's 2-minute atom,
    ''' and the bytes it holds), event and bookmark. control is shared by all recorders: stat and
    ''' statex, one row per day, device and store (storeid = recorder id). A stat hour is a bitmask:
    ''' bits 0-29 the recorded 2-minute blocks, bit 30 an event, bit 31 a bookmark. A statex hour is
    ''' 60 hex digits, one per minute. Statements 100 and 200 are the service's reads of data.
    ''' </summary>
    Public Shared Sub PrepareDatabases(ByVal control As cASQLData, ByVal data As cASQLData)
        Dim zeros As String = "'" & StrDup(60, "0"c) & "'"
        Dim statcolumns As String = ""
        Dim statexcolumns As String = ""
        Dim statzero As String = ""
        Dim statexzero As String = ""
        Dim hourkey As String

        For hour As Integer = 0 To 23
            statcolumns &= ",h" & cConvert.ToString(hour) & " INTEGER DEFAULT 0"
            statexcolumns &= ",h" & cConvert.ToString(hour) & " TEXT DEFAULT " & zeros
        Next
        data.RunOnce("CREATE TABLE IF NOT EXISTS atom(atomid INTEGER NOT NULL,deviceid INTEGER NOT NULL,mediacycle INTEGER,mediapointer INTEGER,mediasize INTEGER DEFAULT 0,PRIMARY KEY(atomid,deviceid))")
        data.RunOnce("CREATE TABLE IF NOT EXISTS event(deviceid INTEGER,eventsourceid INTEGER,timestamp INTEGER,eventdata TEXT)")
        data.RunOnce("CREATE TABLE IF NOT EXISTS bookmark(id INTEGER,deviceid INTEGER,timestamp INTEGER,created INTEGER,userinternalid INTEGER,name TEXT,description TEXT)")
        control.RunOnce("CREATE TABLE IF NOT EXISTS stat(day INTEGER,deviceid INTEGER,storeid INTEGER" & statcolumns & ",PRIMARY KEY(day,deviceid,storeid))")
        control.RunOnce("CREATE TABLE IF NOT EXISTS statex(day INTEGER,deviceid INTEGER,storeid INTEGER" & statexcolumns & ",PRIMARY KEY(day,deviceid,storeid))")

        ' A restart inside an atom keeps the row of its first sample.
        data.PrepareQuery(1000, "INSERT OR IGNORE INTO atom(atomid,deviceid,mediacycle,mediapointer) VALUES(?,?,?,?)")
        data.PrepareQuery(1020, "UPDATE atom SET mediasize=? WHERE atomid=? AND deviceid=?")
        data.PrepareQuery(1030, "SELECT atomid,deviceid,mediacycle,mediapointer FROM atom ORDER BY atomid")
        data.PrepareQuery(1040, "DELETE FROM atom WHERE atomid=? AND deviceid=?")
        ' An expired atom that is still a device's open atom keeps its row, so a later run deletes
        ' its file, but counts no media.
        data.PrepareQuery(1050, "UPDATE atom SET mediasize=0 WHERE atomid=? AND deviceid=?")
        data.PrepareQuery(1070, "DELETE FROM event WHERE timestamp<?")
        data.PrepareQuery(1080, "INSERT INTO event(deviceid,eventsourceid,timestamp,eventdata) VALUES(?,?,?,?)")
        data.PrepareQuery(1090, "DELETE FROM bookmark WHERE timestamp<?")
        data.PrepareQuery(100, "SELECT * FROM event WHERE deviceid=? AND timestamp>=? AND timestamp<? ORDER BY timestamp")
        data.PrepareQuery(200, "SELECT atomid FROM atom WHERE atomid>=? AND deviceid=? ORDER BY atomid LIMIT 1")

        control.PrepareQuery(1010, "SELECT * FROM stat WHERE day=? AND deviceid=? AND storeid=?")
        control.PrepareQuery(1011, "INSERT INTO stat(day,deviceid,storeid) VALUES(?,?,?)")
        control.PrepareQuery(1060, "DELETE FROM stat WHERE day<? AND storeid=?")
        control.PrepareQuery(2010, "SELECT * FROM statex WHERE day=? AND deviceid=? AND storeid=?")
        control.PrepareQuery(2011, "INSERT INTO statex(day,deviceid,storeid) VALUES(?,?,?)")
        control.PrepareQuery(2060, "DELETE FROM statex WHERE day<? AND storeid=?")
        ' Per hour h: 1100/2100 set the hour, 1200/2200 clear the hours before it, 1300 keeps the
        ' bits of a mask, 1400 marks an event, 2300 puts zeros before the digits from a position.
        For hour As Integer = 0 To 23
            hourkey = "h" & cConvert.ToString(hour)
            control.PrepareQuery(1100 + hour, "UPDATE stat SET " & hourkey & "=? WHERE day=? AND deviceid=? AND storeid=?")
            control.PrepareQuery(1300 + hour, "UPDATE stat SET " & hourkey & "=(" & hourkey & "&?) WHERE day=? AND storeid=?")
            control.PrepareQuery(1400 + hour, "UPDATE stat SET " & hourkey & "=(" & hourkey & "|1073741824) WHERE day=? AND deviceid=? AND storeid=?")
            control.PrepareQuery(2100 + hour, "UPDATE statex SET " & hourkey & "=? WHERE day=? AND deviceid=? AND storeid=?")
            control.PrepareQuery(2300 + hour, "UPDATE statex SET " & hourkey & "=?||substr(" & hourkey & ",?) WHERE day=? AND storeid=?")
            If hour > 0 Then
                control.PrepareQuery(1200 + hour, "UPDATE stat SET " & statzero & " WHERE day=? AND storeid=?")
                control.PrepareQuery(2200 + hour, "UPDATE statex SET " & statexzero & " WHERE day=? AND storeid=?")
                statzero &= ","
                statexzero &= ","
            End If
            statzero &= hourkey & "=0"
            statexzero &= hourkey & "=" & zeros
        Next
    End Sub

End Class

' Moves the service's Access database (server.mdb in the data folder) into a SQLite file
' (server.db), and deletes the Access file once the copy succeeds. It first compacts the mdb and
' reads the VERSION row from its SYSTEM table. It then runs a chain of upgrade steps, each moving
' the schema one version forward, until the file reaches 4.0.2; some steps refill reference tables
' from a second Access file, iserver.mdb, which is opened alongside. Only a file that ends at
' 4.0.2 is converted, through createtables and then copytables on a reopened connection. All
' upgrade work shares one connection and one reused command, so every data reader is closed before
' that command runs another statement.
Imports System.IO
Imports System.ServiceProcess
Imports System.Web.Services.Protocols
Imports System.Data.OleDb

Imports atscomm
Imports atscomm.cConvert
Imports atscommon
Imports atscommon.mGlobal

Imports dalvenia
Imports atsasqlnet
Imports atsasqlnet.cASQLData

Partial Public Class sServer
    Inherits ServiceBase


    ''' <summary>
    ''' Returns True when there is no server.mdb, or when the conversion finished and server.mdb was
    ''' deleted. Returns False when the upgraded version fails the 4.0.2 check, when an existing
    ''' server.db cannot be deleted, or when server.mdb cannot be deleted after the copy. Exceptions
    ''' raised while opening either Access file or running an upgrade statement are not caught here
    ''' and reach the caller.
    ''' </summary>
    Private Function checkmdbdata() As Boolean
        ' The path is built by plain concatenation, so datapath must already end with a directory
        ' separator.
        Dim mdbpathfilename As String = datapath + "server.mdb"
        ' Target SQLite file, placed next to server.mdb in the same data folder.
        Dim sqlitepathfilename As String
        Dim mdbconnectionstring As String
        Dim sqlitedata As cASQLData
        Dim mdbconnection As OleDbConnection
        Dim mdbcmd As OleDbCommand
        Dim ireader As OleDbDataReader
        ' Starts False and is set only inside the final 4.0.1 step. Every step hands its new
        ' version to the next one, so any file that needed an upgrade in this call reaches that
        ' step, and the flag then triggers a second compaction. A file already at 4.0.2 leaves the
        ' flag False.
        Dim ddatabaseextracted As Boolean
        ' Loop index shared by the device, symbolic-name and motion-configuration loops in several
        ' steps.
        Dim ipos As Integer

        'No access database file at data path
        If Not File.Exists(mdbpathfilename) Then Return True

        'Compact & Repair access databse file
        compactaccessdatabase(mdbpathfilename, "YOUR_DATABASE_PASSWORD")

        'Open connection with mdb file
        mdbconnectionstring = "Provider=Microsoft.Jet.OleDb.4.0;Data Source=" + datapath + "server.mdb;Jet OLEDB:Database Password=YOUR_DATABASE_PASSWORD;"
        ' This connection and the single command made from it carry every upgrade statement; each
        ' step's transaction is attached to this command.
        mdbconnection = New OleDbConnection
        mdbconnection.ConnectionString = mdbconnectionstring
        mdbconnection.Open()
        mdbcmd = mdbconnection.CreateCommand

        'Get version from access and update if needed
        Dim iserverpathfilename As String = _
        "Provider=Microsoft.Jet.OleDb.4.0;Data Source=" + datapath + "iserver.mdb;Jet OLEDB:Database Password=YOUR_DATABASE_PASSWORD;"
        Dim iserverconnection As New OleDbConnection
        iserverconnection.ConnectionString = iserverpathfilename
        iserverconnection.Open()
        Dim iservercmd As OleDbCommand = iserverconnection.CreateCommand
        ' The scalar is stored as a String and compared as exact text below. A value that matches
        ' no step, such as a version older than 3.1.0, runs nothing and later fails the 4.0.2
        ' check.
        mdbcmd.CommandText = "SELECT [value] FROM SYSTEM WHERE variable = 'VERSION'"
        Dim version As String = mdbcmd.ExecuteScalar
        ' The steps are separate Ifs, not ElseIfs. Each step updates version, so the next If sees
        ' the new value. A 3.1.0 file passes through every step in one call, while a 3.9.0 file
        ' starts at the 3.9.0 step. Each step opens its own transaction on the shared command and
        ' writes the new VERSION inside it, so the stored version advances together with the
        ' step's changes when Commit runs.
        If version = "3.1.0" Then
            Dim t As OleDbTransaction = mdbconnection.BeginTransaction
            mdbcmd.Transaction = t
            mdbcmd.CommandText = "UPDATE SYSTEM SET [value] = '3.1.1' WHERE variable = 'VERSION'"
            mdbcmd.ExecuteNonQuery()
            version = "3.1.1"
            t.Commit()
        End If
        ' The active column is added and then set to 1 for every existing event source by an
        ' explicit UPDATE, rather than relying on the DEFAULT for rows that already exist.
        If version = "3.1.1" Then
            Dim t As OleDbTransaction = mdbconnection.BeginTransaction
            mdbcmd.Transaction = t
            mdbcmd.CommandText = "ALTER TABLE EVENTSOURCES ADD COLUMN active SMALLINT DEFAULT 0"
            mdbcmd.ExecuteNonQuery()
            mdbcmd.CommandText = "UPDATE EVENTSOURCES SET active=1"
            mdbcmd.ExecuteNonQuery()
            mdbcmd.CommandText = "ALTER TABLE EVENTSOURCES ALTER COLUMN eventduration INTEGER DEFAULT 0"
            mdbcmd.ExecuteNonQuery()
            mdbcmd.CommandText = "ALTER TABLE EVENTSOURCES ALTER COLUMN eventresettime INTEGER DEFAULT 0"
            mdbcmd.ExecuteNonQuery()
            ' New settings are added as SYSTEM rows holding text values. An INSERT adds a row even
            ' when the name is already present, unless the table's own key prevents it.
            mdbcmd.CommandText = "INSERT INTO SYSTEM(variable,[value]) VALUES('EVENTPORT','8505')"
            mdbcmd.ExecuteNonQuery()
            mdbcmd.CommandText = "UPDATE SYSTEM SET [value] = '3.2.0' WHERE variable = 'VERSION'"
            mdbcmd.ExecuteNonQuery()
            version = "3.2.0"
            t.Commit()
        End If
        ' Steps that only rewrite VERSION (3.2.0, 3.4.0, 3.9.2 and 4.0.1) still use a transaction,
        ' and they keep the chain unbroken so later steps can match.
        If version = "3.2.0" Then
            Dim t As OleDbTransaction = mdbconnection.BeginTransaction
            mdbcmd.Transaction = t
            mdbcmd.CommandText = "UPDATE SYSTEM SET [value] = '3.2.1' WHERE variable = 'VERSION'"
            mdbcmd.ExecuteNonQuery()
            version = "3.2.1"
            t.Commit()
        End If
        If version = "3.2.1" Then
            Dim t As OleDbTransaction = mdbconnection.BeginTransaction
            mdbcmd.Transaction = t
            ' EVENTENCODING is stored as a text value in SYSTEM like the other settings. TOURS and
            ' TOURACTIONS are created empty in this step.
            mdbcmd.CommandText = "INSERT INTO SYSTEM(variable,[value]) VALUES('EVENTENCODING','20127')"
            mdbcmd.ExecuteNonQuery()
            mdbcmd.CommandText = "CREATE TABLE TOURS(id INTEGER DEFAULT 0 PRIMARY KEY, " + _
                                 "deviceid SMALLINT DEFAULT 0, " + _
                                 "name TEXT(50) WITH COMPRESSION)"
            mdbcmd.ExecuteNonQuery()
            mdbcmd.CommandText = "CREATE TABLE TOURACTIONS(tourid INTEGER DEFAULT 0, " + _
                                 "actionid SMALLINT DEFAULT 0, " + _
                                 "deviceid SMALLINT DEFAULT 0, " + _
                                 "presetid SMALLINT DEFAULT 0, " + _
                                 "presettype SMALLINT DEFAULT 0, " + _
                                 "speed SMALLINT DEFAULT 0, " + _
                                 "delay SMALLINT DEFAULT 0)"
            mdbcmd.ExecuteNonQuery()
            mdbcmd.CommandText = "CREATE INDEX i1 ON TOURACTIONS(tourid)"
            mdbcmd.ExecuteNonQuery()
            mdbcmd.CommandText = "CREATE INDEX i2 ON TOURACTIONS(actionid)"
            mdbcmd.ExecuteNonQuery()
            ' The WITH PRIMARY index makes (tourid, actionid) the primary key, so a tour can hold
            ' each action id only once. The single-column indexes i1 and i2 support lookups by
            ' either column alone.
            mdbcmd.CommandText = "CREATE INDEX pi ON TOURACTIONS(tourid, actionid) WITH PRIMARY"
            mdbcmd.ExecuteNonQuery()
            ' Existing devices and media stores get explicit zero values in the new columns.
            mdbcmd.CommandText = "ALTER TABLE DEVICES ADD COLUMN tourid INTEGER DEFAULT 0"
            mdbcmd.ExecuteNonQuery()
            mdbcmd.CommandText = "UPDATE DEVICES SET tourid=0"
            mdbcmd.ExecuteNonQuery()
            mdbcmd.CommandText = "ALTER TABLE MEDIASTORES ADD COLUMN hourlimit INTEGER DEFAULT 0"
            mdbcmd.ExecuteNonQuery()
            mdbcmd.CommandText = "UPDATE MEDIASTORES SET hourlimit = 0"
            mdbcmd.ExecuteNonQuery()
            mdbcmd.CommandText = "UPDATE SYSTEM SET [value] = '3.3.0' WHERE variable = 'VERSION'"
            mdbcmd.ExecuteNonQuery()
            version = "3.3.0"
            t.Commit()
        End If
        If version = "3.3.0" Then
            Dim t As OleDbTransaction = mdbconnection.BeginTransaction
            mdbcmd.Transaction = t
            ' The CLIENTPORT row is renamed in place to SERVERPORT and given the value 8502. If no
            ' CLIENTPORT row exists, this step creates no SERVERPORT row.
            mdbcmd.CommandText = "UPDATE SYSTEM SET variable = 'SERVERPORT', [value] = '8502' WHERE variable = 'CLIENTPORT'"
            mdbcmd.ExecuteNonQuery()
            mdbcmd.CommandText = "DELETE FROM SYSTEM WHERE variable = 'MEDIAPORT' OR variable = 'UPDATEPORT' OR variable = 'RECORDERPORT'"
            mdbcmd.ExecuteNonQuery()
            ' Six geo columns are added, then one UPDATE gives every existing device the same
            ' default values.
            mdbcmd.CommandText = "ALTER TABLE DEVICES ADD COLUMN geolevel INTEGER DEFAULT 0"
            mdbcmd.ExecuteNonQuery()
            mdbcmd.CommandText = "ALTER TABLE DEVICES ADD COLUMN geocoorx FLOAT DEFAULT 0"
            mdbcmd.ExecuteNonQuery()
            mdbcmd.CommandText = "ALTER TABLE DEVICES ADD COLUMN geocoory FLOAT DEFAULT 0"
            mdbcmd.ExecuteNonQuery()
            mdbcmd.CommandText = "ALTER TABLE DEVICES ADD COLUMN geofontset TEXT(50) WITH COMPRESSION"
            mdbcmd.ExecuteNonQuery()
            mdbcmd.CommandText = "ALTER TABLE DEVICES ADD COLUMN geosymbol INTEGER DEFAULT 0"
            mdbcmd.ExecuteNonQuery()
            mdbcmd.CommandText = "ALTER TABLE DEVICES ADD COLUMN geocolor INTEGER DEFAULT 0"
            mdbcmd.ExecuteNonQuery()
            mdbcmd.CommandText = "UPDATE DEVICES SET geolevel = 0, geocoorx = 0, geocoory = 0, geofontset = 'Webdings', geosymbol = 78, geocolor = 9109504"
            mdbcmd.ExecuteNonQuery()
            mdbcmd.CommandText = "UPDATE SYSTEM SET [value] = '3.4.0' WHERE variable = 'VERSION'"
            mdbcmd.ExecuteNonQuery()
            version = "3.4.0"
            t.Commit()
        End If
        If version = "3.4.0" Then
            Dim t As OleDbTransaction = mdbconnection.BeginTransaction
            mdbcmd.Transaction = t
            mdbcmd.CommandText = "UPDATE SYSTEM SET [value] = '3.5.0' WHERE variable = 'VERSION'"
            mdbcmd.ExecuteNonQuery()
            version = "3.5.0"
            t.Commit()
        End If
        If version = "3.5.0" Then
            Dim t As OleDbTransaction = mdbconnection.BeginTransaction
            mdbcmd.Transaction = t
            ' Every existing device gets lpr 0.
            mdbcmd.CommandText = "ALTER TABLE DEVICES ADD COLUMN lpr SMALLINT DEFAULT 0"
            mdbcmd.ExecuteNonQuery()
            mdbcmd.CommandText = "UPDATE DEVICES SET lpr=0"
            mdbcmd.ExecuteNonQuery()
            ' The order matters: medialimit is added and filled from hourlimit before hourlimit is
            ' dropped. Dropping first would lose the stored limits.
            mdbcmd.CommandText = "ALTER TABLE MEDIASTORES ADD COLUMN medialimit INTEGER DEFAULT 0"
            mdbcmd.ExecuteNonQuery()
            mdbcmd.CommandText = "UPDATE MEDIASTORES SET medialimit=hourlimit"
            mdbcmd.ExecuteNonQuery()
            mdbcmd.CommandText = "ALTER TABLE MEDIASTORES DROP COLUMN hourlimit"
            mdbcmd.ExecuteNonQuery()
            mdbcmd.CommandText = "ALTER TABLE MEDIASTORES ADD COLUMN metalimit INTEGER DEFAULT 0"
            mdbcmd.ExecuteNonQuery()
            ' Every store gets metalimit 17520. The 3.9.1 step later overwrites it with 4320, and
            ' the 3.9.3 step moves the first store's value into SYSTEM2.
            mdbcmd.CommandText = "UPDATE MEDIASTORES SET metalimit=17520"
            mdbcmd.ExecuteNonQuery()
            mdbcmd.CommandText = "INSERT INTO SYSTEM(variable,[value]) VALUES('LPRTHRESHOLD','950')"
            mdbcmd.ExecuteNonQuery()
            mdbcmd.CommandText = "INSERT INTO SYSTEM(variable,[value]) VALUES('LPRUNKNOWNCHARS','0')"
            mdbcmd.ExecuteNonQuery()
            mdbcmd.CommandText = "UPDATE SYSTEM SET [value]='3.6.0' WHERE variable='VERSION'"
            mdbcmd.ExecuteNonQuery()
            version = "3.6.0"
            t.Commit()
        End If
        If version = "3.6.0" Then
            Dim t As OleDbTransaction = mdbconnection.BeginTransaction
            mdbcmd.Transaction = t
            mdbcmd.CommandText = "INSERT INTO SYSTEM(variable,[value]) VALUES('VIRTUALPORT','8506')"
            mdbcmd.ExecuteNonQuery()
            mdbcmd.CommandText = "UPDATE SYSTEM SET [value]='3.6.5' WHERE variable='VERSION'"
            mdbcmd.ExecuteNonQuery()
            version = "3.6.5"
            t.Commit()
        End If
        If version = "3.6.5" Then
            Dim t As OleDbTransaction = mdbconnection.BeginTransaction
            mdbcmd.Transaction = t
            ' MEDIATYPES gains id 3 by a direct insert. The four device reference tables are
            ' emptied and then refilled from iserver.mdb, so their contents always match that file
            ' rather than merging with old rows.
            mdbcmd.CommandText = "INSERT INTO MEDIATYPES(id,type) VALUES(3,'H264')"
            mdbcmd.ExecuteNonQuery()
            mdbcmd.CommandText = "DELETE FROM DEVICEBRANDS"
            mdbcmd.ExecuteNonQuery()
            mdbcmd.CommandText = "DELETE FROM DEVICETYPES"
            mdbcmd.ExecuteNonQuery()
            mdbcmd.CommandText = "DELETE FROM DEVICETYPEMEDIATYPES"
            mdbcmd.ExecuteNonQuery()
            mdbcmd.CommandText = "DELETE FROM DEVICETYPERESOLUTIONS"
            mdbcmd.ExecuteNonQuery()
            ' copytabledata reads through iservercmd and writes through mdbcmd. Any writes made
            ' through mdbcmd run under the step's open transaction.
            copytabledata(iservercmd, mdbcmd, "DEVICEBRANDS", "id,name", False, True)
            copytabledata(iservercmd, mdbcmd, "DEVICETYPES", "id,typename,autptz,ports,brandid,motiondetection,inputs,outputs,audiomode", False, True, False, False, False, False, False, False, False)
            copytabledata(iservercmd, mdbcmd, "DEVICETYPEMEDIATYPES", "devicetypeid,mediatypeid", False, False)
            copytabledata(iservercmd, mdbcmd, "DEVICETYPERESOLUTIONS", "devicetypeid,resolutionid", False, False)
            mdbcmd.CommandText = "ALTER TABLE DEVICES ALTER COLUMN recordingruleid INTEGER DEFAULT 0"
            mdbcmd.ExecuteNonQuery()
            ' STREAMS takes over the per-device media settings. Its primary key is the (deviceid,
            ' streamid) pair, set by the pi index.
            mdbcmd.CommandText = "CREATE TABLE STREAMS(deviceid INTEGER DEFAULT 0, " + _
                                 "streamid INTEGER DEFAULT 0, " + _
                                 "mediatypeid INTEGER DEFAULT 0, " + _
                                 "resolutionid INTEGER DEFAULT 0, " + _
                                 "framerate INTEGER DEFAULT 0, " + _
                                 "primaryframerate INTEGER DEFAULT 0, " + _
                                 "secondaryframerate INTEGER DEFAULT 0, " + _
                                 "[compression] INTEGER DEFAULT 0, " + _
                                 "profile TEXT(20) WITH COMPRESSION, " + _
                                 "bitrate INTEGER DEFAULT 0, " + _
                                 "maxbitrate INTEGER DEFAULT 0, " + _
                                 "bitratepriority INTEGER DEFAULT 0)"
            mdbcmd.ExecuteNonQuery()
            mdbcmd.CommandText = "CREATE INDEX i1 ON STREAMS(deviceid)"
            mdbcmd.ExecuteNonQuery()
            mdbcmd.CommandText = "CREATE INDEX i2 ON STREAMS(streamid)"
            mdbcmd.ExecuteNonQuery()
            mdbcmd.CommandText = "CREATE INDEX pi ON STREAMS(deviceid,streamid) WITH PRIMARY"
            mdbcmd.ExecuteNonQuery()
            ' Nulls in these four DEVICES columns are replaced with 0 before their values are
            ' copied into STREAMS. primaryframerate and secondaryframerate are copied as they are.
            mdbcmd.CommandText = "UPDATE DEVICES SET recordingruleid=0 WHERE recordingruleid IS NULL"
            mdbcmd.ExecuteNonQuery()
            mdbcmd.CommandText = "UPDATE DEVICES SET resolutionid=0 WHERE resolutionid IS NULL"
            mdbcmd.ExecuteNonQuery()
            mdbcmd.CommandText = "UPDATE DEVICES SET framerate=0 WHERE framerate IS NULL"
            mdbcmd.ExecuteNonQuery()
            mdbcmd.CommandText = "UPDATE DEVICES SET [compression]=0 WHERE [compression] IS NULL"
            mdbcmd.ExecuteNonQuery()
            ' Rows are buffered in memory and the reader is closed before any insert, because the
            ' same command object runs the inserts. Each array holds the eight selected columns in
            ' SELECT order, from 0 (id) to 7 (mpeg).
            Dim mdbsources As List(Of Object()) = New List(Of Object())
            Dim amdbsource As Object()
            Dim imdbstream As Integer
            mdbcmd.CommandText = "SELECT id,mediatypeid,resolutionid,framerate,primaryframerate,secondaryframerate,[compression],mpeg FROM DEVICES"
            ireader = mdbcmd.ExecuteReader
            Do While ireader.Read
                amdbsource = New Object(7) {}
                For ipos = 0 To 7
                    amdbsource(ipos) = ireader(ipos)
                Next
                mdbsources.Add(amdbsource)
            Loop
            ireader.Close()
            For imdbstream = 0 To mdbsources.Count - 1
                ' Each device becomes stream 1 of itself. Columns 0 to 6 are spliced into the SQL
                ' text, while mpeg is bound to the single positional ? placeholder and lands in
                ' profile. bitrate, maxbitrate and bitratepriority start at 0. For example, the
                ' device row (5, 2, 405, 25, 1, 3, 50, 'x') yields the STREAMS row (5, 1, 2, 405,
                ' 25, 1, 3, 50, 'x', 0, 0, 0).
                mdbcmd.CommandText = "INSERT INTO STREAMS (deviceid,streamid,mediatypeid,resolutionid,framerate,primaryframerate,secondaryframerate,[compression],profile,bitrate,maxbitrate,bitratepriority) VALUES (" + _
                                     cConvert.ToString(mdbsources(imdbstream)(0)) + ",1," + _
                                     cConvert.ToString(mdbsources(imdbstream)(1)) + "," + _
                                     cConvert.ToString(mdbsources(imdbstream)(2)) + "," + _
                                     cConvert.ToString(mdbsources(imdbstream)(3)) + "," + _
                                     cConvert.ToString(mdbsources(imdbstream)(4)) + "," + _
                                     cConvert.ToString(mdbsources(imdbstream)(5)) + "," + _
                                     cConvert.ToString(mdbsources(imdbstream)(6)) + ",?,0,0,0)"
                mdbcmd.Parameters.Clear()
                ' OleDb matches parameters by position, so the "@profile" name does not decide
                ' where the value goes. Clearing the list first keeps exactly one parameter for
                ' the one placeholder.
                mdbcmd.Parameters.AddWithValue("@profile", cConvert.ToString(mdbsources(imdbstream)(7)))
                mdbcmd.ExecuteNonQuery()
            Next
            ' The parameter list is cleared so that the statements that follow run without a
            ' leftover profile value.
            mdbcmd.Parameters.Clear()
            ' The old per-device media columns are dropped only after every row has been copied
            ' into STREAMS.
            mdbcmd.CommandText = "ALTER TABLE DEVICES DROP COLUMN mediatypeid"
            mdbcmd.ExecuteNonQuery()
            mdbcmd.CommandText = "ALTER TABLE DEVICES DROP COLUMN resolutionid"
            mdbcmd.ExecuteNonQuery()
            mdbcmd.CommandText = "ALTER TABLE DEVICES DROP COLUMN framerate"
            mdbcmd.ExecuteNonQuery()
            mdbcmd.CommandText = "ALTER TABLE DEVICES DROP COLUMN primaryframerate"
            mdbcmd.ExecuteNonQuery()
            mdbcmd.CommandText = "ALTER TABLE DEVICES DROP COLUMN secondaryframerate"
            mdbcmd.ExecuteNonQuery()
            mdbcmd.CommandText = "ALTER TABLE DEVICES DROP COLUMN [compression]"
            mdbcmd.ExecuteNonQuery()
            mdbcmd.CommandText = "ALTER TABLE DEVICES DROP COLUMN mpeg"
            mdbcmd.ExecuteNonQuery()
            ' Every existing tour gets resumetime 90.
            mdbcmd.CommandText = "ALTER TABLE TOURS ADD COLUMN resumetime INTEGER DEFAULT 0"
            mdbcmd.ExecuteNonQuery()
            mdbcmd.CommandText = "UPDATE TOURS SET resumetime=90"
            mdbcmd.ExecuteNonQuery()
            ' This applies to every STREAMS row, including those just inserted; for example, a
            ' primaryframerate of 3 becomes 180.
            mdbcmd.CommandText = "UPDATE STREAMS SET primaryframerate=primaryframerate*60,secondaryframerate=secondaryframerate*60"
            mdbcmd.ExecuteNonQuery()
            mdbcmd.CommandText = "ALTER TABLE MEDIASTORES ADD COLUMN loglimit INTEGER DEFAULT 0"
            mdbcmd.ExecuteNonQuery()
            mdbcmd.CommandText = "UPDATE MEDIASTORES SET loglimit=4320"
            mdbcmd.ExecuteNonQuery()
            ' If MEDIASTORES is empty, a placeholder store with id 1 and path 'EMPTY' is inserted.
            ' The 3.9.3 step looks for that path and removes the stores again.
            mdbcmd.CommandText = "SELECT * FROM MEDIASTORES"
            ireader = mdbcmd.ExecuteReader
            Dim nomediastore As Boolean = Not ireader.Read()
            ireader.Close()
            If nomediastore Then
                mdbcmd.CommandText = "INSERT INTO MEDIASTORES(id,path,[size],medialimit,metalimit,loglimit) VALUES(1,'EMPTY','0',0,17520,4320)"
                mdbcmd.ExecuteNonQuery()
            End If
            ' This only changes an existing SECONDARYFRAMERATE row; it inserts none if the row is
            ' absent.
            mdbcmd.CommandText = "UPDATE SYSTEM SET [value]='180' WHERE variable='SECONDARYFRAMERATE'"
            mdbcmd.ExecuteNonQuery()
            mdbcmd.CommandText = "UPDATE SYSTEM SET [value]='3.7.0' WHERE variable='VERSION'"
            mdbcmd.ExecuteNonQuery()
            version = "3.7.0"
            t.Commit()
        End If
        If version = "3.7.0" Then
            Dim t As OleDbTransaction = mdbconnection.BeginTransaction
            mdbcmd.Transaction = t
            ' The step drops loglimit, which the 3.6.5 step added. It then refreshes the device
            ' type tables from iserver.mdb again; DEVICEBRANDS is left as it is.
            mdbcmd.CommandText = "ALTER TABLE MEDIASTORES DROP COLUMN loglimit"
            mdbcmd.ExecuteNonQuery()
            mdbcmd.CommandText = "DELETE FROM DEVICETYPES"
            mdbcmd.ExecuteNonQuery()
            mdbcmd.CommandText = "DELETE FROM DEVICETYPEMEDIATYPES"
            mdbcmd.ExecuteNonQuery()
            mdbcmd.CommandText = "DELETE FROM DEVICETYPERESOLUTIONS"
            mdbcmd.ExecuteNonQuery()
            copytabledata(iservercmd, mdbcmd, "DEVICETYPES", "id,typename,autptz,ports,brandid,motiondetection,inputs,outputs,audiomode", False, True, False, False, False, False, False, False, False)
            copytabledata(iservercmd, mdbcmd, "DEVICETYPEMEDIATYPES", "devicetypeid,mediatypeid", False, False)
            copytabledata(iservercmd, mdbcmd, "DEVICETYPERESOLUTIONS", "devicetypeid,resolutionid", False, False)
            mdbcmd.CommandText = "UPDATE SYSTEM SET [value]='3.8.0' WHERE variable='VERSION'"
            mdbcmd.ExecuteNonQuery()
            version = "3.8.0"
            t.Commit()
        End If
        If version = "3.8.0" Then
            Dim t As OleDbTransaction = mdbconnection.BeginTransaction
            mdbcmd.Transaction = t
            ' The step repeats the previous refresh and also reloads RESOLUTIONS from iserver.mdb.
            mdbcmd.CommandText = "DELETE FROM RESOLUTIONS"
            mdbcmd.ExecuteNonQuery()
            mdbcmd.CommandText = "DELETE FROM DEVICETYPES"
            mdbcmd.ExecuteNonQuery()
            mdbcmd.CommandText = "DELETE FROM DEVICETYPEMEDIATYPES"
            mdbcmd.ExecuteNonQuery()
            mdbcmd.CommandText = "DELETE FROM DEVICETYPERESOLUTIONS"
            mdbcmd.ExecuteNonQuery()
            copytabledata(iservercmd, mdbcmd, "RESOLUTIONS", "id,type,[width],[height]", False, True, False, False)
            copytabledata(iservercmd, mdbcmd, "DEVICETYPES", "id,typename,autptz,ports,brandid,motiondetection,inputs,outputs,audiomode", False, True, False, False, False, False, False, False, False)
            copytabledata(iservercmd, mdbcmd, "DEVICETYPEMEDIATYPES", "devicetypeid,mediatypeid", False, False)
            copytabledata(iservercmd, mdbcmd, "DEVICETYPERESOLUTIONS", "devicetypeid,resolutionid", False, False)
            mdbcmd.CommandText = "UPDATE SYSTEM SET [value]='3.8.5' WHERE variable='VERSION'"
            mdbcmd.ExecuteNonQuery()
            version = "3.8.5"
            t.Commit()
        End If
        If version = "3.8.5" Then
            Dim t As OleDbTransaction = mdbconnection.BeginTransaction
            mdbcmd.Transaction = t
            ' All six reference tables filled by the earlier refresh steps are dropped here. No
            ' later step in this method reads them again.
            mdbcmd.CommandText = "DROP TABLE DEVICEBRANDS"
            mdbcmd.ExecuteNonQuery()
            mdbcmd.CommandText = "DROP TABLE DEVICETYPES"
            mdbcmd.ExecuteNonQuery()
            mdbcmd.CommandText = "DROP TABLE MEDIATYPES"
            mdbcmd.ExecuteNonQuery()
            mdbcmd.CommandText = "DROP TABLE RESOLUTIONS"
            mdbcmd.ExecuteNonQuery()
            mdbcmd.CommandText = "DROP TABLE DEVICETYPEMEDIATYPES"
            mdbcmd.ExecuteNonQuery()
            mdbcmd.CommandText = "DROP TABLE DEVICETYPERESOLUTIONS"
            mdbcmd.ExecuteNonQuery()
            mdbcmd.CommandText = "UPDATE SYSTEM SET [value]='3.9.0' WHERE variable='VERSION'"
            mdbcmd.ExecuteNonQuery()
            version = "3.9.0"
            t.Commit()
        End If
        If version = "3.9.0" Then
            Dim t As OleDbTransaction = mdbconnection.BeginTransaction
            mdbcmd.Transaction = t
            ' All three rule values are multiplied by 60; for example, an average of 2 becomes
            ' 120.
            mdbcmd.CommandText = "UPDATE RECORDINGRULES SET low=low*60,average=average*60,high=high*60"
            mdbcmd.ExecuteNonQuery()
            mdbcmd.CommandText = "UPDATE SYSTEM SET [value]='3.9.1' WHERE variable='VERSION'"
            mdbcmd.ExecuteNonQuery()
            version = "3.9.1"
            t.Commit()
        End If
        If version = "3.9.1" Then
            Dim t As OleDbTransaction = mdbconnection.BeginTransaction
            mdbcmd.Transaction = t
            ' Every store's metalimit is overwritten with 4320, replacing the 17520 set in the
            ' 3.5.0 step.
            mdbcmd.CommandText = "UPDATE MEDIASTORES SET metalimit=4320"
            mdbcmd.ExecuteNonQuery()
            mdbcmd.CommandText = "ALTER TABLE EVENTSOURCES ADD COLUMN dynamicsource INTEGER DEFAULT 0"
            mdbcmd.ExecuteNonQuery()
            mdbcmd.CommandText = "ALTER TABLE EVENTSOURCES ADD COLUMN dynamicschedule INTEGER DEFAULT 0"
            mdbcmd.ExecuteNonQuery()
            mdbcmd.CommandText = "UPDATE EVENTSOURCES SET dynamicsource=0,dynamicschedule=0"
            mdbcmd.ExecuteNonQuery()
            ' Existing streams with the profile 'axrtpm' are switched to 'axrtpu'.
            mdbcmd.CommandText = "UPDATE STREAMS SET profile='axrtpu' WHERE profile='axrtpm'"
            mdbcmd.ExecuteNonQuery()
            ' Every existing device gets usessl 0. The 3.9.5 step later rewrites rows holding 1.
            mdbcmd.CommandText = "ALTER TABLE DEVICES ADD COLUMN usessl SMALLINT DEFAULT 0"
            mdbcmd.ExecuteNonQuery()
            mdbcmd.CommandText = "UPDATE DEVICES SET usessl=0"
            mdbcmd.ExecuteNonQuery()
            mdbcmd.CommandText = "UPDATE SYSTEM SET [value]='3.9.2' WHERE variable='VERSION'"
            mdbcmd.ExecuteNonQuery()
            version = "3.9.2"
            t.Commit()
        End If
        If version = "3.9.2" Then
            Dim t As OleDbTransaction = mdbconnection.BeginTransaction
            mdbcmd.Transaction = t
            mdbcmd.CommandText = "UPDATE SYSTEM SET [value]='3.9.3' WHERE variable='VERSION'"
            mdbcmd.ExecuteNonQuery()
            version = "3.9.3"
            t.Commit()
        End If
        If version = "3.9.3" Then
            Dim t As OleDbTransaction = mdbconnection.BeginTransaction
            mdbcmd.Transaction = t
            ' ADMINEMAIL is created empty. NOTIFICATION is created and then filled from
            ' iserver.mdb.
            mdbcmd.CommandText = "CREATE TABLE ADMINEMAIL(id INTEGER DEFAULT 0 PRIMARY KEY, " + _
                                 "server TEXT(100) WITH COMPRESSION, " + _
                                 "addressfrom TEXT(100) WITH COMPRESSION, " + _
                                 "addressto TEXT(100) WITH COMPRESSION, " + _
                                 "username TEXT(50) WITH COMPRESSION, " + _
                                 "[password] TEXT(50) WITH COMPRESSION)"
            mdbcmd.ExecuteNonQuery()
            mdbcmd.CommandText = "CREATE TABLE NOTIFICATION(id INTEGER DEFAULT 0 PRIMARY KEY, " + _
                                 "[event] TEXT(50) WITH COMPRESSION, " + _
                                 "email SMALLINT DEFAULT 0)"
            mdbcmd.ExecuteNonQuery()
            copytabledata(iservercmd, mdbcmd, "NOTIFICATION", "id,[event],email", False, True, False)
            ' SYSTEM2 is keyed by variable, so it holds one row per setting name.
            mdbcmd.CommandText = "CREATE TABLE SYSTEM2(variable TEXT(50) WITH COMPRESSION PRIMARY KEY, [value] TEXT(50) WITH COMPRESSION)"
            mdbcmd.ExecuteNonQuery()
            ' Only the first MEDIASTORES row is read, and its metalimit becomes the METADATALIMIT
            ' setting. The step expects at least one row; the 3.6.5 step guarantees that for files
            ' that passed through it.
            mdbcmd.CommandText = "SELECT * FROM MEDIASTORES"
            ireader = mdbcmd.ExecuteReader
            ireader.Read()
            Dim mdbmetalimit As Integer = ireader("metalimit")
            Dim mdbpath As String = ireader("path")
            ' If the first store is the 'EMPTY' placeholder, the whole table is emptied, not only
            ' that row.
            Dim edbemptymediastore As Boolean = mdbpath = "EMPTY"
            ireader.Close()
            If edbemptymediastore Then
                mdbcmd.CommandText = "DELETE FROM MEDIASTORES"
                mdbcmd.ExecuteNonQuery()
            End If
            ' The saved value is written after the reader has closed, and the metalimit column is
            ' dropped only once its value is stored.
            mdbcmd.CommandText = "INSERT INTO SYSTEM2(variable,[value]) VALUES('METADATALIMIT','" + cConvert.ToString(mdbmetalimit) + "')"
            mdbcmd.ExecuteNonQuery()
            mdbcmd.CommandText = "ALTER TABLE MEDIASTORES DROP COLUMN metalimit"
            mdbcmd.ExecuteNonQuery()
            ' Every existing device is assigned mediastoreid 1.
            mdbcmd.CommandText = "ALTER TABLE DEVICES ADD COLUMN mediastoreid INTEGER DEFAULT 0"
            mdbcmd.ExecuteNonQuery()
            mdbcmd.CommandText = "UPDATE DEVICES SET mediastoreid=1"
            mdbcmd.ExecuteNonQuery()
            mdbcmd.CommandText = "ALTER TABLE RESTRICTIONS ADD COLUMN rights TEXT(50) WITH COMPRESSION"
            mdbcmd.ExecuteNonQuery()
            mdbcmd.CommandText = "ALTER TABLE RESTRICTIONS ADD COLUMN ptzpriority INTEGER DEFAULT 0"
            mdbcmd.ExecuteNonQuery()
            ' Every restriction gets a nine-character rights string of '1's and ptzpriority 1. The
            ' 3.9.5 step extends this string.
            mdbcmd.CommandText = "UPDATE RESTRICTIONS SET rights='111111111',ptzpriority=1"
            mdbcmd.ExecuteNonQuery()
            mdbcmd.CommandText = "ALTER TABLE STREAMS ADD COLUMN rotation INTEGER DEFAULT 0"
            mdbcmd.ExecuteNonQuery()
            mdbcmd.CommandText = "UPDATE STREAMS SET rotation=0"
            mdbcmd.ExecuteNonQuery()
            ' This selects devices whose devicetypeid is strictly between 1100 and 1309, which for
            ' whole numbers means 1101 to 1308.
            Dim devices As List(Of Short) = New List(Of Short)
            mdbcmd.CommandText = "SELECT id FROM DEVICES WHERE devicetypeid>1100 AND devicetypeid<1309"
            ireader = mdbcmd.ExecuteReader
            Do While ireader.Read
                devices.Add(ireader(0))
            Loop
            ireader.Close()
            ' The next SYMBOLICNAMES id is MAX(id)+1. On an empty table MAX returns Null, so
            ' numbering starts at 1.
            mdbcmd.CommandText = "SELECT MAX(id) FROM SYMBOLICNAMES"
            Dim result As Object = mdbcmd.ExecuteScalar
            Dim nameid As Integer
            If result Is Nothing Or IsDBNull(result) Then
                nameid = 1
            Else
                nameid = CInt(result) + 1
            End If
            ' Each selected device gets an INPUT row and an OUTPUT row, both with nameid 1 and an
            ' empty name, and the id rises by one per row. With MAX(id) 10 and devices 4 and 9,
            ' the new rows are 11 (4 INPUT), 12 (4 OUTPUT), 13 (9 INPUT) and 14 (9 OUTPUT).
            For ipos = 0 To devices.Count - 1
                mdbcmd.CommandText = "INSERT INTO SYMBOLICNAMES(id,deviceid,[group],nameid,name) VALUES(" + _
                                     cConvert.ToString(nameid) + "," + cConvert.ToString(devices(ipos)) + ",'" + _
                                     "INPUT',1,'')"
                mdbcmd.ExecuteNonQuery()
                nameid += 1
                mdbcmd.CommandText = "INSERT INTO SYMBOLICNAMES(id,deviceid,[group],nameid,name) VALUES(" + _
                                     cConvert.ToString(nameid) + "," + cConvert.ToString(devices(ipos)) + ",'" + _
                                     "OUTPUT',1,'')"
                mdbcmd.ExecuteNonQuery()
                nameid += 1
            Next
            mdbcmd.CommandText = "UPDATE SYSTEM SET [value]='3.9.4' WHERE variable='VERSION'"
            mdbcmd.ExecuteNonQuery()
            version = "3.9.4"
            t.Commit()

            ' This runs after the commit, so a failure here cannot undo the 3.9.4 upgrade, and any
            ' error is swallowed. The target folder, when present, is deleted with its contents first
            ' because Directory.Move fails when the destination exists.
            If Directory.Exists(recordrootpathold) Then
                Try
                    If Directory.Exists(recordrootpaths(0)) Then Directory.Delete(recordrootpaths(0), True)
                    Directory.Move(recordrootpathold.TrimEnd(New Char() {IO.Path.DirectorySeparatorChar}), recordrootpaths(0).TrimEnd(New Char() {IO.Path.DirectorySeparatorChar}))
                Catch ex As Exception

                End Try
            End If
        End If
        ' ptz is retyped, and stored -1 values become 1, so that set flags read as 1.
        If version = "3.9.4" Then
            Dim t As OleDbTransaction = mdbconnection.BeginTransaction
            mdbcmd.Transaction = t
            mdbcmd.CommandText = "ALTER TABLE DEVICES ALTER COLUMN ptz SMALLINT DEFAULT 0"
            mdbcmd.ExecuteNonQuery()
            mdbcmd.CommandText = "UPDATE DEVICES SET ptz=1 WHERE ptz=-1"
            mdbcmd.ExecuteNonQuery()
            mdbcmd.CommandText = "ALTER TABLE STREAMS ADD COLUMN custom SMALLINT DEFAULT 0"
            mdbcmd.ExecuteNonQuery()
            mdbcmd.CommandText = "UPDATE STREAMS SET custom=1"
            mdbcmd.ExecuteNonQuery()
            ' None of the new resolution ids is the source of a later remap, so running the three
            ' updates in this order never moves a row twice.
            mdbcmd.CommandText = "UPDATE STREAMS SET resolutionid=506 WHERE resolutionid=507"
            mdbcmd.ExecuteNonQuery()
            mdbcmd.CommandText = "UPDATE STREAMS SET resolutionid=1001 WHERE resolutionid=402"
            mdbcmd.ExecuteNonQuery()
            mdbcmd.CommandText = "UPDATE STREAMS SET resolutionid=405 WHERE resolutionid=401"
            mdbcmd.ExecuteNonQuery()
            mdbcmd.CommandText = "UPDATE SYSTEM SET [value]='3.9.5' WHERE variable='VERSION'"
            mdbcmd.ExecuteNonQuery()
            version = "3.9.5"
            t.Commit()
        End If
        If version = "3.9.5" Then
            Dim t As OleDbTransaction = mdbconnection.BeginTransaction
            mdbcmd.Transaction = t
            ' SPECIALDATES and TIMESOURCE are created empty.
            mdbcmd.CommandText = "CREATE TABLE SPECIALDATES(id INTEGER DEFAULT 0 PRIMARY KEY, " + _
                                 "specialdate DATETIME, " + _
                                 "treatasday SMALLINT DEFAULT 0, " + _
                                 "periodic SMALLINT DEFAULT 0, " + _
                                 "removed SMALLINT DEFAULT 0)"
            mdbcmd.ExecuteNonQuery()
            mdbcmd.CommandText = "ALTER TABLE RECORDINGRULES ADD COLUMN prealarmduration SMALLINT DEFAULT 0"
            mdbcmd.ExecuteNonQuery()
            ' Every existing recording rule gets prealarmduration 8.
            mdbcmd.CommandText = "UPDATE RECORDINGRULES SET prealarmduration=8"
            mdbcmd.ExecuteNonQuery()
            mdbcmd.CommandText = "CREATE TABLE TIMESOURCE(id INTEGER DEFAULT 0 PRIMARY KEY, " + _
                                 "name TEXT(50) WITH COMPRESSION, " + _
                                 "basedate DATETIME, " + _
                                 "period SMALLINT DEFAULT 0, " + _
                                 "significancy SMALLINT DEFAULT 0, " + _
                                 "duration INTEGER DEFAULT 0)"
            mdbcmd.ExecuteNonQuery()
            ' In Access SQL, & concatenates text, so a '0' is appended to every rights string. For
            ' example, '111111111' from the 3.9.3 step becomes '1111111110'.
            mdbcmd.CommandText = "UPDATE RESTRICTIONS SET rights=rights & '0'"
            mdbcmd.ExecuteNonQuery()
            mdbcmd.CommandText = "ALTER TABLE DEVICES ADD COLUMN audiodeviceid INTEGER DEFAULT 0"
            mdbcmd.ExecuteNonQuery()
            mdbcmd.CommandText = "UPDATE DEVICES SET audiodeviceid=0"
            mdbcmd.ExecuteNonQuery()
            mdbcmd.CommandText = "ALTER TABLE STREAMS ADD COLUMN virtual SMALLINT DEFAULT 0"
            mdbcmd.ExecuteNonQuery()
            mdbcmd.CommandText = "UPDATE STREAMS SET virtual=0"
            mdbcmd.ExecuteNonQuery()
            Dim ivdevices As List(Of Integer) = New List(Of Integer)
            ' The ids of devices with devicetypeid 212 are collected first, then one UPDATE per
            ' device sets resolutionid 0 on all of that device's streams.
            mdbcmd.CommandText = "SELECT id FROM DEVICES WHERE devicetypeid=212"
            ireader = mdbcmd.ExecuteReader
            Do While ireader.Read
                ivdevices.Add(ireader(0))
            Loop
            ireader.Close()
            For ipos = 0 To ivdevices.Count - 1
                mdbcmd.CommandText = "UPDATE STREAMS SET resolutionid=0 WHERE deviceid=" + cConvert.ToString(ivdevices(ipos))
                mdbcmd.ExecuteNonQuery()
            Next
            ' usessl stops being a plain 0/1 value: rows holding 1 become 443, and rows holding 0
            ' stay 0.
            mdbcmd.CommandText = "UPDATE DEVICES SET usessl=443 WHERE usessl=1"
            mdbcmd.ExecuteNonQuery()
            mdbcmd.CommandText = "UPDATE SYSTEM SET [value]='3.9.6' WHERE variable='VERSION'"
            mdbcmd.ExecuteNonQuery()
            version = "3.9.6"
            t.Commit()
        End If
        If version = "3.9.6" Then
            ' Holds every device id in ascending order, so each device gets its own motion row.
            Dim aids As List(Of Integer) = New List(Of Integer)

            Dim t As OleDbTransaction = mdbconnection.BeginTransaction
            mdbcmd.Transaction = t
            mdbcmd.CommandText = "CREATE TABLE MOTIONCONFIGURATION(id INTEGER DEFAULT 0 PRIMARY KEY, " + _
                                 "sensitivity SMALLINT DEFAULT 0, " + _
                                 "history SMALLINT DEFAULT 0, " + _
                                 "objectsize SMALLINT DEFAULT 0, " + _
                                 "fpm SMALLINT DEFAULT 0, " + _
                                 "mask TEXT WITH COMPRESSION)"
            mdbcmd.ExecuteNonQuery()
            ' The reader is drained into aids and closed before the inserts reuse the command.
            mdbcmd.CommandText = "SELECT id FROM DEVICES ORDER BY id"
            ireader = mdbcmd.ExecuteReader
            Do While ireader.Read
                aids.Add(ireader(0))
            Loop
            ireader.Close()
            ' The mask is fetched once and embedded between single quotes in each INSERT. Every
            ' device gets id equal to its device id and the same values 60, 30, 20 and 60.
            Dim amask As String = getdefaultmotionmask()
            For ipos = 0 To aids.Count - 1
                mdbcmd.CommandText = "INSERT INTO MOTIONCONFIGURATION(id,sensitivity,history,objectsize,fpm,mask) VALUES(" + cConvert.ToString(aids(ipos)) + _
                                     ",60,30,20,60,'" + amask + "')"
                mdbcmd.ExecuteNonQuery()
            Next
            ' DYNAMICTYPES, DYNAMICPROFILE, DYNAMICADDRESS and DYNAMICVERSION are created empty.
            ' DYNAMICPROFILE gets a (deviceid, profileid) primary key through the pi index.
            mdbcmd.CommandText = "CREATE TABLE DYNAMICTYPES(id INTEGER DEFAULT 0 PRIMARY KEY, " + _
                                 "typename TEXT(100) WITH COMPRESSION, " + _
                                 "autptz SMALLINT DEFAULT 0, " + _
                                 "ports SMALLINT DEFAULT 0, " + _
                                 "brandid INTEGER DEFAULT 0, " + _
                                 "motiondetection INTEGER DEFAULT 0, " + _
                                 "inputs SMALLINT DEFAULT 0, " + _
                                 "outputs SMALLINT DEFAULT 0, " + _
                                 "audiomode SMALLINT DEFAULT 0, " + _
                                 "friendname TEXT(50) WITH COMPRESSION, " + _
                                 "customstreams SMALLINT DEFAULT 0, " + _
                                 "autotracking SMALLINT DEFAULT 0, " + _
                                 "patrolling SMALLINT DEFAULT 0, " + _
                                 "relativezoom SMALLINT DEFAULT 0, " + _
                                 "fakevideo SMALLINT DEFAULT 0, " + _
                                 "virtualports SMALLINT DEFAULT 0, " + _
                                 "sharedtypeid INTEGER DEFAULT 0)"
            mdbcmd.ExecuteNonQuery()
            mdbcmd.CommandText = "CREATE TABLE DYNAMICPROFILE(deviceid INTEGER DEFAULT 0, " + _
                                 "profileid INTEGER DEFAULT 0, " + _
                                 "token TEXT(200) WITH COMPRESSION, " + _
                                 "name TEXT(200) WITH COMPRESSION, " + _
                                 "removed SMALLINT DEFAULT 0)"
            mdbcmd.ExecuteNonQuery()
            mdbcmd.CommandText = "CREATE TABLE DYNAMICADDRESS(id INTEGER DEFAULT 0, " + _
                                 "deviceservice TEXT(200) WITH COMPRESSION, " + _
                                 "mediaservice TEXT(200) WITH COMPRESSION, " + _
                                 "ptzservice TEXT(200) WITH COMPRESSION, " + _
                                 "eventservice TEXT(200) WITH COMPRESSION, " + _
                                 "analyticsservice TEXT(200) WITH COMPRESSION, " + _
                                 "imagingservice TEXT(200) WITH COMPRESSION)"
            mdbcmd.ExecuteNonQuery()
            mdbcmd.CommandText = "CREATE INDEX i1 ON DYNAMICPROFILE(deviceid)"
            mdbcmd.ExecuteNonQuery()
            mdbcmd.CommandText = "CREATE INDEX i2 ON DYNAMICPROFILE(profileid)"
            mdbcmd.ExecuteNonQuery()
            mdbcmd.CommandText = "CREATE INDEX pi ON DYNAMICPROFILE(deviceid,profileid) WITH PRIMARY"
            mdbcmd.ExecuteNonQuery()
            ' Existing streams get an empty-string token.
            mdbcmd.CommandText = "ALTER TABLE STREAMS ADD COLUMN token TEXT(200) WITH COMPRESSION"
            mdbcmd.ExecuteNonQuery()
            mdbcmd.CommandText = "UPDATE STREAMS SET token=''"
            mdbcmd.ExecuteNonQuery()
            mdbcmd.CommandText = "CREATE TABLE DYNAMICVERSION(id INTEGER DEFAULT 0 PRIMARY KEY, " + _
                                 "versions TEXT(250) WITH COMPRESSION)"
            mdbcmd.ExecuteNonQuery()
            mdbcmd.CommandText = "ALTER TABLE DEVICES ADD COLUMN lprrepeat SMALLINT DEFAULT 0"
            mdbcmd.ExecuteNonQuery()
            ' lprrepeat follows lpr: 0 stays 0 and any positive lpr gives 1. Rows whose lpr
            ' matches neither condition are not touched by either update.
            mdbcmd.CommandText = "UPDATE DEVICES SET lprrepeat=0 WHERE lpr=0"
            mdbcmd.ExecuteNonQuery()
            mdbcmd.CommandText = "UPDATE DEVICES SET lprrepeat=1 WHERE lpr>0"
            mdbcmd.ExecuteNonQuery()
            mdbcmd.CommandText = "UPDATE SYSTEM SET [value]='4.0.0' WHERE variable='VERSION'"
            mdbcmd.ExecuteNonQuery()
            version = "4.0.0"
            t.Commit()
        End If
        If version = "4.0.0" Then
            Dim t As OleDbTransaction = mdbconnection.BeginTransaction
            mdbcmd.Transaction = t
            ' Existing dynamic types get analytics 0 and authtype 1, and existing devices get both
            ' offsets set to 0.
            mdbcmd.CommandText = "ALTER TABLE DYNAMICTYPES ADD COLUMN analytics INTEGER DEFAULT 0"
            mdbcmd.ExecuteNonQuery()
            mdbcmd.CommandText = "ALTER TABLE DYNAMICTYPES ADD COLUMN authtype SMALLINT DEFAULT 0"
            mdbcmd.ExecuteNonQuery()
            mdbcmd.CommandText = "UPDATE DYNAMICTYPES SET analytics=0,authtype=1"
            mdbcmd.ExecuteNonQuery()
            mdbcmd.CommandText = "ALTER TABLE DEVICES ADD COLUMN detailoffset SMALLINT DEFAULT 0"
            mdbcmd.ExecuteNonQuery()
            mdbcmd.CommandText = "ALTER TABLE DEVICES ADD COLUMN recordoffset SMALLINT DEFAULT 0"
            mdbcmd.ExecuteNonQuery()
            mdbcmd.CommandText = "UPDATE DEVICES SET detailoffset=0,recordoffset=0"
            mdbcmd.ExecuteNonQuery()
            mdbcmd.CommandText = "UPDATE SYSTEM SET [value]='4.0.1' WHERE variable='VERSION'"
            mdbcmd.ExecuteNonQuery()
            version = "4.0.1"
            t.Commit()
        End If
        If version = "4.0.1" Then
            Dim t As OleDbTransaction = mdbconnection.BeginTransaction
            mdbcmd.Transaction = t
            mdbcmd.CommandText = "UPDATE SYSTEM SET [value]='4.0.2' WHERE variable='VERSION'"
            mdbcmd.ExecuteNonQuery()
            version = "4.0.2"
            ' This flag is set inside the last step, just before its commit, and is what triggers
            ' the second compaction.
            ddatabaseextracted = True
            t.Commit()
        End If

        ' Both connections are closed before the second compaction, so the file is no longer held
        ' open when it is rewritten.
        iserverconnection.Close()
        mdbconnection.Close()

        If ddatabaseextracted Then
            compactaccessdatabase(mdbpathfilename, "YOUR_DATABASE_PASSWORD")
        End If

        ' A file is converted only when its version, after the steps, equals 4.0.2. If the
        ' comparison converts to True, which for the usual CompareTo contract means the versions
        ' differ, the method returns False and leaves server.mdb in place. An unrecognised
        ' starting version ends here.
        Dim iversion As New cVersion(4, 0, 2)
        Dim mdbversion As cVersion = cVersion.FromString(version)
        If mdbversion.CompareTo(iversion) Then Return False

        ' Any old server.db is removed so the copy starts from an empty file. If removal fails,
        ' the method returns False and keeps the already upgraded server.mdb for the next attempt.
        sqlitepathfilename = datapath + "server.db"
        If File.Exists(sqlitepathfilename) Then
            Try
                File.Delete(sqlitepathfilename)
            Catch ex As Exception
                Return False
            End Try
        End If

        ' The connection is reopened from the saved string because the earlier connection was
        ' closed for compaction.
        mdbconnection = New OleDbConnection
        mdbconnection.ConnectionString = mdbconnectionstring
        mdbconnection.Open()

        sqlitedata = New cASQLData
        sqlitedata.Open(sqlitepathfilename)

        ' createtables runs before copytables so that the destination tables exist when the rows
        ' arrive.
        createtables(sqlitedata)
        copytables(mdbconnection, sqlitedata)

        ' Both sides are closed before server.mdb is deleted.
        sqlitedata.Close()
        mdbconnection.Close()

        ' server.mdb is deleted last. If that fails, the method returns False and server.db stays
        ' behind. The next call finds the file at 4.0.2, runs no upgrade step, deletes server.db
        ' and converts again.
        Try
            File.Delete(mdbpathfilename)
        Catch ex As Exception
            Return False
        End Try

        Return True
    End Function

End Class

' Migrates configuration data from older databases into the current store. copytabledata copies
' one table's rows between two OLE DB connections, and compactaccessdatabase compacts a Jet
' database into a sibling file and swaps it in. createtables builds the current schema through
' cASQLData inside an EnsureAtomicStart/EnsureAtomicStop pair. copytables then reads every user
' table from an OLE DB source and inserts its rows, as SQL literals built per column type, into
' destination tables of the same name, such as those createtables defines.
Option Explicit On

Imports Microsoft.VisualBasic.DateAndTime
Imports Microsoft.VisualBasic.Conversion
Imports System.Net.Sockets
Imports System.Timers
Imports System.IO
Imports Microsoft.Win32
Imports VB = Microsoft.VisualBasic
Imports System.Environment
Imports atsasqlnet
Imports atscommon.mCommon
Imports atscommon.mResolution
Imports atscomm.cCapabilities
Imports atscomm.mComm
Imports atscomm.mCrypt
Imports atscomm.mEvents
Imports atscomm.cLanguage
Imports atscomm.mBrands
Imports atsva.mVideo

Partial Public Class sServer
    Inherits System.ServiceProcess.ServiceBase




#Region "version 3.1.1 compatibility functions"
    ''' <summary>
    ''' Rows are read through newdatacommand and written through isdatacommand. The length of quotes
    ''' decides how many leading columns, by position, are copied, so columns must name that many
    ''' columns in the same order. Example: quotes = (False, True), row (5, "O'Neil") gives INSERT
    ''' INTO T(id,name) VALUES(5,'O''Neil').
    ''' </summary>
    Private Sub copytabledata(ByVal newdatacommand As Data.OleDb.OleDbCommand, ByVal isdatacommand As Data.OleDb.OleDbCommand, ByVal table As String, ByVal columns As String, ByVal ParamArray quotes() As Boolean)
        'read data from input
        Dim columnschema As Data.DataTable = newdatacommand.Connection.GetOleDbSchemaTable(Data.OleDb.OleDbSchemaGuid.Columns, New Object() {Nothing, Nothing, table})
        ' The schema query is filtered on the table name, so zero rows means the table is absent
        ' from the source and the copy is silently skipped.
        If columnschema.Rows.Count = 0 Then Exit Sub
        ' Sized by quotes, not by the table's real column count; extra source columns are ignored.
        Dim values(UBound(quotes)) As String
        newdatacommand.CommandText = "SELECT * FROM " & table
        Dim datareader As Data.OleDb.OleDbDataReader = newdatacommand.ExecuteReader()
        Try
        While datareader.Read()
            For i = 0 To UBound(values)
                values(i) = atscomm.cConvert.ToString(datareader(i))
                ' Doubling embedded single quotes keeps the text a single SQL literal; unquoted
                ' values are inserted as raw text.
                If quotes(i) Then 'processes values that must be delimited by quotes
                    values(i) = "'" & values(i).Replace("'", "''") & "'"
                End If
            Next
            'execute data in source
            isdatacommand.CommandText = "INSERT INTO " & table & "(" & columns & ") VALUES(" & String.Join(",", values) & ")"
            ' One INSERT per source row with no transaction here, so a failure stops the copy and
            ' leaves the earlier rows inserted.
            isdatacommand.ExecuteNonQuery()
        End While
        Finally
            ' Closing the reader in Finally frees the source connection for later commands even
            ' when an INSERT throws.
            datareader.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Returns 0 on success, -1 if a leftover compacted file can't be deleted, -2 if compaction
    ''' fails and -3 if the swap fails. Example: C:\db\cfg.mdb is compacted into
    ''' C:\db\cfg_compacted.mdb, which then replaces the original.
    ''' </summary>
    Private Function compactaccessdatabase(ByVal databasepath As String, ByVal password As String) As Integer
        Dim jet As New JRO.JetEngineClass
        Dim path_from As String = String.Format("Provider=Microsoft.Jet.OLEDB.4.0;Data Source={0};Jet OLEDB:Database Password={1};", databasepath, password)
        ' The path must contain a dot; otherwise LastIndexOf returns -1 and Insert throws.
        Dim path_to As String = databasepath.Insert(databasepath.LastIndexOf("."c), "_compacted")
        'delete destination if exists
        If File.Exists(path_to) Then
            Try
                File.Delete(path_to)
            Catch ex As Exception
                Return -1
            End Try
        End If
        ' Engine Type=5 makes the compacted copy a Jet 4.0 file, and it keeps the same database
        ' password.
        Dim path_to_full As String = String.Format("Provider=Microsoft.Jet.OLEDB.4.0;Data Source={0};Jet OLEDB:Engine Type=5;Jet OLEDB:Database Password={2};", path_to, password, password)
        'execute compact
        Try
            ' Jet can only compact a file that isn't open elsewhere, so any connection to
            ' databasepath must be closed first.
            jet.CompactDatabase(path_from, path_to_full)
        Catch ex As Exception
            Return -2
        End Try
        ' Keeps the COM engine object reachable until the compaction call has returned.
        GC.KeepAlive(jet)
        'finish
        Try
            ' Delete runs before Move; if Move then fails, -3 is returned with the original gone
            ' and the data only in the _compacted file.
            File.Delete(databasepath)
            File.Move(path_to, databasepath)
        Catch ex As Exception
            Return -3
        End Try
        Return 0
    End Function
#End Region

#Region "version 7+ compatibility functions"
    ''' <summary>
    ''' Each CREATE TABLE goes through RunOnce, bracketed by EnsureAtomicStart and EnsureAtomicStop.
    ''' Tables use either a single id key or a composite key such as (deviceid,streamid).
    ''' </summary>
    Private Sub createtables(ByVal data As cASQLData)
        data.EnsureAtomicStart()
        data.RunOnce("CREATE TABLE ADMINEMAIL(id INTEGER PRIMARY KEY, server TEXT, addressfrom TEXT, addressto TEXT, username TEXT, password TEXT)")
        data.RunOnce("CREATE TABLE DEVICES(id INTEGER PRIMARY KEY, name TEXT, devicetypeid INTEGER DEFAULT 0, address TEXT, port INTEGER DEFAULT 0, username TEXT, password TEXT, ptz INTEGER DEFAULT 0, recordingruleid INTEGER DEFAULT 0, audiomode INTEGER DEFAULT 0, persistent INTEGER DEFAULT 0, tourid INTEGER DEFAULT 0, geolevel INTEGER DEFAULT 0, geocoorx REAL DEFAULT 0, geocoory REAL DEFAULT 0, geofontset TEXT, geosymbol INTEGER DEFAULT 0, geocolor INTEGER DEFAULT 0, lpr INTEGER DEFAULT 0, usessl INTEGER DEFAULT 0, mediastoreid INTEGER DEFAULT 0, audiodeviceid INTEGER DEFAULT 0, lprrepeat INTEGER DEFAULT 0, detailoffset INTEGER DEFAULT 0, recordoffset INTEGER DEFAULT 0)")
        data.RunOnce("CREATE TABLE DYNAMICADDRESS(id INTEGER PRIMARY KEY, deviceservice TEXT, mediaservice TEXT, ptzservice TEXT, eventservice TEXT, analyticsservice TEXT, imagingservice TEXT)")
        data.RunOnce("CREATE TABLE DYNAMICPROFILE(deviceid INTEGER, profileid INTEGER, token TEXT, name TEXT, removed INTEGER DEFAULT 0, PRIMARY KEY(deviceid,profileid))")
        data.RunOnce("CREATE TABLE DYNAMICTYPES(id INTEGER PRIMARY KEY, typename TEXT, autptz INTEGER DEFAULT 0, ports INTEGER DEFAULT 0, brandid INTEGER DEFAULT 0, motiondetection INTEGER DEFAULT 0, inputs INTEGER DEFAULT 0, outputs INTEGER DEFAULT 0, audiomode INTEGER DEFAULT 0, friendname TEXT, customstreams INTEGER DEFAULT 0, autotracking INTEGER DEFAULT 0, patrolling INTEGER DEFAULT 0, relativezoom INTEGER DEFAULT 0, fakevideo INTEGER DEFAULT 0, virtualports INTEGER DEFAULT 0, sharedtypeid INTEGER DEFAULT 0, analytics INTEGER DEFAULT 0, authtype INTEGER DEFAULT 0)")
        data.RunOnce("CREATE TABLE DYNAMICVERSION(id INTEGER PRIMARY KEY, versions TEXT)")
        data.RunOnce("CREATE TABLE EVENTSOURCES(id INTEGER PRIMARY KEY, deviceid INTEGER DEFAULT 0, devicesourceid INTEGER DEFAULT 0, condition INTEGER DEFAULT 0, usermessage TEXT, schedule0 TEXT, schedule1 TEXT, schedule2 TEXT, schedule3 TEXT, schedule4 TEXT, schedule5 TEXT, schedule6 TEXT, eventduration INTEGER DEFAULT 0, eventresettime INTEGER DEFAULT 0, active INTEGER DEFAULT 0, dynamicsource INTEGER DEFAULT 0, dynamicschedule INTEGER DEFAULT 0)")
        data.RunOnce("CREATE TABLE MEDIASTORES(id INTEGER PRIMARY KEY, path TEXT, size TEXT, medialimit INTEGER DEFAULT 0)")
        data.RunOnce("CREATE TABLE MOTIONCONFIGURATION(id INTEGER PRIMARY KEY, sensitivity INTEGER DEFAULT 0, history INTEGER DEFAULT 0, objectsize INTEGER DEFAULT 0, fpm INTEGER DEFAULT 0, mask TEXT)")
        data.RunOnce("CREATE TABLE MOTIONWINDOWS(deviceid INTEGER, windowid INTEGER, left INTEGER DEFAULT 0, top INTEGER DEFAULT 0, right INTEGER DEFAULT 0, bottom INTEGER DEFAULT 0, sensitivity INTEGER DEFAULT 0, history INTEGER DEFAULT 0, objectsize INTEGER DEFAULT 0, PRIMARY KEY(deviceid,windowid))")
        data.RunOnce("CREATE TABLE NOTIFICATION(id INTEGER PRIMARY KEY, event TEXT, email INTEGER DEFAULT 0)")
        data.RunOnce("CREATE TABLE PRESETS(deviceid INTEGER, id INTEGER, type INTEGER DEFAULT 0, name TEXT, PRIMARY KEY(deviceid,id))")
        data.RunOnce("CREATE TABLE RECORDINGRULES(id INTEGER PRIMARY KEY, name TEXT, low INTEGER DEFAULT 0, average INTEGER DEFAULT 0, high INTEGER DEFAULT 0, speedup INTEGER DEFAULT 0, schedule0 TEXT, schedule1 TEXT, schedule2 TEXT, schedule3 TEXT, schedule4 TEXT, schedule5 TEXT, schedule6 TEXT, audio INTEGER DEFAULT 0, prealarm INTEGER DEFAULT 0, prealarmduration INTEGER DEFAULT 0)")
        data.RunOnce("CREATE TABLE RESTRICTIONS(userinternalid INTEGER, userid INTEGER, deviceid INTEGER, rights TEXT, ptzpriority INTEGER DEFAULT 0, PRIMARY KEY(userinternalid,userid,deviceid))")
        data.RunOnce("CREATE TABLE SPECIALDATES(id INTEGER PRIMARY KEY, specialdate INTEGER DEFAULT 0, treatasday INTEGER DEFAULT 0, periodic INTEGER DEFAULT 0, removed INTEGER DEFAULT 0)")
        data.RunOnce("CREATE TABLE STREAMS(deviceid INTEGER, streamid INTEGER, mediatypeid INTEGER DEFAULT 0, resolutionid INTEGER DEFAULT 0, framerate INTEGER DEFAULT 0, primaryframerate INTEGER DEFAULT 0, secondaryframerate INTEGER DEFAULT 0, compression INTEGER DEFAULT 0, profile TEXT, bitrate INTEGER DEFAULT 0, maxbitrate INTEGER DEFAULT 0, bitratepriority INTEGER DEFAULT 0, rotation INTEGER DEFAULT 0, custom INTEGER DEFAULT 0, virtual INTEGER DEFAULT 0, token TEXT, PRIMARY KEY(deviceid,streamid))")
        ' The group column is bracketed because GROUP is an SQL reserved word; copytables brackets
        ' it the same way when building its column list.
        data.RunOnce("CREATE TABLE SYMBOLICNAMES(id INTEGER PRIMARY KEY, deviceid INTEGER DEFAULT 0, [group] TEXT, nameid INTEGER DEFAULT 0, name TEXT)")
        ' SYSTEM and SYSTEM2 are key/value tables keyed on the variable text, so each variable can
        ' appear only once.
        data.RunOnce("CREATE TABLE SYSTEM(variable TEXT PRIMARY KEY, value TEXT)")
        data.RunOnce("CREATE TABLE SYSTEM2(variable TEXT PRIMARY KEY, value TEXT)")
        data.RunOnce("CREATE TABLE TIMESOURCE(id INTEGER PRIMARY KEY, name TEXT, basedate INTEGER DEFAULT 0, period INTEGER DEFAULT 0, significancy INTEGER DEFAULT 0, duration INTEGER DEFAULT 0)")
        data.RunOnce("CREATE TABLE TOURACTIONS(tourid INTEGER, actionid INTEGER, deviceid INTEGER DEFAULT 0, presetid INTEGER DEFAULT 0, presettype INTEGER DEFAULT 0, speed INTEGER DEFAULT 0, delay INTEGER DEFAULT 0, PRIMARY KEY(tourid,actionid))")
        data.RunOnce("CREATE TABLE TOURS(id INTEGER PRIMARY KEY, deviceid INTEGER DEFAULT 0, name TEXT, resumetime INTEGER DEFAULT 0)")
        data.EnsureAtomicStop()
    End Sub

    ''' <summary>
    ''' Copies every user table, not just the ones createtables defines, so each source table needs
    ''' a destination table with the same name and column names.
    ''' </summary>
    Private Sub copytables(ByVal datasource As Data.OleDb.OleDbConnection, ByVal datadestination As cASQLData)
        Dim columnindex As Integer
        Dim columnname As String
        Dim columnscollection As New SortedList(Of Integer, cColumnState)
        Dim columnschema As Data.DataTable
        Dim columntype As Data.OleDb.OleDbType
        Dim result As Boolean

        'getting the tables names from source
        Dim tablecollection As New List(Of String)()
        ' The "TABLE" restriction limits the list to user tables, leaving out system tables and
        ' views; Item(2) is the TABLE_NAME column.
        Dim db2schematable As Data.DataTable = datasource.GetOleDbSchemaTable(Data.OleDb.OleDbSchemaGuid.Tables, New Object() {Nothing, Nothing, Nothing, "TABLE"})
        For i = 0 To db2schematable.Rows.Count - 1
            tablecollection.Add(CType(db2schematable.Rows(i).Item(2), String))
        Next

        'reading data
        For Each sourcetablename As String In tablecollection

            'adds [] if table name is local only
            Dim isdatabasetablelocal As Boolean
            ' The SELECT wraps this table name in brackets.
            Select Case sourcetablename
                Case "LOCAL"
                    isdatabasetablelocal = True
                Case Else
                    isdatabasetablelocal = False
            End Select

            'reading columns
            columnschema = datasource.GetOleDbSchemaTable(Data.OleDb.OleDbSchemaGuid.Columns, New Object() {Nothing, Nothing, sourcetablename})
            columnscollection.Clear()
            For i = 0 To columnschema.Rows.Count - 1
                ' Schema columns 3, 6 and 11 are COLUMN_NAME, the 1-based ORDINAL_POSITION and
                ' DATA_TYPE; the ordinal is shifted to a 0-based key.
                columnname = CType(columnschema.Rows(i).Item(3), String)
                columnindex = CType(columnschema.Rows(i).Item(6) - 1, Integer)
                columntype = CType(columnschema.Rows(i).Item(11), Data.OleDb.OleDbType)
                ' Keying the SortedList by ordinal lets the loops below use columnscollection(i)
                ' as a key lookup. This only works while ordinals run 1..n without gaps.
                columnscollection.Add(columnindex, New cColumnState(columnindex, columnname, columntype))
            Next

            'constructing the columns list (between parentesises)
            Dim destinationvalues(columnscollection.Count - 1) As String
            Dim sourcetablecolumns As String = ""
            Dim isgroupcolumn As Boolean
            For i = 0 To columnscollection.Count - 1
                'adds [] if column name is group (reserved word and in version 2.0 came with no brackets)
                Select Case columnscollection(i).name
                    Case "group"
                        isgroupcolumn = True
                    Case Else
                        isgroupcolumn = False
                End Select
                ' Builds, for example, id,deviceid,[group],nameid,name, in ordinal order matching
                ' SELECT * field positions.
                sourcetablecolumns += IIf(isgroupcolumn, "[", "") + columnscollection(i).name + IIf(isgroupcolumn, "]", "") + ","
            Next
            sourcetablecolumns = sourcetablecolumns.TrimEnd(","c)

            'creating a command
            Dim columnquery As Data.OleDb.OleDbCommand = datasource.CreateCommand
            columnquery.CommandText = "SELECT * FROM " + IIf(isdatabasetablelocal, "[", "") + sourcetablename + IIf(isdatabasetablelocal, "]", "")
            ' Fields are read by position i, which lines up with the ordinal-keyed column list
            ' because SELECT * returns columns in ordinal order.
            Dim datareader As Data.OleDb.OleDbDataReader = columnquery.ExecuteReader()

            'inserting data
            datadestination.EnsureAtomicStart()
            Try
            While (datareader.Read())
                For i = 0 To columnscollection.Count - 1
                    Select Case columnscollection(i).type
                        ' Null text becomes an empty string literal rather than NULL, so O'Brien
                        ' gives 'O''Brien' and a null gives ''.
                        Case Data.OleDb.OleDbType.WChar
                            If Not IsDBNull(datareader(i)) Then
                                destinationvalues(i) = CStr(datareader(i))
                            Else
                                destinationvalues(i) = ""
                            End If
                            destinationvalues(i) = "'" & destinationvalues(i).Replace("'", "''") & "'"
                        ' Dates go through ASQLSaveDate and are written unquoted; nulls stay NULL.
                        Case Data.OleDb.OleDbType.Date
                            If IsDBNull(datareader(i)) Then
                                destinationvalues(i) = "NULL"
                            Else
                                Dim t As Date = CType(datareader(i), Date)
                                destinationvalues(i) = atscomm.cConvert.ToString(atsasqlnet.mASQL.ASQLSaveDate(t))
                            End If
                        ' Integer and SmallInt values are written as plain numbers; nulls become
                        ' NULL.
                        Case Data.OleDb.OleDbType.Integer, Data.OleDb.OleDbType.SmallInt
                            If IsDBNull(datareader(i)) Then
                                destinationvalues(i) = "NULL"
                            Else
                                Dim t As Integer = CType(datareader(i), Integer)
                                destinationvalues(i) = atscomm.cConvert.ToString(t)
                            End If
                        Case Data.OleDb.OleDbType.Boolean
                            If IsDBNull(datareader(i)) Then
                                destinationvalues(i) = "NULL"
                            Else
                                Dim t As Boolean = CType(datareader(i), Boolean)
                                destinationvalues(i) = atscomm.cConvert.ToString(t)
                            End If
                        ' Any other type, for example a double or a memo field, is converted
                        ' without quoting, so the text must already be a valid SQL literal.
                        Case Else
                            destinationvalues(i) = atscomm.cConvert.ToString(datareader(i))
                    End Select
                Next
                Dim datacommand As String = "INSERT INTO " & sourcetablename & "(" & sourcetablecolumns & ") VALUES(" & String.Join(",", destinationvalues) & ")"
                ' Each source row becomes its own INSERT statement run through RunOnce.
                result = datadestination.RunOnce(datacommand)
            End While
            Finally
                ' The Finally ends the atomic region and closes the reader even if a conversion
                ' throws, which frees the source connection for the next table's schema and SELECT
                ' calls.
                datadestination.EnsureAtomicStop()
                datareader.Close()
            End Try
        Next
    End Sub
#End Region


End Class

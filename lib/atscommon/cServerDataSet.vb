''' <summary>
''' Base of the typed tables of cServerDataSet and cAdministratorDataSet. The columns come from a
''' list of names, each optionally followed by a type mark (:s String, :f Double, :d Date; no mark
''' means Integer). Select() returns arrays of TRow: DataTable makes its row arrays of GetRowType().
''' </summary>
Public MustInherit Class cTypedDataTable(Of TRow As DataRow)
    Inherits DataTable

    ''' <summary>
    ''' Creates the subclass's own row type from a builder. The generic base cannot call a TRow
    ''' constructor that takes arguments, so each table passes a lambda that calls its row's Friend
    ''' constructor.
    ''' </summary>
    Private rowmaker As Func(Of DataRowBuilder, TRow)

    ''' <summary>
    ''' Builds one column per space-separated entry of columns, in list order. An entry is a name
    ''' with an optional mark after a colon: "geocoorx:f" gives a Double column geocoorx,
    ''' "taskstart:d" a Date, "token:s" a String, and a bare "port" an Integer.
    ''' </summary>
    Protected Sub New(ByVal name As String, ByVal columns As String, ByVal maker As Func(Of DataRowBuilder, TRow))
        ' The table name becomes TableName, so Tables("DEVICES") finds the table and GetXml and
        ' ReadXml use it as the element name of each row.
        MyBase.New(name)
        ' NewRowFromBuilder calls this for every row the table creates, so it has to be set before
        ' any row is added.
        rowmaker = maker
        For Each column As String In columns.Split(" "c)
            ' parts(0) is the column name and parts(1), when present, the type mark; a third
            ' colon-separated part would be ignored.
            Dim parts() As String = column.Split(":"c)
            ' Integer is the default, which is why most entries in the column lists carry no mark.
            Dim type As Type = GetType(Integer)
            If parts.Length > 1 Then
                ' The match is case-sensitive and covers only s, f and d, so a mark such as "S" or
                ' "x" leaves the column Integer.
                Select Case parts(1)
                    Case "s" : type = GetType(String)
                    Case "f" : type = GetType(Double)
                    Case "d" : type = GetType(Date)
                End Select
            End If
            ' A name repeated within one list makes Columns.Add throw a DuplicateNameException.
            Me.Columns.Add(parts(0), type)
        Next
    End Sub

    ''' <summary>
    ''' Indexes Rows directly. The cast to TRow holds because NewRowFromBuilder builds every row of
    ''' the table as a TRow. An index outside 0..Count-1 throws from the row collection.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal index As Integer) As TRow
        Get
            Return CType(Rows(index), TRow)
        End Get
    End Property

    ''' <summary>
    ''' Counts everything in Rows, which includes rows marked Deleted until AcceptChanges removes
    ''' them.
    ''' </summary>
    Public ReadOnly Property Count As Integer
        Get
            Return Rows.Count
        End Get
    End Property

    ''' <summary>
    ''' DataTable uses this type when it allocates the arrays that Select() returns, so a caller can
    ''' cast such an array to TRow() rather than DataRow().
    ''' </summary>
    Protected Overrides Function GetRowType() As Type
        Return GetType(TRow)
    End Function

    ''' <summary>
    ''' DataTable calls this for each new row, from NewRow and also when ReadXml loads rows, so rows
    ''' read back from XML are typed rows too.
    ''' </summary>
    Protected Overrides Function NewRowFromBuilder(ByVal builder As DataRowBuilder) As DataRow
        Return rowmaker(builder)
    End Function
End Class

''' <summary>
''' Base of the typed rows. A null field reads as 0, or as "" in a String column.
''' </summary>
Public MustInherit Class cTypedDataRow
    Inherits DataRow

    ''' <summary>
    ''' Rows are built only through a table's NewRowFromBuilder, which passes its builder on here.
    ''' </summary>
    Protected Sub New(ByVal builder As DataRowBuilder)
        MyBase.New(builder)
    End Sub

    ''' <summary>
    ''' Reads the column by name. For a DBNull value it returns Nothing when T is not String (0 for
    ''' Integer and Double, Date.MinValue for Date) and "" when T is String, so callers never see
    ''' DBNull. A name that is not a column of the table throws from the DataRow indexer.
    ''' </summary>
    Protected Function field(Of T)(ByVal name As String) As T
        ' The indexer reads the current version of the field, so calling this on a row that has
        ' been deleted throws.
        Dim value As Object = Me(name)
        If value Is DBNull.Value Then
            ' Nothing converted to a value type T is that type's default, which gives the null
            ' result for Integer, Double and Date columns.
            If GetType(T) IsNot GetType(String) Then Return Nothing
            ' A String field gets "" rather than Nothing, so a caller can concatenate or compare
            ' the result without first checking for null.
            value = ""
        End If
        ' Every property of the rows here asks for the same T as its column's type (Integer for an
        ' unmarked column, Date for a :d column), so the stored value already has that type.
        Return CType(value, T)
    End Function
End Class

''' <summary>The columns a device type row has in both datasets (DEVICETYPES, DYNAMICTYPES).</summary>
Public MustInherit Class cDeviceTypeRow
    Inherits cTypedDataRow

    ''' <summary>
    ''' Shared base of the device type rows. Any table that holds them needs every column these
    ''' properties name, or reading that property throws. The DYNAMICTYPES list includes them all.
    ''' </summary>
    Protected Sub New(ByVal builder As DataRowBuilder)
        MyBase.New(builder)
    End Sub

    ''' <summary>
    ''' cDeviceType declares a public field with the same name for each property of this class,
    ''' typename through sharedtypeid, so a row's values can be copied across field by field.
    ''' </summary>
    Public ReadOnly Property typename As String
        Get
            Return field(Of String)("typename")
        End Get
    End Property

    Public ReadOnly Property autptz As Integer
        Get
            Return field(Of Integer)("autptz")
        End Get
    End Property

    Public ReadOnly Property ports As Integer
        Get
            Return field(Of Integer)("ports")
        End Get
    End Property

    Public ReadOnly Property brandid As Integer
        Get
            Return field(Of Integer)("brandid")
        End Get
    End Property

    Public ReadOnly Property motiondetection As Integer
        Get
            Return field(Of Integer)("motiondetection")
        End Get
    End Property

    Public ReadOnly Property inputs As Integer
        Get
            Return field(Of Integer)("inputs")
        End Get
    End Property

    Public ReadOnly Property outputs As Integer
        Get
            Return field(Of Integer)("outputs")
        End Get
    End Property

    Public ReadOnly Property audiomode As Integer
        Get
            Return field(Of Integer)("audiomode")
        End Get
    End Property

    ''' <summary>
    ''' friendname and typename are the only String columns read here; every other property in this
    ''' class reads an Integer column.
    ''' </summary>
    Public ReadOnly Property friendname As String
        Get
            Return field(Of String)("friendname")
        End Get
    End Property

    Public ReadOnly Property customstreams As Integer
        Get
            Return field(Of Integer)("customstreams")
        End Get
    End Property

    Public ReadOnly Property autotracking As Integer
        Get
            Return field(Of Integer)("autotracking")
        End Get
    End Property

    Public ReadOnly Property patrolling As Integer
        Get
            Return field(Of Integer)("patrolling")
        End Get
    End Property

    Public ReadOnly Property relativezoom As Integer
        Get
            Return field(Of Integer)("relativezoom")
        End Get
    End Property

    Public ReadOnly Property fakevideo As Integer
        Get
            Return field(Of Integer)("fakevideo")
        End Get
    End Property

    Public ReadOnly Property virtualports As Integer
        Get
            Return field(Of Integer)("virtualports")
        End Get
    End Property

    ''' <summary>
    ''' sharedtypeid is the last column shared with cDeviceType. The extra DYNAMICTYPES columns,
    ''' analytics and authtype, are handled by the dynamic table and its row.
    ''' </summary>
    Public ReadOnly Property sharedtypeid As Integer
        Get
            Return field(Of Integer)("sharedtypeid")
        End Get
    End Property
End Class

''' <summary>
''' The server's own tables, filled from server.db. The whole dataset travels as XML (GetXml) to
''' the administration server, and a cluster peer's dataset is read back with ReadXml.
''' </summary>
Public Class cServerDataSet
    Inherits DataSet

    ''' <summary>
    ''' Field initializers run before the constructor body, so each table exists with its columns by
    ''' the time New adds it to Tables. ReadOnly keeps the field and the Tables entry the same
    ''' object, so DEVICES and Tables("DEVICES") stay interchangeable.
    ''' </summary>
    Public ReadOnly DEVICES As New DEVICESDataTable
    Public ReadOnly STREAMS As New STREAMSDataTable
    Public ReadOnly DYNAMICADDRESS As New DYNAMICADDRESSDataTable
    Public ReadOnly DYNAMICTYPES As New DYNAMICTYPESDataTable
    Public ReadOnly DYNAMICPROFILE As New DYNAMICPROFILEDataTable
    Public ReadOnly DYNAMICVERSION As New DYNAMICVERSIONDataTable
    Public ReadOnly DYNAMICEVENT As New DYNAMICEVENTDataTable
    Public ReadOnly DEVICERECORDINGRULE As New DEVICERECORDINGRULEDataTable
    Public ReadOnly RECORDINGRULES As New RECORDINGRULESDataTable
    Public ReadOnly MEDIASTORES As New MEDIASTORESDataTable
    Public ReadOnly BACKUPTASK As New BACKUPTASKDataTable
    Public ReadOnly MOTIONCONFIGURATION As New MOTIONCONFIGURATIONDataTable
    Public ReadOnly MOTIONWINDOWS As New MOTIONWINDOWSDataTable
    Public ReadOnly EVENTSOURCES As New EVENTSOURCESDataTable
    Public ReadOnly TIMESOURCE As New TIMESOURCEDataTable
    Public ReadOnly SPECIALDATES As New SPECIALDATESDataTable
    Public ReadOnly TOURS As New TOURSDataTable
    Public ReadOnly TOURACTIONS As New TOURACTIONSDataTable
    Public ReadOnly PRESETS As New PRESETSDataTable
    Public ReadOnly SYMBOLICNAMES As New SYMBOLICNAMESDataTable
    Public ReadOnly RESTRICTIONS As New RESTRICTIONSDataTable
    Public ReadOnly ADMINEMAIL As New ADMINEMAILDataTable
    Public ReadOnly NOTIFICATION As New NOTIFICATIONDataTable
    ''' <summary>
    ''' The 24 fields here match, one for one, the 24 tables that New adds to Tables.
    ''' </summary>
    Public ReadOnly SYSTEM2 As New SYSTEM2DataTable

    ''' <summary>
    ''' Sets the dataset name and adds the tables, so GetXml writes all 24 and ReadXml can fill them
    ''' when the XML uses the same table and column names.
    ''' </summary>
    Public Sub New()
        ' DataSetName becomes the root element name of the XML that GetXml writes.
        DataSetName = "cServerDataSet"
        ' A table becomes part of the dataset, and so of GetXml and ReadXml, only when it is added
        ' here. A table field left out of this list would still exist but would never be written
        ' or read.
        Tables.AddRange(New DataTable() {DEVICES, STREAMS, DYNAMICADDRESS, DYNAMICTYPES, DYNAMICPROFILE, DYNAMICVERSION, DYNAMICEVENT,
                                         DEVICERECORDINGRULE, RECORDINGRULES, MEDIASTORES, BACKUPTASK, MOTIONCONFIGURATION, MOTIONWINDOWS,
                                         EVENTSOURCES, TIMESOURCE, SPECIALDATES, TOURS, TOURACTIONS, PRESETS, SYMBOLICNAMES, RESTRICTIONS,
                                         ADMINEMAIL, NOTIFICATION, SYSTEM2})
    End Sub

    ' The schema is fixed, so a clone is a new empty instance (its table fields stay valid).
    Public Overrides Function Clone() As DataSet
        ' The new instance holds only what its constructor builds: the 24 empty tables and the
        ' dataset name. Rows of this instance are not copied.
        Return New cServerDataSet
    End Function

    ' Column lists follow the database tables (sServer createtables and the later columns).
    Public Class DEVICESDataTable
        Inherits cTypedDataTable(Of DEVICESRow)
        Public Sub New()
            ' 27 columns: name, address, username, password and geofontset are String; geocoorx
            ' and geocoory are Double; the other 20 are Integer. ptz, geolevel, the geo columns
            ' and recordoffset are reached only by name through the row indexer, which returns
            ' DBNull for a null field.
            MyBase.New("DEVICES", "id name:s devicetypeid address:s port username:s password:s ptz recordingruleid audiomode persistent tourid geolevel geocoorx:f geocoory:f geofontset:s geosymbol geocolor lpr usessl mediastoreid audiodeviceid lprrepeat detailoffset recordoffset encrypt timesync", Function(b) New DEVICESRow(b))
        End Sub
    End Class

    ''' <summary>
    ''' cCommon.GetLicensedNumber builds a key from address and port for each row. Because a null
    ''' address reads "" and a null port reads 0, such rows still count as one pair each.
    ''' </summary>
    Public Class DEVICESRow
        Inherits cTypedDataRow
        ''' <summary>
        ''' Friend, so rows are built from outside this assembly only through the table's NewRow.
        ''' </summary>
        Friend Sub New(ByVal builder As DataRowBuilder)
            MyBase.New(builder)
        End Sub

        ''' <summary>
        ''' Passed as the deviceid of cCommon.GetDeviceEventSource, only the low 9 bits are kept:
        ''' 513 And &amp;H1FF is 1, the same as an id of 1.
        ''' </summary>
        Public ReadOnly Property id As Integer
            Get
                Return field(Of Integer)("id")
            End Get
        End Property

        Public ReadOnly Property name As String
            Get
                Return field(Of String)("name")
            End Get
        End Property

        Public ReadOnly Property devicetypeid As Integer
            Get
                Return field(Of Integer)("devicetypeid")
            End Get
        End Property

        ''' <summary>
        ''' GetLicensedNumber compares address case-insensitively, so "CAM1" and "cam1" on the same
        ''' port count as one licence.
        ''' </summary>
        Public ReadOnly Property address As String
            Get
                Return field(Of String)("address")
            End Get
        End Property

        ''' <summary>
        ''' Forms the licence key together with address: the same address on ports 80 and 81 counts
        ''' twice.
        ''' </summary>
        Public ReadOnly Property port As Integer
            Get
                Return field(Of Integer)("port")
            End Get
        End Property

        Public ReadOnly Property username As String
            Get
                Return field(Of String)("username")
            End Get
        End Property

        Public ReadOnly Property password As String
            Get
                Return field(Of String)("password")
            End Get
        End Property

        Public ReadOnly Property recordingruleid As Integer
            Get
                Return field(Of Integer)("recordingruleid")
            End Get
        End Property

        Public ReadOnly Property audiomode As Integer
            Get
                Return field(Of Integer)("audiomode")
            End Get
        End Property

        Public ReadOnly Property persistent As Integer
            Get
                Return field(Of Integer)("persistent")
            End Get
        End Property

        Public ReadOnly Property tourid As Integer
            Get
                Return field(Of Integer)("tourid")
            End Get
        End Property

        Public ReadOnly Property lpr As Integer
            Get
                Return field(Of Integer)("lpr")
            End Get
        End Property

        Public ReadOnly Property usessl As Integer
            Get
                Return field(Of Integer)("usessl")
            End Get
        End Property

        Public ReadOnly Property mediastoreid As Integer
            Get
                Return field(Of Integer)("mediastoreid")
            End Get
        End Property

        Public ReadOnly Property audiodeviceid As Integer
            Get
                Return field(Of Integer)("audiodeviceid")
            End Get
        End Property

        Public ReadOnly Property lprrepeat As Integer
            Get
                Return field(Of Integer)("lprrepeat")
            End Get
        End Property

        Public ReadOnly Property detailoffset As Integer
            Get
                Return field(Of Integer)("detailoffset")
            End Get
        End Property

        Public ReadOnly Property encrypt As Integer
            Get
                Return field(Of Integer)("encrypt")
            End Get
        End Property

        Public ReadOnly Property timesync As Integer
            Get
                Return field(Of Integer)("timesync")
            End Get
        End Property
    End Class

    Public Class STREAMSDataTable
        Inherits cTypedDataTable(Of STREAMSRow)
        Public Sub New()
            ' 17 columns, with profile and token as String. deviceid, streamid, primaryframerate,
            ' secondaryframerate and buffer are reached only by column name. A Select filter on
            ' deviceid returns STREAMSRow() because of GetRowType.
            MyBase.New("STREAMS", "deviceid streamid mediatypeid resolutionid framerate primaryframerate secondaryframerate compression profile:s bitrate maxbitrate bitratepriority rotation custom virtual token:s buffer", Function(b) New STREAMSRow(b))
        End Sub
    End Class

    ''' <summary>
    ''' Each property reads one STREAMS column of the same name, typed as that column is.
    ''' </summary>
    Public Class STREAMSRow
        Inherits cTypedDataRow
        Friend Sub New(ByVal builder As DataRowBuilder)
            MyBase.New(builder)
        End Sub

        Public ReadOnly Property mediatypeid As Integer
            Get
                Return field(Of Integer)("mediatypeid")
            End Get
        End Property

        Public ReadOnly Property resolutionid As Integer
            Get
                Return field(Of Integer)("resolutionid")
            End Get
        End Property

        Public ReadOnly Property framerate As Integer
            Get
                Return field(Of Integer)("framerate")
            End Get
        End Property

        Public ReadOnly Property compression As Integer
            Get
                Return field(Of Integer)("compression")
            End Get
        End Property

        Public ReadOnly Property profile As String
            Get
                Return field(Of String)("profile")
            End Get
        End Property

        Public ReadOnly Property bitrate As Integer
            Get
                Return field(Of Integer)("bitrate")
            End Get
        End Property

        Public ReadOnly Property maxbitrate As Integer
            Get
                Return field(Of Integer)("maxbitrate")
            End Get
        End Property

        Public ReadOnly Property bitratepriority As Integer
            Get
                Return field(Of Integer)("bitratepriority")
            End Get
        End Property

        Public ReadOnly Property rotation As Integer
            Get
                Return field(Of Integer)("rotation")
            End Get
        End Property

        Public ReadOnly Property custom As Integer
            Get
                Return field(Of Integer)("custom")
            End Get
        End Property

        Public ReadOnly Property virtual As Integer
            Get
                Return field(Of Integer)("virtual")
            End Get
        End Property

        Public ReadOnly Property token As String
            Get
                Return field(Of String)("token")
            End Get
        End Property
    End Class

    Public Class DYNAMICADDRESSDataTable
        Inherits cTypedDataTable(Of DYNAMICADDRESSRow)
        Public Sub New()
            ' id is an Integer and the six service columns are String. analyticsservice,
            ' imagingservice and id have no property and are read by name.
            MyBase.New("DYNAMICADDRESS", "id deviceservice:s mediaservice:s ptzservice:s eventservice:s analyticsservice:s imagingservice:s", Function(b) New DYNAMICADDRESSRow(b))
        End Sub
    End Class

    Public Class DYNAMICADDRESSRow
        Inherits cTypedDataRow
        Friend Sub New(ByVal builder As DataRowBuilder)
            MyBase.New(builder)
        End Sub

        Public ReadOnly Property deviceservice As String
            Get
                Return field(Of String)("deviceservice")
            End Get
        End Property

        Public ReadOnly Property mediaservice As String
            Get
                Return field(Of String)("mediaservice")
            End Get
        End Property

        Public ReadOnly Property ptzservice As String
            Get
                Return field(Of String)("ptzservice")
            End Get
        End Property

        Public ReadOnly Property eventservice As String
            Get
                Return field(Of String)("eventservice")
            End Get
        End Property
    End Class

    Public Class DYNAMICTYPESDataTable
        Inherits cTypedDataTable(Of DYNAMICTYPESRow)
        Public Sub New()
            ' 19 columns: id, the 16 columns that cDeviceTypeRow reads, then analytics and
            ' authtype, all Integer except typename and friendname.
            MyBase.New("DYNAMICTYPES", "id typename:s autptz ports brandid motiondetection inputs outputs audiomode friendname:s customstreams autotracking patrolling relativezoom fakevideo virtualports sharedtypeid analytics authtype", Function(b) New DYNAMICTYPESRow(b))
        End Sub
    End Class

    ''' <summary>
    ''' analytics has no property here, so a caller reads it by name. Cast to AnalyticFlags, a
    ''' stored 5 becomes crowded Or camera.
    ''' </summary>
    Public Class DYNAMICTYPESRow
        Inherits cDeviceTypeRow
        Friend Sub New(ByVal builder As DataRowBuilder)
            MyBase.New(builder)
        End Sub

        ''' <summary>
        ''' The column holds an Integer that is cast to the enum without a range check. A null reads
        ''' 0, which is NONE. Any other stored number passes through as an AuthTypes value with no
        ''' declared name.
        ''' </summary>
        Public ReadOnly Property authtype As cDeviceType.AuthTypes
            Get
                Return CType(field(Of Integer)("authtype"), cDeviceType.AuthTypes)
            End Get
        End Property
    End Class

    Public Class DYNAMICPROFILEDataTable
        Inherits cTypedDataTable(Of DYNAMICPROFILERow)
        Public Sub New()
            ' Five columns, with token and name as String. The row class adds no properties, so
            ' every field is read through the indexer and comes back as DBNull when null.
            MyBase.New("DYNAMICPROFILE", "deviceid profileid token:s name:s removed", Function(b) New DYNAMICPROFILERow(b))
        End Sub
    End Class

    Public Class DYNAMICPROFILERow
        Inherits cTypedDataRow
        Friend Sub New(ByVal builder As DataRowBuilder)
            MyBase.New(builder)
        End Sub
    End Class

    Public Class DYNAMICVERSIONDataTable
        Inherits cTypedDataTable(Of DYNAMICVERSIONRow)
        Public Sub New()
            ' Two columns: an Integer id and a String versions, both read by name.
            MyBase.New("DYNAMICVERSION", "id versions:s", Function(b) New DYNAMICVERSIONRow(b))
        End Sub
    End Class

    Public Class DYNAMICVERSIONRow
        Inherits cTypedDataRow
        Friend Sub New(ByVal builder As DataRowBuilder)
            MyBase.New(builder)
        End Sub
    End Class

    Public Class DYNAMICEVENTDataTable
        Inherits cTypedDataTable(Of DYNAMICEVENTRow)
        Public Sub New()
            ' Two Integer columns, read by name through the row indexer.
            MyBase.New("DYNAMICEVENT", "deviceid sourceid", Function(b) New DYNAMICEVENTRow(b))
        End Sub
    End Class

    Public Class DYNAMICEVENTRow
        Inherits cTypedDataRow
        Friend Sub New(ByVal builder As DataRowBuilder)
            MyBase.New(builder)
        End Sub
    End Class

    Public Class DEVICERECORDINGRULEDataTable
        Inherits cTypedDataTable(Of DEVICERECORDINGRULERow)
        Public Sub New()
            ' The rule columns are numbered 2 through 5. DEVICES holds its own recordingruleid
            ' column.
            MyBase.New("DEVICERECORDINGRULE", "deviceid recordingruleid2 recordingruleid3 recordingruleid4 recordingruleid5", Function(b) New DEVICERECORDINGRULERow(b))
        End Sub
    End Class

    Public Class DEVICERECORDINGRULERow
        Inherits cTypedDataRow
        Friend Sub New(ByVal builder As DataRowBuilder)
            MyBase.New(builder)
        End Sub

        Public ReadOnly Property recordingruleid2 As Integer
            Get
                Return field(Of Integer)("recordingruleid2")
            End Get
        End Property

        Public ReadOnly Property recordingruleid3 As Integer
            Get
                Return field(Of Integer)("recordingruleid3")
            End Get
        End Property

        Public ReadOnly Property recordingruleid4 As Integer
            Get
                Return field(Of Integer)("recordingruleid4")
            End Get
        End Property

        Public ReadOnly Property recordingruleid5 As Integer
            Get
                Return field(Of Integer)("recordingruleid5")
            End Get
        End Property
    End Class

    Public Class RECORDINGRULESDataTable
        Inherits cTypedDataTable(Of RECORDINGRULESRow)
        Public Sub New()
            ' 17 columns. name and schedule0 through schedule6 are String; id, the four rate
            ' columns, audio and the three prealarm columns are Integer. id and name have no
            ' property and are read by name.
            MyBase.New("RECORDINGRULES", "id name:s low average high speedup schedule0:s schedule1:s schedule2:s schedule3:s schedule4:s schedule5:s schedule6:s audio prealarm prealarmduration prealarmrate", Function(b) New RECORDINGRULESRow(b))
        End Sub
    End Class

    Public Class RECORDINGRULESRow
        Inherits cTypedDataRow
        Friend Sub New(ByVal builder As DataRowBuilder)
            MyBase.New(builder)
        End Sub

        Public ReadOnly Property low As Integer
            Get
                Return field(Of Integer)("low")
            End Get
        End Property

        Public ReadOnly Property average As Integer
            Get
                Return field(Of Integer)("average")
            End Get
        End Property

        Public ReadOnly Property high As Integer
            Get
                Return field(Of Integer)("high")
            End Get
        End Property

        Public ReadOnly Property speedup As Integer
            Get
                Return field(Of Integer)("speedup")
            End Get
        End Property

        ''' <summary>
        ''' schedule0 to schedule6 are seven separate String columns, so a caller choosing one by a
        ''' number must map that number to a property itself.
        ''' </summary>
        Public ReadOnly Property schedule0 As String
            Get
                Return field(Of String)("schedule0")
            End Get
        End Property

        Public ReadOnly Property schedule1 As String
            Get
                Return field(Of String)("schedule1")
            End Get
        End Property

        Public ReadOnly Property schedule2 As String
            Get
                Return field(Of String)("schedule2")
            End Get
        End Property

        Public ReadOnly Property schedule3 As String
            Get
                Return field(Of String)("schedule3")
            End Get
        End Property

        Public ReadOnly Property schedule4 As String
            Get
                Return field(Of String)("schedule4")
            End Get
        End Property

        Public ReadOnly Property schedule5 As String
            Get
                Return field(Of String)("schedule5")
            End Get
        End Property

        Public ReadOnly Property schedule6 As String
            Get
                Return field(Of String)("schedule6")
            End Get
        End Property

        Public ReadOnly Property audio As Integer
            Get
                Return field(Of Integer)("audio")
            End Get
        End Property

        Public ReadOnly Property prealarm As Integer
            Get
                Return field(Of Integer)("prealarm")
            End Get
        End Property

        Public ReadOnly Property prealarmduration As Integer
            Get
                Return field(Of Integer)("prealarmduration")
            End Get
        End Property

        Public ReadOnly Property prealarmrate As Integer
            Get
                Return field(Of Integer)("prealarmrate")
            End Get
        End Property
    End Class

    Public Class MEDIASTORESDataTable
        Inherits cTypedDataTable(Of MEDIASTORESRow)
        Public Sub New()
            ' path and size are String columns, so size holds text rather than a number; id and
            ' medialimit are Integer. The row class adds no properties.
            MyBase.New("MEDIASTORES", "id path:s size:s medialimit", Function(b) New MEDIASTORESRow(b))
        End Sub
    End Class

    Public Class MEDIASTORESRow
        Inherits cTypedDataRow
        Friend Sub New(ByVal builder As DataRowBuilder)
            MyBase.New(builder)
        End Sub
    End Class

    Public Class BACKUPTASKDataTable
        Inherits cTypedDataTable(Of BACKUPTASKRow)
        Public Sub New()
            ' 10 columns: taskstart and downloadstart are Date; deviceids, targetpath and
            ' taskpassword are String; the other five are Integer.
            MyBase.New("BACKUPTASK", "id taskstart:d downloadstart:d deviceids:s daylimit targetpath:s storage taskpassword:s downloadduration framerate", Function(b) New BACKUPTASKRow(b))
        End Sub
    End Class

    Public Class BACKUPTASKRow
        Inherits cTypedDataRow
        Friend Sub New(ByVal builder As DataRowBuilder)
            MyBase.New(builder)
        End Sub

        Public ReadOnly Property id As Integer
            Get
                Return field(Of Integer)("id")
            End Get
        End Property

        ''' <summary>
        ''' A null taskstart reads as Date.MinValue, not as 0, because field returns the default of
        ''' Date.
        ''' </summary>
        Public ReadOnly Property taskstart As Date
            Get
                Return field(Of Date)("taskstart")
            End Get
        End Property

        ''' <summary>
        ''' A null downloadstart also reads as Date.MinValue.
        ''' </summary>
        Public ReadOnly Property downloadstart As Date
            Get
                Return field(Of Date)("downloadstart")
            End Get
        End Property

        ''' <summary>
        ''' A String column, so whatever device list it holds comes back as text for the caller to
        ''' split.
        ''' </summary>
        Public ReadOnly Property deviceids As String
            Get
                Return field(Of String)("deviceids")
            End Get
        End Property

        Public ReadOnly Property daylimit As Integer
            Get
                Return field(Of Integer)("daylimit")
            End Get
        End Property

        Public ReadOnly Property targetpath As String
            Get
                Return field(Of String)("targetpath")
            End Get
        End Property

        Public ReadOnly Property storage As Integer
            Get
                Return field(Of Integer)("storage")
            End Get
        End Property

        Public ReadOnly Property taskpassword As String
            Get
                Return field(Of String)("taskpassword")
            End Get
        End Property

        Public ReadOnly Property downloadduration As Integer
            Get
                Return field(Of Integer)("downloadduration")
            End Get
        End Property

        Public ReadOnly Property framerate As Integer
            Get
                Return field(Of Integer)("framerate")
            End Get
        End Property
    End Class

    Public Class MOTIONCONFIGURATIONDataTable
        Inherits cTypedDataTable(Of MOTIONCONFIGURATIONRow)
        Public Sub New()
            ' Six columns, with mask as the only String. Every column except id has a property on
            ' the row.
            MyBase.New("MOTIONCONFIGURATION", "id sensitivity history objectsize fpm mask:s", Function(b) New MOTIONCONFIGURATIONRow(b))
        End Sub
    End Class

    Public Class MOTIONCONFIGURATIONRow
        Inherits cTypedDataRow
        Friend Sub New(ByVal builder As DataRowBuilder)
            MyBase.New(builder)
        End Sub

        Public ReadOnly Property sensitivity As Integer
            Get
                Return field(Of Integer)("sensitivity")
            End Get
        End Property

        Public ReadOnly Property history As Integer
            Get
                Return field(Of Integer)("history")
            End Get
        End Property

        Public ReadOnly Property objectsize As Integer
            Get
                Return field(Of Integer)("objectsize")
            End Get
        End Property

        Public ReadOnly Property fpm As Integer
            Get
                Return field(Of Integer)("fpm")
            End Get
        End Property

        Public ReadOnly Property mask As String
            Get
                Return field(Of String)("mask")
            End Get
        End Property
    End Class

    Public Class MOTIONWINDOWSDataTable
        Inherits cTypedDataTable(Of MOTIONWINDOWSRow)
        Public Sub New()
            ' Nine Integer columns. deviceid has no property, so selecting a device's windows goes
            ' through a Select filter on that column name.
            MyBase.New("MOTIONWINDOWS", "deviceid windowid left top right bottom sensitivity history objectsize", Function(b) New MOTIONWINDOWSRow(b))
        End Sub
    End Class

    Public Class MOTIONWINDOWSRow
        Inherits cTypedDataRow
        Friend Sub New(ByVal builder As DataRowBuilder)
            MyBase.New(builder)
        End Sub

        Public ReadOnly Property windowid As Integer
            Get
                Return field(Of Integer)("windowid")
            End Get
        End Property

        ''' <summary>
        ''' left, top, right and bottom are plain Integers; nothing in the table keeps left below
        ''' right or top below bottom.
        ''' </summary>
        Public ReadOnly Property left As Integer
            Get
                Return field(Of Integer)("left")
            End Get
        End Property

        Public ReadOnly Property top As Integer
            Get
                Return field(Of Integer)("top")
            End Get
        End Property

        Public ReadOnly Property right As Integer
            Get
                Return field(Of Integer)("right")
            End Get
        End Property

        Public ReadOnly Property bottom As Integer
            Get
                Return field(Of Integer)("bottom")
            End Get
        End Property

        Public ReadOnly Property sensitivity As Integer
            Get
                Return field(Of Integer)("sensitivity")
            End Get
        End Property

        Public ReadOnly Property history As Integer
            Get
                Return field(Of Integer)("history")
            End Get
        End Property

        Public ReadOnly Property objectsize As Integer
            Get
                Return field(Of Integer)("objectsize")
            End Get
        End Property
    End Class

    Public Class EVENTSOURCESDataTable
        Inherits cTypedDataTable(Of EVENTSOURCESRow)
        Public Sub New()
            ' 18 columns: usermessage and schedule0 to schedule6 are String and the other ten are
            ' Integer. active has no property and is read by name.
            MyBase.New("EVENTSOURCES", "id deviceid devicesourceid condition usermessage:s schedule0:s schedule1:s schedule2:s schedule3:s schedule4:s schedule5:s schedule6:s eventduration eventresettime active dynamicsource dynamicschedule extendedhandling", Function(b) New EVENTSOURCESRow(b))
        End Sub
    End Class

    Public Class EVENTSOURCESRow
        Inherits cTypedDataRow
        Friend Sub New(ByVal builder As DataRowBuilder)
            MyBase.New(builder)
        End Sub

        Public ReadOnly Property id As Integer
            Get
                Return field(Of Integer)("id")
            End Get
        End Property

        Public ReadOnly Property deviceid As Integer
            Get
                Return field(Of Integer)("deviceid")
            End Get
        End Property

        ''' <summary>
        ''' Passed as the source of cCommon.GetDeviceEventSource, only the low 8 bits are kept.
        ''' Server 1, device 2 and source 3 give &amp;H40000000 Or &amp;H20000 Or &amp;H200 Or 3,
        ''' which is &amp;H40020203.
        ''' </summary>
        Public ReadOnly Property devicesourceid As Integer
            Get
                Return field(Of Integer)("devicesourceid")
            End Get
        End Property

        Public ReadOnly Property condition As Integer
            Get
                Return field(Of Integer)("condition")
            End Get
        End Property

        Public ReadOnly Property usermessage As String
            Get
                Return field(Of String)("usermessage")
            End Get
        End Property

        Public ReadOnly Property schedule0 As String
            Get
                Return field(Of String)("schedule0")
            End Get
        End Property

        Public ReadOnly Property schedule1 As String
            Get
                Return field(Of String)("schedule1")
            End Get
        End Property

        Public ReadOnly Property schedule2 As String
            Get
                Return field(Of String)("schedule2")
            End Get
        End Property

        Public ReadOnly Property schedule3 As String
            Get
                Return field(Of String)("schedule3")
            End Get
        End Property

        Public ReadOnly Property schedule4 As String
            Get
                Return field(Of String)("schedule4")
            End Get
        End Property

        Public ReadOnly Property schedule5 As String
            Get
                Return field(Of String)("schedule5")
            End Get
        End Property

        Public ReadOnly Property schedule6 As String
            Get
                Return field(Of String)("schedule6")
            End Get
        End Property

        Public ReadOnly Property eventduration As Integer
            Get
                Return field(Of Integer)("eventduration")
            End Get
        End Property

        Public ReadOnly Property eventresettime As Integer
            Get
                Return field(Of Integer)("eventresettime")
            End Get
        End Property

        Public ReadOnly Property dynamicsource As Integer
            Get
                Return field(Of Integer)("dynamicsource")
            End Get
        End Property

        Public ReadOnly Property dynamicschedule As Integer
            Get
                Return field(Of Integer)("dynamicschedule")
            End Get
        End Property

        Public ReadOnly Property extendedhandling As Integer
            Get
                Return field(Of Integer)("extendedhandling")
            End Get
        End Property
    End Class

    Public Class TIMESOURCEDataTable
        Inherits cTypedDataTable(Of TIMESOURCERow)
        Public Sub New()
            ' Seven columns: name is String, basedate is Date, and the rest are Integer. basedate
            ' and period are read by name.
            MyBase.New("TIMESOURCE", "id name:s basedate:d period significancy duration extendedhandling", Function(b) New TIMESOURCERow(b))
        End Sub
    End Class

    Public Class TIMESOURCERow
        Inherits cTypedDataRow
        Friend Sub New(ByVal builder As DataRowBuilder)
            MyBase.New(builder)
        End Sub

        ''' <summary>
        ''' Passed as the timeid of cCommon.GetTimeEventSource, only the low 16 bits are kept.
        ''' Server 1 with time id 5 gives &amp;H20000000 Or &amp;H10000 Or 5, which is
        ''' &amp;H20010005.
        ''' </summary>
        Public ReadOnly Property id As Integer
            Get
                Return field(Of Integer)("id")
            End Get
        End Property

        Public ReadOnly Property name As String
            Get
                Return field(Of String)("name")
            End Get
        End Property

        Public ReadOnly Property significancy As Integer
            Get
                Return field(Of Integer)("significancy")
            End Get
        End Property

        Public ReadOnly Property duration As Integer
            Get
                Return field(Of Integer)("duration")
            End Get
        End Property

        Public ReadOnly Property extendedhandling As Integer
            Get
                Return field(Of Integer)("extendedhandling")
            End Get
        End Property
    End Class

    Public Class SPECIALDATESDataTable
        Inherits cTypedDataTable(Of SPECIALDATESRow)
        Public Sub New()
            ' specialdate is a Date column. cCommon.JETDateSQL gives the #MM/dd/yyyy# literal that
            ' a Select filter comparing it with a day needs.
            MyBase.New("SPECIALDATES", "id specialdate:d treatasday periodic removed", Function(b) New SPECIALDATESRow(b))
        End Sub
    End Class

    Public Class SPECIALDATESRow
        Inherits cTypedDataRow
        Friend Sub New(ByVal builder As DataRowBuilder)
            MyBase.New(builder)
        End Sub

        Public ReadOnly Property treatasday As Integer
            Get
                Return field(Of Integer)("treatasday")
            End Get
        End Property
    End Class

    Public Class TOURSDataTable
        Inherits cTypedDataTable(Of TOURSRow)
        Public Sub New()
            ' Five columns, with name as String. Only resumetime and random have properties.
            MyBase.New("TOURS", "id deviceid name:s resumetime random", Function(b) New TOURSRow(b))
        End Sub
    End Class

    Public Class TOURSRow
        Inherits cTypedDataRow
        Friend Sub New(ByVal builder As DataRowBuilder)
            MyBase.New(builder)
        End Sub

        Public ReadOnly Property resumetime As Integer
            Get
                Return field(Of Integer)("resumetime")
            End Get
        End Property

        Public ReadOnly Property random As Integer
            Get
                Return field(Of Integer)("random")
            End Get
        End Property
    End Class

    Public Class TOURACTIONSDataTable
        Inherits cTypedDataTable(Of TOURACTIONSRow)
        Public Sub New()
            ' Seven Integer columns. tourid, actionid and deviceid are read by name.
            MyBase.New("TOURACTIONS", "tourid actionid deviceid presetid presettype speed delay", Function(b) New TOURACTIONSRow(b))
        End Sub
    End Class

    Public Class TOURACTIONSRow
        Inherits cTypedDataRow
        Friend Sub New(ByVal builder As DataRowBuilder)
            MyBase.New(builder)
        End Sub

        Public ReadOnly Property presetid As Integer
            Get
                Return field(Of Integer)("presetid")
            End Get
        End Property

        Public ReadOnly Property presettype As Integer
            Get
                Return field(Of Integer)("presettype")
            End Get
        End Property

        Public ReadOnly Property speed As Integer
            Get
                Return field(Of Integer)("speed")
            End Get
        End Property

        Public ReadOnly Property delay As Integer
            Get
                Return field(Of Integer)("delay")
            End Get
        End Property
    End Class

    Public Class PRESETSDataTable
        Inherits cTypedDataTable(Of PRESETSRow)
        Public Sub New()
            ' Four columns, with name as String. The row class adds no properties.
            MyBase.New("PRESETS", "deviceid id type name:s", Function(b) New PRESETSRow(b))
        End Sub
    End Class

    Public Class PRESETSRow
        Inherits cTypedDataRow
        Friend Sub New(ByVal builder As DataRowBuilder)
            MyBase.New(builder)
        End Sub
    End Class

    Public Class SYMBOLICNAMESDataTable
        Inherits cTypedDataTable(Of SYMBOLICNAMESRow)
        Public Sub New()
            ' group and name are String. The row class adds no properties, so all five columns are
            ' read by name.
            MyBase.New("SYMBOLICNAMES", "id deviceid group:s nameid name:s", Function(b) New SYMBOLICNAMESRow(b))
        End Sub
    End Class

    Public Class SYMBOLICNAMESRow
        Inherits cTypedDataRow
        Friend Sub New(ByVal builder As DataRowBuilder)
            MyBase.New(builder)
        End Sub
    End Class

    Public Class RESTRICTIONSDataTable
        Inherits cTypedDataTable(Of RESTRICTIONSRow)
        Public Sub New()
            ' rights is the only String column. The row class adds no properties.
            MyBase.New("RESTRICTIONS", "userinternalid userid deviceid rights:s ptzpriority recordlimit", Function(b) New RESTRICTIONSRow(b))
        End Sub
    End Class

    Public Class RESTRICTIONSRow
        Inherits cTypedDataRow
        Friend Sub New(ByVal builder As DataRowBuilder)
            MyBase.New(builder)
        End Sub
    End Class

    Public Class ADMINEMAILDataTable
        Inherits cTypedDataTable(Of ADMINEMAILRow)
        Public Sub New()
            ' Six columns, all String except id.
            MyBase.New("ADMINEMAIL", "id server:s addressfrom:s addressto:s username:s password:s", Function(b) New ADMINEMAILRow(b))
        End Sub
    End Class

    Public Class ADMINEMAILRow
        Inherits cTypedDataRow
        Friend Sub New(ByVal builder As DataRowBuilder)
            MyBase.New(builder)
        End Sub

        Public ReadOnly Property server As String
            Get
                Return field(Of String)("server")
            End Get
        End Property

        Public ReadOnly Property addressfrom As String
            Get
                Return field(Of String)("addressfrom")
            End Get
        End Property

        Public ReadOnly Property addressto As String
            Get
                Return field(Of String)("addressto")
            End Get
        End Property

        Public ReadOnly Property username As String
            Get
                Return field(Of String)("username")
            End Get
        End Property

        Public ReadOnly Property password As String
            Get
                Return field(Of String)("password")
            End Get
        End Property
    End Class

    Public Class NOTIFICATIONDataTable
        Inherits cTypedDataTable(Of NOTIFICATIONRow)
        Public Sub New()
            ' event is a String and email is an Integer. Only email has a property.
            MyBase.New("NOTIFICATION", "id event:s email", Function(b) New NOTIFICATIONRow(b))
        End Sub
    End Class

    Public Class NOTIFICATIONRow
        Inherits cTypedDataRow
        Friend Sub New(ByVal builder As DataRowBuilder)
            MyBase.New(builder)
        End Sub

        Public ReadOnly Property email As Integer
            Get
                Return field(Of Integer)("email")
            End Get
        End Property
    End Class

    Public Class SYSTEM2DataTable
        Inherits cTypedDataTable(Of SYSTEM2Row)
        Public Sub New()
            ' Two String columns. Only value has a property, so a lookup by variable goes through
            ' a Select filter on that column, which returns SYSTEM2Row() because of GetRowType.
            MyBase.New("SYSTEM2", "variable:s value:s", Function(b) New SYSTEM2Row(b))
        End Sub
    End Class

    Public Class SYSTEM2Row
        Inherits cTypedDataRow
        Friend Sub New(ByVal builder As DataRowBuilder)
            MyBase.New(builder)
        End Sub

        ''' <summary>
        ''' A null value reads "", so a missing setting and an empty one look the same to a caller.
        ''' </summary>
        Public ReadOnly Property value As String
            Get
                Return field(Of String)("value")
            End Get
        End Property
    End Class
End Class

''' <summary>
''' The administration server's tables (device types, resolutions, event actions, SMTP), read
''' from the XML that server sends. Event-action rows are also added and removed in memory.
''' </summary>
Public Class cAdministratorDataSet
    Inherits DataSet

    ''' <summary>
    ''' Each table field is created once per instance and, being ReadOnly, always refers to the same
    ''' object. The constructor adds all eleven of them to Tables, so data read into this set fills
    ''' these same objects and the fields can be used directly afterwards.
    ''' </summary>
    Public ReadOnly RESOLUTIONS As New RESOLUTIONSDataTable
    Public ReadOnly DEVICETYPEMEDIATYPES As New DEVICETYPEMEDIATYPESDataTable
    Public ReadOnly DEVICETYPES As New DEVICETYPESDataTable
    ''' <summary>
    ''' A DeviceSource number from 51 to 100 maps to a row here by subtracting 50. For example,
    ''' tracking (60) reads the row whose id is 10, and intrusion (51) reads the row with id 1.
    ''' </summary>
    Public ReadOnly DEVICEEVENTSOURCES As New DEVICEEVENTSOURCESDataTable
    Public ReadOnly EVENTDEVICES As New EVENTDEVICESDataTable
    Public ReadOnly EVENTPTZ As New EVENTPTZDataTable
    Public ReadOnly EVENTOUTPUT As New EVENTOUTPUTDataTable
    Public ReadOnly EVENTMAIL As New EVENTMAILDataTable
    Public ReadOnly EVENTURL As New EVENTURLDataTable
    Public ReadOnly DYNAMICSCHEDULE As New DYNAMICSCHEDULEDataTable
    Public ReadOnly SMTP As New SMTPDataTable

    ''' <summary>
    ''' The constructor takes no arguments and builds the complete set. The table fields are already
    ''' initialised by the time its body runs, so the AddRange below never sees a Nothing entry.
    ''' </summary>
    Public Sub New()
        ' DataSet uses DataSetName as the root element name when the set is written with WriteXml.
        DataSetName = "cAdministratorDataSet"
        ' The tables join the set in this order, so Tables(0) is RESOLUTIONS and Tables(10) is
        ' SMTP. A field left out of this list would still exist, but reading data into the set
        ' would not fill it, because a DataSet fills only the tables in its own collection.
        Tables.AddRange(New DataTable() {RESOLUTIONS, DEVICETYPEMEDIATYPES, DEVICETYPES, DEVICEEVENTSOURCES, EVENTDEVICES, EVENTPTZ, EVENTOUTPUT, EVENTMAIL, EVENTURL, DYNAMICSCHEDULE, SMTP})
    End Sub

    ' The schema is fixed, so a clone is a new empty instance (its table fields stay valid).
    Public Overrides Function Clone() As DataSet
        ' No rows are copied, so every caller of Clone gets the same eleven tables, all empty.
        ' Their data has to be read in again or copied row by row.
        Return New cAdministratorDataSet
    End Function

    ' Table and column names are the element names of the administration server's XML.
    Public Class RESOLUTIONSDataTable
        Inherits cTypedDataTable(Of RESOLUTIONSRow)
        ''' <summary>
        ''' Each table constructor passes three things to its base: the table name, a
        ''' space-separated column list and a lambda that wraps a DataRowBuilder in the matching
        ''' typed row.
        ''' </summary>
        Public Sub New()
            ' In every column list, the ':s' suffix appears exactly on the columns whose row
            ' properties read a String. Unsuffixed names are read as Integer. For example,
            ' EVENTMAIL's 'addressto:s' is read with field(Of String), while 'snapshotnumber' is
            ' read with field(Of Integer).
            MyBase.New("RESOLUTIONS", "id width height", Function(b) New RESOLUTIONSRow(b))
        End Sub
    End Class

    ''' <summary>
    ''' A RESOLUTIONS row declares properties only for width and height. Its id column is still
    ''' reachable by name through the DataRow indexer, as in row("id").
    ''' </summary>
    Public Class RESOLUTIONSRow
        Inherits cTypedDataRow
        ''' <summary>
        ''' Friend keeps the constructor out of reach of other assemblies. The DataRowBuilder it
        ''' needs can only come from DataTable itself, because user code cannot construct one.
        ''' </summary>
        Friend Sub New(ByVal builder As DataRowBuilder)
            MyBase.New(builder)
        End Sub

        Public ReadOnly Property width As Integer
            Get
                ' Each getter names its column as a literal string. A misspelt name is not caught
                ' when the class compiles, only when the property is read.
                Return field(Of Integer)("width")
            End Get
        End Property

        Public ReadOnly Property height As Integer
            Get
                Return field(Of Integer)("height")
            End Get
        End Property
    End Class

    Public Class DEVICETYPEMEDIATYPESDataTable
        Inherits cTypedDataTable(Of DEVICETYPEMEDIATYPESRow)
        Public Sub New()
            ' This table has no helpers for creating, adding or removing rows, unlike the event
            ' tables below. Its rows come from loaded data or from direct use of Rows.
            MyBase.New("DEVICETYPEMEDIATYPES", "devicetypeid mediatypeid", Function(b) New DEVICETYPEMEDIATYPESRow(b))
        End Sub
    End Class

    Public Class DEVICETYPEMEDIATYPESRow
        Inherits cTypedDataRow
        Friend Sub New(ByVal builder As DataRowBuilder)
            MyBase.New(builder)
        End Sub

        ''' <summary>
        ''' Only mediatypeid has a property. devicetypeid, the other column of this table, is read
        ''' by name.
        ''' </summary>
        Public ReadOnly Property mediatypeid As Integer
            Get
                Return field(Of Integer)("mediatypeid")
            End Get
        End Property
    End Class

    Public Class DEVICETYPESDataTable
        Inherits cTypedDataTable(Of DEVICETYPESRow)
        Public Sub New()
            ' DEVICETYPES lists eighteen columns, of which only typename and friendname are text.
            ' The row class below declares properties for just id and analytics.
            MyBase.New("DEVICETYPES", "id typename:s autptz ports brandid motiondetection inputs outputs audiomode friendname:s customstreams autotracking patrolling relativezoom fakevideo virtualports sharedtypeid analytics", Function(b) New DEVICETYPESRow(b))
        End Sub
    End Class

    ''' <summary>
    ''' This is the only row class in this set that derives from cDeviceTypeRow instead of
    ''' cTypedDataRow, so its rows can be passed wherever a cDeviceTypeRow is expected.
    ''' </summary>
    Public Class DEVICETYPESRow
        Inherits cDeviceTypeRow
        Friend Sub New(ByVal builder As DataRowBuilder)
            MyBase.New(builder)
        End Sub

        Public ReadOnly Property id As Integer
            Get
                Return field(Of Integer)("id")
            End Get
        End Property

        ''' <summary>
        ''' analytics is read as a plain Integer. The row neither splits it into parts nor checks
        ''' its range.
        ''' </summary>
        Public ReadOnly Property analytics As Integer
            Get
                Return field(Of Integer)("analytics")
            End Get
        End Property
    End Class

    Public Class DEVICEEVENTSOURCESDataTable
        Inherits cTypedDataTable(Of DEVICEEVENTSOURCESRow)
        Public Sub New()
            ' This table has three columns: id is an integer, while code and description are text.
            MyBase.New("DEVICEEVENTSOURCES", "id code:s description:s", Function(b) New DEVICEEVENTSOURCESRow(b))
        End Sub

        Public Function NewDEVICEEVENTSOURCESRow() As DEVICEEVENTSOURCESRow
            ' The cast relies on NewRow returning an instance of the type that the factory lambda
            ' given to the base constructor builds. The row is detached until it is added, so its
            ' fields can be filled first without any other row seeing a half-built entry.
            Return CType(NewRow(), DEVICEEVENTSOURCESRow)
        End Function

        Public Sub AddDEVICEEVENTSOURCESRow(ByVal row As DEVICEEVENTSOURCESRow)
            ' DataRowCollection.Add throws an ArgumentException if the row already belongs to this
            ' or any other table. A row can therefore be added once, and must be removed before it
            ' is added again.
            Rows.Add(row)
        End Sub

        Public Sub RemoveDEVICEEVENTSOURCESRow(ByVal row As DEVICEEVENTSOURCESRow)
            ' Rows.Remove takes the row out at once rather than marking it Deleted. As a result,
            ' GetChanges and RejectChanges cannot recover it afterwards.
            Rows.Remove(row)
        End Sub
    End Class

    Public Class DEVICEEVENTSOURCESRow
        Inherits cTypedDataRow
        Friend Sub New(ByVal builder As DataRowBuilder)
            MyBase.New(builder)
        End Sub

        ''' <summary>
        ''' Every writable property in these row classes follows this pattern: the getter reads
        ''' through field(Of T) and the setter assigns through the DataRow indexer.
        ''' </summary>
        Public Property id As Integer
            Get
                Return field(Of Integer)("id")
            End Get
            Set(ByVal value As Integer)
                ' Writing through the indexer applies the column's type conversion. For a row
                ' already in a table it also raises the table's RowChanging and RowChanged events;
                ' a detached row just keeps the value.
                Me("id") = value
            End Set
        End Property

        Public Property code As String
            Get
                Return field(Of String)("code")
            End Get
            Set(ByVal value As String)
                ' code is stored exactly as given. The row does not compare it with other rows, so
                ' two rows may carry the same code unless the table defines a constraint.
                Me("code") = value
            End Set
        End Property

        Public Property description As String
            Get
                Return field(Of String)("description")
            End Get
            Set(ByVal value As String)
                Me("description") = value
            End Set
        End Property
    End Class

    Public Class EVENTDEVICESDataTable
        Inherits cTypedDataTable(Of EVENTDEVICESRow)
        Public Sub New()
            ' EVENTDEVICES is the only event table without an id column. Its rows carry
            ' eventsourceid and position beside the server and device numbers, and all six columns
            ' are integers.
            MyBase.New("EVENTDEVICES", "eventsourceid position serverid deviceid alarmview recordview", Function(b) New EVENTDEVICESRow(b))
        End Sub

        Public Function NewEVENTDEVICESRow() As EVENTDEVICESRow
            Return CType(NewRow(), EVENTDEVICESRow)
        End Function

        Public Sub AddEVENTDEVICESRow(ByVal row As EVENTDEVICESRow)
            Rows.Add(row)
        End Sub

        Public Sub RemoveEVENTDEVICESRow(ByVal row As EVENTDEVICESRow)
            Rows.Remove(row)
        End Sub
    End Class

    Public Class EVENTDEVICESRow
        Inherits cTypedDataRow
        Friend Sub New(ByVal builder As DataRowBuilder)
            MyBase.New(builder)
        End Sub

        ''' <summary>
        ''' eventsourceid occurs in all five event tables (EVENTDEVICES, EVENTPTZ, EVENTOUTPUT,
        ''' EVENTMAIL and EVENTURL). It is the one column by which the rows for a single event
        ''' source can be selected across them.
        ''' </summary>
        Public Property eventsourceid As Integer
            Get
                Return field(Of Integer)("eventsourceid")
            End Get
            Set(ByVal value As Integer)
                Me("eventsourceid") = value
            End Set
        End Property

        ''' <summary>
        ''' position is stored as given. Nothing in this class sorts rows by it or keeps its values
        ''' unique.
        ''' </summary>
        Public Property position As Integer
            Get
                Return field(Of Integer)("position")
            End Get
            Set(ByVal value As Integer)
                Me("position") = value
            End Set
        End Property

        Public Property serverid As Integer
            Get
                Return field(Of Integer)("serverid")
            End Get
            Set(ByVal value As Integer)
                Me("serverid") = value
            End Set
        End Property

        Public Property deviceid As Integer
            Get
                Return field(Of Integer)("deviceid")
            End Get
            Set(ByVal value As Integer)
                Me("deviceid") = value
            End Set
        End Property

        ''' <summary>
        ''' alarmview and recordview are plain integers. The row enforces no range on either of
        ''' them.
        ''' </summary>
        Public Property alarmview As Integer
            Get
                Return field(Of Integer)("alarmview")
            End Get
            Set(ByVal value As Integer)
                Me("alarmview") = value
            End Set
        End Property

        Public Property recordview As Integer
            Get
                Return field(Of Integer)("recordview")
            End Get
            Set(ByVal value As Integer)
                Me("recordview") = value
            End Set
        End Property
    End Class

    Public Class EVENTPTZDataTable
        Inherits cTypedDataTable(Of EVENTPTZRow)
        Public Sub New()
            ' All five columns of EVENTPTZ are integers. presetid is the only one that does not
            ' also appear in the other event tables.
            MyBase.New("EVENTPTZ", "id eventsourceid serverid deviceid presetid", Function(b) New EVENTPTZRow(b))
        End Sub

        ''' <summary>
        ''' Like the other New...Row helpers, this returns a detached row. It has no effect on the
        ''' table until AddEVENTPTZRow is called with it.
        ''' </summary>
        Public Function NewEVENTPTZRow() As EVENTPTZRow
            Return CType(NewRow(), EVENTPTZRow)
        End Function

        Public Sub AddEVENTPTZRow(ByVal row As EVENTPTZRow)
            Rows.Add(row)
        End Sub

        Public Sub RemoveEVENTPTZRow(ByVal row As EVENTPTZRow)
            ' Removing a row here affects only the in-memory table. Nothing in this class sends
            ' the removal anywhere else.
            Rows.Remove(row)
        End Sub
    End Class

    Public Class EVENTPTZRow
        Inherits cTypedDataRow
        Friend Sub New(ByVal builder As DataRowBuilder)
            MyBase.New(builder)
        End Sub

        Public Property id As Integer
            Get
                Return field(Of Integer)("id")
            End Get
            Set(ByVal value As Integer)
                Me("id") = value
            End Set
        End Property

        Public Property eventsourceid As Integer
            Get
                Return field(Of Integer)("eventsourceid")
            End Get
            Set(ByVal value As Integer)
                Me("eventsourceid") = value
            End Set
        End Property

        Public Property serverid As Integer
            Get
                Return field(Of Integer)("serverid")
            End Get
            Set(ByVal value As Integer)
                Me("serverid") = value
            End Set
        End Property

        Public Property deviceid As Integer
            Get
                Return field(Of Integer)("deviceid")
            End Get
            Set(ByVal value As Integer)
                Me("deviceid") = value
            End Set
        End Property

        Public Property presetid As Integer
            Get
                Return field(Of Integer)("presetid")
            End Get
            Set(ByVal value As Integer)
                Me("presetid") = value
            End Set
        End Property
    End Class

    Public Class EVENTOUTPUTDataTable
        Inherits cTypedDataTable(Of EVENTOUTPUTRow)
        Public Sub New()
            ' EVENTOUTPUT has nine columns, all integers. Beyond the shared id, eventsourceid,
            ' serverid and deviceid, it adds output, pulse1, pulse2, objectid and elementid.
            MyBase.New("EVENTOUTPUT", "id eventsourceid serverid deviceid output pulse1 pulse2 objectid elementid", Function(b) New EVENTOUTPUTRow(b))
        End Sub

        Public Function NewEVENTOUTPUTRow() As EVENTOUTPUTRow
            Return CType(NewRow(), EVENTOUTPUTRow)
        End Function

        Public Sub AddEVENTOUTPUTRow(ByVal row As EVENTOUTPUTRow)
            Rows.Add(row)
        End Sub

        Public Sub RemoveEVENTOUTPUTRow(ByVal row As EVENTOUTPUTRow)
            Rows.Remove(row)
        End Sub
    End Class

    Public Class EVENTOUTPUTRow
        Inherits cTypedDataRow
        Friend Sub New(ByVal builder As DataRowBuilder)
            MyBase.New(builder)
        End Sub

        Public Property id As Integer
            Get
                Return field(Of Integer)("id")
            End Get
            Set(ByVal value As Integer)
                Me("id") = value
            End Set
        End Property

        Public Property eventsourceid As Integer
            Get
                Return field(Of Integer)("eventsourceid")
            End Get
            Set(ByVal value As Integer)
                Me("eventsourceid") = value
            End Set
        End Property

        Public Property serverid As Integer
            Get
                Return field(Of Integer)("serverid")
            End Get
            Set(ByVal value As Integer)
                Me("serverid") = value
            End Set
        End Property

        Public Property deviceid As Integer
            Get
                Return field(Of Integer)("deviceid")
            End Get
            Set(ByVal value As Integer)
                Me("deviceid") = value
            End Set
        End Property

        ''' <summary>
        ''' output, pulse1 and pulse2 are stored independently. The row never checks one of them
        ''' against another.
        ''' </summary>
        Public Property output As Integer
            Get
                Return field(Of Integer)("output")
            End Get
            Set(ByVal value As Integer)
                Me("output") = value
            End Set
        End Property

        Public Property pulse1 As Integer
            Get
                Return field(Of Integer)("pulse1")
            End Get
            Set(ByVal value As Integer)
                Me("pulse1") = value
            End Set
        End Property

        Public Property pulse2 As Integer
            Get
                Return field(Of Integer)("pulse2")
            End Get
            Set(ByVal value As Integer)
                Me("pulse2") = value
            End Set
        End Property

        ''' <summary>
        ''' objectid and elementid are Integer columns like the rest. A row created with
        ''' NewEVENTOUTPUTRow holds whatever default the table gives them until they are set.
        ''' </summary>
        Public Property objectid As Integer
            Get
                Return field(Of Integer)("objectid")
            End Get
            Set(ByVal value As Integer)
                Me("objectid") = value
            End Set
        End Property

        Public Property elementid As Integer
            Get
                Return field(Of Integer)("elementid")
            End Get
            Set(ByVal value As Integer)
                Me("elementid") = value
            End Set
        End Property
    End Class

    Public Class EVENTMAILDataTable
        Inherits cTypedDataTable(Of EVENTMAILRow)
        Public Sub New()
            ' addressto is the only text column in EVENTMAIL. snapshotnumber and snapshotdelay are
            ' integers.
            MyBase.New("EVENTMAIL", "id eventsourceid serverid deviceid addressto:s snapshotnumber snapshotdelay", Function(b) New EVENTMAILRow(b))
        End Sub

        Public Function NewEVENTMAILRow() As EVENTMAILRow
            Return CType(NewRow(), EVENTMAILRow)
        End Function

        Public Sub AddEVENTMAILRow(ByVal row As EVENTMAILRow)
            Rows.Add(row)
        End Sub

        Public Sub RemoveEVENTMAILRow(ByVal row As EVENTMAILRow)
            Rows.Remove(row)
        End Sub
    End Class

    Public Class EVENTMAILRow
        Inherits cTypedDataRow
        Friend Sub New(ByVal builder As DataRowBuilder)
            MyBase.New(builder)
        End Sub

        Public Property id As Integer
            Get
                Return field(Of Integer)("id")
            End Get
            Set(ByVal value As Integer)
                Me("id") = value
            End Set
        End Property

        Public Property eventsourceid As Integer
            Get
                Return field(Of Integer)("eventsourceid")
            End Get
            Set(ByVal value As Integer)
                Me("eventsourceid") = value
            End Set
        End Property

        Public Property serverid As Integer
            Get
                Return field(Of Integer)("serverid")
            End Get
            Set(ByVal value As Integer)
                Me("serverid") = value
            End Set
        End Property

        Public Property deviceid As Integer
            Get
                Return field(Of Integer)("deviceid")
            End Get
            Set(ByVal value As Integer)
                Me("deviceid") = value
            End Set
        End Property

        ''' <summary>
        ''' addressto is kept as a single string. The row does not split it or check its form.
        ''' </summary>
        Public Property addressto As String
            Get
                Return field(Of String)("addressto")
            End Get
            Set(ByVal value As String)
                Me("addressto") = value
            End Set
        End Property

        ''' <summary>
        ''' snapshotnumber and snapshotdelay are independent integer columns. The row does not check
        ''' that they have any relation to each other.
        ''' </summary>
        Public Property snapshotnumber As Integer
            Get
                Return field(Of Integer)("snapshotnumber")
            End Get
            Set(ByVal value As Integer)
                Me("snapshotnumber") = value
            End Set
        End Property

        Public Property snapshotdelay As Integer
            Get
                Return field(Of Integer)("snapshotdelay")
            End Get
            Set(ByVal value As Integer)
                Me("snapshotdelay") = value
            End Set
        End Property
    End Class

    Public Class EVENTURLDataTable
        Inherits cTypedDataTable(Of EVENTURLRow)
        Public Sub New()
            ' EVENTURL holds ten text columns, url0 to url9. Each has its own property rather than
            ' forming an array, so a loop over them has to read by name, for example "url" & n,
            ' which gives "url3" for n = 3.
            MyBase.New("EVENTURL", "id eventsourceid serverid deviceid url0:s url1:s url2:s url3:s url4:s url5:s url6:s url7:s url8:s url9:s", Function(b) New EVENTURLRow(b))
        End Sub

        Public Function NewEVENTURLRow() As EVENTURLRow
            Return CType(NewRow(), EVENTURLRow)
        End Function

        Public Sub AddEVENTURLRow(ByVal row As EVENTURLRow)
            Rows.Add(row)
        End Sub

        Public Sub RemoveEVENTURLRow(ByVal row As EVENTURLRow)
            Rows.Remove(row)
        End Sub
    End Class

    Public Class EVENTURLRow
        Inherits cTypedDataRow
        Friend Sub New(ByVal builder As DataRowBuilder)
            MyBase.New(builder)
        End Sub

        Public Property id As Integer
            Get
                Return field(Of Integer)("id")
            End Get
            Set(ByVal value As Integer)
                Me("id") = value
            End Set
        End Property

        Public Property eventsourceid As Integer
            Get
                Return field(Of Integer)("eventsourceid")
            End Get
            Set(ByVal value As Integer)
                Me("eventsourceid") = value
            End Set
        End Property

        Public Property serverid As Integer
            Get
                Return field(Of Integer)("serverid")
            End Get
            Set(ByVal value As Integer)
                Me("serverid") = value
            End Set
        End Property

        Public Property deviceid As Integer
            Get
                Return field(Of Integer)("deviceid")
            End Get
            Set(ByVal value As Integer)
                Me("deviceid") = value
            End Set
        End Property

        ''' <summary>
        ''' All ten url properties share this pattern and differ only in the column name. A change
        ''' to one of them usually has to be repeated for all ten.
        ''' </summary>
        Public Property url0 As String
            Get
                Return field(Of String)("url0")
            End Get
            Set(ByVal value As String)
                Me("url0") = value
            End Set
        End Property

        Public Property url1 As String
            Get
                Return field(Of String)("url1")
            End Get
            Set(ByVal value As String)
                Me("url1") = value
            End Set
        End Property

        Public Property url2 As String
            Get
                Return field(Of String)("url2")
            End Get
            Set(ByVal value As String)
                Me("url2") = value
            End Set
        End Property

        Public Property url3 As String
            Get
                Return field(Of String)("url3")
            End Get
            Set(ByVal value As String)
                Me("url3") = value
            End Set
        End Property

        Public Property url4 As String
            Get
                Return field(Of String)("url4")
            End Get
            Set(ByVal value As String)
                Me("url4") = value
            End Set
        End Property

        Public Property url5 As String
            Get
                Return field(Of String)("url5")
            End Get
            Set(ByVal value As String)
                Me("url5") = value
            End Set
        End Property

        Public Property url6 As String
            Get
                Return field(Of String)("url6")
            End Get
            Set(ByVal value As String)
                Me("url6") = value
            End Set
        End Property

        Public Property url7 As String
            Get
                Return field(Of String)("url7")
            End Get
            Set(ByVal value As String)
                Me("url7") = value
            End Set
        End Property

        Public Property url8 As String
            Get
                Return field(Of String)("url8")
            End Get
            Set(ByVal value As String)
                Me("url8") = value
            End Set
        End Property

        Public Property url9 As String
            Get
                Return field(Of String)("url9")
            End Get
            Set(ByVal value As String)
                Me("url9") = value
            End Set
        End Property
    End Class

    Public Class DYNAMICSCHEDULEDataTable
        Inherits cTypedDataTable(Of DYNAMICSCHEDULERow)
        Public Sub New()
            ' DYNAMICSCHEDULE has a remove helper but no helper to create or add rows. Its row
            ' class declares no properties, so serverid and deviceid are read by name, for example
            ' row("deviceid").
            MyBase.New("DYNAMICSCHEDULE", "serverid deviceid", Function(b) New DYNAMICSCHEDULERow(b))
        End Sub

        Public Sub RemoveDYNAMICSCHEDULERow(ByVal row As DYNAMICSCHEDULERow)
            ' As with the other remove helpers, the row leaves the collection at once and is not
            ' kept as Deleted.
            Rows.Remove(row)
        End Sub
    End Class

    ''' <summary>
    ''' This row class declares only a constructor. Every column of DYNAMICSCHEDULE is therefore
    ''' read and written through the indexer.
    ''' </summary>
    Public Class DYNAMICSCHEDULERow
        Inherits cTypedDataRow
        Friend Sub New(ByVal builder As DataRowBuilder)
            MyBase.New(builder)
        End Sub
    End Class

    Public Class SMTPDataTable
        Inherits cTypedDataTable(Of SMTPRow)
        Public Sub New()
            ' SMTP has create and add helpers but no remove helper. Of its five columns, only id
            ' is an integer.
            MyBase.New("SMTP", "id server:s addressfrom:s username:s password:s", Function(b) New SMTPRow(b))
        End Sub

        Public Function NewSMTPRow() As SMTPRow
            Return CType(NewRow(), SMTPRow)
        End Function

        ''' <summary>
        ''' The same Add rules apply here: a row already in this or another table cannot be added
        ''' again.
        ''' </summary>
        Public Sub AddSMTPRow(ByVal row As SMTPRow)
            Rows.Add(row)
        End Sub
    End Class

    Public Class SMTPRow
        Inherits cTypedDataRow
        Friend Sub New(ByVal builder As DataRowBuilder)
            MyBase.New(builder)
        End Sub

        Public Property id As Integer
            Get
                Return field(Of Integer)("id")
            End Get
            Set(ByVal value As Integer)
                Me("id") = value
            End Set
        End Property

        ''' <summary>
        ''' server, addressfrom, username and password are all plain text columns, read and written
        ''' the same way.
        ''' </summary>
        Public Property server As String
            Get
                Return field(Of String)("server")
            End Get
            Set(ByVal value As String)
                Me("server") = value
            End Set
        End Property

        Public Property addressfrom As String
            Get
                Return field(Of String)("addressfrom")
            End Get
            Set(ByVal value As String)
                Me("addressfrom") = value
            End Set
        End Property

        Public Property username As String
            Get
                Return field(Of String)("username")
            End Get
            Set(ByVal value As String)
                Me("username") = value
            End Set
        End Property

        Public Property password As String
            Get
                Return field(Of String)("password")
            End Get
            Set(ByVal value As String)
                ' password is held like any other text column. If the set is written as XML, it is
                ' written along with the rest of the row.
                Me("password") = value
            End Set
        End Property
    End Class
End Class

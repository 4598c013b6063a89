''' <summary>
''' Wraps cHTTPParser as a plain GET helper that hands response bodies back through the PageData
''' event. The parameterless constructor passes an empty address and credentials with a 25000
''' timeout and a 1024 cache size, while the others take the caller's address, credentials and
''' either a supplied or the default cache size. One RunPage overload sends per-request credentials
''' with clientcontext -2, an empty command and no waiting. The other passes the caller's context,
''' command, wait flag and userdata, which executedatacallback raises unchanged in PageData. Data
''' received during attach is dropped.
''' </summary>
Public Class cSimpleParser
    Inherits cHTTPParser

    '/****************************************************************************
    '*
    '*       constants
    '*
    '****************************************************************************

    '/* default timeout and cache size */
    Private Const HTTPTIMEOUT As Integer = 25000
    Private Const HTTPCACHESIZE As Integer = 1024


    '/****************************************************************************
    '*
    '*       Events
    '*
    '****************************************************************************

    '/* PageData */
    Public Event PageData(ByVal clientcontext As Short, ByVal command As String, ByVal data() As Byte, ByVal datasize As Integer, ByVal userdata As Object)


    '/****************************************************************************
    '*
    '*       constructors
    '*
    '****************************************************************************

    '/* default constructor */
    Public Sub New()
        MyBase.New("", "", "", HTTPTIMEOUT, HTTPCACHESIZE, False, 0, False)
    End Sub


    '/* constructor with parameters */
    Public Sub New(ByVal address As String, ByVal username As String, ByVal password As String, ByVal timeout As Integer, ByVal usessl As Integer)
        '/* set internal parameters */
        MyBase.New(address, username, password, timeout, HTTPCACHESIZE, False, usessl, False)
    End Sub


    '/* constructor with parameters */
    Public Sub New(ByVal address As String, ByVal username As String, ByVal password As String, ByVal timeout As Integer, ByVal cachesize As Integer, ByVal usessl As Integer)
        '/* set internal parameters */
        MyBase.New(address, username, password, timeout, cachesize, False, usessl, False)
    End Sub


    '/****************************************************************************
    '*
    '*       public methods
    '*
    '****************************************************************************    

    '/* runpage method */
    Public Sub RunPage(ByVal page As String, ByVal username As String, ByVal password As String)
        '/* logon */
        executeget(-2, page, "", False, Nothing, Nothing, username, password)
    End Sub


    '/* runpage method */
    Public Sub RunPage(ByVal clientcontext As Short, ByVal page As String, ByVal command As String, ByVal waitfordata As Boolean, ByVal userdata As Object)
        executeget(clientcontext, page, command, waitfordata, userdata, Nothing, "", "")
    End Sub


    '/****************************************************************************
    '*
    '*       overridden methods
    '*
    '****************************************************************************

    '/* process data on logon */
    Protected Overrides Sub attachdatacallback(ByVal data() As Byte, ByVal datasize As Integer)
        '/* Data on logon is not captured */
    End Sub


    '/* process data on runpage */
    Protected Overrides Sub executedatacallback(ByVal clientcontext As Short, ByVal command As String, ByVal data() As Byte, ByVal datasize As Integer, ByVal userdata As Object)
        RaiseEvent PageData(clientcontext, command, data, datasize, userdata)
    End Sub

End Class

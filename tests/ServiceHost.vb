Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Threading
Imports atsasqlnet
Imports atscommon
Imports atscomm
Imports Xunit

''' <summary>Service tests run one at a time: each starts the service and its stand-ins.</summary>
<CollectionDefinition("service")>
Public Class ServiceCollection
End Class

''' <summary>
''' The service run as README runs it, in a fresh temp folder: a copy of its build output with
''' server.ini pointing at 127.0.0.1, a server.db made by the service's own checkdbdata with free
''' ports for SERVERPORT and ADMINISTRATORPORT, the administration server stand-in, the service
''' under mono-service, and a client link. Rows (devices...) and extra processes are added before
''' Start; Dispose kills every process started and deletes the folder.
''' </summary>
Public Class ServiceHost
    Implements IDisposable

    Public Const ADMINID As Integer = 7
    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "camserver_" & Guid.NewGuid().ToString("N"))
    Public ReadOnly ServiceFolder As String = Path.Combine(Root, "service")
    Public ReadOnly ServerPort As Integer = FreePort()
    Public ReadOnly AdminPort As Integer = FreePort()
    Private processes As New List(Of Process)
    Private adminoutput As New Text.StringBuilder
    Private admin As Process
    Private serviceoutput As New Text.StringBuilder
    Private client As cCommander
    Private connected As New ManualResetEvent(False)
    Private received As New List(Of String())
    ''' <summary>Environment variables of the service's process (set before Start).</summary>
    Protected ReadOnly ServiceVariables As New Dictionary(Of String, String)

    Public Sub New()
        Try
            copyfolder(buildoutput("camserver_service", "src"), ServiceFolder)
            copyfolder(Path.Combine(buildoutput("camserver_service", "src"), "mail", "en"), Path.Combine(ServiceFolder, "mail", "en"))
            copyfolder(buildoutput("stubs", "adminserver"), Path.Combine(Root, "adminserver"))
            File.WriteAllText(Path.Combine(ServiceFolder, "server.ini"), "ADMIN=127.0.0.1" & vbLf & "LOCALIP=127.0.0.1" & vbLf & "MULTICASTSOURCEIP=127.0.0.1" & vbLf)
            ' The service's first start makes data/server.db with checkdbdata; so does this, with no start.
            Dim service As Object = Activator.CreateInstance(Assembly.LoadFrom(Path.Combine(ServiceFolder, "camserverservice.exe")).GetType("camserver_service.sServer"))
            Dim flags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance
            service.GetType().GetField("datapath", flags).SetValue(service, Path.Combine(ServiceFolder, "data") & Path.DirectorySeparatorChar)
            Assert.True(CBool(service.GetType().GetMethod("checkdbdata", flags).Invoke(service, Nothing)))
            Sql("UPDATE SYSTEM SET value=? WHERE variable='SERVERPORT'", ServerPort.ToString())
            Sql("UPDATE SYSTEM SET value=? WHERE variable='ADMINISTRATORPORT'", AdminPort.ToString())
        Catch
            Dispose()
            Throw
        End Try
    End Sub

    Public Shared Function FreePort() As Integer
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        FreePort = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
    End Function

    ''' <summary>The project's build output (same configuration as the tests').</summary>
    Protected Shared Function buildoutput(ByVal folder As String, ByVal project As String) As String
        Dim tests As New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        Return Path.Combine(tests.Parent.Parent.Parent.Parent.FullName, folder, project, "bin", tests.Parent.Name, tests.Name)
    End Function

    ''' <summary>The files only: data a person's run left in the output stays there.</summary>
    Private Shared Sub copyfolder(ByVal source As String, ByVal target As String)
        Directory.CreateDirectory(target)
        For Each file As String In Directory.GetFiles(source)
            If Not file.EndsWith(".lock") Then IO.File.Copy(file, Path.Combine(target, Path.GetFileName(file)))
        Next
    End Sub

    ''' <summary>Runs a statement on server.db, its ? marks taking values.</summary>
    Public Sub Sql(ByVal statement As String, ByVal ParamArray values() As Object)
        Dim data As cASQLData = opendata()
        data.PrepareQuery(1, statement)
        Dim ok As Boolean = data.RunOnce(1, values)
        data.Close()
        Assert.True(ok, statement)
    End Sub

    ''' <summary>The first field of the first row of a query on server.db, Nothing without a row.</summary>
    Public Function Value(ByVal query As String, ByVal ParamArray values() As Object) As String
        Dim data As cASQLData = opendata()
        data.PrepareQuery(1, query)
        Dim result As cASQLResultSet = data.RunResult(1, , , , values)
        data.Close()
        Return If(result.Read(), result.Item(0), Nothing)
    End Function

    Private Function opendata() As cASQLData
        Dim data As New cASQLData
        Assert.True(data.Open(Path.Combine(ServiceFolder, "data", "server.db")))
        Return data
    End Function

    ''' <summary>
    ''' A device as device add writes it, at 127.0.0.1:port: its row, stream 1, its motion
    ''' configuration and, at video input 1, a symbolic name for each input and output of its type
    ''' (from the administration stand-in's data file). The service adds its recording rule row.
    ''' </summary>
    Public Sub AddDevice(ByVal id As Integer, ByVal devicetypeid As Integer, ByVal port As Integer, ByVal ptz As Integer)
        Sql("INSERT INTO DEVICES(id,name,devicetypeid,address,port,username,password,ptz,persistent,geofontset,geosymbol,geocolor,mediastoreid) VALUES(?,?,?,'127.0.0.1',?,'root','pass',?,1,'Webdings',78,9109504,1)", id, "camera" & id, devicetypeid, port, ptz)
        Sql("INSERT INTO STREAMS(deviceid,streamid,mediatypeid,resolutionid,framerate,primaryframerate,secondaryframerate,compression,profile,bitrate,maxbitrate,bitratepriority,rotation,custom,virtual,token,buffer) VALUES(?,1,1,0,0,600,180,0,'axrtpu',0,0,0,0,1,0,'',0)", id)
        Sql("INSERT INTO MOTIONCONFIGURATION(id,sensitivity,history,objectsize,fpm,mask) VALUES(?,60,30,20,60,?)", id, New String("F"c, 300))
        If port <> 1 Then Return
        Dim types As New cAdministratorDataSet
        types.ReadXml(Path.Combine(Root, "adminserver", "administrator.xml"))
        For Each type As cAdministratorDataSet.DEVICETYPESRow In types.DEVICETYPES.Select("id=" & devicetypeid)
            For Each group As String In {"INPUT", "OUTPUT"}
                For nameid As Integer = 1 To If(group = "INPUT", type.inputs, type.outputs)
                    Sql("INSERT INTO SYMBOLICNAMES(deviceid,[group],nameid,name) VALUES(?,?,?,'')", id, group, nameid)
                Next
            Next
        Next
    End Sub

    ''' <summary>Starts a program (mono for .exe) that Dispose kills.</summary>
    Public Function Run(ByVal program As String, ByVal arguments As String, Optional ByVal output As Action(Of String) = Nothing) As Process
        Dim info As New ProcessStartInfo(If(program.EndsWith(".exe"), "mono", program), If(program.EndsWith(".exe"), """" & program & """ ", "") & arguments)
        info.UseShellExecute = False
        info.WorkingDirectory = Root
        info.RedirectStandardInput = True
        info.RedirectStandardOutput = output IsNot Nothing
        info.RedirectStandardError = output IsNot Nothing
        info.EnvironmentVariables("MONO_EVENTLOG_TYPE") = "local:" & Path.Combine(ServiceFolder, "eventlog")
        If program = "mono-service" Then
            For Each variable As KeyValuePair(Of String, String) In ServiceVariables
                info.EnvironmentVariables(variable.Key) = variable.Value
            Next
        End If
        Dim started As Process = Process.Start(info)
        SyncLock processes
            processes.Add(started)
        End SyncLock
        ' Each stream is read on a thread of its own: Mono's BeginOutputReadLine holds a pool thread
        ' for as long as the process runs, and the pool adds threads only slowly, so the pool work
        ' that the tests wait for (socket and WebClient completions) came late in a full run.
        If output IsNot Nothing Then
            For Each stream As StreamReader In {started.StandardOutput, started.StandardError}
                Dim reader As New Thread(Sub()
                                             Dim line As String = stream.ReadLine()
                                             While line IsNot Nothing
                                                 output(line)
                                                 line = stream.ReadLine()
                                             End While
                                         End Sub)
                reader.IsBackground = True
                reader.Start()
            Next
        End If
        Return started
    End Function

    ''' <summary>
    ''' Starts an HTTP camera stand-in (stubs/camera/httpcamera.py) of a brand at a free port, its
    ''' output lines going to output, and returns the port once it accepts connections.
    ''' </summary>
    Public Function Camera(ByVal brand As String, ByVal output As Action(Of String), Optional ByVal arguments As String = "") As Integer
        Dim port As Integer = FreePort()
        Dim root As String = New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory).Parent.Parent.Parent.Parent.FullName
        Run("/usr/bin/python3", """" & Path.Combine(root, "stubs", "camera", "httpcamera.py") & """ --brand " & brand & " --port " & port & " " & arguments, output)
        Dim deadline As Date = Date.Now.AddSeconds(30)
        Do
            Try
                Using probe As New TcpClient("127.0.0.1", port)
                End Using
                Return port
            Catch ex As SocketException
                Thread.Sleep(200)
            End Try
        Loop While Date.Now < deadline
        Assert.Fail("camera " & brand & " not up")
        Return 0
    End Function

    ''' <summary>
    ''' Starts the stand-in and the service, waits until start2 has run (the service then sends its
    ''' dataset to the administration server) and connects the client.
    ''' </summary>
    Public Sub Start()
        Try
            admin = Run(Path.Combine(Root, "adminserver", "adminserver.exe"), "--port " & AdminPort & " --id " & ADMINID,
                Sub(line)
                    SyncLock adminoutput
                        adminoutput.AppendLine(line)
                        Monitor.PulseAll(adminoutput)
                    End SyncLock
                End Sub)
            RunService()
            SyncLock adminoutput
                Dim deadline As Date = Date.Now.AddSeconds(90)
                While Not adminoutput.ToString().Contains("dataset | set | server") AndAlso Date.Now < deadline
                    Monitor.Wait(adminoutput, 1000)
                End While
                Assert.True(adminoutput.ToString().Contains("dataset | set | server"), "no start2: " & adminoutput.ToString())
            End SyncLock
            client = New cCommander(ConnectionType.Client, "test", "", 0)
            client.SetConnectionParams(1, New Byte(7) {}, New Byte(7) {}, New Byte(15) {}, New Byte(15) {})
            AddHandler client.Status1, Sub(sender, result, address, context) If result = 0 Then connected.Set()
            AddHandler client.Command,
                Sub(sender, values, clientcontext, servercontext)
                    SyncLock received
                        received.Add(values.Skip(2).ToArray())
                        Monitor.PulseAll(received)
                    End SyncLock
                End Sub
            client.Connect("127.0.0.1", ServerPort, "")
            Assert.True(connected.WaitOne(30000), "client not connected")
        Catch
            Dispose()
            Throw
        End Try
    End Sub

    ''' <summary>The service under mono-service, its output kept for ServiceWaitFor.</summary>
    Public Sub RunService()
        Run("mono-service", "--debug -d:""" & ServiceFolder & """ -l:""" & Path.Combine(Root, "service.lock") & """ camserverservice.exe",
            Sub(line)
                SyncLock serviceoutput
                    serviceoutput.AppendLine(line)
                    Monitor.PulseAll(serviceoutput)
                End SyncLock
            End Sub)
    End Sub

    ''' <summary>
    ''' Sends the commands (one a line, fields separated by " | " as the client stand-in takes
    ''' them) and returns the first message from then on that begins with the fields of reply.
    ''' </summary>
    Public Function Ask(ByVal commands As String, ByVal ParamArray reply() As String) As String()
        SyncLock received
            received.Clear()
        End SyncLock
        For Each command As String In commands.Split(ChrW(10))
            client.SendCommand(command.Split(New String() {" | "}, StringSplitOptions.None), 0, False, 0, False)
        Next
        Return WaitFor(reply)
    End Function

    Public Function WaitFor(ByVal ParamArray reply() As String) As String()
        Dim deadline As Date = Date.Now.AddSeconds(30)
        SyncLock received
            Do
                For Each values As String() In received
                    If values.Length >= reply.Length AndAlso values.Take(reply.Length).SequenceEqual(reply) Then Return values
                Next
                Monitor.Wait(received, 1000)
            Loop While Date.Now < deadline
        End SyncLock
        Assert.Fail("no reply " & String.Join(" | ", reply))
        Return Nothing
    End Function

    ''' <summary>Sends commands that have no reply, and waits until the service has run them.</summary>
    Public Sub Send(ByVal commands As String)
        Ask(commands & vbLf & "net | ping", "net", "ping")
    End Sub

    ''' <summary>Every message received since the last Ask.</summary>
    Public Function Messages() As List(Of String())
        SyncLock received
            Return New List(Of String())(received)
        End SyncLock
    End Function

    ''' <summary>
    ''' Types a line into the administration stand-in, which sends it to the service as an
    ''' administration server does; like Ask, the client's messages seen by WaitFor start anew.
    ''' </summary>
    Public Sub AdminSend(ByVal line As String)
        SyncLock received
            received.Clear()
        End SyncLock
        admin.StandardInput.WriteLine(line)
        admin.StandardInput.Flush()
    End Sub

    ''' <summary>The administration stand-in's output once it holds text count times.</summary>
    Public Function AdminWaitFor(ByVal text As String, Optional ByVal count As Integer = 1) As String
        Return waitoutput(adminoutput, text, count)
    End Function

    ''' <summary>The service's output (standard and error) once it holds text.</summary>
    Public Function ServiceWaitFor(ByVal text As String) As String
        Return waitoutput(serviceoutput, text, 1)
    End Function

    Protected Shared Function waitoutput(ByVal output As Text.StringBuilder, ByVal text As String, ByVal count As Integer) As String
        Dim deadline As Date = Date.Now.AddSeconds(90)
        SyncLock output
            Do
                Dim all As String = output.ToString()
                If (all.Length - all.Replace(text, "").Length) \ text.Length >= count Then Return all
                Monitor.Wait(output, 1000)
            Loop While Date.Now < deadline
            Assert.Fail("no output " & text & ": " & output.ToString())
        End SyncLock
        Return Nothing
    End Function

    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        If client IsNot Nothing Then client.Close()
        For Each started As Process In processes
            Try
                If Not started.HasExited Then started.Kill()
                started.WaitForExit(10000)
            Catch ex As Exception
            End Try
        Next
        Try
            Directory.Delete(Root, True)
        Catch ex As Exception
        End Try
    End Sub

End Class

Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

' The tests share the plug-in module's state, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The plug-in as Main joins it: an HSPI handing calls to plugin, with utils.hs and utils.callback
''' set to the host stand-in's own object. The host's INI is set first, so InitIO reads it, with an
''' interval that keeps the poll timer from firing unless a test asks for it.
''' </summary>
Module Fixture
    Public ReadOnly Host As HomeSeer.Host = StartHost()
    Public ReadOnly Plugin As New HSPI
    Public Const NoTick As Integer = Integer.MaxValue

    Private Function StartHost() As HomeSeer.Host
        Dim folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "ecofan-" & Guid.NewGuid.ToString("N"))
        IO.Directory.CreateDirectory(folder)
        Dim started As New HomeSeer.Host With {.Folder = folder}
        ResetIni(started)
        hs = started
        callback = started
        Call New HSPI().InitIO("")
        Return started
    End Function

    Public Sub ResetIni(ByVal target As HomeSeer.Host)
        target.SaveINISetting("Settings", "Location", "127.0.0.20", INIFILE)
        target.SaveINISetting("Settings", "Location2", "Loft", INIFILE)
        target.SaveINISetting("Settings", "TimerInterval", NoTick.ToString, INIFILE)
    End Sub

    Public Function Ini() As String
        Return IO.File.ReadAllText(IO.Path.Combine(Host.Folder, INIFILE))
    End Function

    Public Function Dev(ByVal name As String, ByVal location As String) As HomeSeer.HostDevice
        Return Host.Devices.Values.First(Function(d) d.Text("Name") = name AndAlso d.Text("Location") = location)
    End Function

    ''' <summary>
    ''' A device of the plug-in made in the host, as the host's adddevice command makes one.
    ''' </summary>
    Public Function NewDevice(ByVal name As String, ByVal type As String, Optional ByVal location As String = "") As Integer
        Dim ref As Integer = Host.NewDeviceRef(name)
        Host.DeviceProperty(ref, "Interface") = IFACE_NAME
        Host.DeviceProperty(ref, "Device_Type_String") = type
        Host.DeviceProperty(ref, "Location") = location
        Return ref
    End Function

    Public Function Info(ByVal uid As Integer, Optional ByVal data As Byte() = Nothing) As IPlugInAPI.strTrigActInfo
        Return New IPlugInAPI.strTrigActInfo With {.UID = uid, .evRef = 1, .TANumber = 1, .DataIn = data}
    End Function

    Public Function Post(ByVal ParamArray pairs As String()) As Collections.Specialized.NameValueCollection
        Dim data As New Collections.Specialized.NameValueCollection
        For i As Integer = 0 To pairs.Length - 1 Step 2
            data.Add(pairs(i), pairs(i + 1))
        Next
        Return data
    End Function

    ''' <summary>
    ''' "mobile", the command bytes, CR LF: the frame that the fan reads.
    ''' </summary>
    Public Function Frame(ByVal ParamArray command As Byte()) As Byte()
        Return Text.Encoding.ASCII.GetBytes("mobile").Concat(command).Concat({CByte(13), CByte(10)}).ToArray()
    End Function

    ''' <summary>
    ''' Runs the poll timer at a short interval until the condition holds, then stops it again.
    ''' </summary>
    Public Function Tick(ByVal condition As Func(Of Boolean)) As Boolean
        Dim settings As Settings = Main.plugin.Settings
        settings.TimerInterval = 100
        Main.plugin.RestartTimer()
        Dim held As Boolean = SpinWait.SpinUntil(condition, 10000)
        settings.TimerInterval = NoTick
        Main.plugin.RestartTimer()
        Thread.Sleep(300)
        Return held
    End Function
End Module

''' <summary>
''' The test's own fan on a loopback address and port 4000: it reads what arrives, and answers each
''' status request with the given reply once Answer is called.
''' </summary>
Public Class FakeFan
    Implements IDisposable

    Private ReadOnly udp As UdpClient

    Public Sub New(ByVal address As String)
        udp = New UdpClient(New IPEndPoint(IPAddress.Parse(address), 4000))
        udp.Client.ReceiveTimeout = 5000
    End Sub

    Public Function Receive() As Byte()
        Dim sender As New IPEndPoint(IPAddress.Any, 0)
        Return udp.Receive(sender)
    End Function

    Public ReadOnly Property Waiting As Integer
        Get
            Return udp.Available
        End Get
    End Property

    Public Sub Answer(ByVal reply As Byte())
        Dim answering As New Thread(
            Sub()
                Try
                    Do
                        Dim sender As New IPEndPoint(IPAddress.Any, 0)
                        udp.Receive(sender)
                        udp.Send(reply, reply.Length, sender)
                    Loop
                Catch ex As Exception
                End Try
            End Sub)
        answering.IsBackground = True
        answering.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        udp.Close()
    End Sub
End Class

' Stand-in for the host program: the host object that a plug-in calls (IHSApplication and
' IAppCallbackAPI), with devices and events kept in memory and settings in a real INI file.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Threading
Imports HomeSeerAPI
Imports HSCF.Communication.ScsServices.Channel
Imports Scheduler.Classes

''' <summary>
''' A device of the host: its properties by name, its value and its value-status pairs.
''' </summary>
Public Class HostDevice
    Public ReadOnly Ref As Integer
    Public ReadOnly Props As New Dictionary(Of String, Object)
    Public ReadOnly StatusPairs As New List(Of VSVGPairs.VSPair)
    Public ReadOnly GraphicPairs As New List(Of VSVGPairs.VGPair)

    Public Sub New(ByVal ref As Integer, ByVal name As String)
        Me.Ref = ref
        Props("Name") = name
        Props("devValue") = 0.0
    End Sub

    ''' <summary>
    ''' The property's value, or Nothing where the device has none.
    ''' </summary>
    Public Function Prop(ByVal propertyName As String) As Object
        Dim value As Object = Nothing
        Props.TryGetValue(propertyName, value)
        Return value
    End Function

    Public Function Text(ByVal propertyName As String) As String
        Return If(TryCast(Prop(propertyName), String), "")
    End Function

    Public ReadOnly Property Value As Double
        Get
            Return CDbl(Props("devValue"))
        End Get
    End Property

    Public ReadOnly Property Children As List(Of Integer)
        Get
            Return If(TryCast(Prop("AssociatedDevices"), List(Of Integer)), New List(Of Integer))
        End Get
    End Property

    ''' <summary>
    ''' The text of the pair that holds the value: its Status for a single value, the range's prefix
    ''' and the value for a range.
    ''' </summary>
    Public Function StatusText(ByVal forValue As Double) As String
        For Each pair As VSVGPairs.VSPair In StatusPairs
            If pair.PairType = VSVGPairs.VSVGPairType.SingleValue AndAlso pair.Value = forValue Then Return pair.Status
            If pair.PairType = VSVGPairs.VSVGPairType.Range AndAlso forValue >= pair.RangeStart AndAlso forValue <= pair.RangeEnd Then Return pair.RangeStatusPrefix & forValue
        Next
        Return ""
    End Function
End Class

''' <summary>
''' An event: one action of the plug-in, and maybe one condition of it, each with its UID and data.
''' </summary>
Public Class HostEvent
    Public ReadOnly Ref As Integer
    Public ReadOnly Name As String
    Public Action As IPlugInAPI.strTrigActInfo
    Public Condition As IPlugInAPI.strTrigActInfo
    Public HasCondition As Boolean

    Public Sub New(ByVal ref As Integer, ByVal name As String, ByVal actionUID As Integer, ByVal conditionUID As Integer)
        Me.Ref = ref
        Me.Name = name
        Action = New IPlugInAPI.strTrigActInfo With {.UID = actionUID, .evRef = ref, .TANumber = 1}
        Condition = New IPlugInAPI.strTrigActInfo With {.UID = conditionUID, .evRef = ref, .TANumber = 1}
    End Sub
End Class

Public Class Host
    Implements IHSApplication, IAppCallbackAPI

    ''' <summary>
    ''' Where INI files are read and written.
    ''' </summary>
    Public Folder As String = Environment.CurrentDirectory
    Public ReadOnly Devices As New SortedDictionary(Of Integer, HostDevice)
    Public ReadOnly Events As New SortedDictionary(Of Integer, HostEvent)
    Public ReadOnly Pages As New List(Of String)
    Public ReadOnly Links As New List(Of WebPageDesc)
    Public ReadOnly Initialised As New ManualResetEvent(False)
    Public Plugin As IPlugInAPI
    Public PluginName As String = ""
    Private ReadOnly iniLock As New Object
    Private listener As TcpListener
    Private lastRef As Integer
    Private lastUID As Integer

    ''' <summary>
    ''' Serves each connection on address:port with this host object.
    ''' </summary>
    Public Sub Listen(ByVal address As String, ByVal port As Integer)
        listener = New TcpListener(IPAddress.Parse(address), port)
        listener.Start()
        Dim accepting As New Thread(
            Sub()
                Try
                    Do
                        Dim channel As New ServiceChannel(listener.AcceptTcpClient(), Me)
                    Loop
                Catch ex As Exception
                End Try
            End Sub)
        accepting.IsBackground = True
        accepting.Start()
    End Sub

    Public Sub StopListening()
        listener.Stop()
    End Sub

    ''' <summary>
    ''' A copy, as a value that crosses the connection is; the host never shares an object with a caller.
    ''' </summary>
    Private Shared Function Copy(Of T)(ByVal value As T) As T
        If value Is Nothing Then Return value
        Using buffer As New MemoryStream
            Dim formatter As New BinaryFormatter
            formatter.Serialize(buffer, value)
            buffer.Position = 0
            Return CType(formatter.Deserialize(buffer), T)
        End Using
    End Function

    Public Function Device(ByVal ref As Integer) As HostDevice
        SyncLock Devices
            If Not Devices.ContainsKey(ref) Then Throw New KeyNotFoundException("There is no device with ref " & ref & ".")
            Return Devices(ref)
        End SyncLock
    End Function

#Region "IHSApplication"
    Public ReadOnly Property APIVersion As Integer Implements IHSApplication.APIVersion, IAppCallbackAPI.APIVersion
        Get
            Return 3
        End Get
    End Property

    ''' <summary>
    ''' Remembers the plug-in and the connection that it came on, then initialises it from another
    ''' thread, so that this call has returned before InitIO calls back.
    ''' </summary>
    Public Function Connect(ByVal pluginName As String, ByVal pluginInstance As String) As String Implements IHSApplication.Connect
        Dim channel As ServiceChannel = ServiceChannel.Current
        Me.PluginName = pluginName
        Plugin = channel.GetProxy(Of IPlugInAPI)()
        Console.WriteLine("Plug-in " & pluginName & " connected.")
        AddHandler channel.Closed, Sub(sender, e) Console.WriteLine("Plug-in " & pluginName & " disconnected.")
        Dim init As New Thread(
            Sub()
                Try
                    Console.WriteLine("InitIO answered """ & Plugin.InitIO("") & """")
                    Initialised.Set()
                Catch ex As Exception
                    Console.WriteLine("InitIO failed: " & ex.Message)
                End Try
            End Sub)
        init.IsBackground = True
        init.Start()
        Return ""
    End Function

    ''' <summary>
    ''' In this stub, lines go to the console with the type in brackets, unlike the host program,
    ''' which writes them to its own log.
    ''' </summary>
    Public Sub WriteLog(ByVal mType As String, ByVal message As String) Implements IHSApplication.WriteLog
        Console.WriteLine("Log [" & mType & "] " & message)
    End Sub

    Private Function IniLines(ByVal fileName As String) As List(Of String)
        Dim path As String = IO.Path.Combine(Folder, fileName)
        If Not File.Exists(path) Then Return New List(Of String)
        Return File.ReadAllLines(path).ToList()
    End Function

    ''' <summary>
    ''' The line of key in section, or -1.
    ''' </summary>
    Private Shared Function FindKey(ByVal lines As List(Of String), ByVal section As String, ByVal key As String) As Integer
        Dim inSection As Boolean = False
        For i As Integer = 0 To lines.Count - 1
            Dim line As String = lines(i).Trim()
            If line.StartsWith("[") Then
                inSection = String.Equals(line, "[" & section & "]", StringComparison.OrdinalIgnoreCase)
            ElseIf inSection AndAlso line.StartsWith(key & "=", StringComparison.OrdinalIgnoreCase) Then
                Return i
            End If
        Next
        Return -1
    End Function

    Public Function GetINISetting(ByVal section As String, ByVal key As String, ByVal defaultValue As String, ByVal fileName As String) As String Implements IHSApplication.GetINISetting
        SyncLock iniLock
            Dim lines As List(Of String) = IniLines(fileName)
            Dim i As Integer = FindKey(lines, section, key)
            If i < 0 Then Return defaultValue
            Return lines(i).Substring(lines(i).IndexOf("="c) + 1)
        End SyncLock
    End Function

    Public Sub SaveINISetting(ByVal section As String, ByVal key As String, ByVal value As String, ByVal fileName As String) Implements IHSApplication.SaveINISetting
        SyncLock iniLock
            Dim lines As List(Of String) = IniLines(fileName)
            Dim i As Integer = FindKey(lines, section, key)
            If i >= 0 Then
                lines(i) = key & "=" & value
            Else
                Dim header As Integer = lines.FindIndex(Function(l) String.Equals(l.Trim(), "[" & section & "]", StringComparison.OrdinalIgnoreCase))
                If header < 0 Then
                    lines.Add("[" & section & "]")
                    header = lines.Count - 1
                End If
                lines.Insert(header + 1, key & "=" & value)
            End If
            File.WriteAllLines(IO.Path.Combine(Folder, fileName), lines)
        End SyncLock
    End Sub

    Public Function RegisterPage(ByVal pageName As String, ByVal pluginName As String, ByVal pluginInstance As String) As String Implements IHSApplication.RegisterPage
        SyncLock Pages
            Pages.Add(pageName & " (" & pluginName & If(pluginInstance = "", "", " " & pluginInstance) & ")")
        End SyncLock
        Return ""
    End Function

    Public Function NewDeviceRef(ByVal name As String) As Integer Implements IHSApplication.NewDeviceRef
        SyncLock Devices
            lastRef += 1
            Devices.Add(lastRef, New HostDevice(lastRef, name))
            Return lastRef
        End SyncLock
    End Function

    Public Function GetDeviceByRef(ByVal ref As Integer) As DeviceClass Implements IHSApplication.GetDeviceByRef
        Return New DeviceClass(Device(ref).Ref)
    End Function

    Public Function GetDeviceEnumerator() As clsDeviceEnumeration Implements IHSApplication.GetDeviceEnumerator
        SyncLock Devices
            Return New clsDeviceEnumeration(Devices.Keys.ToList())
        End SyncLock
    End Function

    Public Function DeviceName(ByVal ref As Integer) As String Implements IHSApplication.DeviceName
        Return Device(ref).Text("Name")
    End Function

    Public Property DeviceProperty(ByVal ref As Integer, ByVal propertyName As String) As Object Implements IHSApplication.DeviceProperty
        Get
            Dim dv As HostDevice = Device(ref)
            SyncLock Devices
                Return Copy(dv.Prop(propertyName))
            End SyncLock
        End Get
        Set(ByVal value As Object)
            Dim dv As HostDevice = Device(ref)
            SyncLock Devices
                dv.Props(propertyName) = Copy(value)
            End SyncLock
        End Set
    End Property

    ''' <summary>
    ''' Prints each change: ref, name, value and the status text of the value.
    ''' </summary>
    Public Sub SetDeviceValueByRef(ByVal ref As Integer, ByVal value As Double, ByVal trigger As Boolean) Implements IHSApplication.SetDeviceValueByRef
        Dim dv As HostDevice = Device(ref)
        SyncLock Devices
            ' The trigger argument is ignored in this stub, so setting a value never runs events
            ' that watch the device. The host program runs them when trigger is True.
            dv.Props("devValue") = value
        End SyncLock
        Console.WriteLine("Device " & ref & " " & dv.Text("Name") & " = " & value & " (" & dv.StatusText(value).Trim() & ")")
    End Sub

    Public Sub SetDeviceValueByName(ByVal name As String, ByVal value As Double) Implements IHSApplication.SetDeviceValueByName
        Dim found As HostDevice
        SyncLock Devices
            found = Devices.Values.FirstOrDefault(Function(d) d.Text("Name") = name)
        End SyncLock
        If found IsNot Nothing Then SetDeviceValueByRef(found.Ref, value, True)
    End Sub

    Public Sub DeviceVSP_ClearAll(ByVal ref As Integer, ByVal trueConfirm As Boolean) Implements IHSApplication.DeviceVSP_ClearAll
        ' In this stub, trueConfirm is ignored here and in DeviceVGP_ClearAll, so the pairs are
        ' cleared even when it is False. The host program clears them only when it is True.
        Device(ref).StatusPairs.Clear()
    End Sub

    Public Sub DeviceVGP_ClearAll(ByVal ref As Integer, ByVal trueConfirm As Boolean) Implements IHSApplication.DeviceVGP_ClearAll
        Device(ref).GraphicPairs.Clear()
    End Sub

    Public Function DeviceVSP_AddPair(ByVal ref As Integer, ByVal pair As VSVGPairs.VSPair) As Boolean Implements IHSApplication.DeviceVSP_AddPair
        Device(ref).StatusPairs.Add(Copy(pair))
        Return True
    End Function

    Public Function DeviceVGP_AddPair(ByVal ref As Integer, ByVal pair As VSVGPairs.VGPair) As Boolean Implements IHSApplication.DeviceVGP_AddPair
        Device(ref).GraphicPairs.Add(Copy(pair))
        Return True
    End Function

    ''' <summary>
    ''' Devices and events live in memory only, so there is nothing more to do.
    ''' </summary>
    Public Sub SaveEventsDevices() Implements IHSApplication.SaveEventsDevices
    End Sub

    Public Function Event_Info_All() As strEventData() Implements IHSApplication.Event_Info_All
        SyncLock Events
            Return Events.Values.Select(Function(ev) New strEventData With {.Event_Ref = ev.Ref, .Event_Name = ev.Name}).ToArray()
        End SyncLock
    End Function
#End Region

#Region "IAppCallbackAPI"
    Public Sub RegisterLink(ByVal wpd As WebPageDesc) Implements IAppCallbackAPI.RegisterLink
        SyncLock Pages
            Links.Add(wpd)
        End SyncLock
    End Sub

    Public Sub TriggerFire(ByVal pluginName As String, ByVal trigInfo As IPlugInAPI.strTrigActInfo) Implements IAppCallbackAPI.TriggerFire
        Dim ev As HostEvent = Nothing
        SyncLock Events
            Events.TryGetValue(trigInfo.evRef, ev)
        End SyncLock
        If ev IsNot Nothing Then Console.WriteLine(RunEvent(ev))
    End Sub
#End Region

#Region "Events"
    Public Function NewEvent(ByVal name As String) As HostEvent
        SyncLock Events
            Dim ev As New HostEvent(Events.Count + 1, name, lastUID + 1, lastUID + 2)
            lastUID += 2
            Events.Add(ev.Ref, ev)
            Return ev
        End SyncLock
    End Function

    ''' <summary>
    ''' When the event has a condition, TriggerTrue decides; then HandleAction runs the action.
    ''' </summary>
    Public Function RunEvent(ByVal ev As HostEvent) As String
        Dim report As String = ""
        If ev.HasCondition Then
            Dim passed As Boolean = Plugin.TriggerTrue(ev.Condition)
            report = "TriggerTrue: " & passed & Environment.NewLine
            If Not passed Then Return report & "Event " & ev.Ref & " not run."
        End If
        Return report & "HandleAction: " & Plugin.HandleAction(ev.Action)
    End Function
#End Region
End Class

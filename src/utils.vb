Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary
Imports HomeSeerAPI
Imports Scheduler.Classes

''' <summary>
''' State and helpers shared by the plug-in's classes: the host and its callback, the plug-in's name
''' and INI file, logging, the host's devices and events, and the plug-in data kept with a device.
''' </summary>
Module utils
#Region "Fields"
    ''' <summary>
    ''' Set by Main once both connections to the host are made.
    ''' </summary>
    Public hs As IHSApplication
    Public callback As IAppCallbackAPI
    Public instance As String = ""
    ''' <summary>
    ''' Set first thing in ShutdownIO. Main's wait loop ends on it.
    ''' </summary>
    Public IsShuttingDown As Boolean

    ''' <summary>
    ''' CurrentPlugin looks for the type strings IFACE_NAME &amp; " Root" and " Child".
    ''' </summary>
    Public Const IFACE_NAME As String = "ECOFan"
    Public Const INIFILE As String = IFACE_NAME & ".ini"
#End Region

    Public Enum LogType
        Normal
        Warning
        [Error]
    End Enum

    ''' <summary>
    ''' Writes to the host's log, with the type after the plug-in's name for warnings and errors. When
    ''' the host can't be reached the line goes to the console.
    ''' </summary>
    Public Sub Log(ByVal message As String, ByVal type As LogType)
        Try
            hs.WriteLog(IFACE_NAME & If(type = LogType.Normal, "", " " & type.ToString), message)
        Catch ex As Exception
            Console.WriteLine(IFACE_NAME & " " & type.ToString & ": " & message)
        End Try
    End Sub

    ''' <summary>
    ''' All the host's devices, of every plug-in.
    ''' </summary>
    Public ReadOnly Property Devices As List(Of DeviceClass)
        Get
            Dim list As New List(Of DeviceClass)
            Dim enumerator As clsDeviceEnumeration = hs.GetDeviceEnumerator
            Do While Not enumerator.Finished
                list.Add(enumerator.GetNext)
            Loop
            Return list
        End Get
    End Property

    Public ReadOnly Property Events As strEventData()
        Get
            Return hs.Event_Info_All
        End Get
    End Property

    ''' <summary>
    ''' Registers the page with the host and puts its link on the host's menu.
    ''' </summary>
    Public Sub RegisterWebPage(ByVal link As String, ByVal linktext As String, ByVal page_title As String)
        Try
            hs.RegisterPage(link, IFACE_NAME, instance)
            Dim wpd As New WebPageDesc
            wpd.plugInName = IFACE_NAME
            wpd.plugInInstance = instance
            wpd.link = link
            wpd.linktext = linktext
            wpd.page_title = page_title
            callback.RegisterLink(wpd)
        Catch ex As Exception
            Log("Registering web page " & link & ": " & ex.Message, LogType.Error)
        End Try
    End Sub

#Region "Serialization"
    ''' <summary>
    ''' Returns False, leaving bteOut as it was, when the object can't be serialized.
    ''' </summary>
    Public Function SerializeObject(ByVal ObjIn As Object, ByRef bteOut() As Byte) As Boolean
        Try
            Using stream As New MemoryStream
                Dim formatter As New BinaryFormatter
                formatter.Serialize(stream, ObjIn)
                bteOut = stream.ToArray
            End Using
            Return True
        Catch ex As Exception
            Log("Serializing object failed: " & ex.Message, LogType.Error)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns False, leaving ObjOut as it was, when the bytes hold no object.
    ''' </summary>
    Public Function DeSerializeObject(ByVal bteIn() As Byte, ByRef ObjOut As Object) As Boolean
        Try
            Using stream As New MemoryStream(bteIn)
                Dim formatter As New BinaryFormatter
                ObjOut = formatter.Deserialize(stream)
            End Using
            Return True
        Catch ex As Exception
            Log("Deserializing object failed: " & ex.Message, LogType.Error)
            Return False
        End Try
    End Function
#End Region

#Region "Plug-in data"
    ''' <summary>
    ''' Keeps the object's serialized bytes under PEDName, replacing what was there.
    ''' </summary>
    Public Sub PEDAdd(ByVal PED As PlugExtraData.clsPlugExtraData, ByVal PEDName As String, ByVal PEDValue As Object)
        Dim ByteObject() As Byte = Nothing
        SerializeObject(PEDValue, ByteObject)
        PED.RemoveNamed(PEDName)
        PED.AddNamed(PEDName, ByteObject)
    End Sub

    ''' <summary>
    ''' The object kept under PEDName, or Nothing.
    ''' </summary>
    Public Function PEDGet(ByVal PED As PlugExtraData.clsPlugExtraData, ByVal PEDName As String) As Object
        Dim ByteObject() As Byte = PED.GetNamed(PEDName)
        Dim ReturnValue As Object = Nothing
        If ByteObject IsNot Nothing Then DeSerializeObject(ByteObject, ReturnValue)
        Return ReturnValue
    End Function
#End Region

    ''' <summary>
    ''' Names the device and ties it to this plug-in. Its type string is kept, so ConfigDevice picks
    ''' the same form next time.
    ''' </summary>
    Public Sub InitHSDevice(ByVal dv As DeviceClass, ByVal name As String)
        dv.Name(hs) = name
        dv.Interface(hs) = IFACE_NAME
        dv.InterfaceInstance(hs) = instance
        hs.SaveEventsDevices()
    End Sub
End Module

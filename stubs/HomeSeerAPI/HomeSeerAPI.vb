' Stand-in for the host's HomeSeerAPI assembly: only the types and members that the plug-in calls.
' What crosses the connection between the host and the plug-in is <Serializable>.
Imports Scheduler.Classes

Namespace HomeSeerAPI

    ''' <summary>
    ''' The host, as the plug-in calls it. DeviceProperty reads or writes one property of a device by
    ''' its ref and the property's name; every accessor of DeviceClass goes through it.
    ''' </summary>
    Public Interface IHSApplication
        ReadOnly Property APIVersion As Integer
        Function Connect(ByVal pluginName As String, ByVal pluginInstance As String) As String
        Sub WriteLog(ByVal mType As String, ByVal message As String)
        Function GetINISetting(ByVal section As String, ByVal key As String, ByVal defaultValue As String, ByVal fileName As String) As String
        Sub SaveINISetting(ByVal section As String, ByVal key As String, ByVal value As String, ByVal fileName As String)
        Function RegisterPage(ByVal pageName As String, ByVal pluginName As String, ByVal pluginInstance As String) As String
        Function NewDeviceRef(ByVal name As String) As Integer
        Function GetDeviceByRef(ByVal ref As Integer) As DeviceClass
        Function GetDeviceEnumerator() As clsDeviceEnumeration
        Function DeviceName(ByVal ref As Integer) As String
        Property DeviceProperty(ByVal ref As Integer, ByVal propertyName As String) As Object
        Sub SetDeviceValueByRef(ByVal ref As Integer, ByVal value As Double, ByVal trigger As Boolean)
        Sub SetDeviceValueByName(ByVal name As String, ByVal value As Double)
        Sub DeviceVSP_ClearAll(ByVal ref As Integer, ByVal trueConfirm As Boolean)
        Sub DeviceVGP_ClearAll(ByVal ref As Integer, ByVal trueConfirm As Boolean)
        Function DeviceVSP_AddPair(ByVal ref As Integer, ByVal pair As VSVGPairs.VSPair) As Boolean
        Function DeviceVGP_AddPair(ByVal ref As Integer, ByVal pair As VSVGPairs.VGPair) As Boolean
        Sub SaveEventsDevices()
        Function Event_Info_All() As strEventData()
    End Interface

    Public Interface IAppCallbackAPI
        ReadOnly Property APIVersion As Integer
        Sub RegisterLink(ByVal wpd As WebPageDesc)
        Sub TriggerFire(ByVal pluginName As String, ByVal trigInfo As IPlugInAPI.strTrigActInfo)
    End Interface

    ''' <summary>
    ''' The plug-in, as the host calls it.
    ''' </summary>
    Public Interface IPlugInAPI

        <Serializable()>
        Structure strTrigActInfo
            Public UID As Integer
            Public evRef As Integer
            Public TANumber As Integer
            Public SubTANumber As Integer
            Public DataIn As Byte()
        End Structure

        <Serializable()>
        Structure strMultiReturn
            Public sResult As String
            Public DataOut As Byte()
            Public TrigActInfo As strTrigActInfo
        End Structure

        Function InitIO(ByVal port As String) As String
        Sub ShutdownIO()
        Function Name() As String
        Function AccessLevel() As Integer
        Function GetPagePlugin(ByVal pageName As String, ByVal user As String, ByVal userRights As Integer, ByVal queryString As String) As String
        Function PostBackProc(ByVal page As String, ByVal data As String, ByVal user As String, ByVal userRights As Integer) As String
        Function ConfigDevice(ByVal ref As Integer, ByVal user As String, ByVal userRights As Integer, ByVal newDevice As Boolean) As String
        Function ConfigDevicePost(ByVal ref As Integer, ByVal data As String, ByVal user As String, ByVal userRights As Integer) As Enums.ConfigDevicePostReturn
        Sub SetIOMulti(ByVal colSend As List(Of CAPI.CAPIControl))
        ReadOnly Property HasTriggers As Boolean
        ReadOnly Property HasConditions(ByVal TriggerNumber As Integer) As Boolean
        Function TriggerCount() As Integer
        ReadOnly Property TriggerName(ByVal TriggerNumber As Integer) As String
        ReadOnly Property SubTriggerCount(ByVal TriggerNumber As Integer) As Integer
        ReadOnly Property SubTriggerName(ByVal TriggerNumber As Integer, ByVal SubTriggerNumber As Integer) As String
        Function TriggerBuildUI(ByVal sUnique As String, ByVal TrigInfo As strTrigActInfo) As String
        Function TriggerProcessPostUI(ByVal PostData As Collections.Specialized.NameValueCollection, ByVal TrigInfo As strTrigActInfo) As strMultiReturn
        Function TriggerFormatUI(ByVal TrigInfo As strTrigActInfo) As String
        ReadOnly Property TriggerConfigured(ByVal TrigInfo As strTrigActInfo) As Boolean
        Function TriggerTrue(ByVal TrigInfo As strTrigActInfo) As Boolean
        Function ActionCount() As Integer
        ReadOnly Property ActionName(ByVal ActionNumber As Integer) As String
        Function ActionBuildUI(ByVal sUnique As String, ByVal ActInfo As strTrigActInfo) As String
        Function ActionProcessPostUI(ByVal PostData As Collections.Specialized.NameValueCollection, ByVal ActInfo As strTrigActInfo) As strMultiReturn
        Function ActionFormatUI(ByVal ActInfo As strTrigActInfo) As String
        Function ActionConfigured(ByVal ActInfo As strTrigActInfo) As Boolean
        Function HandleAction(ByVal ActInfo As strTrigActInfo) As Boolean
    End Interface

    Public Class Enums
        ''' <summary>
        ''' Only DoneAndCancel is declared here, while HomeSeer's enum also has DoneAndSave and
        ''' other outcomes, so a plug-in built against this stub cannot return those.
        ''' </summary>
        Public Enum ConfigDevicePostReturn
            DoneAndCancel
        End Enum

        Public Enum dvMISC
            SHOW_VALUES
        End Enum

        ''' <summary>
        ''' Only two of HomeSeer's control types are declared here; HomeSeer's enum also has others,
        ''' such as Values and TextBox_Number.
        ''' </summary>
        Public Enum CAPIControlType
            Button
            ValuesRangeSlider
        End Enum

        Public Enum eRelationship
            Parent_Root
            Child
        End Enum
    End Class

    Public Enum ePairStatusControl
        Both
    End Enum

    Public Enum ePairControlUse
        Not_Specified
        _On
        _Off
        _Dim
    End Enum

    Public Class VSVGPairs

        Public Enum VSVGPairType
            SingleValue
            Range
        End Enum

        ''' <summary>
        ''' A value-status pair: the text shown for one value, or the prefix and value for a range.
        ''' </summary>
        <Serializable()>
        Public Class VSPair
            Public PairType As VSVGPairType
            Public Value As Double
            Public Status As String = ""
            Public RangeStart As Double
            Public RangeEnd As Double
            Public RangeStatusPrefix As String = ""
            Public ControlUse As ePairControlUse
            Public Render As Enums.CAPIControlType
            Public IncludeValues As Boolean

            ''' <summary>
            ''' The statusControl argument is ignored and the pair keeps no record of it, unlike
            ''' HomeSeer's VSPair, which keeps it as the pair's ControlStatus.
            ''' </summary>
            Public Sub New(ByVal statusControl As ePairStatusControl)
            End Sub
        End Class

        <Serializable()>
        Public Class VGPair
            Public PairType As VSVGPairType
            Public Set_Value As Double
            Public RangeStart As Double
            Public RangeEnd As Double
            Public Graphic As String = ""
        End Class
    End Class

    Namespace CAPI
        ''' <summary>
        ''' One control request from the user: the device, the value asked for and its label.
        ''' </summary>
        <Serializable()>
        Public Class CAPIControl
            Public Ref As Integer
            Public ControlValue As Double
            Public Label As String = ""
        End Class
    End Namespace

    Namespace PlugExtraData
        ''' <summary>
        ''' Named objects that a plug-in keeps with a device.
        ''' </summary>
        <Serializable()>
        Public Class clsPlugExtraData
            Private ReadOnly named As New Dictionary(Of String, Object)

            Public Function AddNamed(ByVal key As String, ByVal obj As Object) As Boolean
                If named.ContainsKey(key) Then Return False
                named.Add(key, obj)
                Return True
            End Function

            Public Function GetNamed(ByVal key As String) As Object
                Dim obj As Object = Nothing
                named.TryGetValue(key, obj)
                Return obj
            End Function

            Public Function RemoveNamed(ByVal key As String) As Boolean
                Return named.Remove(key)
            End Function
        End Class
    End Namespace

    Namespace DeviceTypeInfo_m
        <Serializable()>
        Public Class DeviceTypeInfo
            Public Device_Type As Integer
        End Class
    End Namespace

    <Serializable()>
    Public Structure strEventData
        Public Event_Ref As Integer
        Public Event_Name As String
    End Structure

    ''' <summary>
    ''' A link that the host shows for a page of a plug-in.
    ''' </summary>
    <Serializable()>
    Public Class WebPageDesc
        Public plugInName As String = ""
        Public plugInInstance As String = ""
        Public link As String = ""
        Public linktext As String = ""
        Public page_title As String = ""
    End Class

End Namespace

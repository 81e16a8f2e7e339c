' Stand-in for the host's Scheduler assembly: the device handle, the device enumeration and the
' jQuery controls that the plug-in builds its pages with, only the members that it calls.
Imports HomeSeerAPI

Namespace Scheduler.Classes

    ''' <summary>
    ''' A handle that holds a device's ref. Each accessor that takes hs reads or writes the host's own
    ''' device through that hs, so a change made through the handle is a change of the host's device.
    ''' </summary>
    <Serializable()>
    Public Class DeviceClass
        Private ReadOnly devRef As Integer

        Public Sub New(ByVal ref As Integer)
            devRef = ref
        End Sub

        Public ReadOnly Property Ref(ByVal hs As IHSApplication) As Integer
            Get
                Return devRef
            End Get
        End Property

        Private Function Text(ByVal hs As IHSApplication, ByVal propertyName As String) As String
            Return If(TryCast(hs.DeviceProperty(devRef, propertyName), String), "")
        End Function

        Public Property Name(ByVal hs As IHSApplication) As String
            Get
                Return Text(hs, "Name")
            End Get
            Set(ByVal value As String)
                hs.DeviceProperty(devRef, "Name") = value
            End Set
        End Property

        Public Property Location(ByVal hs As IHSApplication) As String
            Get
                Return Text(hs, "Location")
            End Get
            Set(ByVal value As String)
                hs.DeviceProperty(devRef, "Location") = value
            End Set
        End Property

        Public Property Location2(ByVal hs As IHSApplication) As String
            Get
                Return Text(hs, "Location2")
            End Get
            Set(ByVal value As String)
                hs.DeviceProperty(devRef, "Location2") = value
            End Set
        End Property

        Public Property [Interface](ByVal hs As IHSApplication) As String
            Get
                Return Text(hs, "Interface")
            End Get
            Set(ByVal value As String)
                hs.DeviceProperty(devRef, "Interface") = value
            End Set
        End Property

        Public Property InterfaceInstance(ByVal hs As IHSApplication) As String
            Get
                Return Text(hs, "InterfaceInstance")
            End Get
            Set(ByVal value As String)
                hs.DeviceProperty(devRef, "InterfaceInstance") = value
            End Set
        End Property

        Public Property Device_Type_String(ByVal hs As IHSApplication) As String
            Get
                Return Text(hs, "Device_Type_String")
            End Get
            Set(ByVal value As String)
                hs.DeviceProperty(devRef, "Device_Type_String") = value
            End Set
        End Property

        Public WriteOnly Property DeviceType_Set(ByVal hs As IHSApplication) As DeviceTypeInfo_m.DeviceTypeInfo
            Set(ByVal value As DeviceTypeInfo_m.DeviceTypeInfo)
                hs.DeviceProperty(devRef, "DeviceType") = value
            End Set
        End Property

        Public WriteOnly Property Can_Dim(ByVal hs As IHSApplication) As Boolean
            Set(ByVal value As Boolean)
                hs.DeviceProperty(devRef, "Can_Dim") = value
            End Set
        End Property

        Public WriteOnly Property Status_Support(ByVal hs As IHSApplication) As Boolean
            Set(ByVal value As Boolean)
                hs.DeviceProperty(devRef, "Status_Support") = value
            End Set
        End Property

        Public WriteOnly Property Relationship(ByVal hs As IHSApplication) As Enums.eRelationship
            Set(ByVal value As Enums.eRelationship)
                hs.DeviceProperty(devRef, "Relationship") = value
            End Set
        End Property

        Public Sub MISC_Set(ByVal hs As IHSApplication, ByVal misc As Enums.dvMISC)
            Dim flags As List(Of Enums.dvMISC) = If(TryCast(hs.DeviceProperty(devRef, "MISC"), List(Of Enums.dvMISC)), New List(Of Enums.dvMISC))
            If Not flags.Contains(misc) Then flags.Add(misc)
            hs.DeviceProperty(devRef, "MISC") = flags
        End Sub

        Public ReadOnly Property devValue(ByVal hs As IHSApplication) As Double
            Get
                Return CDbl(If(hs.DeviceProperty(devRef, "devValue"), 0.0))
            End Get
        End Property

        Public Sub AssociatedDevice_Add(ByVal hs As IHSApplication, ByVal ref As Integer)
            Dim refs As List(Of Integer) = If(TryCast(hs.DeviceProperty(devRef, "AssociatedDevices"), List(Of Integer)), New List(Of Integer))
            If Not refs.Contains(ref) Then refs.Add(ref)
            hs.DeviceProperty(devRef, "AssociatedDevices") = refs
        End Sub

        ''' <summary>
        ''' An empty clsPlugExtraData where the device has none.
        ''' </summary>
        Public Function PlugExtraData_Get(ByVal hs As IHSApplication) As PlugExtraData.clsPlugExtraData
            Return If(TryCast(hs.DeviceProperty(devRef, "PlugExtraData"), PlugExtraData.clsPlugExtraData), New PlugExtraData.clsPlugExtraData)
        End Function

        Public WriteOnly Property PlugExtraData_Set(ByVal hs As IHSApplication) As PlugExtraData.clsPlugExtraData
            Set(ByVal value As PlugExtraData.clsPlugExtraData)
                hs.DeviceProperty(devRef, "PlugExtraData") = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' The host's devices as they were when the enumeration was made.
    ''' </summary>
    <Serializable()>
    Public Class clsDeviceEnumeration
        Private ReadOnly refs As Queue(Of Integer)

        Public Sub New(ByVal deviceRefs As IEnumerable(Of Integer))
            refs = New Queue(Of Integer)(deviceRefs)
        End Sub

        Public Function GetNext() As DeviceClass
            Return New DeviceClass(refs.Dequeue())
        End Function

        Public ReadOnly Property Finished As Boolean
            Get
                Return refs.Count = 0
            End Get
        End Property
    End Class

End Namespace

Namespace Scheduler.clsJQuery

    ''' <summary>
    ''' A select under the given name, so a post carries name=value. autoPostBack submits its form
    ''' when the choice changes.
    ''' </summary>
    Public Class jqDropList
        Private ReadOnly name As String
        Private ReadOnly items As New List(Of String)
        Public autoPostBack As Boolean

        ''' <summary>
        ''' This stub ignores pageName and submitForm and emits a plain select with no script. The
        ''' host's control builds jQuery markup that posts back to pageName.
        ''' </summary>
        Public Sub New(ByVal name As String, ByVal pageName As String, ByVal submitForm As Boolean)
            Me.name = name
        End Sub

        Public Sub AddItem(ByVal text As String, ByVal value As String, ByVal selected As Boolean)
            items.Add("<option value='" & Net.WebUtility.HtmlEncode(value) & "'" & If(selected, " selected", "") & ">" & Net.WebUtility.HtmlEncode(text) & "</option>")
        End Sub

        Public Function Build() As String
            Return "<select name='" & name & "'" & If(autoPostBack, " onchange='this.form.submit()'", "") & ">" & String.Join("", items) & "</select>"
        End Function
    End Class

    Public Class jqButton
        Private ReadOnly name As String
        Private ReadOnly label As String

        ''' <summary>
        ''' This stub ignores pageName and submitForm, so the button is only a plain submit input.
        ''' The host's control is jQuery markup that posts to pageName.
        ''' </summary>
        Public Sub New(ByVal name As String, ByVal label As String, ByVal pageName As String, ByVal submitForm As Boolean)
            Me.name = name
            Me.label = label
        End Sub

        Public Function Build() As String
            Return "<input type='submit' name='" & name & "' value='" & Net.WebUtility.HtmlEncode(label) & "'>"
        End Function
    End Class

    Public Class jqTextBox
        Private ReadOnly name As String
        Private ReadOnly defaultText As String
        Private ReadOnly size As Integer

        ''' <summary>
        ''' This stub ignores type, pageName and submitForm, so every box comes out as a plain text
        ''' input. The host's control uses type for the input's kind and posts back to pageName.
        ''' </summary>
        Public Sub New(ByVal name As String, ByVal type As String, ByVal defaultText As String, ByVal pageName As String, ByVal size As Integer, ByVal submitForm As Boolean)
            Me.name = name
            Me.defaultText = defaultText
            Me.size = size
        End Sub

        Public Function Build() As String
            Return "<input type='text' name='" & name & "' value='" & Net.WebUtility.HtmlEncode(defaultText) & "' size='" & size & "'>"
        End Function
    End Class

End Namespace

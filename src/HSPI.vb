Imports HomeSeerAPI

''' <summary>
''' What the host calls. Each member hands the call to the module's plugin, a CurrentPlugin.
''' </summary>
Public Class HSPI
    Implements IPlugInAPI

#Region "Plugin interface"
    ''' <summary>
    ''' Like every member here, this forwards without catching, so an exception from the plugin
    ''' reaches the host as the call's failure. plugin must already be assigned when the host first
    ''' calls in. In the host stub, Connect makes this call from its own thread with an empty port
    ''' once Connect has returned, and prints the string it gets back.
    ''' </summary>
    Public Function InitIO(ByVal port As String) As String Implements IPlugInAPI.InitIO
        Return plugin.InitIO(port)
    End Function

    ''' <summary>
    ''' Nothing runs here before or after the plugin's ShutdownIO, so any shutdown order the plug-in
    ''' needs is kept inside that call.
    ''' </summary>
    Public Sub ShutdownIO() Implements IPlugInAPI.ShutdownIO
        plugin.ShutdownIO()
    End Sub

    Public Function Name() As String Implements IPlugInAPI.Name
        Return plugin.Name
    End Function

    Public Function AccessLevel() As Integer Implements IPlugInAPI.AccessLevel
        Return plugin.AccessLevel
    End Function

    ''' <summary>
    ''' All four arguments go through unchanged, so any choice between pages by pageName or by the
    ''' query string is made by the plugin.
    ''' </summary>
    Public Function GetPagePlugin(ByVal pageName As String, ByVal user As String, ByVal userRights As Integer, ByVal queryString As String) As String Implements IPlugInAPI.GetPagePlugin
        Return plugin.GetPagePlugin(pageName, user, userRights, queryString)
    End Function

    ''' <summary>
    ''' The posted form arrives as one raw string. Splitting it into fields is left to the plugin,
    ''' as web_config.postBackProc does with HttpUtility.ParseQueryString.
    ''' </summary>
    Public Function PostBackProc(ByVal page As String, ByVal data As String, ByVal user As String, ByVal userRights As Integer) As String Implements IPlugInAPI.PostBackProc
        Return plugin.PostBackProc(page, data, user, userRights)
    End Function

    ''' <summary>
    ''' ref and newDevice go through unchanged; which form is built for the device is decided by the
    ''' plugin.
    ''' </summary>
    Public Function ConfigDevice(ByVal ref As Integer, ByVal user As String, ByVal userRights As Integer, ByVal newDevice As Boolean) As String Implements IPlugInAPI.ConfigDevice
        Return plugin.ConfigDevice(ref, user, userRights, newDevice)
    End Function

    Public Function ConfigDevicePost(ByVal ref As Integer, ByVal data As String, ByVal user As String, ByVal userRights As Integer) As Enums.ConfigDevicePostReturn Implements IPlugInAPI.ConfigDevicePost
        Return plugin.ConfigDevicePost(ref, data, user, userRights)
    End Function

    ''' <summary>
    ''' The plugin gets the same list reference the host call delivered, with no filtering or
    ''' reordering here.
    ''' </summary>
    Public Sub SetIOMulti(ByVal colSend As List(Of CAPI.CAPIControl)) Implements IPlugInAPI.SetIOMulti
        plugin.SetIOMulti(colSend)
    End Sub
#End Region

#Region "Triggers"
    Public ReadOnly Property HasTriggers() As Boolean Implements IPlugInAPI.HasTriggers
        Get
            Return plugin.HasTriggers
        End Get
    End Property

    ''' <summary>
    ''' Trigger numbers are not rebased here. TriggerNumber and SubTriggerNumber reach the plugin
    ''' exactly as the host sent them, in this property and in TriggerName, SubTriggerCount and
    ''' SubTriggerName.
    ''' </summary>
    Public ReadOnly Property HasConditions(ByVal TriggerNumber As Integer) As Boolean Implements IPlugInAPI.HasConditions
        Get
            Return plugin.HasConditions(TriggerNumber)
        End Get
    End Property

    Public Function TriggerCount() As Integer Implements IPlugInAPI.TriggerCount
        Return plugin.TriggerCount
    End Function

    Public ReadOnly Property TriggerName(ByVal TriggerNumber As Integer) As String Implements IPlugInAPI.TriggerName
        Get
            Return plugin.TriggerName(TriggerNumber)
        End Get
    End Property

    Public ReadOnly Property SubTriggerCount(ByVal TriggerNumber As Integer) As Integer Implements IPlugInAPI.SubTriggerCount
        Get
            Return plugin.SubTriggerCount(TriggerNumber)
        End Get
    End Property

    Public ReadOnly Property SubTriggerName(ByVal TriggerNumber As Integer, ByVal SubTriggerNumber As Integer) As String Implements IPlugInAPI.SubTriggerName
        Get
            Return plugin.SubTriggerName(TriggerNumber, SubTriggerNumber)
        End Get
    End Property

    ''' <summary>
    ''' sUnique and TrigInfo go through untouched, and the HTML string the plugin builds comes back
    ''' to the host as is.
    ''' </summary>
    Public Function TriggerBuildUI(ByVal sUnique As String, ByVal TrigInfo As IPlugInAPI.strTrigActInfo) As String Implements IPlugInAPI.TriggerBuildUI
        Return plugin.TriggerBuildUI(sUnique, TrigInfo)
    End Function

    ''' <summary>
    ''' The posted fields arrive already split into a NameValueCollection. The strMultiReturn the
    ''' plugin fills goes back to the host unaltered, as it does for ActionProcessPostUI.
    ''' </summary>
    Public Function TriggerProcessPostUI(ByVal PostData As Collections.Specialized.NameValueCollection, ByVal TrigInfo As IPlugInAPI.strTrigActInfo) As IPlugInAPI.strMultiReturn Implements IPlugInAPI.TriggerProcessPostUI
        Return plugin.TriggerProcessPostUI(PostData, TrigInfo)
    End Function

    Public Function TriggerFormatUI(ByVal TrigInfo As IPlugInAPI.strTrigActInfo) As String Implements IPlugInAPI.TriggerFormatUI
        Return plugin.TriggerFormatUI(TrigInfo)
    End Function

    Public ReadOnly Property TriggerConfigured(ByVal TrigInfo As IPlugInAPI.strTrigActInfo) As Boolean Implements IPlugInAPI.TriggerConfigured
        Get
            Return plugin.TriggerConfigured(TrigInfo)
        End Get
    End Property

    ''' <summary>
    ''' In the host stub, RunEvent calls this with an event's Condition when the event has one, and
    ''' runs HandleAction only when it gets True.
    ''' </summary>
    Public Function TriggerTrue(ByVal TrigInfo As IPlugInAPI.strTrigActInfo) As Boolean Implements IPlugInAPI.TriggerTrue
        Return plugin.TriggerTrue(TrigInfo)
    End Function
#End Region

#Region "Action type methods"
    Public Function ActionCount() As Integer Implements IPlugInAPI.ActionCount
        Return plugin.ActionCount
    End Function

    Public ReadOnly Property ActionName(ByVal ActionNumber As Integer) As String Implements IPlugInAPI.ActionName
        Get
            Return plugin.ActionName(ActionNumber)
        End Get
    End Property

    Public Function ActionBuildUI(ByVal sUnique As String, ByVal ActInfo As IPlugInAPI.strTrigActInfo) As String Implements IPlugInAPI.ActionBuildUI
        Return plugin.ActionBuildUI(sUnique, ActInfo)
    End Function

    Public Function ActionProcessPostUI(ByVal PostData As Collections.Specialized.NameValueCollection, ByVal ActInfo As IPlugInAPI.strTrigActInfo) As IPlugInAPI.strMultiReturn Implements IPlugInAPI.ActionProcessPostUI
        Return plugin.ActionProcessPostUI(PostData, ActInfo)
    End Function

    Public Function ActionFormatUI(ByVal ActInfo As IPlugInAPI.strTrigActInfo) As String Implements IPlugInAPI.ActionFormatUI
        Return plugin.ActionFormatUI(ActInfo)
    End Function

    Public Function ActionConfigured(ByVal ActInfo As IPlugInAPI.strTrigActInfo) As Boolean Implements IPlugInAPI.ActionConfigured
        Return plugin.ActionConfigured(ActInfo)
    End Function

    ''' <summary>
    ''' In the host stub, RunEvent calls this with the event's Action once any condition has passed,
    ''' and reports the Boolean it gets.
    ''' </summary>
    Public Function HandleAction(ByVal ActInfo As IPlugInAPI.strTrigActInfo) As Boolean Implements IPlugInAPI.HandleAction
        Return plugin.HandleAction(ActInfo)
    End Function
#End Region
End Class

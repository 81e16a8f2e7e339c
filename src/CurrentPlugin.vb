' Implements a HomeSeer plug-in that creates and drives fan units reached over UDP: each fan is a
' root device named by its address, plus up to 24 child devices named by function. A
' System.Threading.Timer, aligned by RestartTimer to multiples of Settings.TimerInterval, runs
' UpdateRandomValue, which polls every root through ECOFanClass.StatusReq and copies the returned
' fields into the children whose Location equals that address. User control arrives in SetIOMulti,
' which picks a byte pair by child name, sends it with SendUDP and stores the requested value.
' Event actions save a fan address and a command name per UID, which HandleAction looks up in a
' fixed table of byte sequences, and the single trigger compares a saved number with the last
' random value drawn by the timer. InitIO must run first because it creates Settings and the timer
' that most other members use, and devices are created by CheckAndCreateDevices after each
' config-page post.
Imports System.IO.Ports
Imports System.Threading
Imports System.Text
Imports Scheduler
Imports Scheduler.Classes
Imports HomeSeerAPI
Imports System.Web

''' <summary>
''' All plug-in state lives in instance fields. The timer callback runs on a thread-pool thread
''' while HomeSeer calls the interface members, so lastRandomNumber and the device values are
''' written by one thread and read by another.
''' </summary>
Public Class CurrentPlugin
#Region "Fields"
    ''' <summary>
    ''' Created in InitIO before the timer is built. It supplies TimerInterval for the timer,
    ''' Location and Location2 for every new device, and is saved in ShutdownIO. Any member that
    ''' reads it before InitIO has run meets Nothing and throws.
    ''' </summary>
    Public Settings As Settings
    Private WithEvents updateTimer As System.Threading.Timer 'the timer that calls UpdateRandomValue()
    ''' <summary>
    ''' Last value drawn by UpdateRandomValue, always 0 to 99 because Random.Next(100) excludes 100.
    ''' TriggerTrue compares saved trigger values against it. It stays 0 until the first timer tick.
    ''' </summary>
    Private lastRandomNumber As Integer

    'Following lines for plugin use , dont remove!
    Private configPageName As String = Name & "Config"
    Private statusPageName As String = Name & "Status"
    Private helpPageName As String = Name & "Help"

    ''' <summary>
    ''' The single page object. SelectPage returns it for any page name, so PostBackProc and
    ''' GetPagePlugin always reach this web_config instance.
    ''' </summary>
    Private configPage As New web_config(configPageName)
    ''' <summary>
    ''' Declared as Object, so postBackProc and GetPagePlugin are bound at run time on whatever
    ''' SelectPage returned.
    ''' </summary>
    Private webPage As Object
    ''' <summary>
    ''' Name lists shown to HomeSeer. ActionName and TriggerName read them with a zero-based index,
    ''' one below HomeSeer's one-based number, so action 1 reads entry 0.
    ''' </summary>
    Private actions As New classes.hsCollection
    Private triggers As New classes.hsCollection
    ''' <summary>
    ''' Working collections shared by the trigger methods (trigger) and the action methods (action).
    ''' Each method refills them from DataIn through DeSerializeObject when DataIn is present, so
    ''' between calls they hold the data of whichever event was handled last.
    ''' </summary>
    Private trigger As New classes.Trigger
    Private action As New classes.Action

    ''' <summary>
    ''' Jagged array of nine byte arrays, indices 0 to 8, each filled with a fixed pair in InitIO.
    ''' </summary>
    Private ECOFanCmd(8)() As Byte
    ''' <summary>
    ''' Page name handed to every jQuery drop list built for the event editor, so their postbacks
    ''' are routed to that page.
    ''' </summary>
    Private Const EventsPageName As String = "Events"
#End Region

    ''' <summary>
    ''' Values match strTrigActInfo.TANumber as read in TriggerFormatUI.
    ''' </summary>
    Private Enum TriggerTypes
        WithoutSubtriggers = 1
        WithSubtriggers = 2
    End Enum

    ''' <summary>
    ''' Values match strTrigActInfo.SubTANumber; TriggerFormatUI turns each one into the comparison
    ''' words of the trigger text.
    ''' </summary>
    Private Enum SubTriggerTypes
        LowerThan = 1
        EqualTo = 2
        HigherThan = 3
    End Enum

#Region "Plugin interface"
    ''' <summary>
    ''' Called once at start-up. Settings must exist before the timer is built, because the timer's
    ''' period is read from Settings.TimerInterval, and the trigger and action lists must be filled
    ''' before HomeSeer asks for their counts and names.
    ''' </summary>
    Public Function InitIO(ByVal port As String) As String
        Console.WriteLine("Starting initializiation.")
        Me.Settings = New Settings
        ECOFanCmd(0) = {3, 0}
        ECOFanCmd(1) = {4, 2}
        ECOFanCmd(2) = {4, 3}
        ECOFanCmd(3) = {4, 1}
        ECOFanCmd(4) = {6, 0}
        ECOFanCmd(5) = {6, 1}
        ECOFanCmd(6) = {6, 2}
        ECOFanCmd(7) = {9, 1}
        ECOFanCmd(8) = {9, 2}

        ' Registers only the config page; PostBackProc and GetPagePlugin are reached through it.
        RegisterWebPage(configPageName, "Config", "Configuration")
        ' One action is added, so ActionCount returns 1 and ActionName(1) reads this text.
        actions.Add(Nothing, "Send a command to selected fan")
        ' Trigger 1 is TriggerTypes.WithoutSubtriggers: it has no sub-triggers, so its value is Nothing.
        triggers.Add(Nothing, "The random value is lower than the chosen value")

        'Timer invokes event every {settings.timer_interval} milliseconds
        updateTimer = New System.Threading.Timer(New TimerCallback _
                                                           (AddressOf UpdateRandomValue), Nothing, -1, Settings.TimerInterval)
        ' The timer above is created with a due time of -1, which leaves it stopped. RestartTimer
        ' then sets the first due time so that ticks fall on whole multiples of the interval
        ' counted from midnight.
        RestartTimer()
        Console.WriteLine("Initializing done! Ready...")
        ' Returns an empty string; no step above reports a problem through the return value, so an
        ' exception here is the only way start-up can signal failure.
        Return ""
    End Function

    ''' <summary>
    ''' Sets IsShuttingDown before anything else, then saves settings, stops and disposes the timer,
    ''' and finally saves events and devices. Any exception from the settings save or the timer
    ''' steps skips the remaining steps and is logged by the outer handler.
    ''' </summary>
    Public Sub ShutdownIO()
        Try
            IsShuttingDown = True
            Settings.Save()
            If Not updateTimer Is Nothing Then
                ' Change with Infinite for both values stops further callbacks before Dispose; a
                ' tick that is already running is not waited for and can still finish.
                updateTimer.Change(Timeout.Infinite, Timeout.Infinite)
                updateTimer.Dispose()
            End If
            ' Has its own Try, so a failed device save is logged with its own message and does not
            ' reach the outer handler.
            Try
                hs.SaveEventsDevices()
            Catch exEventsDevices As Exception
                Log("could not save devices", LogType.Error)
            End Try

        Catch ex As Exception
            Log("Error ending " & Name & " Plug-In", LogType.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the HTML for a device's config tab. The branch is chosen by what remains of
    ''' Device_Type_String once Name is removed and spaces trimmed: Name &amp; " Advanced" gives
    ''' "Advanced", Name &amp; " Basic" gives "Basic". Types ending in Root or Child, which
    ''' CreateRootDevice and the CreateChildDevice wrappers set, fall to Case Else and get an empty
    ''' string.
    ''' </summary>
    Public Function ConfigDevice(ByVal ref As Integer, ByVal user As String, ByVal userRights As Integer, ByVal newDevice As Boolean) As String
        Dim dv As DeviceClass = Nothing
        Dim stb As New StringBuilder
        dv = hs.GetDeviceByRef(ref)
        Dim ped As HomeSeerAPI.PlugExtraData.clsPlugExtraData = dv.PlugExtraData_Get(hs)
        Dim prefix As String = Name
        ' Replace removes every occurrence of Name in the type text, not only a leading one.
        Dim devClassType As String = dv.Device_Type_String(hs).Replace(Name, "").Trim
        Select Case devClassType
            ' Reached when the type text is Name alone or empty.
            Case ""
                'the collection is empty. Assume this is a new device and prepare data.
                'or create a catch all for unknown device types.

                Dim sample As classes.SampleClass = PEDGet(ped, prefix)

                Dim dl As New clsJQuery.jqDropList("HouseCode", "", False)
                Dim dl2 As New clsJQuery.jqDropList("DeviceCode", "", False)
                Dim myButton As New clsJQuery.jqButton("Save", "Done", "DeviceUtility", True)
                Dim tmpHC As String = ""
                Dim tmpDC As String = ""
                'set config options if this is the first time in here or if the device is not configured. The user may cancel the first config dialog.
                If sample Is Nothing Then
                    Console.WriteLine("ConfigDevice, sample is nothing")
                    'set the plug extra data to its initial values
                    sample = New classes.SampleClass
                    'then set the initial values of the device being configured
                    InitHSDevice(dv, dv.Name(hs))
                    sample.houseCode = "A"
                    sample.deviceCode = "1"
                    PEDAdd(ped, prefix, sample)
                    dv.PlugExtraData_Set(hs) = ped
                End If

                tmpHC = sample.houseCode
                tmpDC = sample.deviceCode

                ' House codes A to P and unit codes 1 to 16. An item is pre-selected when it
                ' equals the stored text, so a stored code outside these ranges matches no item.
                Dim hc As String = "ABCDEFGHIJKLMNOP"
                For Each c As Char In hc
                    dl.AddItem(c, c, c = tmpHC)
                Next

                For i As Integer = 1 To 16
                    dl2.AddItem(i.ToString, i.ToString, i.ToString = tmpDC)
                Next

                ' The form posts fields named HouseCode and DeviceCode, the names of the two drop
                ' lists, which ConfigDevicePost reads back after ParseQueryString.
                Try
                    stb.Append("<form id='frmSample' name='SampleTab' method='Post'>")
                    stb.Append(" <table border='0' cellpadding='0' cellspacing='0' width='610'>")
                    stb.Append("  <tr><td colspan='4' align='Center' style='font-size:10pt; height:30px;' nowrap>Select a houseCode and Unitcode that matches one of the devices HomeSeer will be communicating with.</td></tr>")
                    stb.Append("  <tr>")
                    stb.Append("   <td nowrap class='tablecolumn' align='center' width='70'>House<br>Code</td>")
                    stb.Append("   <td nowrap class='tablecolumn' align='center' width='70'>Unit<br>Code</td>")
                    stb.Append("   <td nowrap class='tablecolumn' align='center' width='200'>&nbsp;</td>")
                    stb.Append("  </tr>")
                    stb.Append("  <tr>")
                    stb.Append("   <td class='tablerowodd' align='center'>" & dl.Build & "</td>")
                    stb.Append("   <td class='tablerowodd' align='center'>" & dl2.Build & "</td>")
                    stb.Append("   <td class='tablerowodd' align='left'>" & myButton.Build & "</td>")
                    stb.Append("  </tr>")
                    stb.Append(" </table>")
                    stb.Append("</form>")
                    Return stb.ToString
                Catch ex As Exception
                    Return "ConfigDevice ERROR: " & ex.Message
                End Try

            ' Devices created by CreateBasicDevice alone carry this type; nothing is stored for
            ' them.
            Case "Basic"

                stb.Append("<form id='frmSample' name='SampleTab' method='Post'>")
                stb.Append("Nothing special to configure for the basic device. :-)")
                stb.Append("</form>")
                Return stb.ToString

            Case "Advanced"
                Console.WriteLine("advanced configdevice")
                ' Here the stored value is read as a String, unlike the SampleClass read in the
                ' empty-type branch; ConfigDevicePost stores the textbox text under the same
                ' prefix.
                Dim store As String = PEDGet(ped, prefix)

                ' Empty stored text is replaced by a default so the textbox is never shown blank.
                If store = String.Empty Then
                    store = "Test The text in this textbox is saved with the actual device"
                End If

                ' The textbox name savedTextbox is the field ConfigDevicePost reads from the post.
                Dim tb As New Scheduler.clsJQuery.jqTextBox("savedTextbox", "", store, "", 100, False)
                Dim myButton As New Scheduler.clsJQuery.jqButton("Save", "Done", "DeviceUtility", True)

                stb.Append("<form id='frmSample' name='SampleTab' method='Post'>")
                stb.Append(" <table border='0' cellpadding='0' cellspacing='0' width='610'>")
                stb.Append("  <tr><td colspan='4' align='Center' style='font-size:10pt; height:30px;' nowrap>Text to be saved with the device.</td></tr>")
                stb.Append("  <tr>")
                stb.Append("   <td nowrap class='tablecolumn' align='center' width='70'>Text:</td>")
                stb.Append("   <td nowrap class='tablecolumn' align='center' width='200'>&nbsp;</td>")
                stb.Append("  </tr>")
                stb.Append("  <tr>")
                stb.Append("   <td class='tablerowodd' align='center'>" & tb.Build & "</td>")
                stb.Append("   <td class='tablerowodd' align='left'>" & myButton.Build & "</td>")
                stb.Append("  </tr>")
                stb.Append(" </table>")
                stb.Append("</form>")
                Return stb.ToString
            Case Else
                Return String.Empty
        End Select

    End Function

    ''' <summary>
    ''' Handles the post from ConfigDevice's form. The data is URL-encoded, so
    ''' HttpUtility.ParseQueryString splits it into fields. The same type-text test as ConfigDevice
    ''' picks the branch; every path returns DoneAndCancel, and an exception is logged instead of
    ''' being thrown back to HomeSeer.
    ''' </summary>
    Public Function ConfigDevicePost(ByVal ref As Integer, ByVal data As String, ByVal user As String, ByVal userRights As Integer) As Enums.ConfigDevicePostReturn
        Dim retVal As Enums.ConfigDevicePostReturn = Enums.ConfigDevicePostReturn.DoneAndCancel
        Console.WriteLine("ConfigDevicePost: ")
        Try
            'Set new values
            Dim dv As DeviceClass = hs.GetDeviceByRef(ref)
            Dim ped As HomeSeerAPI.PlugExtraData.clsPlugExtraData = dv.PlugExtraData_Get(hs)
            Dim prefix As String = Name
            Dim parts As Collections.Specialized.NameValueCollection
            parts = HttpUtility.ParseQueryString(data)
            Dim devClassType As String = dv.Device_Type_String(hs).Replace(Name, "").Trim
            Select Case devClassType
                Case ""

                    ' When no SampleClass exists yet the device is initialised and a new sample
                    ' created, so a post that arrives before ConfigDevice stored its defaults is
                    ' still saved.
                    Dim sample As classes.SampleClass = PEDGet(ped, prefix)

                    'catch no initial values and set some defaults
                    If sample Is Nothing Then
                        InitHSDevice(dv, "Optional_Sample_device_name")
                        sample = New classes.SampleClass
                    End If

                    ' NameValueCollection.Item returns Nothing for a missing field, and that
                    ' Nothing is stored as the code.
                    sample.houseCode = parts.Item("HouseCode")
                    sample.deviceCode = parts.Item("DeviceCode")
                    ' The extra data is read again before adding, then written back and followed
                    ' by SaveEventsDevices, so the change reaches HomeSeer's saved device list.
                    ped = dv.PlugExtraData_Get(hs)
                    PEDAdd(ped, prefix, sample)
                    dv.PlugExtraData_Set(hs) = ped
                    hs.SaveEventsDevices()

                Case "Advanced"

                    Dim Textboxcontent As String = parts.Item("savedTextbox")

                    ped = dv.PlugExtraData_Get(hs)
                    PEDAdd(ped, prefix, Textboxcontent)
                    dv.PlugExtraData_Set(hs) = ped
                    hs.SaveEventsDevices()
                    Console.WriteLine("ConfigdevicePost-adv")

                ' Basic devices have nothing to save.
                Case "Basic"

            End Select

            Return retVal
        Catch ex As Exception
            Log("ConfigDevicePost: " & ex.Message, LogType.Error)


        End Try
        Return retVal
    End Function

    ''' <summary>
    ''' Receives control requests from HomeSeer, one CAPIControl per device. The device name picks
    ''' the branch, its Location gives the fan address, and for most branches the stored value
    ''' (devValue) is compared with the requested ControlValue so that a command is sent only when
    ''' the value changes, after which the request is stored. No Try wraps the loop, so an exception
    ''' ends the remaining controls of the batch.
    ''' </summary>
    Public Sub SetIOMulti(ByVal colSend As Generic.List(Of HomeSeerAPI.CAPI.CAPIControl))

        For Each CAPI As HomeSeerAPI.CAPI.CAPIControl In colSend
            Console.WriteLine("SetIOMulti triggered, checking CAPI '" & CAPI.Label & "' on device " & CAPI.Ref)
            Dim dv As DeviceClass = Nothing
            dv = hs.GetDeviceByRef(CAPI.Ref)
            ' Children get Location from Settings.Location at creation, the same text that names
            ' their root, so this is the fan address passed to SendUDP.
            Dim addr As String = dv.Location(hs)
            ' This local table hides the field of the same name and is rebuilt for every control,
            ' so the ManSpeed and HumTresh branches can overwrite a byte without affecting the
            ' next control. Entries 11 and 17, 12 and 18, and 13 and 19 are the pairs sent for a
            ' requested 1 and 0 respectively.
            Dim ECOFanCmd(19)() As Byte
            ECOFanCmd(0) = {4, 1}
            ECOFanCmd(1) = {4, 2}
            ECOFanCmd(2) = {4, 3}
            ECOFanCmd(3) = {6, 0}
            ECOFanCmd(4) = {6, 1}
            ECOFanCmd(5) = {6, 2}
            ECOFanCmd(6) = {9, 0}
            ECOFanCmd(7) = {9, 1}
            ECOFanCmd(8) = {9, 2}
            ECOFanCmd(9) = {3, 0}
            ECOFanCmd(10) = {5, 22}
            ECOFanCmd(11) = {21, 1}
            ECOFanCmd(17) = {21, 0}
            ECOFanCmd(12) = {23, 1}
            ECOFanCmd(18) = {23, 0}
            ECOFanCmd(13) = {22, 1}
            ECOFanCmd(19) = {22, 0}
            ECOFanCmd(14) = {11, 65}
            ECOFanCmd(15) = {31, 0}
            ECOFanCmd(16) = {31, 1}
            ' A new instance per control, so nothing set on it carries over to the next control.
            Dim ECOFan As New ECOFanClass
            Dim tmpname As String = dv.Name(hs)
            Select Case tmpname
                ' HumSensor keys on the stored value: stored 0 with request 1 sends entry 11,
                ' stored 1 with any other request sends entry 17, and the request is stored in
                ' both cases. A stored value other than 0 or 1 neither sends nor stores.
                Case "HumSensor"
                    Select Case (dv.devValue(hs))
                        Case 0
                            If CAPI.ControlValue = 1 Then
                                ECOFan.SendUDP(ECOFanCmd(11), addr)
                            End If
                            hs.SetDeviceValueByRef(CAPI.Ref, CAPI.ControlValue, True)
                        Case 1
                            If CAPI.ControlValue <> 1 Then
                                ECOFan.SendUDP(ECOFanCmd(17), addr)
                            End If
                            hs.SetDeviceValueByRef(CAPI.Ref, CAPI.ControlValue, True)
                        Case Else
                    End Select
                ' Power sends the same entry 9 for both changes: from 0 to any non-zero request
                ' and from 1 to 0. Example: stored 1 and request 1 sends nothing but still stores
                ' 1; stored 0 and request 1 sends entry 9 and stores 1.
                Case "Power"
                    Select Case (dv.devValue(hs))
                        Case 0
                            If CAPI.ControlValue <> 0 Then
                                ECOFan.SendUDP(ECOFanCmd(9), addr)
                            End If
                            hs.SetDeviceValueByRef(CAPI.Ref, CAPI.ControlValue, True)
                        Case 1
                            If CAPI.ControlValue = 0 Then
                                ECOFan.SendUDP(ECOFanCmd(9), addr)
                            End If
                            hs.SetDeviceValueByRef(CAPI.Ref, CAPI.ControlValue, True)
                        Case Else

                    End Select
                ' Overide sends nothing to the fan and ignores ControlValue: it flips the stored
                ' value, 0 to 1 or 1 to 0, and a stored value other than 0 or 1 is left as it is.
                Case "Overide"
                    Select Case (dv.devValue(hs))
                        Case 0
                            Log("Override On " & addr, LogType.Normal)
                            Console.WriteLine("Override On " & addr)
                            hs.SetDeviceValueByRef(dv.Ref(hs), 1, True)
                        Case 1
                            Log("Overide off " & addr, LogType.Normal)
                            hs.SetDeviceValueByRef(dv.Ref(hs), 0, True)
                    End Select

                ' Speed values 1 to 3 send entries 0 to 2 and are stored only when they differ
                ' from the stored value, though the log line is written either way. Value 4 always
                ' sends entry 10 with its preset second byte 22 and stores 4; any other value does
                ' nothing.
                Case "Speed"
                    Select Case (CAPI.ControlValue)
                        Case 1
                            If dv.devValue(hs) <> 1 Then
                                ECOFan.SendUDP(ECOFanCmd(0), addr)
                                hs.SetDeviceValueByRef(CAPI.Ref, CAPI.ControlValue, True)
                            End If
                            Log("Speed was set to Low " & addr, LogType.Normal)
                        Case 2
                            If dv.devValue(hs) <> 2 Then
                                ECOFan.SendUDP(ECOFanCmd(1), addr)
                                hs.SetDeviceValueByRef(CAPI.Ref, CAPI.ControlValue, True)
                            End If
                            Log("Speed was set to Medium " & addr, LogType.Normal)
                        Case 3
                            If dv.devValue(hs) <> 3 Then
                                ECOFan.SendUDP(ECOFanCmd(2), addr)
                                hs.SetDeviceValueByRef(CAPI.Ref, CAPI.ControlValue, True)
                            End If
                            Log("Speed was set to Full " & addr, LogType.Normal)
                        Case 4
                            Log("Speed was set to manual low" & addr, LogType.Normal)
                            ECOFan.SendUDP(ECOFanCmd(10), addr)
                            hs.SetDeviceValueByRef(CAPI.Ref, CAPI.ControlValue, True)
                    End Select
                ' EcoMode 0 sends entry 3 and stores only on change, while 1 and 2 send entries 4
                ' and 5 and store every time, even when the value is already set.
                Case "EcoMode"
                    Select Case (CAPI.ControlValue)
                        Case 0
                            If dv.devValue(hs) <> 0 Then
                                ECOFan.SendUDP(ECOFanCmd(3), addr)
                                hs.SetDeviceValueByRef(CAPI.Ref, CAPI.ControlValue, True)
                            End If
                            Log("ECOMode set to Ventilate " & addr, LogType.Normal)
                        Case 1
                            ECOFan.SendUDP(ECOFanCmd(4), addr)
                            hs.SetDeviceValueByRef(dv.Ref(hs), 1, True)
                            Log("ECOMode set to Regenerate " & addr, LogType.Normal)
                        Case 2
                            ECOFan.SendUDP(ECOFanCmd(5), addr)
                            hs.SetDeviceValueByRef(dv.Ref(hs), 2, True)
                            Log("ECOMode set to Supply " & addr, LogType.Normal)
                    End Select

                ' Mode values 0 to 2 map to entries 6 to 8, each sent and stored only when the
                ' stored value differs; the log line is written in every case.
                Case "Mode"
                    Select Case (CAPI.ControlValue)
                        Case 0
                            If dv.devValue(hs) <> 0 Then
                                ECOFan.SendUDP(ECOFanCmd(6), addr)
                                hs.SetDeviceValueByRef(CAPI.Ref, 0, True)
                            End If
                            Log("Mode was set to Normal " & addr, LogType.Normal)
                        Case 1
                            If dv.devValue(hs) <> 1 Then
                                ECOFan.SendUDP(ECOFanCmd(7), addr)
                                hs.SetDeviceValueByRef(CAPI.Ref, CAPI.ControlValue, True)
                            End If
                            Log("Mode was set to Night Mode " & addr, LogType.Normal)
                        Case 2
                            If dv.devValue(hs) <> 2 Then
                                ECOFan.SendUDP(ECOFanCmd(8), addr)
                                hs.SetDeviceValueByRef(CAPI.Ref, CAPI.ControlValue, True)
                            End If
                            Log("Mode was set to Party Mode " & addr, LogType.Normal)
                    End Select
                ' The requested value becomes the second byte of entry 10, so a request of 30
                ' sends entry 10 with 30 in place of 22. CByte rounds the Double and throws for a
                ' result below 0 or above 255, and nothing in this method catches it.
                Case "ManSpeed"
                    ECOFanCmd(10)(1) = CByte(CAPI.ControlValue)
                    ECOFan.SendUDP(ECOFanCmd(10), addr)
                    hs.SetDeviceValueByRef(CAPI.Ref, CAPI.ControlValue, True)
                    Log("Speed was set to Manual " & CAPI.ControlValue & " " & addr, LogType.Normal)
                    ECOFan.Speed = 4
                ' HumSensorStat sends the same pair as HumSensor, entry 11 for 1 and entry 17 for
                ' 0, but keys on the requested value instead of the stored one, and sends only
                ' when the two differ.
                Case "HumSensorStat"
                    Select Case (CAPI.ControlValue)
                        Case 1
                            If dv.devValue(hs) <> 1 Then
                                ECOFan.SendUDP(ECOFanCmd(11), addr)
                                hs.SetDeviceValueByRef(CAPI.Ref, CAPI.ControlValue, True)
                            End If
                            Log("HumSensorStat was set to " & CAPI.ControlValue & " " & addr, LogType.Normal)
                            Console.WriteLine("HumSensorStat was set to " & CAPI.ControlValue & " " & addr)
                        Case 0
                            If dv.devValue(hs) <> 0 Then
                                ECOFan.SendUDP(ECOFanCmd(17), addr)
                                hs.SetDeviceValueByRef(CAPI.Ref, CAPI.ControlValue, True)
                            End If
                            Log("HumSensorStat was set to " & CAPI.ControlValue & " " & addr, LogType.Normal)
                            Console.WriteLine("HumSensorStat was set to " & CAPI.ControlValue & " " & addr)
                    End Select
                ' The 10v Sensor child uses entry 12 for a request of 1 and entry 18 for 0, each
                ' sent and stored only when the stored value differs.
                Case "10v Sensor"
                    Select Case (CAPI.ControlValue)
                        Case 1
                            If dv.devValue(hs) <> 1 Then
                                ECOFan.SendUDP(ECOFanCmd(12), addr)
                                hs.SetDeviceValueByRef(CAPI.Ref, CAPI.ControlValue, True)
                            End If
                            Log("10v Sensor was set to " & CAPI.ControlValue & " " & addr, LogType.Normal)
                            Console.WriteLine("10v Sensor was set" & CAPI.ControlValue & " " & addr)
                        Case 0
                            If dv.devValue(hs) <> 0 Then
                                ECOFan.SendUDP(ECOFanCmd(18), addr)
                                hs.SetDeviceValueByRef(CAPI.Ref, CAPI.ControlValue, True)
                            End If
                            Log("10v Sensor was set to " & CAPI.ControlValue & " " & addr, LogType.Normal)
                            Console.WriteLine("10v Sensor was set" & CAPI.ControlValue & " " & addr)
                    End Select
                ' In VB a Case with no statements does nothing; control does not run on into the
                ' next Case, so every name listed without statements is ignored by this method.
                Case "Humidity"
                Case "HumTresh"
                    ' The byte sent is the requested value, which is then stored. A value above 255
                    ' makes CByte throw.
                    ECOFanCmd(14)(1) = CByte(CAPI.ControlValue)
                    ECOFan.SendUDP(ECOFanCmd(14), addr)
                    hs.SetDeviceValueByRef(CAPI.Ref, CAPI.ControlValue, True)
                Case "AlarmStat"

                Case "RelaySensorStat"
                Case "PNTimerCountdown"
                Case "CurrentNightTimer"
                Case "CurrentPartyTimer"
                Case "CurrentDeactTimer"
                Case "FilterEOLMessage"
                ' RelaySensor uses entry 13 for a request of 1 and entry 19 for 0, each sent and
                ' stored only on change.
                Case "RelaySensor"
                    Select Case (CAPI.ControlValue)
                        Case 1
                            If dv.devValue(hs) <> 1 Then
                                ECOFan.SendUDP(ECOFanCmd(13), addr)
                                hs.SetDeviceValueByRef(CAPI.Ref, CAPI.ControlValue, True)
                            End If
                            Log("Rele Sensor was set to " & CAPI.ControlValue & " " & addr, LogType.Normal)
                        Case 0
                            If dv.devValue(hs) <> 0 Then
                                ECOFan.SendUDP(ECOFanCmd(19), addr)
                                hs.SetDeviceValueByRef(CAPI.Ref, CAPI.ControlValue, True)
                            End If
                            Log("Rele Sensor was set to " & CAPI.ControlValue & " " & addr, LogType.Normal)
                    End Select

                Case "BoostMode"
                Case "10v SensorActTresh"
                Case "10v SensorStat"
                Case "CloudServerCntrl"
                    ' The entry sent follows the request for 0 and 1 in either stored state: 0
                    ' sends 15 and 1 sends 16. Any other request sends 16 from stored 1 and 15
                    ' from stored 0, and a stored value other than 0 or 1 sends nothing. The
                    ' request is stored in every case.
                    Select Case dv.devValue(hs)
                        Case 1
                            If CAPI.ControlValue = 0 Then
                                ECOFan.SendUDP(ECOFanCmd(15), addr)
                            Else
                                ECOFan.SendUDP(ECOFanCmd(16), addr)
                            End If

                        Case 0
                            If CAPI.ControlValue = 1 Then
                                ECOFan.SendUDP(ECOFanCmd(16), addr)
                            Else
                                ECOFan.SendUDP(ECOFanCmd(15), addr)
                            End If

                    End Select
                    hs.SetDeviceValueByRef(CAPI.Ref, CAPI.ControlValue, True)
                Case "10vSensorCurrStat"
            End Select
        Next
    End Sub

#Region "Triggers"

    ''' <summary>
    ''' True when at least one trigger is registered; InitIO adds one.
    ''' </summary>
    Public ReadOnly Property HasTriggers() As Boolean
        Get
            Return TriggerCount() > 0
        End Get
    End Property

    ''' <summary>
    ''' Reports every trigger number as usable as a condition, whatever number is passed.
    ''' </summary>
    Default ReadOnly Property HasConditions(ByVal TriggerNumber As Integer) As Boolean
        Get
            Return True
        End Get
    End Property

    Public Function TriggerCount() As Integer
        '***** Simply return the number of triggers this plugin implements. *****

        Return triggers.Count
    End Function

    ''' <summary>
    ''' Gives 0 when the number is out of range or when the stored entry is Nothing, as it is for
    ''' the entry InitIO adds; otherwise the count of the Trigger stored for that number.
    ''' </summary>
    Public ReadOnly Property SubTriggerCount(ByVal TriggerNumber As Integer) As Integer
        Get
            'The number of conditions is dependent on the trigger for which they exist.
            '***** Note that sub-triggers (conditions) are numbered on a per trigger basis, *****
            '***** that is, sub-trigger (condition) number 1 for trigger number 1 is independant of sub-trigger (condition) number 1 for trigger number 2 *****

            '***** Here, simply return the number of conditions implemented by the trigger represented by TriggerNumber                      *****
            If Not IsValidTrigger(TriggerNumber) Then
                Return 0
            Else
                Dim t As classes.Trigger = triggers.Item(TriggerNumber)
                If Not t Is Nothing Then
                    Return t.Count
                Else
                    Return 0
                End If
            End If
        End Get
    End Property

    ''' <summary>
    ''' HomeSeer numbers triggers from 1, so trigger 1 reads entry 0 and comes back as Name, a colon
    ''' and the text added in InitIO. An invalid number gives an empty string.
    ''' </summary>
    Public ReadOnly Property TriggerName(ByVal TriggerNumber As Integer) As String
        Get
            If Not IsValidTrigger(TriggerNumber) Then Return ""
            '***** Again, remember that trigger numbering begins at one, not zero *****
            Return Name & ": " & triggers(TriggerNumber - 1)
        End Get
    End Property

    ''' <summary>
    ''' Returns an empty string for any pair IsValidSubTrigger rejects; a valid pair reads entry
    ''' SubTriggerNumber - 1 of that trigger.
    ''' </summary>
    Public ReadOnly Property SubTriggerName(ByVal TriggerNumber As Integer, ByVal SubTriggerNumber As Integer) As String
        Get

            '***** Return the conditions' name, depending on the trigger to which it belongs and the condition's number. *****
            '***** Note that trigger and condition numbering begin at one, so adjust for zero-based arrays.              *****
            If IsValidSubTrigger(TriggerNumber, SubTriggerNumber) Then
                Dim t As classes.Trigger = triggers.Item(TriggerNumber)
                Return Name & ": " & t(SubTriggerNumber - 1)
            Else
                Return ""
            End If
        End Get
    End Property

    '**************************************************************************************************
    '**** The following subs are used to support the corresponding functions above.                 ****
    '**** Quite often, the function of these subs is to simply issue prepared controls to the user ****
    '**** to select values for various trigger and condition options. Each trigger type has a sub   ****
    '**** to display the UI, and one to process any information selected through that UI. Finally,  ****
    '**** there is one sub to take information about the individual trigger and condition settings ****
    '**** selected through the UI, and format them into their printable form, displayed when a user ****
    '**** look at the full configuration of a HomeSeer event.                                       ****
    '**************************************************************************************************

    Friend Function IsValidTrigger(ByVal TrigIn As Integer) As Boolean
        ' The valid range is 1 to triggers.Count. With the one trigger InitIO registers, only 1
        ' passes; 0, negative numbers and 2 fail.
        If TrigIn <= 0 Then Return False
        If TrigIn > triggers.Count() Then Return False

        Return True
    End Function

    ''' <summary>
    ''' Applies the same range test as IsValidTrigger, then requires the stored entry to be
    ''' non-Nothing and SubTrigIn to lie in 1 to t.Count. Any failed step falls through to False.
    ''' </summary>
    Public Function IsValidSubTrigger(ByVal TrigIn As Integer, ByVal SubTrigIn As Integer) As Boolean
        Dim t As classes.Trigger = Nothing

        If Not TrigIn <= 0 Then
            If Not TrigIn > triggers.Count() Then
                t = triggers.Item(TrigIn)
                If Not t Is Nothing Then
                    If SubTrigIn > 0 AndAlso SubTrigIn <= t.Count Then
                        Return True
                    End If
                End If
            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' Passes the trigger to HomeSeer through callback.TriggerFire, then logs the event name found
    ''' by ref in Events. First throws when no event has that ref; the handler logs it, but the
    ''' trigger has already been passed on by then.
    ''' </summary>
    Public Sub TriggerFire(ByVal TrigInfo As IPlugInAPI.strTrigActInfo)
        '****
        '**** Currently, this plugin implements no  self-generated events... we only run random numbers
        '****
        Console.WriteLine("Triggerfire: " & Settings.Location)
        Try
            callback.TriggerFire(Name, TrigInfo)
            Console.WriteLine("TriggerFire: Fired on event with ref = " & TrigInfo.evRef & "  (name: " & (From e As strEventData In Events Where e.Event_Ref = TrigInfo.evRef Select e).First.Event_Name & ")")
        Catch ex As Exception
            Log("Error while running trigger: " & ex.Message, LogType.Error)
        End Try

    End Sub

    ''' <summary>
    ''' Looks up the value saved under the prefix SomeValue plus the UID, converts it to Integer and
    ''' compares it with lastRandomNumber. Example: saved 30 and last draw 25 give True, saved 30
    ''' and draw 42 give False. With no saved key GetTriggerValue returns Nothing, which converts to
    ''' 0, so only a draw of 0 passes; the placeholder -1 never passes.
    ''' </summary>
    Public Function TriggerTrue(ByVal TrigInfo As IPlugInAPI.strTrigActInfo) As Boolean
        '****
        '**** This function is called as an event is being processed.
        '**** It compares the value saved with the trigger against the last random number.
        '****
        Dim triggerKey As String = "SomeValue"
        Console.WriteLine("TriggerTrue: " & Settings.Location)
        ' The Object returned by GetTriggerValue is converted to Integer on assignment, so saved
        ' text that is not a number throws here.
        Dim triggerTestValue As Integer = GetTriggerValue(triggerKey, TrigInfo)
        Console.WriteLine("Conditional value found for " & triggerKey & ": " & triggerTestValue & vbTab & "Last random: " & lastRandomNumber)

        Return triggerTestValue >= lastRandomNumber


    End Function

    ''' <summary>
    ''' Configured means exactly one key contains SomeValue_ plus the UID and holds non-empty text.
    ''' Zero matches and two matches both give False. When DataIn is Nothing the result is False and
    ''' the shared trigger field is not touched.
    ''' </summary>
    Public ReadOnly Property TriggerConfigured(ByVal TrigInfo As IPlugInAPI.strTrigActInfo) As Boolean
        Get
            Dim TrueFalse As Boolean = True 'Used to toggle for true and false statements
            Dim count As Integer = 0
            Dim minimumValueCount As Integer = 1
            Dim UID As String = TrigInfo.UID.ToString
            Console.WriteLine("TriggerConfigured: " & Settings.Location)

            If Not TrigInfo.DataIn Is Nothing Then
                DeSerializeObject(TrigInfo.DataIn, trigger)
                For Each key As String In trigger.Keys
                    ' Comparing with TrueFalse, which is always True, is the same as testing the
                    ' condition directly; the same pattern recurs throughout the trigger and
                    ' action methods.
                    If TrueFalse = (key.Contains("SomeValue_" & UID) AndAlso trigger.Item(key) <> "") Then
                        count += 1
                    End If
                Next
                If count = minimumValueCount Then
                    Return True
                End If
            End If

            Return False
        End Get
    End Property


#Region "Trigger subs"

    ''' <summary>
    ''' Builds one drop list named SomeValue_ plus the UID and sUnique, offering the placeholder -1
    ''' and the values 0 to 100 in steps of 10. Because the list posts back on change, the choice
    ''' reaches TriggerProcessPostUI, whose key test matches since the name begins with SomeValue_
    ''' and the UID.
    ''' </summary>
    Public Function TriggerBuildUI(ByVal sUnique As String, ByVal TrigInfo As IPlugInAPI.strTrigActInfo) As String
        '***** This function builds the on-screen display used to offer a user configuration options for *****
        '***** any of the triggers implemented.                                                                *****

        '***** This function is called by the web server while building the web page for display.    *****
        '***** Because of this, it is imperative that this function execute as quickly as possible.  *****
        '***** Do not put any processing-intensive code here. Keep it as quick as possible.          *****
        Dim TrueFalse As Boolean = True 'Used to toggle for true and false statements

        '***** To help you identify this particular event/trigger instance on the web page, the following  *****
        '***** creates a string unique to this trigger. But this should be appended to any controls your   *****
        '***** render to display and/or set values for this event. This unique value is supplied in the    *****
        '***** parameter sUnique, which is then appended to the end of all web page control names.          *****
        Dim UID As String = TrigInfo.UID.ToString
        Dim stb As New System.Text.StringBuilder
        Dim savedInt As Integer = -1

        Dim cScheduleSelect As New clsJQuery.jqDropList("SomeValue_" & UID & sUnique, EventsPageName, True) 'to create a dropdown list
        Console.WriteLine("TriggerBuildUI: " & Settings.Location)
        cScheduleSelect.autoPostBack = True
        ' The placeholder carries -1, which TriggerTrue can never satisfy but which
        ' TriggerConfigured still counts, because "-1" is non-empty text.
        cScheduleSelect.AddItem("--Please Select--", CStr(-1), True)

        ' Retrieve any saved data
        If Not TrigInfo.DataIn Is Nothing Then
            ' With saved data the shared field is refilled; without it a new empty Trigger
            ' replaces the field, so keys left from another event are not shown here.
            DeSerializeObject(TrigInfo.DataIn, trigger)

        Else
            trigger = New classes.Trigger
        End If
        ' If several keys match, the last one read wins. CInt throws on stored text that is not a
        ' number.
        For Each key As String In trigger.Keys
            If TrueFalse = key.Contains("SomeValue_" & UID) Then
                savedInt = CInt(trigger.Item(key))
            End If
        Next


        ' Eleven values, 0 to 100 in steps of 10. An item is selected when it equals the saved
        ' value, so a saved 30 selects the 30 entry, while a saved value off this grid, such as
        ' 35, matches none of them.
        For i As Integer = 0 To 100 Step 10 ' for every 10
            cScheduleSelect.AddItem(CStr(i), CStr(i), i = savedInt)
        Next


        stb.Append("Select value:")
        stb.Append(cScheduleSelect.Build) ' used to build the dropdown

        Return stb.ToString


    End Function


    ''' <summary>
    ''' Stores the posted drop-list value for this trigger. Only posted keys containing SomeValue_
    ''' plus the UID are copied into the shared trigger collection, which is then serialised into
    ''' DataOut. An empty sResult tells HomeSeer the post was accepted; any text in it is the error.
    ''' </summary>
    Public Function TriggerProcessPostUI(ByVal PostData As Collections.Specialized.NameValueCollection, ByVal TrigInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo) As HomeSeerAPI.IPlugInAPI.strMultiReturn
        '***** Processes the selections made through the user interface by the user for all triggers implemented here.  *****
        Dim TrueFalse As Boolean = True 'Used to toggle for true and false statements
        Dim uid As String = TrigInfo.UID.ToString
        Console.WriteLine("TriggerProsessPostUI: " & Settings.Location)
        Dim ret As New IPlugInAPI.strMultiReturn
        ret.sResult = ""
        ' DataOut starts as the stored data, so every early return keeps it unchanged.
        ret.DataOut = TrigInfo.DataIn
        ret.TrigActInfo = TrigInfo


        '***** If the postdata name/value pair array is empty, we're being asked to render the UI, ****
        '***** so get outta' here quick.                                                           *****
        If PostData Is Nothing Then Return ret
        ' An empty collection is treated the same as Nothing.
        If PostData.Count < 1 Then Return ret


        '***** Deserialize anything brought in: ***** 
        If Not TrigInfo.DataIn Is Nothing Then
            DeSerializeObject(TrigInfo.DataIn, trigger)
        End If

        '***** For each control passed back in the postdata, we only want to work with  those   *****
        '***** which relate to our post - controls are all named with the UID of their          *****
        '***** trigger appended so we only handle those which belong to the current trigger.    *****
        Dim parts As Collections.Specialized.NameValueCollection
        parts = PostData

        Try
            For Each sKey As String In parts.Keys
                If sKey IsNot Nothing AndAlso Not String.IsNullOrEmpty(sKey.Trim) Then
                    If TrueFalse = sKey.Contains("SomeValue_" & uid) Then
                        ' Add takes the value first and the key second; the key is the full
                        ' control name including sUnique.
                        trigger.Add(parts(sKey), sKey)
                    End If
                End If
            Next
            ' A failed serialisation returns its own message, and an exception from Add or
            ' serialisation returns a different one; either way sResult is non-empty.
            If Not SerializeObject(trigger, ret.DataOut) Then
                ret.sResult = Name & " Error, Serialization failed. Signal Trigger not added."
                Return ret
            End If
        Catch ex As Exception
            ret.sResult = "ERROR, Exception in Trigger UI of " & Name & ": " & ex.Message
            Return ret
        End Try

        ret.sResult = ""
        Return ret
    End Function

    ''' <summary>
    ''' Produces the readable sentence HomeSeer shows for the trigger. TANumber 1 gives the fixed
    ''' lower-than wording, 2 adds a comparison word chosen by SubTANumber, and any other number
    ''' yields an empty string. Without DataIn the loop reads whatever the shared trigger field last
    ''' held.
    ''' </summary>
    Public Function TriggerFormatUI(ByVal TrigInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo) As String
        Dim TrueFalse As Boolean = True 'Used to toggle for true and false statements
        Dim stb As New StringBuilder
        Dim keyinhoud As String
        Dim savedInt As String = ""
        Dim uid As String = TrigInfo.UID.ToString
        Console.WriteLine("triggerformatui: " & Settings.Location)

        If Not TrigInfo.DataIn Is Nothing Then
            DeSerializeObject(TrigInfo.DataIn, trigger)
        End If

        For Each keyinhoud In trigger.Keys
            If TrueFalse = keyinhoud.Contains("SomeValue_" & uid) Then
                savedInt = CStr(trigger.Item(keyinhoud))
            End If
        Next

        ' A SubTANumber outside 1 to 3 adds no comparison word, so the text runs straight on into
        ' the saved number.
        Select Case TrigInfo.TANumber 'Which trigger is calling this?
            Case TriggerTypes.WithoutSubtriggers 'No Sub triggers, just value
                stb.Append(" the random value generator picks a number lower than " & savedInt)

            Case TriggerTypes.WithSubtriggers    'With Sub Triggers
                stb.Append(" the random value generator picks a number ")

                Select Case TrigInfo.SubTANumber '1= lower than 2= equal to 3= higher than
                    Case SubTriggerTypes.LowerThan
                        stb.Append("lower than ")
                    Case SubTriggerTypes.EqualTo
                        stb.Append("equal to ")
                    Case SubTriggerTypes.HigherThan
                        stb.Append("higher than ")

                End Select
                stb.Append(savedInt)
        End Select

        ' Events and devices are saved each time this text is built.
        hs.SaveEventsDevices()
        Return stb.ToString
    End Function


#End Region

#End Region

#Region "Action type methods"

    ''' <summary>
    ''' One action is registered in InitIO, so this returns 1.
    ''' </summary>
    Public Function ActionCount() As Integer
        Return actions.Count
    End Function

    ''' <summary>
    ''' Numbers outside 1 to actions.Count give an empty string; action 1 reads entry 0.
    ''' </summary>
    Public ReadOnly Property ActionName(ByVal ActionNumber As Integer) As String
        Get
            If Not (ActionNumber > 0 AndAlso ActionNumber <= actions.Count) Then Return ""
            Return Name & ": " & actions(ActionNumber - 1)
        End Get
    End Property

    ''' <summary>
    ''' Runs a configured action. It reads the fan address and command name saved under this UID,
    ''' finds the command name in cmndname ignoring case, and sends the byte sequence at the same
    ''' index in cmndcode to that address. True is returned right after the first send.
    ''' </summary>
    Public Function HandleAction(ByVal ActInfo As IPlugInAPI.strTrigActInfo) As Boolean
        'Fortunately, there's only one action so we don't really need to use this
        ' just do explicitly the only action we implement.
        Dim TrueFalse As Boolean = True 'Used to toggle for true and false statements
        Dim ipadr As String = ""
        Dim command As String = ""
        Dim UID As String = ActInfo.UID.ToString
        Try
            If Not ActInfo.DataIn Is Nothing Then
                DeSerializeObject(ActInfo.DataIn, action)
            Else
                Return False
            End If

            ' A key is tested for FanIP_ first, so a key containing both prefixes is read as the
            ' address; when several keys match one prefix, the last one read wins.
            For Each key As String In action.Keys
                If TrueFalse = key.Contains("FanIP_" & UID) Then
                    ipadr = CStr(action.Item(key))
                ElseIf TrueFalse = key.Contains("Command_" & UID) Then
                    command = CStr(action.Item(key))
                End If
            Next

            ' These 79 names must stay identical, in text and order, to the list in ActionBuildUI,
            ' because the saved command is the text shown in that list and is matched here by
            ' text.
            Dim cmndname() As String = {"1 Medium Speed", "2 Full Speed", "3 Low Speed", "4 Ventilate", _
                                        "5 Regenerate", "6 Supply", "7 Humidity Sensor On-Off", "8 Night Mode On-Off", _
                                        "9 Party Mode On-Off", "10 Power On-Off", "11 Regen-Low Speed", _
                                        "12 Regen-Medium Speed", "13 Regen-Full Speed", "14 Regen-Low-On", _
                                        "15 Regen-Medium-On", "16 Regen-Full-On", "17 Vent-Low", "18 Vent-Medium", _
                                        "19 Vent-Full", "20 Vent-Low-On", "21 Vent-Medium-On", "22 Vent-Full-On", _
                                        "23 Supply-Low", "24 Supply-Medium", "25 Supply-Full", "26 Supply-Low-On", _
                                        "27 Supply-Medium-On", "28 Supply-Full-On", "29 Night-Regen", _
                                        "30 Night-Vent", "31 Night-Supply", "32 Party-Regen", "33 Party-Vent", _
                                        "34 Party-Supply", "35 Night-Regen-On", "36 Night-Vent-On", _
                                        "37 Night-Supply-On", "38 Party-Regen-On", "39 Party-Vent-On", _
                                        "40 Party-Supply-On", "41 Night-On", "42 Party-On", "43 Low-On", _
                                        "44 Medium-On", "45 Full-On", "46 Vent-On", "47 Regen-On", _
                                        "48 Supply-On", "49 Normal-Supply-Low", "50 Normal-Supply-Medium", _
                                        "51 Normal-Supply-Full", "52 Normal-Supply-Low-On", _
                                        "53 Normal-Supply-Medium-On", "54 Normal-Supply-Full-On", _
                                        "55 Normal-Vent-Low", "56 Normal-Vent-Medium", "57 Normal-Vent-Full", _
                                        "58 Normal-Vent-Low-On", "59 Normal-Vent-Medium-On", "60 Normal-Vent-Full-On", _
                                        "61Normal-Regen-Low", "62 Normal-Regen-Medium", "63 Normal-Regen-Full", _
                                        "64 Normal-Regen-Low-On", "65 Normal-Regen-Medium-On", "66 Normal-Regen-Full-On", _
                                        "67 Normal-Low-On", "68 Normal-Medium-On", "69 Normal-Full-On", _
                                        "70 Normal-Vent-On", "71 Normal-Regen-On", "72 Normal-Supply-On", _
                                        "73 Humidity sensor On", "74 Humidity sensor Off", _
                                        "75 Rele Sensor On-Off", "76 0-10v sensor On-Off", _
                                        "77 Cloud server control off", "78 Cloud server control on", "79 Master Filter reset"}

            ' Holds 79 byte sequences; index i pairs with cmndname(i), so "3 Low Speed" at index 2
            ' sends {4, 1}. The longer entries repeat two-byte pairs that also appear alone, so a
            ' change to one pair may need repeating in every entry that contains it.
            Dim cmndcode()() As Byte = {New Byte() {4, 2}, New Byte() {4, 3}, New Byte() {4, 1}, New Byte() {6, 0}, _
                                        New Byte() {6, 1}, New Byte() {6, 2}, New Byte() {21, 0}, New Byte() {9, 1}, _
                                        New Byte() {9, 2}, New Byte() {3, 0}, New Byte() {4, 1, 6, 1}, New Byte() {4, 2, 6, 1}, _
                                        New Byte() {4, 3, 6, 1}, New Byte() {4, 1, 6, 1, 3, 0}, New Byte() {4, 2, 6, 1, 3, 0}, _
                                        New Byte() {4, 3, 6, 1, 3, 0}, New Byte() {4, 1, 6, 0}, New Byte() {4, 2, 6, 0}, _
                                        New Byte() {4, 3, 6, 0}, New Byte() {4, 1, 6, 0, 3, 0}, New Byte() {4, 2, 6, 0, 3, 0}, _
                                        New Byte() {4, 3, 6, 0, 3, 0}, New Byte() {4, 1, 6, 2}, New Byte() {4, 2, 6, 2}, _
                                        New Byte() {4, 3, 6, 2}, New Byte() {4, 1, 6, 2, 3, 0}, New Byte() {4, 2, 6, 2, 3, 0}, _
                                        New Byte() {4, 3, 6, 2, 3, 0}, New Byte() {6, 1, 9, 1}, New Byte() {6, 0, 9, 1}, _
                                        New Byte() {6, 2, 9, 1}, New Byte() {9, 2, 6, 1}, New Byte() {9, 2, 6, 0}, _
                                        New Byte() {9, 2, 6, 2}, New Byte() {9, 1, 6, 1, 3, 0}, New Byte() {9, 1, 3, 0, 6, 0}, _
                                        New Byte() {9, 1, 3, 0, 6, 2}, New Byte() {9, 2, 6, 1, 3, 0}, New Byte() {9, 2, 6, 0, 3, 0}, _
                                        New Byte() {9, 2, 6, 2, 3, 0}, New Byte() {9, 1, 3, 0}, New Byte() {9, 2, 3, 0}, _
                                        New Byte() {4, 1, 3, 0}, New Byte() {4, 2, 3, 0}, New Byte() {4, 3, 3, 0}, _
                                        New Byte() {6, 0, 3, 0}, New Byte() {6, 1, 3, 0}, New Byte() {6, 2, 3, 0}, _
                                        New Byte() {9, 0, 4, 1, 6, 2}, New Byte() {9, 0, 4, 2, 6, 2}, New Byte() {9, 0, 4, 3, 6, 2}, _
                                        New Byte() {9, 0, 4, 1, 6, 2, 3, 0}, New Byte() {9, 0, 4, 2, 6, 2, 3, 0}, _
                                        New Byte() {9, 0, 4, 3, 6, 2, 3, 0}, New Byte() {9, 0, 4, 1, 6, 0}, New Byte() {9, 0, 4, 2, 6, 0}, _
                                        New Byte() {9, 0, 4, 3, 6, 0}, New Byte() {9, 0, 4, 1, 6, 0, 3, 0}, New Byte() {9, 0, 4, 2, 6, 0, 3, 0}, _
                                        New Byte() {9, 0, 4, 3, 6, 0, 3, 0}, New Byte() {9, 0, 4, 1, 6, 1}, New Byte() {9, 0, 4, 2, 6, 1}, New Byte() {9, 0, 4, 3, 6, 1}, _
                                        New Byte() {9, 0, 4, 1, 6, 1, 3, 0}, New Byte() {9, 0, 4, 2, 6, 1, 3, 0}, _
                                        New Byte() {9, 0, 4, 3, 6, 1, 3, 0}, New Byte() {9, 0, 4, 1, 3, 0}, New Byte() {9, 0, 4, 2, 3, 0}, New Byte() {9, 0, 4, 3, 3, 0}, New Byte() {9, 0, 6, 0, 3, 0}, New Byte() {9, 0, 6, 1, 3, 0}, New Byte() {9, 0, 6, 2, 3, 0}, New Byte() {21, 1}, _
                                        New Byte() {21, 0}, New Byte() {22, 0}, New Byte() {23, 0}, New Byte() {31, 0}, New Byte() {31, 1}, New Byte() {30, 0}}


            Dim myFan As New ECOFanClass

            ' 0 To 78 covers all 79 names. Adding a command means adding a name here and in
            ' ActionBuildUI, a matching cmndcode entry, and raising both loop bounds.
            For i As Integer = 0 To 78
                ' The True argument makes the compare ignore case, so "3 low speed" matches "3 Low
                ' Speed".
                If String.Compare(cmndname(i), command, True) = 0 Then
                    myFan.SendUDP(cmndcode(i), ipadr)
                    Return TrueFalse
                End If
            Next

        Catch ex As Exception
            Log("Error executing action: " & ex.Message, LogType.Error)
        End Try
        ' Returns False when no name matched, after a logged exception and when there is no saved
        ' data.
        Return False
    End Function

    ''' <summary>
    ''' Configured means exactly two keys for this UID hold non-empty text, one containing FanIP_
    ''' and one containing Command_. Both present gives 2 and True; a third matching key gives 3 and
    ''' False, and Nothing in DataIn gives False.
    ''' </summary>
    Public Function ActionConfigured(ByVal ActInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo) As Boolean

        Dim result As Boolean = False
        Dim count As Integer = 0
        Dim TrueFalse As Boolean = True 'Used to toggle for true and false statements
        Dim minimumValueCount As Integer = 2
        Dim UID As String = ActInfo.UID.ToString


        If Not ActInfo.DataIn Is Nothing Then
            DeSerializeObject(ActInfo.DataIn, action)
            For Each key As String In action.Keys
                If TrueFalse = (key.Contains("FanIP_" & UID) AndAlso action.Item(key) <> "") Then
                    count += 1
                ElseIf TrueFalse = (key.Contains("Command_" & UID) AndAlso action.Item(key) <> "") Then
                    count += 1
                End If
            Next


            If count = minimumValueCount Then
                result = True
            End If
        End If


        Return result
    End Function

    ''' <summary>
    ''' Builds two auto-posting drop lists, FanIP_ and Command_, each suffixed with the UID and
    ''' sUnique, and pre-selects the values saved for this UID.
    ''' </summary>
    Public Function ActionBuildUI(ByVal sUnique As String, ByVal ActInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo) As String

        Dim TrueFalse As Boolean = True 'Used to toggle for true and false statements
        Dim UID As String = ActInfo.UID.ToString
        Dim stb As New System.Text.StringBuilder
        Dim savedIPAdres As String = ""
        Dim savedCommand As String = ""

        Dim dlscheck As New clsJQuery.jqDropList("FanIP_" & UID & sUnique, EventsPageName, True) 'to create a dropdown list
        Dim dlscheck2 As New clsJQuery.jqDropList("Command_" & UID & sUnique, EventsPageName, True) 'to create a dropdown list  
        dlscheck.autoPostBack = True
        ' The placeholders have an empty value, so choosing one stores empty text, which
        ' ActionConfigured does not count.
        dlscheck.AddItem("--Please Select--", "", False) ' first option is default
        dlscheck2.autoPostBack = True
        dlscheck2.AddItem("--Please Select--", "", False) ' first option is default


        ' Without saved data the shared action field is replaced by an empty one, so selections
        ' from another event are not carried over.
        If Not ActInfo.DataIn Is Nothing Then
            DeSerializeObject(ActInfo.DataIn, action)
        Else
            action = New classes.Action
        End If
        For Each key As String In action.Keys
            If TrueFalse = key.Contains("FanIP_" & UID) Then
                savedIPAdres = CStr(action.Item(key))
            ElseIf TrueFalse = key.Contains("Command_" & UID) Then
                savedCommand = CStr(action.Item(key))
            End If
        Next

        ' Addresses come from devices of this plug-in whose type text contains ECOFan Root. Each
        ' name loses "ECOFan " and is cut at the first space, so "ECOFan fan1 hall" offers "fan1",
        ' and a root named just "fan1" offers the same; UpdateRandomValue parses root names the
        ' same way.
        Dim devlist As List(Of Scheduler.Classes.DeviceClass) = (From dv In Devices Where dv.Interface(hs) = Name).ToList

        For Each d As DeviceClass In devlist.Where(Function(dev) dev.Device_Type_String(hs).Contains("ECOFan Root"))
            Dim dname As String = hs.DeviceName(d.Ref(hs)).Replace("ECOFan ", String.Empty).Split(" "c)(0)
            dlscheck.AddItem(dname, dname, savedIPAdres = dname)
        Next

        stb.Append("Select Device IP:")
        stb.Append(dlscheck.Build)

        ' Must match HandleAction's cmndname exactly; a renamed entry here stops matching actions
        ' saved under the old text.
        Dim cmndname() As String = {"1 Medium Speed", "2 Full Speed", "3 Low Speed", "4 Ventilate", _
                                        "5 Regenerate", "6 Supply", "7 Humidity Sensor On-Off", "8 Night Mode On-Off", _
                                        "9 Party Mode On-Off", "10 Power On-Off", "11 Regen-Low Speed", _
                                        "12 Regen-Medium Speed", "13 Regen-Full Speed", "14 Regen-Low-On", _
                                        "15 Regen-Medium-On", "16 Regen-Full-On", "17 Vent-Low", "18 Vent-Medium", _
                                        "19 Vent-Full", "20 Vent-Low-On", "21 Vent-Medium-On", "22 Vent-Full-On", _
                                        "23 Supply-Low", "24 Supply-Medium", "25 Supply-Full", "26 Supply-Low-On", _
                                        "27 Supply-Medium-On", "28 Supply-Full-On", "29 Night-Regen", _
                                        "30 Night-Vent", "31 Night-Supply", "32 Party-Regen", "33 Party-Vent", _
                                        "34 Party-Supply", "35 Night-Regen-On", "36 Night-Vent-On", _
                                        "37 Night-Supply-On", "38 Party-Regen-On", "39 Party-Vent-On", _
                                        "40 Party-Supply-On", "41 Night-On", "42 Party-On", "43 Low-On", _
                                        "44 Medium-On", "45 Full-On", "46 Vent-On", "47 Regen-On", _
                                        "48 Supply-On", "49 Normal-Supply-Low", "50 Normal-Supply-Medium", _
                                        "51 Normal-Supply-Full", "52 Normal-Supply-Low-On", _
                                        "53 Normal-Supply-Medium-On", "54 Normal-Supply-Full-On", _
                                        "55 Normal-Vent-Low", "56 Normal-Vent-Medium", "57 Normal-Vent-Full", _
                                        "58 Normal-Vent-Low-On", "59 Normal-Vent-Medium-On", "60 Normal-Vent-Full-On", _
                                        "61Normal-Regen-Low", "62 Normal-Regen-Medium", "63 Normal-Regen-Full", _
                                        "64 Normal-Regen-Low-On", "65 Normal-Regen-Medium-On", "66 Normal-Regen-Full-On", _
                                        "67 Normal-Low-On", "68 Normal-Medium-On", "69 Normal-Full-On", _
                                        "70 Normal-Vent-On", "71 Normal-Regen-On", "72 Normal-Supply-On", _
                                        "73 Humidity sensor On", "74 Humidity sensor Off", _
                                        "75 Rele Sensor On-Off", "76 0-10v sensor On-Off", _
                                        "77 Cloud server control off", "78 Cloud server control on", "79 Master Filter reset"}

        ' A list item is selected when its text equals the saved command exactly, including case.
        For i As Integer = 0 To 78
            dlscheck2.AddItem(cmndname(i), cmndname(i), cmndname(i) = savedCommand)
        Next


        stb.Append("Select Command:")
        stb.Append(dlscheck2.Build)

        Return stb.ToString
    End Function

    ''' <summary>
    ''' Same flow as TriggerProcessPostUI: DataOut starts as DataIn, an empty post returns it
    ''' unchanged, and matching keys are copied into the shared action collection before
    ''' serialisation.
    ''' </summary>
    Public Function ActionProcessPostUI(ByVal PostData As System.Collections.Specialized.NameValueCollection, ByVal ActInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo) As HomeSeerAPI.IPlugInAPI.strMultiReturn
        'Return a DefaultActionReturn structure with the original data and sResult = "" if you didn't use it
        Dim TrueFalse As Boolean = True 'Used to toggle for true and false statements
        Dim ret As New IPlugInAPI.strMultiReturn
        Dim UID As String = ActInfo.UID.ToString
        ret.sResult = ""
        ret.DataOut = ActInfo.DataIn
        ret.TrigActInfo = ActInfo

        '***** If the postdata name/value pair array is empty, we're being asked to render the UI, ****
        '***** so get outta' here quick.                                                           *****
        If PostData Is Nothing Then Return ret
        If PostData.Count < 1 Then Return ret


        If Not ActInfo.DataIn Is Nothing Then
            DeSerializeObject(ActInfo.DataIn, action)
        End If

        Dim parts As Collections.Specialized.NameValueCollection
        parts = PostData

        Try
            For Each strKey As String In parts.Keys
                If strKey IsNot Nothing AndAlso Not String.IsNullOrEmpty(strKey.Trim) Then
                    ' Both prefixes are accepted, matching the two drop-list names built in
                    ' ActionBuildUI.
                    If TrueFalse = strKey.Contains("FanIP_" & UID) OrElse TrueFalse = strKey.Contains("Command_" & UID) Then
                        action.Add(parts(strKey), strKey)
                    End If
                End If
            Next
            If Not SerializeObject(action, ret.DataOut) Then
                ret.sResult = Name & " Error, Serialization failed. Signal Action not added."
                Return ret
            End If
        Catch ex As Exception
            ret.sResult = "ERROR, Exception in Action UI of " & Name & ": " & ex.Message
            Return ret
        End Try

        ret.sResult = "" 'clear the result as we were successful
        Return ret
    End Function

    ''' <summary>
    ''' Builds the readable text for the action. An address of exactly ALL gives the all-ips wording
    ''' and leaves out the command; otherwise the address and the command both appear.
    ''' </summary>
    Public Function ActionFormatUI(ByVal ActInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo) As String

        Dim sb As New StringBuilder
        Dim savedIPAdres As String = ""
        Dim savedCommand As String = ""
        Dim TrueFalse As Boolean = True 'Used to toggle for true and false statements
        Dim UID As String = ActInfo.UID.ToString

        '***** Deserialize anything brought in: ***** 
        If Not ActInfo.DataIn Is Nothing Then
            DeSerializeObject(ActInfo.DataIn, action)
        End If

        For Each key As String In action.Keys
            If TrueFalse = key.Contains("FanIP_" & UID) Then
                savedIPAdres = CStr(action.Item(key))
            ElseIf TrueFalse = key.Contains("Command_" & UID) Then
                savedCommand = CStr(action.Item(key))
            End If
        Next

        sb.Append(" The system will send this command to a device with ")
        sb.Append("FanIP " & savedIPAdres & " ")

        ' The compare is case-sensitive, so "all" takes the other branch.
        If savedIPAdres = "ALL" Then
            sb.Append("for all ips")
        Else
            sb.Append("and command " & savedCommand)
        End If

        Return sb.ToString
    End Function

#End Region

    ''' <summary>
    ''' Returns IFACE_NAME. Device type strings, the Interface filters, page names and all log and
    ''' display prefixes in this class are built from this value.
    ''' </summary>
    Public Function Name() As String
        Return IFACE_NAME
    End Function

    Public Function AccessLevel() As Integer
        'return 1 for a free plugin
        '1 is also the value for non-commercial use
        '2 is for a subscription mode plugin (or one with a paid license)
        Return 2
    End Function

    ''' <summary>
    ''' Every page name returns configPage; the Select Case has no branch body.
    ''' </summary>
    Private Function SelectPage(ByVal pageName As String) As Object
        Select Case pageName
            Case configPage.PageName

        End Select
        SelectPage = configPage
        Return SelectPage
    End Function

    ''' <summary>
    ''' Returns whatever the page's postBackProc returned; the device check that follows does not
    ''' change it.
    ''' </summary>
    Public Function PostBackProc(ByVal page As String, ByVal data As String, ByVal user As String, ByVal userRights As Integer) As String
        webPage = SelectPage(page)
        PostBackProc = webPage.postBackProc(page, data, user, userRights)
        ' Runs after the page has stored the posted data, so it acts on the location this post set.
        CheckAndCreateDevices(Settings.Location)

    End Function

    ''' <summary>
    ''' Renders through the page object SelectPage returns, which is always the config page.
    ''' </summary>
    Public Function GetPagePlugin(ByVal pageName As String, ByVal user As String, ByVal userRights As Integer, ByVal queryString As String) As String
        'return the html for the desired page.

        webPage = SelectPage(pageName)

        Return webPage.GetPagePlugin(pageName, user, userRights, queryString)
    End Function

#End Region 'End of interface

    ''' <summary>
    ''' Timer callback, run on a thread-pool thread once per interval. It stores a new random
    ''' number, then polls every root device of this plug-in in turn: the root is marked 1,
    ''' StatusReq fills an ECOFanClass, the root takes its Connected value, and each child whose
    ''' Location equals the root's address gets the matching status field by child name.
    ''' </summary>
    Private Sub UpdateRandomValue(ByVal obj As Object)
        ' The seed is the sum of the clock parts, so 10:15:30.250 gives 10 + 15 + 30 + 250 = 305,
        ' and two ticks whose parts add up to the same sum draw the same number.
        Dim rand As New Random(Now.Hour + Now.Minute + Now.Second + Now.Millisecond)
        Dim rnd As Integer = rand.Next(100)
        lastRandomNumber = rnd


        'we need to check our device status here IP adress.  

        'Compose list of all created ECOFan devices
        Dim ECOFanList As List(Of Scheduler.Classes.DeviceClass) = (From dv In Devices _
                                      Where dv.Interface(hs) = Name).ToList
        ' After 256 roots the 257th is set to 0 and the method exits, so no root after it is
        ' polled on that tick.
        Dim max As Integer = 256
        Dim counter As Integer = 0
        ' Only devices whose type text contains ECOFan Root count toward the limit; the children
        ' are read from the same list in the inner loop.
        For Each dv As DeviceClass In ECOFanList.Where(Function(d) d.Device_Type_String(hs).Contains("ECOFan Root"))
            ' Drops "ECOFan " and keeps the text before the first space, the same parsing
            ' ActionBuildUI and CheckAndCreateDevices use.
            Dim ipadres As String = hs.DeviceName(dv.Ref(hs)).Replace("ECOFan ", String.Empty).Split(" "c)(0)
            counter += 1
            If counter > max Then
                Log("Too many fans! Upgrade to Std version? Fan " + ipadres + " cannot be monitored!", LogType.Normal)
                Console.WriteLine("Too many fans! Upgrade to another version of the program. Maybe the Std version?")
                'update self device to off
                hs.SetDeviceValueByRef(dv.Ref(hs), 0, False)
                Exit Sub
            End If
            ' The root shows 1 while the request runs and is overwritten with currentfan.Connected
            ' afterwards. Root updates pass False as the last argument, child updates pass True.
            hs.SetDeviceValueByRef(dv.Ref(hs), 1, False)
            Dim ECOFan As New ECOFanClass
            ' StatusReq receives the ref, the address and the new instance; the object it returns
            ' supplies every field copied to the children below.
            Dim currentfan As ECOFanClass = ECOFan.StatusReq(dv.Ref(hs), ipadres, ECOFan)
            hs.SetDeviceValueByRef(dv.Ref(hs), currentfan.Connected, False)
            'update stuff regarding device status (connected or disconnected)

            'look for all child devices to master device and update status.  
            For Each childDevice As DeviceClass In ECOFanList.Where(Function(d) d.Device_Type_String(hs).Contains("ECOFan Child"))
                ' Children are matched only by Location text, ignoring case, so every child of
                ' this plug-in with that location is updated, whichever root it is associated
                ' with.
                If StrComp(ipadres, childDevice.Location(hs), CompareMethod.Text) = 0 Then
                    'Update status related to this subdevice

                    Select Case childDevice.Name(hs)
                        Case "HumSensor"
                        Case "Power"
                            hs.SetDeviceValueByRef(childDevice.Ref(hs), currentfan.Power, True)
                        Case "Overide"
                        Case "Speed"
                            hs.SetDeviceValueByRef(childDevice.Ref(hs), currentfan.Speed, True)
                        Case "EcoMode"
                            hs.SetDeviceValueByRef(childDevice.Ref(hs), currentfan.EcoMode, True)
                        Case "Mode"
                            hs.SetDeviceValueByRef(childDevice.Ref(hs), currentfan.Mode, True)
                        Case "ManSpeed"
                            hs.SetDeviceValueByRef(childDevice.Ref(hs), currentfan.ManSpeed, True)
                        Case "HumSensorStat"
                        Case "10v Sensor"
                        Case "Humidity"
                            hs.SetDeviceValueByRef(childDevice.Ref(hs), currentfan.Humidity, True)
                        Case "HumTresh"
                            hs.SetDeviceValueByRef(childDevice.Ref(hs), currentfan.HumTresh, True)
                        Case "AlarmStat"
                            hs.SetDeviceValueByRef(childDevice.Ref(hs), currentfan.AlarmStat, True)
                        Case "RelaySensorStat"
                        Case "PNTimerCountdown"
                            hs.SetDeviceValueByRef(childDevice.Ref(hs), currentfan.PNTimerCountdown, True)
                        Case "CurrentNightTimer"
                            hs.SetDeviceValueByRef(childDevice.Ref(hs), currentfan.CurrentNightTimer, True)
                        Case "CurrentPartyTimer"
                            hs.SetDeviceValueByRef(childDevice.Ref(hs), currentfan.CurrentPartyTimer, True)
                        Case "CurrentDeactTimer"
                            hs.SetDeviceValueByRef(childDevice.Ref(hs), currentfan.CurrentDeactTimer, True)
                        Case "FilterEOLMessage"
                            hs.SetDeviceValueByRef(childDevice.Ref(hs), currentfan.FilterEOLMessage, True)
                        Case "RelaySensor"
                        Case "BoostMode"
                            hs.SetDeviceValueByRef(childDevice.Ref(hs), currentfan.BoostMode, True)
                        Case "10v SensorActTresh"
                            hs.SetDeviceValueByRef(childDevice.Ref(hs), currentfan.i10vSensorActTresh, True)
                        Case "10v SensorStat"
                        Case "SlaveDivSearch"
                        Case "SeachResponseIp"
                        Case "CloudServerCntrl"
                        Case "10vSensorCurrStat"

                    End Select


                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Reads a saved trigger value into a new local collection, so the shared trigger field is
    ''' untouched. It returns the first key containing key_to_find, an underscore and the UID, or
    ''' Nothing when DataIn is Nothing or no key matches; TriggerBuildUI, by contrast, keeps the
    ''' last match.
    ''' </summary>
    Private Function GetTriggerValue(ByVal key_to_find As String, ByVal TrigInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo) As Object
        Dim TrueFalse As Boolean = True 'Used to toggle for true and false statements
        Dim collectie As New classes.Trigger

        If Not TrigInfo.DataIn Is Nothing Then
            'Deserialize DataIn into to your storage structure
            DeSerializeObject(TrigInfo.DataIn, collectie)
        End If
        For Each sKey As String In collectie.Keys
            If TrueFalse = sKey.Contains(key_to_find & "_" & TrigInfo.UID) Then
                'This trigger contains the key in its name:
                'The value will be key_to_find
                Return collectie.Item(sKey)
            End If
        Next
        'Key was not found
        Return Nothing
    End Function

#Region "Timer calls"

    ''' <summary>
    ''' Aligns ticks to multiples of TimerInterval counted from midnight. With 60000 ms at
    ''' 10:00:30.000: 36,030,000 / 60,000 = 600.5, ceiling 601, next tick at 36,060,000, so the wait
    ''' is 30,000 ms; exactly on a boundary the wait is 0. TimerInterval must be positive, since 0
    ''' makes the quotient infinite and FromMilliseconds throw, and updateTimer must already exist.
    ''' </summary>
    Public Sub RestartTimer()
        Dim startrun As TimeSpan = Now.TimeOfDay
        Dim nx As TimeSpan = TimeSpan.FromMilliseconds(Math.Ceiling _
                (Now.TimeOfDay.TotalMilliseconds / Settings.TimerInterval) * _
                Settings.TimerInterval)
        ' The wait always lies from 0 up to just under one interval.
        Dim timewait As Long = nx.Subtract(startrun).TotalMilliseconds
        updateTimer.Change(timewait, Settings.TimerInterval)
    End Sub


    ''' <summary>
    ''' Creates a root named after the address plus its children, but only when no device of this
    ''' plug-in has a name that gives that address. Returns 0 when one exists, otherwise the ref
    ''' array.
    ''' </summary>
    Public Function CheckAndCreateDevices(ByVal ipadresse As String) As Object

        'Compose list of all created ECOFan devices
        Dim ECOFanList As List(Of Scheduler.Classes.DeviceClass) = (From dv In Devices _
                                      Where dv.Interface(hs) = Name).ToList
        Dim ECOFanCreated As Object
        ' One row of 27 slots: slot 0 holds the root ref and slot i + 1 the ref of the child made
        ' at loop step i.
        Dim ECOFanChildren(0, 26) As Integer

        ' The address is read from each name as the poll loop reads it, so "fan1" is not found
        ' inside "fan12".
        Dim devcount = Aggregate dv In ECOFanList Where dv.Name(hs).Replace("ECOFan ", String.Empty).Split(" "c)(0) = ipadresse Into Count()
        If devcount > 0 Then
            Log("Creating ECOFan Device " + ipadresse, LogType.Normal)
            ECOFanCreated = 0
        Else
            'Create all needed child devices.
            Dim ECOFanCId As Integer = CreateRootDevice(ipadresse)
            ECOFanChildren(0, 0) = ECOFanCId
            ' Sets the device named by the address to 1, the Connected status CreateRootDevice
            ' defines.
            hs.SetDeviceValueByName(ipadresse, 1)
            Dim ECOFan As New ECOFanClass

            Dim ParentDevice As DeviceClass = hs.GetDeviceByRef(ECOFanCId)

            ' Steps 0 to 25; the order of the Case labels does not matter, only the step number,
            ' which decides the slot. Each child is associated with the root only when its ref is
            ' positive.
            For i As Integer = 0 To 25
                Select Case i
                    Case 12 'humsensor
                        Dim devicenr As Integer = CreateChildDeviceP("HumSensor")
                        If devicenr > 0 Then ParentDevice.AssociatedDevice_Add(hs, devicenr)
                        ECOFanChildren(0, i + 1) = devicenr
                    Case 1  'power
                        Dim devicenr As Integer = CreateChildDeviceO("Power")
                        If devicenr > 0 Then ParentDevice.AssociatedDevice_Add(hs, devicenr)
                        ECOFanChildren(0, i + 1) = devicenr
                    Case 2  'overide
                        Dim devicenr As Integer = CreateChildDevice("Overide")
                        If devicenr > 0 Then ParentDevice.AssociatedDevice_Add(hs, devicenr)
                        ECOFanChildren(0, i + 1) = devicenr
                    Case 3  'speed
                        Dim devicenr As Integer = CreateChildDeviceD("Speed")
                        If devicenr > 0 Then ParentDevice.AssociatedDevice_Add(hs, devicenr)
                        ECOFanChildren(0, i + 1) = devicenr
                    Case 4  'ecomode
                        Dim devicenr As Integer = CreateChildDeviceE("EcoMode")
                        If devicenr > 0 Then ParentDevice.AssociatedDevice_Add(hs, devicenr)
                        ECOFanChildren(0, i + 1) = devicenr
                    Case 5  'mode
                        Dim devicenr As Integer = CreateChildDeviceF("Mode")
                        If devicenr > 0 Then ParentDevice.AssociatedDevice_Add(hs, devicenr)
                        ECOFanChildren(0, i + 1) = devicenr
                    Case 6  'manspeed
                        Dim devicenr As Integer = CreateChildDeviceC("ManSpeed")
                        If devicenr > 0 Then ParentDevice.AssociatedDevice_Add(hs, devicenr)
                        ECOFanChildren(0, i + 1) = devicenr
                    Case 14  'humsensorstat
                        Dim devicenr As Integer = CreateChildDevice("HumSensorStat")
                        If devicenr > 0 Then ParentDevice.AssociatedDevice_Add(hs, devicenr)
                        ECOFanChildren(0, i + 1) = devicenr
                    Case 7  '10v sensor
                        Dim devicenr As Integer = CreateChildDevice("10v Sensor")
                        If devicenr > 0 Then ParentDevice.AssociatedDevice_Add(hs, devicenr)
                        ECOFanChildren(0, i + 1) = devicenr
                    Case 19  'humidity
                        Dim devicenr As Integer = CreateChildDeviceH("Humidity")
                        If devicenr > 0 Then ParentDevice.AssociatedDevice_Add(hs, devicenr)
                        ECOFanChildren(0, i + 1) = devicenr
                    Case 8  'humtresh
                        Dim devicenr As Integer = CreateChildDeviceJ("HumTresh")
                        If devicenr > 0 Then ParentDevice.AssociatedDevice_Add(hs, devicenr)
                        ECOFanChildren(0, i + 1) = devicenr
                    Case 9  'alarmstat
                        Dim devicenr As Integer = CreateChildDeviceG("AlarmStat")
                        If devicenr > 0 Then ParentDevice.AssociatedDevice_Add(hs, devicenr)
                        ECOFanChildren(0, i + 1) = devicenr
                    Case 15 'relaysensorstat
                        Dim devicenr As Integer = CreateChildDevice("RelaySensorStat")
                        If devicenr > 0 Then ParentDevice.AssociatedDevice_Add(hs, devicenr)
                        ECOFanChildren(0, i + 1) = devicenr
                    Case 20 'PNtimercountdown
                        Dim devicenr As Integer = CreateChildDeviceK("PNTimerCountdown")
                        If devicenr > 0 Then ParentDevice.AssociatedDevice_Add(hs, devicenr)
                        ECOFanChildren(0, i + 1) = devicenr
                    Case 21 'currentnighttimer 
                        Dim devicenr As Integer = CreateChildDeviceK("CurrentNightTimer")
                        If devicenr > 0 Then ParentDevice.AssociatedDevice_Add(hs, devicenr)
                        ECOFanChildren(0, i + 1) = devicenr
                    Case 22 'CurrentPartyTimer
                        Dim devicenr As Integer = CreateChildDeviceK("CurrentPartyTimer")
                        If devicenr > 0 Then ParentDevice.AssociatedDevice_Add(hs, devicenr)
                        ECOFanChildren(0, i + 1) = devicenr
                    Case 18 'CurrentDeactTimer 
                        Dim devicenr As Integer = CreateChildDeviceK("CurrentDeactTimer")
                        If devicenr > 0 Then ParentDevice.AssociatedDevice_Add(hs, devicenr)
                        ECOFanChildren(0, i + 1) = devicenr
                        ' CurrentDeactTimer also gets an initial value, read from a new
                        ' ECOFanClass before any poll has run.
                        hs.SetDeviceValueByRef(devicenr, ECOFan.CurrentDeactTimer, True)
                    Case 10 'FilterEOLMessage 
                        Dim devicenr As Integer = CreateChildDeviceH("FilterEOLMessage")
                        If devicenr > 0 Then ParentDevice.AssociatedDevice_Add(hs, devicenr)
                        ECOFanChildren(0, i + 1) = devicenr
                    Case 13 'relay sensor
                        Dim devicenr As Integer = CreateChildDevice("RelaySensor")
                        If devicenr > 0 Then ParentDevice.AssociatedDevice_Add(hs, devicenr)
                        ECOFanChildren(0, i + 1) = devicenr
                    Case 0  'Boost mode
                        Dim devicenr As Integer = CreateChildDeviceI("BoostMode")
                        If devicenr > 0 Then ParentDevice.AssociatedDevice_Add(hs, devicenr)
                        ECOFanChildren(0, i + 1) = devicenr
                    Case 16  '10v sensor act treshold
                        Dim devicenr As Integer = CreateChildDeviceM("10v SensorActTresh")
                        If devicenr > 0 Then ParentDevice.AssociatedDevice_Add(hs, devicenr)
                        ECOFanChildren(0, i + 1) = devicenr
                    Case 17  '10v sensor stat
                        Dim devicenr As Integer = CreateChildDevice("10v SensorStat")
                        If devicenr > 0 Then ParentDevice.AssociatedDevice_Add(hs, devicenr)
                        ECOFanChildren(0, i + 1) = devicenr
                    Case 11  'Cloud server cntrl
                        Dim devicenr As Integer = CreateChildDevice("CloudServerCntrl")
                        If devicenr > 0 Then ParentDevice.AssociatedDevice_Add(hs, devicenr)
                    Case 25  '10vSensorCurrStat
                        Dim devicenr As Integer = CreateChildDeviceM("10vSensorCurrStat")
                        If devicenr > 0 Then ParentDevice.AssociatedDevice_Add(hs, devicenr)
                        ECOFanChildren(0, i + 1) = devicenr
                End Select

            Next
            ECOFanCreated = ECOFanChildren
        End If

        Return ECOFanCreated
    End Function

#Region "devices"

    ''' <summary>
    ''' Creates a device through NewDeviceRef and marks it as belonging to this plug-in (Interface =
    ''' Name, which the LINQ filters in this class rely on), copies Location and Location2 from
    ''' Settings, and removes any value/status and graphic pairs. Returns the new ref, or 0 after
    ''' logging when any step throws. Every caller overwrites Device_Type_String and adds its own
    ''' pairs.
    ''' </summary>
    Private Function CreateBasicDevice(ByVal deviceName As String) As Integer
        'Create the root device
        Try
            Dim dv As DeviceClass = hs.GetDeviceByRef(hs.NewDeviceRef(deviceName))
            Dim devRef As Integer = dv.Ref(hs)

            Dim t As New DeviceTypeInfo_m.DeviceTypeInfo
            t.Device_Type = 4
            dv.DeviceType_Set(hs) = t
            dv.Can_Dim(hs) = False
            dv.Interface(hs) = Name
            dv.InterfaceInstance(hs) = instance
            dv.Device_Type_String(hs) = Name & " Basic"
            dv.Name(hs) = deviceName
            ' Location is how UpdateRandomValue and SetIOMulti find a child's fan, so
            ' Settings.Location must hold the address whenever children are created.
            dv.Location(hs) = Settings.Location
            dv.Location2(hs) = Settings.Location2


            dv.Status_Support(hs) = True
            dv.MISC_Set(hs, Enums.dvMISC.SHOW_VALUES)

            hs.SaveEventsDevices()
            ' Clearing after the save leaves the device with no pairs; each caller then adds the
            ' ones it needs.
            hs.DeviceVSP_ClearAll(devRef, True)
            hs.DeviceVGP_ClearAll(devRef, True)
            Return devRef
        Catch ex As Exception
            Log("Unable to create basic device. Error: " & ex.Message, LogType.Warning)
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' Two-state device: 0 Off and 1 On, both rendered as buttons, with matching off and on
    ''' graphics. CreateChildDevice wraps it for the on/off children.
    ''' </summary>
    Private Function CreateAdvancedDevice(ByVal deviceName As String) As Integer
        'Create the root device
        Dim dv As DeviceClass = hs.GetDeviceByRef(CreateBasicDevice(deviceName))
        Dim devRef As Integer = dv.Ref(hs)
        dv.Device_Type_String(hs) = Name & " Advanced"
        hs.SaveEventsDevices()

        Dim vspair As New VSVGPairs.VSPair(ePairStatusControl.Both)
        vspair.PairType = VSVGPairs.VSVGPairType.SingleValue
        vspair.Value = 0
        vspair.Status = "Off "
        vspair.ControlUse = ePairControlUse._Off
        vspair.Render = Enums.CAPIControlType.Button
        vspair.IncludeValues = True
        hs.DeviceVSP_AddPair(devRef, vspair)

        Dim vgpair As New VSVGPairs.VGPair
        vgpair.PairType = VSVGPairs.VSVGPairType.SingleValue
        vgpair.Set_Value = 0
        vgpair.Graphic = "images/homeseer/status/off.gif"
        hs.DeviceVGP_AddPair(devRef, vgpair)

        vspair = New VSVGPairs.VSPair(ePairStatusControl.Both)
        vspair.PairType = VSVGPairs.VSVGPairType.SingleValue
        vspair.Value = 1
        vspair.Status = "On "
        vspair.ControlUse = ePairControlUse._On
        vspair.Render = Enums.CAPIControlType.Button
        vspair.IncludeValues = True
        hs.DeviceVSP_AddPair(devRef, vspair)

        vgpair = New VSVGPairs.VGPair
        vgpair.PairType = VSVGPairs.VSVGPairType.SingleValue
        vgpair.Set_Value = 1
        vgpair.Graphic = "images/homeseer/status/on.gif"
        hs.DeviceVGP_AddPair(devRef, vgpair)

        Return devRef
    End Function

    ''' <summary>
    ''' Same 0 Off and 1 On layout as CreateAdvancedDevice; CreateChildDeviceO wraps it for Power.
    ''' </summary>
    Private Function CreateAdvancedDeviceO(ByVal deviceName As String) As Integer
        'displayed as power
        'Create the root device
        Dim dv As DeviceClass = hs.GetDeviceByRef(CreateBasicDevice(deviceName))
        Dim devRef As Integer = dv.Ref(hs)
        dv.Device_Type_String(hs) = Name & " Advanced"
        hs.SaveEventsDevices()

        Dim vspair As New VSVGPairs.VSPair(ePairStatusControl.Both)
        vspair.PairType = VSVGPairs.VSVGPairType.SingleValue
        vspair.Value = 0
        vspair.Status = "Off "
        vspair.ControlUse = ePairControlUse._Off
        vspair.Render = Enums.CAPIControlType.Button
        vspair.IncludeValues = True
        hs.DeviceVSP_AddPair(devRef, vspair)

        Dim vgpair As New VSVGPairs.VGPair
        vgpair.PairType = VSVGPairs.VSVGPairType.SingleValue
        vgpair.Set_Value = 0
        vgpair.Graphic = "images/homeseer/status/off.gif"
        hs.DeviceVGP_AddPair(devRef, vgpair)

        vspair = New VSVGPairs.VSPair(ePairStatusControl.Both)
        vspair.PairType = VSVGPairs.VSVGPairType.SingleValue
        vspair.Value = 1
        vspair.Status = "On"
        vspair.ControlUse = ePairControlUse._On
        vspair.Render = Enums.CAPIControlType.Button
        vspair.IncludeValues = True
        hs.DeviceVSP_AddPair(devRef, vspair)

        vgpair = New VSVGPairs.VGPair
        vgpair.PairType = VSVGPairs.VSVGPairType.SingleValue
        vgpair.Set_Value = 1
        vgpair.Graphic = "images/homeseer/status/on.gif"
        hs.DeviceVGP_AddPair(devRef, vgpair)

        Return devRef
    End Function

    ''' <summary>
    ''' Same 0 Off and 1 On layout; CreateChildDeviceP wraps it for HumSensor.
    ''' </summary>
    Private Function CreateAdvancedDeviceP(ByVal deviceName As String) As Integer
        'displayed as humsensor
        'Create the root device
        Dim dv As DeviceClass = hs.GetDeviceByRef(CreateBasicDevice(deviceName))
        Dim devRef As Integer = dv.Ref(hs)
        dv.Device_Type_String(hs) = Name & " Advanced"
        hs.SaveEventsDevices()

        Dim vspair As New VSVGPairs.VSPair(ePairStatusControl.Both)
        vspair.PairType = VSVGPairs.VSVGPairType.SingleValue
        vspair.Value = 0
        vspair.Status = "Off "
        vspair.ControlUse = ePairControlUse._Off
        vspair.Render = Enums.CAPIControlType.Button
        vspair.IncludeValues = True
        hs.DeviceVSP_AddPair(devRef, vspair)

        Dim vgpair As New VSVGPairs.VGPair
        vgpair.PairType = VSVGPairs.VSVGPairType.SingleValue
        vgpair.Set_Value = 0
        vgpair.Graphic = "images/homeseer/status/off.gif"
        hs.DeviceVGP_AddPair(devRef, vgpair)

        vspair = New VSVGPairs.VSPair(ePairStatusControl.Both)
        vspair.PairType = VSVGPairs.VSVGPairType.SingleValue
        vspair.Value = 1
        vspair.Status = "On"
        vspair.ControlUse = ePairControlUse._On
        vspair.Render = Enums.CAPIControlType.Button
        vspair.IncludeValues = True
        hs.DeviceVSP_AddPair(devRef, vspair)

        vgpair = New VSVGPairs.VGPair
        vgpair.PairType = VSVGPairs.VSVGPairType.SingleValue
        vgpair.Set_Value = 1
        vgpair.Graphic = "images/homeseer/status/on.gif"
        hs.DeviceVGP_AddPair(devRef, vgpair)

        Return devRef
    End Function

    ''' <summary>
    ''' Status-only pairs, 0 Disconnected and 1 Connected; no ControlUse or Render is set, so no
    ''' control is defined for either value.
    ''' </summary>
    Private Function CreateAdvancedDeviceN(ByVal deviceName As String) As Integer
        'Create the root device
        Dim dv As DeviceClass = hs.GetDeviceByRef(CreateBasicDevice(deviceName))
        Dim devRef As Integer = dv.Ref(hs)
        dv.Device_Type_String(hs) = Name & " Advanced"
        hs.SaveEventsDevices()

        Dim vspair As New VSVGPairs.VSPair(ePairStatusControl.Both)
        vspair.PairType = VSVGPairs.VSVGPairType.SingleValue
        vspair.Value = 0
        vspair.Status = "Disconnected "
        vspair.IncludeValues = True
        hs.DeviceVSP_AddPair(devRef, vspair)

        Dim vgpair As New VSVGPairs.VGPair
        vgpair.PairType = VSVGPairs.VSVGPairType.SingleValue
        vgpair.Set_Value = 0
        vgpair.Graphic = "images/homeseer/status/off.gif"
        hs.DeviceVGP_AddPair(devRef, vgpair)

        vspair = New VSVGPairs.VSPair(ePairStatusControl.Both)
        vspair.PairType = VSVGPairs.VSVGPairType.SingleValue
        vspair.Value = 1
        vspair.Status = "Connected "
        vspair.IncludeValues = True
        hs.DeviceVSP_AddPair(devRef, vspair)

        vgpair = New VSVGPairs.VGPair
        vgpair.PairType = VSVGPairs.VSVGPairType.SingleValue
        vgpair.Set_Value = 1
        vgpair.Graphic = "images/homeseer/status/on.gif"
        hs.DeviceVGP_AddPair(devRef, vgpair)

        Return devRef
    End Function

    ''' <summary>
    ''' Three value bands: 0 as an Off button, 1 to 9 as a slider whose status is the Value prefix
    ''' plus the number, and 10 as an On button, each with its own graphic.
    ''' </summary>
    Private Function CreateAdvancedDeviceB(ByVal deviceName As String) As Integer
        'used for humsensorstat
        'Create the root device
        Dim dv As DeviceClass = hs.GetDeviceByRef(CreateBasicDevice(deviceName))
        Dim devRef As Integer = dv.Ref(hs)
        dv.Device_Type_String(hs) = Name & " Advanced"
        hs.SaveEventsDevices()

        Dim vspair As New VSVGPairs.VSPair(ePairStatusControl.Both)
        vspair.PairType = VSVGPairs.VSVGPairType.SingleValue
        vspair.Value = 0
        vspair.Status = "Value " & vspair.Value
        vspair.ControlUse = ePairControlUse._Off
        vspair.Render = Enums.CAPIControlType.Button
        vspair.IncludeValues = True
        hs.DeviceVSP_AddPair(devRef, vspair)

        Dim vgpair As New VSVGPairs.VGPair
        vgpair.PairType = VSVGPairs.VSVGPairType.SingleValue
        vgpair.Set_Value = 0
        vgpair.Graphic = "images/checkbox_disabled_on.png"
        hs.DeviceVGP_AddPair(devRef, vgpair)
        vspair = New VSVGPairs.VSPair(ePairStatusControl.Both)
        vspair.PairType = VSVGPairs.VSVGPairType.Range
        vspair.RangeStart = 1
        vspair.RangeEnd = 9
        vspair.RangeStatusPrefix = "Value "
        vspair.ControlUse = ePairControlUse._Dim
        vspair.Render = Enums.CAPIControlType.ValuesRangeSlider
        vspair.IncludeValues = True
        hs.DeviceVSP_AddPair(devRef, vspair)

        vgpair = New VSVGPairs.VGPair
        vgpair.PairType = VSVGPairs.VSVGPairType.Range
        vgpair.RangeStart = 1
        vgpair.RangeEnd = 9
        vgpair.Graphic = "images/checkbox_on.png"
        hs.DeviceVGP_AddPair(devRef, vgpair)
        vspair = New VSVGPairs.VSPair(ePairStatusControl.Both)
        vspair.PairType = VSVGPairs.VSVGPairType.SingleValue
        vspair.Value = 10
        vspair.Status = "Value " & vspair.Value
        vspair.ControlUse = ePairControlUse._On
        vspair.Render = Enums.CAPIControlType.Button
        vspair.IncludeValues = True
        hs.DeviceVSP_AddPair(devRef, vspair)

        vgpair = New VSVGPairs.VGPair
        vgpair.PairType = VSVGPairs.VSVGPairType.SingleValue
        vgpair.Set_Value = 10
        vgpair.Graphic = "images/checkbox_hvr.png"
        hs.DeviceVGP_AddPair(devRef, vgpair)

        Return devRef
    End Function

    ''' <summary>
    ''' Three value bands: 0 as an Off button, 22 to 255 as a slider labelled with the Value prefix,
    ''' and 255 as an On button; CreateChildDeviceC wraps it for ManSpeed.
    ''' </summary>
    Private Function CreateAdvancedDeviceC(ByVal deviceName As String) As Integer
        'used and displayed as manspeed
        'Create the root device
        Dim dv As DeviceClass = hs.GetDeviceByRef(CreateBasicDevice(deviceName))
        Dim devRef As Integer = dv.Ref(hs)
        dv.Device_Type_String(hs) = Name & " Advanced"
        hs.SaveEventsDevices()

        Dim vspair As New VSVGPairs.VSPair(ePairStatusControl.Both)
        vspair.PairType = VSVGPairs.VSVGPairType.SingleValue
        vspair.Value = 0
        vspair.Status = "Value " & vspair.Value
        vspair.ControlUse = ePairControlUse._Off
        vspair.Render = Enums.CAPIControlType.Button
        vspair.IncludeValues = True
        hs.DeviceVSP_AddPair(devRef, vspair)

        Dim vgpair As New VSVGPairs.VGPair
        vgpair.PairType = VSVGPairs.VSVGPairType.SingleValue
        vgpair.Set_Value = 0
        vgpair.Graphic = "images/checkbox_disabled_on.png"


        hs.DeviceVGP_AddPair(devRef, vgpair)
        vspair = New VSVGPairs.VSPair(ePairStatusControl.Both)
        vspair.PairType = VSVGPairs.VSVGPairType.Range
        vspair.RangeStart = 22
        vspair.RangeEnd = 255
        vspair.RangeStatusPrefix = "Value "
        vspair.ControlUse = ePairControlUse._Dim
        vspair.Render = Enums.CAPIControlType.ValuesRangeSlider
        vspair.IncludeValues = True
        hs.DeviceVSP_AddPair(devRef, vspair)

        vgpair = New VSVGPairs.VGPair
        vgpair.PairType = VSVGPairs.VSVGPairType.Range
        vgpair.RangeStart = 22
        vgpair.RangeEnd = 255
        vgpair.Graphic = "images/checkbox_on.png"
        hs.DeviceVGP_AddPair(devRef, vgpair)
        vspair = New VSVGPairs.VSPair(ePairStatusControl.Both)
        vspair.PairType = VSVGPairs.VSVGPairType.SingleValue
        vspair.Value = 255
        vspair.Status = "Value " & vspair.Value
        vspair.ControlUse = ePairControlUse._On
        vspair.Render = Enums.CAPIControlType.Button
        vspair.IncludeValues = True
        hs.DeviceVSP_AddPair(devRef, vspair)

        vgpair = New VSVGPairs.VGPair
        vgpair.PairType = VSVGPairs.VSVGPairType.SingleValue
        vgpair.Set_Value = 255
        vgpair.Graphic = "images/checkbox_hvr.png"
        hs.DeviceVGP_AddPair(devRef, vgpair)

        Return devRef
    End Function

    ''' <summary>
    ''' Root device: type Name &amp; " Root", relationship Parent_Root, and status-only values 0
    ''' Disconnected and 1 Connected, which UpdateRandomValue sets from currentfan.Connected on
    ''' every tick.
    ''' </summary>
    Private Function CreateRootDevice(ByVal deviceName As String) As Integer
        'Create the root device
        Dim dv As DeviceClass = hs.GetDeviceByRef(CreateBasicDevice(deviceName))
        Dim devRef As Integer = dv.Ref(hs)
        dv.Device_Type_String(hs) = Name & " Root"
        dv.Relationship(hs) = Enums.eRelationship.Parent_Root

        Dim vspair As New VSVGPairs.VSPair(ePairStatusControl.Both)
        vspair.PairType = VSVGPairs.VSVGPairType.SingleValue
        vspair.Value = 0
        vspair.Status = "Disconnected"
        vspair.IncludeValues = True
        hs.DeviceVSP_AddPair(devRef, vspair)

        Dim vgpair As New VSVGPairs.VGPair
        vgpair.PairType = VSVGPairs.VSVGPairType.SingleValue
        vgpair.Set_Value = 0
        vgpair.Graphic = "images/homeseer/status/Off.gif"
        hs.DeviceVGP_AddPair(devRef, vgpair)

        vspair = New VSVGPairs.VSPair(ePairStatusControl.Both)
        vspair.PairType = VSVGPairs.VSVGPairType.SingleValue
        vspair.Value = 1
        vspair.Status = "Connected"
        vspair.IncludeValues = True
        hs.DeviceVSP_AddPair(devRef, vspair)

        vgpair = New VSVGPairs.VGPair
        vgpair.PairType = VSVGPairs.VSVGPairType.SingleValue
        vgpair.Set_Value = 1
        vgpair.Graphic = "images/homeseer/status/On.gif"
        hs.DeviceVGP_AddPair(devRef, vgpair)

        hs.SaveEventsDevices()

        Return dv.Ref(hs)
    End Function

    ''' <summary>
    ''' Values 1 Low, 2 Medium, 3 Full and 4 Manual, all rendered as buttons, the same values
    ''' SetIOMulti's Speed branch handles. No pair is defined for 0.
    ''' </summary>
    Private Function CreateAdvancedDeviceD(ByVal deviceName As String) As Integer
        'Create the root device
        Dim dv As DeviceClass = hs.GetDeviceByRef(CreateBasicDevice(deviceName))
        Dim devRef As Integer = dv.Ref(hs)
        dv.Device_Type_String(hs) = Name & " Advanced"
        hs.SaveEventsDevices()

        Dim vspair As New VSVGPairs.VSPair(ePairStatusControl.Both)
        vspair.PairType = VSVGPairs.VSVGPairType.SingleValue
        vspair.Value = 1
        vspair.Status = "Low "
        vspair.ControlUse = ePairControlUse.Not_Specified
        vspair.Render = Enums.CAPIControlType.Button
        vspair.IncludeValues = True
        hs.DeviceVSP_AddPair(devRef, vspair)

        Dim vgpair As New VSVGPairs.VGPair
        vgpair.PairType = VSVGPairs.VSVGPairType.SingleValue
        vgpair.Set_Value = 1
        vgpair.Graphic = "images/HomeSeer/status/fan1.png"
        hs.DeviceVGP_AddPair(devRef, vgpair)

        vspair = New VSVGPairs.VSPair(ePairStatusControl.Both)
        vspair.PairType = VSVGPairs.VSVGPairType.SingleValue
        vspair.Value = 2
        vspair.Status = "Medium "
        vspair.ControlUse = ePairControlUse._On
        vspair.Render = Enums.CAPIControlType.Button
        vspair.IncludeValues = True
        hs.DeviceVSP_AddPair(devRef, vspair)

        vgpair = New VSVGPairs.VGPair
        vgpair.PairType = VSVGPairs.VSVGPairType.SingleValue
        vgpair.Set_Value = 2
        vgpair.Graphic = "images/HomeSeer/status/fan2.png"
        hs.DeviceVGP_AddPair(devRef, vgpair)

        vspair = New VSVGPairs.VSPair(ePairStatusControl.Both)
        vspair.PairType = VSVGPairs.VSVGPairType.SingleValue
        vspair.Value = 3
        vspair.Status = "Full "
        vspair.ControlUse = ePairControlUse._On
        vspair.Render = Enums.CAPIControlType.Button
        vspair.IncludeValues = True
        hs.DeviceVSP_AddPair(devRef, vspair)

        vgpair = New VSVGPairs.VGPair
        vgpair.PairType = VSVGPairs.VSVGPairType.SingleValue
        vgpair.Set_Value = 3
        vgpair.Graphic = "images/HomeSeer/status/fan3.png"
        hs.DeviceVGP_AddPair(devRef, vgpair)

        vspair = New VSVGPairs.VSPair(ePairStatusControl.Both)
        vspair.PairType = VSVGPairs.VSVGPairType.SingleValue
        vspair.Value = 4
        vspair.Status = "Manual "
        vspair.ControlUse = ePairControlUse._On
        vspair.Render = Enums.CAPIControlType.Button
        vspair.IncludeValues = True
        hs.DeviceVSP_AddPair(devRef, vspair)

        vgpair = New VSVGPairs.VGPair
        vgpair.PairType = VSVGPairs.VSVGPairType.SingleValue
        vgpair.Set_Value = 4
        vgpair.Graphic = "images/HomeSeer/status/fan4.png"
        hs.DeviceVGP_AddPair(devRef, vgpair)

        Return devRef
    End Function

    ''' <summary>
    ''' Values 0 Ventilate, 1 Regenerate and 2 Supply as buttons, the values SetIOMulti accepts for
    ''' EcoMode.
    ''' </summary>
    Private Function CreateAdvancedDeviceE(ByVal deviceName As String) As Integer
        'Create the root device
        Dim dv As DeviceClass = hs.GetDeviceByRef(CreateBasicDevice(deviceName))
        Dim devRef As Integer = dv.Ref(hs)
        dv.Device_Type_String(hs) = Name & " Advanced"
        hs.SaveEventsDevices()

        Dim vspair As New VSVGPairs.VSPair(ePairStatusControl.Both)
        vspair.PairType = VSVGPairs.VSVGPairType.SingleValue
        vspair.Value = 0
        vspair.Status = "Ventilate"
        vspair.ControlUse = ePairControlUse.Not_Specified
        vspair.Render = Enums.CAPIControlType.Button
        vspair.IncludeValues = True
        hs.DeviceVSP_AddPair(devRef, vspair)

        Dim vgpair As New VSVGPairs.VGPair
        vgpair.PairType = VSVGPairs.VSVGPairType.SingleValue
        vgpair.Set_Value = 0
        vgpair.Graphic = "images/HomeSeer/status/ventilate.png"
        hs.DeviceVGP_AddPair(devRef, vgpair)

        vspair = New VSVGPairs.VSPair(ePairStatusControl.Both)
        vspair.PairType = VSVGPairs.VSVGPairType.SingleValue
        vspair.Value = 1
        vspair.Status = "Regenerate"
        vspair.ControlUse = ePairControlUse._On
        vspair.Render = Enums.CAPIControlType.Button
        vspair.IncludeValues = True
        hs.DeviceVSP_AddPair(devRef, vspair)

        vgpair = New VSVGPairs.VGPair
        vgpair.PairType = VSVGPairs.VSVGPairType.SingleValue
        vgpair.Set_Value = 1
        vgpair.Graphic = "images/homeseer/status/regen.png"
        hs.DeviceVGP_AddPair(devRef, vgpair)

        vspair = New VSVGPairs.VSPair(ePairStatusControl.Both)
        vspair.PairType = VSVGPairs.VSVGPairType.SingleValue
        vspair.Value = 2
        vspair.Status = "Supply"
        vspair.ControlUse = ePairControlUse._On
        vspair.Render = Enums.CAPIControlType.Button
        vspair.IncludeValues = True
        hs.DeviceVSP_AddPair(devRef, vspair)

        vgpair = New VSVGPairs.VGPair
        vgpair.PairType = VSVGPairs.VSVGPairType.SingleValue
        vgpair.Set_Value = 2
        vgpair.Graphic = "images/HomeSeer/status/supply.png"
        hs.DeviceVGP_AddPair(devRef, vgpair)

        Return devRef
    End Function

    ''' <summary>
    ''' Values 0 Normal, 1 Night and 2 Party as buttons, the values SetIOMulti's Mode branch
    ''' handles.
    ''' </summary>
    Private Function CreateAdvancedDeviceF(ByVal deviceName As String) As Integer
        'Create the root device
        Dim dv As DeviceClass = hs.GetDeviceByRef(CreateBasicDevice(deviceName))
        Dim devRef As Integer = dv.Ref(hs)
        dv.Device_Type_String(hs) = Name & " Advanced"
        hs.SaveEventsDevices()

        Dim vspair As New VSVGPairs.VSPair(ePairStatusControl.Both)
        vspair.PairType = VSVGPairs.VSVGPairType.SingleValue
        vspair.Value = 0
        vspair.Status = "Normal"
        vspair.ControlUse = ePairControlUse.Not_Specified
        vspair.Render = Enums.CAPIControlType.Button
        vspair.IncludeValues = True
        hs.DeviceVSP_AddPair(devRef, vspair)

        Dim vgpair As New VSVGPairs.VGPair
        vgpair.PairType = VSVGPairs.VSVGPairType.SingleValue
        vgpair.Set_Value = 0
        vgpair.Graphic = "images/homeseer/status/yellow.png"
        hs.DeviceVGP_AddPair(devRef, vgpair)

        vspair.PairType = VSVGPairs.VSVGPairType.SingleValue
        vspair.Value = 1
        vspair.Status = "Night"
        vspair.ControlUse = ePairControlUse.Not_Specified
        vspair.Render = Enums.CAPIControlType.Button
        vspair.IncludeValues = True
        hs.DeviceVSP_AddPair(devRef, vspair)

        vgpair.PairType = VSVGPairs.VSVGPairType.SingleValue
        vgpair.Set_Value = 1
        vgpair.Graphic = "images/homeseer/status/nighttime.png"
        hs.DeviceVGP_AddPair(devRef, vgpair)

        vspair = New VSVGPairs.VSPair(ePairStatusControl.Both)
        vspair.PairType = VSVGPairs.VSVGPairType.SingleValue
        vspair.Value = 2
        vspair.Status = "Party"
        vspair.ControlUse = ePairControlUse._On
        vspair.Render = Enums.CAPIControlType.Button
        vspair.IncludeValues = True
        hs.DeviceVSP_AddPair(devRef, vspair)

        vgpair = New VSVGPairs.VGPair
        vgpair.PairType = VSVGPairs.VSVGPairType.SingleValue
        vgpair.Set_Value = 2
        vgpair.Graphic = "images/HomeSeer/status/fan-state-on.png"
        hs.DeviceVGP_AddPair(devRef, vgpair)

        Return devRef
    End Function

    ''' <summary>
    ''' Status-only values 0 Off and 1 On with their own graphics; no control is defined, and
    ''' SetIOMulti ignores AlarmStat.
    ''' </summary>
    Private Function CreateAdvancedDeviceG(ByVal deviceName As String) As Integer
        'Create the root device
        Dim dv As DeviceClass = hs.GetDeviceByRef(CreateBasicDevice(deviceName))
        Dim devRef As Integer = dv.Ref(hs)
        dv.Device_Type_String(hs) = Name & " Advanced"
        hs.SaveEventsDevices()

        Dim vspair As New VSVGPairs.VSPair(ePairStatusControl.Both)
        vspair.PairType = VSVGPairs.VSVGPairType.SingleValue
        vspair.Value = 0
        vspair.Status = "Off "
        vspair.IncludeValues = True
        hs.DeviceVSP_AddPair(devRef, vspair)

        Dim vgpair As New VSVGPairs.VGPair
        vgpair.PairType = VSVGPairs.VSVGPairType.SingleValue
        vgpair.Set_Value = 0
        vgpair.Graphic = "images/homeseer/status/alarmtest.png"
        hs.DeviceVGP_AddPair(devRef, vgpair)

        vspair = New VSVGPairs.VSPair(ePairStatusControl.Both)
        vspair.PairType = VSVGPairs.VSVGPairType.SingleValue
        vspair.Value = 1
        vspair.Status = "On "
        vspair.IncludeValues = True
        hs.DeviceVSP_AddPair(devRef, vspair)

        vgpair = New VSVGPairs.VGPair
        vgpair.PairType = VSVGPairs.VSVGPairType.SingleValue
        vgpair.Set_Value = 1
        vgpair.Graphic = "images/homeseer/status/alarmmalfunction.png"
        hs.DeviceVGP_AddPair(devRef, vgpair)

        Return devRef
    End Function

    ''' <summary>
    ''' Status-only range 39 to 90 with the Value prefix and no control; CheckAndCreateDevices uses
    ''' it for Humidity and FilterEOLMessage.
    ''' </summary>
    Private Function CreateAdvancedDeviceH(ByVal deviceName As String) As Integer
        'Create the root device
        Dim dv As DeviceClass = hs.GetDeviceByRef(CreateBasicDevice(deviceName))
        Dim devRef As Integer = dv.Ref(hs)

        Dim vspair As New VSVGPairs.VSPair(ePairStatusControl.Both)
        dv.Device_Type_String(hs) = Name & " Advanced"
        hs.SaveEventsDevices()

        vspair = New VSVGPairs.VSPair(ePairStatusControl.Both)
        vspair.PairType = VSVGPairs.VSVGPairType.Range
        vspair.RangeStart = 39
        vspair.RangeEnd = 90
        vspair.RangeStatusPrefix = "Value "
        vspair.IncludeValues = True
        hs.DeviceVSP_AddPair(devRef, vspair)

        Dim vgpair As New VSVGPairs.VGPair
        vgpair = New VSVGPairs.VGPair
        vgpair.RangeStart = 39
        vgpair.RangeEnd = 90
        vgpair.Graphic = "images/checkbox_on.png"
        hs.DeviceVGP_AddPair(devRef, vgpair)


        Return devRef
    End Function

    ''' <summary>
    ''' Slider 40 to 80; CheckAndCreateDevices uses it for HumTresh, whose chosen value SetIOMulti
    ''' sends as a single byte.
    ''' </summary>
    Private Function CreateAdvancedDeviceJ(ByVal deviceName As String) As Integer
        'Create the root device
        Dim dv As DeviceClass = hs.GetDeviceByRef(CreateBasicDevice(deviceName))
        Dim devRef As Integer = dv.Ref(hs)

        Dim vspair As New VSVGPairs.VSPair(ePairStatusControl.Both)
        dv.Device_Type_String(hs) = Name & " Advanced"
        hs.SaveEventsDevices()

        vspair = New VSVGPairs.VSPair(ePairStatusControl.Both)
        vspair.PairType = VSVGPairs.VSVGPairType.Range
        vspair.RangeStart = 40
        vspair.RangeEnd = 80
        vspair.RangeStatusPrefix = "Value "

        vspair.ControlUse = ePairControlUse._Dim
        vspair.Render = Enums.CAPIControlType.ValuesRangeSlider
        vspair.IncludeValues = True
        hs.DeviceVSP_AddPair(devRef, vspair)

        Dim vgpair As New VSVGPairs.VGPair
        vgpair = New VSVGPairs.VGPair
        vgpair.PairType = VSVGPairs.VSVGPairType.Range
        vgpair.RangeStart = 40
        vgpair.RangeEnd = 80
        vgpair.Graphic = "images/checkbox_on.png"
        hs.DeviceVGP_AddPair(devRef, vgpair)


        Return devRef
    End Function

    ''' <summary>
    ''' Slider 0 to 86,400 (3600 * 24); CheckAndCreateDevices uses it for PNTimerCountdown and the
    ''' three Current timers.
    ''' </summary>
    Private Function CreateAdvancedDeviceK(ByVal deviceName As String) As Integer
        'Create the root device
        Dim dv As DeviceClass = hs.GetDeviceByRef(CreateBasicDevice(deviceName))
        Dim devRef As Integer = dv.Ref(hs)

        Dim vspair As New VSVGPairs.VSPair(ePairStatusControl.Both)
        dv.Device_Type_String(hs) = Name & " Advanced"
        hs.SaveEventsDevices()

        vspair = New VSVGPairs.VSPair(ePairStatusControl.Both)
        vspair.PairType = VSVGPairs.VSVGPairType.Range
        vspair.RangeStart = 0
        vspair.RangeEnd = 3600 * 24
        vspair.RangeStatusPrefix = "Value "
        vspair.ControlUse = ePairControlUse._Dim
        vspair.Render = Enums.CAPIControlType.ValuesRangeSlider
        vspair.IncludeValues = True
        hs.DeviceVSP_AddPair(devRef, vspair)

        Dim vgpair As New VSVGPairs.VGPair
        vgpair = New VSVGPairs.VGPair
        vgpair.PairType = VSVGPairs.VSVGPairType.Range
        vgpair.RangeStart = 0
        vgpair.RangeEnd = 3600 * 24
        vgpair.Graphic = "images/checkbox_on.png"
        hs.DeviceVGP_AddPair(devRef, vgpair)


        Return devRef
    End Function

    ''' <summary>
    ''' Slider 5 to 100 with the Value prefix.
    ''' </summary>
    Private Function CreateAdvancedDeviceL(ByVal deviceName As String) As Integer
        'Create the root device
        Dim dv As DeviceClass = hs.GetDeviceByRef(CreateBasicDevice(deviceName))
        Dim devRef As Integer = dv.Ref(hs)

        Dim vspair As New VSVGPairs.VSPair(ePairStatusControl.Both)
        dv.Device_Type_String(hs) = Name & " Advanced"
        hs.SaveEventsDevices()

        vspair = New VSVGPairs.VSPair(ePairStatusControl.Both)
        vspair.PairType = VSVGPairs.VSVGPairType.Range
        vspair.RangeStart = 5
        vspair.RangeEnd = 100
        vspair.RangeStatusPrefix = "Value "
        vspair.ControlUse = ePairControlUse._Dim
        vspair.Render = Enums.CAPIControlType.ValuesRangeSlider
        vspair.IncludeValues = True
        hs.DeviceVSP_AddPair(devRef, vspair)

        Dim vgpair As New VSVGPairs.VGPair
        vgpair = New VSVGPairs.VGPair
        vgpair.PairType = VSVGPairs.VSVGPairType.Range
        vgpair.RangeStart = 5
        vgpair.RangeEnd = 100
        vgpair.Graphic = "images/checkbox_on.png"
        hs.DeviceVGP_AddPair(devRef, vgpair)


        Return devRef
    End Function

    ''' <summary>
    ''' Slider 0 to 100; CheckAndCreateDevices uses it for 10v SensorActTresh and 10vSensorCurrStat.
    ''' </summary>
    Private Function CreateAdvancedDeviceM(ByVal deviceName As String) As Integer
        'Create the root device
        Dim dv As DeviceClass = hs.GetDeviceByRef(CreateBasicDevice(deviceName))
        Dim devRef As Integer = dv.Ref(hs)

        Dim vspair As New VSVGPairs.VSPair(ePairStatusControl.Both)
        dv.Device_Type_String(hs) = Name & " Advanced"
        hs.SaveEventsDevices()

        vspair = New VSVGPairs.VSPair(ePairStatusControl.Both)
        vspair.PairType = VSVGPairs.VSVGPairType.Range
        vspair.RangeStart = 0
        vspair.RangeEnd = 100
        vspair.RangeStatusPrefix = "Value "
        vspair.ControlUse = ePairControlUse._Dim
        vspair.Render = Enums.CAPIControlType.ValuesRangeSlider
        vspair.IncludeValues = True
        hs.DeviceVSP_AddPair(devRef, vspair)

        Dim vgpair As New VSVGPairs.VGPair
        vgpair = New VSVGPairs.VGPair
        vgpair.PairType = VSVGPairs.VSVGPairType.Range
        vgpair.RangeStart = 0
        vgpair.RangeEnd = 100
        vgpair.Graphic = "images/checkbox_on.png"
        hs.DeviceVGP_AddPair(devRef, vgpair)


        Return devRef
    End Function

    ''' <summary>
    ''' Each CreateChildDevice variant builds a device with the matching layout, then replaces its
    ''' type text with Name &amp; " Child" and sets relationship Child. The Child suffix is what
    ''' UpdateRandomValue's child filter looks for, and it sends the device to Case Else in
    ''' ConfigDevice.
    ''' </summary>
    Private Function CreateChildDevice(ByVal deviceName As String) As Integer
        'Create a child device
        Dim dv As DeviceClass = hs.GetDeviceByRef(CreateAdvancedDevice(deviceName))
        dv.Device_Type_String(hs) = Name & " Child"
        dv.Relationship(hs) = Enums.eRelationship.Child
        hs.SaveEventsDevices()
        Return dv.Ref(hs)
    End Function

    ''' <summary>
    ''' Uses the P layout; CheckAndCreateDevices calls it for HumSensor.
    ''' </summary>
    Private Function CreateChildDeviceP(ByVal deviceName As String) As Integer
        'Create a child device
        Dim dv As DeviceClass = hs.GetDeviceByRef(CreateAdvancedDeviceP(deviceName))
        dv.Device_Type_String(hs) = Name & " Child"
        dv.Relationship(hs) = Enums.eRelationship.Child
        hs.SaveEventsDevices()
        Return dv.Ref(hs)
    End Function

    ''' <summary>
    ''' Uses the O layout; CheckAndCreateDevices calls it for Power.
    ''' </summary>
    Private Function CreateChildDeviceO(ByVal deviceName As String) As Integer
        'Create a child device
        Dim dv As DeviceClass = hs.GetDeviceByRef(CreateAdvancedDeviceO(deviceName))
        dv.Device_Type_String(hs) = Name & " Child"
        dv.Relationship(hs) = Enums.eRelationship.Child
        hs.SaveEventsDevices()
        Return dv.Ref(hs)
    End Function


    ''' <summary>
    ''' Status-only values 0 Off, 1 Medium and 2 Full with fan-state graphics; CreateChildDeviceI
    ''' wraps it for BoostMode.
    ''' </summary>
    Private Function CreateAdvancedDeviceI(ByVal deviceName As String) As Integer
        'Create the root device
        Dim dv As DeviceClass = hs.GetDeviceByRef(CreateBasicDevice(deviceName))
        Dim devRef As Integer = dv.Ref(hs)

        dv.Device_Type_String(hs) = Name & " Advanced"
        hs.SaveEventsDevices()

        Dim vspair As New VSVGPairs.VSPair(ePairStatusControl.Both)
        vspair.PairType = VSVGPairs.VSVGPairType.SingleValue
        vspair.Value = 0
        vspair.Status = "Off"
        vspair.IncludeValues = True

        hs.DeviceVSP_AddPair(devRef, vspair)

        Dim vgpair As New VSVGPairs.VGPair
        vgpair.PairType = VSVGPairs.VSVGPairType.SingleValue
        vgpair.Set_Value = 0
        vgpair.Graphic = "images/homeseer/status/fan-state-off.png"
        hs.DeviceVGP_AddPair(devRef, vgpair)

        vspair.PairType = VSVGPairs.VSVGPairType.SingleValue
        vspair.Value = 1
        vspair.Status = "Medium"
        vspair.IncludeValues = True

        hs.DeviceVSP_AddPair(devRef, vspair)


        vgpair.PairType = VSVGPairs.VSVGPairType.SingleValue
        vgpair.Set_Value = 1
        vgpair.Graphic = "images/HomeSeer/status/fan-state-auto.png"
        hs.DeviceVGP_AddPair(devRef, vgpair)

        vspair = New VSVGPairs.VSPair(ePairStatusControl.Both)
        vspair.PairType = VSVGPairs.VSVGPairType.SingleValue
        vspair.Value = 2
        vspair.Status = "Full"
        vspair.IncludeValues = True
        hs.DeviceVSP_AddPair(devRef, vspair)


        vgpair = New VSVGPairs.VGPair
        vgpair.PairType = VSVGPairs.VSVGPairType.SingleValue
        vgpair.Set_Value = 2
        vgpair.Graphic = "images/homeseer/status/fan-state-on.png"
        hs.DeviceVGP_AddPair(devRef, vgpair)

        Return devRef
    End Function

    Private Function CreateChildDeviceB(ByVal deviceName As String) As Integer
        'Create a child device
        Dim dv As DeviceClass = hs.GetDeviceByRef(CreateAdvancedDeviceB(deviceName))
        dv.Device_Type_String(hs) = Name & " Child"
        dv.Relationship(hs) = Enums.eRelationship.Child
        hs.SaveEventsDevices()
        Return dv.Ref(hs)
    End Function

    ''' <summary>
    ''' Uses the C layout; CheckAndCreateDevices calls it for ManSpeed.
    ''' </summary>
    Private Function CreateChildDeviceC(ByVal deviceName As String) As Integer
        'Create a child device
        Dim dv As DeviceClass = hs.GetDeviceByRef(CreateAdvancedDeviceC(deviceName))
        dv.Device_Type_String(hs) = Name & " Child"
        dv.Relationship(hs) = Enums.eRelationship.Child
        hs.SaveEventsDevices()
        Return dv.Ref(hs)
    End Function

    ''' <summary>
    ''' Uses the D layout; CheckAndCreateDevices calls it for Speed.
    ''' </summary>
    Private Function CreateChildDeviceD(ByVal deviceName As String) As Integer
        'Create a child device
        Dim dv As DeviceClass = hs.GetDeviceByRef(CreateAdvancedDeviceD(deviceName))
        dv.Device_Type_String(hs) = Name & " Child"
        dv.Relationship(hs) = Enums.eRelationship.Child
        hs.SaveEventsDevices()
        Return dv.Ref(hs)
    End Function

    ''' <summary>
    ''' Uses the E layout; CheckAndCreateDevices calls it for EcoMode.
    ''' </summary>
    Private Function CreateChildDeviceE(ByVal deviceName As String) As Integer
        'Create a child device
        Dim dv As DeviceClass = hs.GetDeviceByRef(CreateAdvancedDeviceE(deviceName))
        dv.Device_Type_String(hs) = Name & " Child"
        dv.Relationship(hs) = Enums.eRelationship.Child
        hs.SaveEventsDevices()
        Return dv.Ref(hs)
    End Function

    ''' <summary>
    ''' Uses the F layout; CheckAndCreateDevices calls it for Mode.
    ''' </summary>
    Private Function CreateChildDeviceF(ByVal deviceName As String) As Integer
        'Create a child device
        Dim dv As DeviceClass = hs.GetDeviceByRef(CreateAdvancedDeviceF(deviceName))
        dv.Device_Type_String(hs) = Name & " Child"
        dv.Relationship(hs) = Enums.eRelationship.Child
        hs.SaveEventsDevices()
        Return dv.Ref(hs)
    End Function

    ''' <summary>
    ''' Uses the G layout; CheckAndCreateDevices calls it for AlarmStat.
    ''' </summary>
    Private Function CreateChildDeviceG(ByVal deviceName As String) As Integer
        'Create a child device
        Dim dv As DeviceClass = hs.GetDeviceByRef(CreateAdvancedDeviceG(deviceName))
        dv.Device_Type_String(hs) = Name & " Child"
        dv.Relationship(hs) = Enums.eRelationship.Child
        hs.SaveEventsDevices()
        Return dv.Ref(hs)
    End Function

    ''' <summary>
    ''' Uses the H layout; CheckAndCreateDevices calls it for Humidity and FilterEOLMessage.
    ''' </summary>
    Private Function CreateChildDeviceH(ByVal deviceName As String) As Integer
        'Create a child device
        Dim dv As DeviceClass = hs.GetDeviceByRef(CreateAdvancedDeviceH(deviceName))
        dv.Device_Type_String(hs) = Name & " Child"
        dv.Relationship(hs) = Enums.eRelationship.Child
        hs.SaveEventsDevices()
        Return dv.Ref(hs)
    End Function

    Private Function CreateChildDeviceI(ByVal deviceName As String) As Integer
        'Create a child device
        Dim dv As DeviceClass = hs.GetDeviceByRef(CreateAdvancedDeviceI(deviceName))
        dv.Device_Type_String(hs) = Name & " Child"
        dv.Relationship(hs) = Enums.eRelationship.Child
        hs.SaveEventsDevices()
        Return dv.Ref(hs)
    End Function

    ''' <summary>
    ''' Uses the J layout; CheckAndCreateDevices calls it for HumTresh.
    ''' </summary>
    Private Function CreateChildDeviceJ(ByVal deviceName As String) As Integer
        'Create a child device
        Dim dv As DeviceClass = hs.GetDeviceByRef(CreateAdvancedDeviceJ(deviceName))
        dv.Device_Type_String(hs) = Name & " Child"
        dv.Relationship(hs) = Enums.eRelationship.Child
        hs.SaveEventsDevices()
        Return dv.Ref(hs)
    End Function

    ''' <summary>
    ''' Uses the K layout; CheckAndCreateDevices calls it for the four timer children.
    ''' </summary>
    Private Function CreateChildDeviceK(ByVal deviceName As String) As Integer
        'Create a child device
        Dim dv As DeviceClass = hs.GetDeviceByRef(CreateAdvancedDeviceK(deviceName))
        dv.Device_Type_String(hs) = Name & " Child"
        dv.Relationship(hs) = Enums.eRelationship.Child
        hs.SaveEventsDevices()
        Return dv.Ref(hs)
    End Function

    Private Function CreateChildDeviceL(ByVal deviceName As String) As Integer
        'Create a child device
        Dim dv As DeviceClass = hs.GetDeviceByRef(CreateAdvancedDeviceL(deviceName))
        dv.Device_Type_String(hs) = Name & " Child"
        dv.Relationship(hs) = Enums.eRelationship.Child
        hs.SaveEventsDevices()
        Return dv.Ref(hs)
    End Function

    ''' <summary>
    ''' Uses the M layout; CheckAndCreateDevices calls it for 10v SensorActTresh and
    ''' 10vSensorCurrStat.
    ''' </summary>
    Private Function CreateChildDeviceM(ByVal deviceName As String) As Integer
        'Create a child device
        Dim dv As DeviceClass = hs.GetDeviceByRef(CreateAdvancedDeviceM(deviceName))
        dv.Device_Type_String(hs) = Name & " Child"
        dv.Relationship(hs) = Enums.eRelationship.Child
        hs.SaveEventsDevices()
        Return dv.Ref(hs)
    End Function

#End Region

#End Region


End Class

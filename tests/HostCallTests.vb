Imports System.Diagnostics

''' <summary>
''' One test for each thing the host does with the plug-in, through the plug-in's own code as the
''' host reaches it.
''' </summary>
Public Class HostCallTests

    Private Shared Function RunPlugin(ByVal folder As String) As Process
        Dim start As New ProcessStartInfo("mono", """" & IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "HSPI_ECOFan.exe") & """ server=127.0.0.1")
        start.WorkingDirectory = folder
        start.UseShellExecute = False
        start.RedirectStandardOutput = True
        Return Process.Start(start)
    End Function

    <Fact>
    Public Sub Start_ConnectsIsInitialisedAndShutsDownOrGivesUpWhenRefused()
        Dim listening As New HomeSeer.Host With {.Folder = Host.Folder}
        listening.Listen("127.0.0.1", 10400)
        Dim plugin As Process = RunPlugin(Host.Folder)
        Try
            ' Waits up to 30 s for the host to see initialisation. The name and config page are
            ' then checked through what the listening host recorded.
            Assert.True(listening.Initialised.WaitOne(30000), "the plug-in was not initialised")
            Assert.Equal(IFACE_NAME, listening.PluginName)
            Assert.Contains("ECOFanConfig (ECOFan)", listening.Pages)
            ' Shutdown is sent through the host's own connection to the process. The process must
            ' then exit within 20 s. ReadToEnd runs only after that exit, so the whole output is
            ' there to search.
            listening.Plugin.ShutdownIO()
            Assert.True(plugin.WaitForExit(20000))
            Assert.Contains("Shutting down plugin", plugin.StandardOutput.ReadToEnd())
        Finally
            ' The listener is stopped and a stuck process is killed even on failure, so neither
            ' the port nor the process outlives this part of the test.
            listening.StopListening()
            If Not plugin.HasExited Then plugin.Kill()
        End Try

        ' Nothing listens any more, so a fresh run must report its first failed connection attempt
        ' and exit by itself within 20 s.
        Dim refused As Process = RunPlugin(Host.Folder)
        Assert.True(refused.WaitForExit(20000))
        Assert.Contains("Cannot connect attempt 1: ", refused.StandardOutput.ReadToEnd())
    End Sub

    <Fact>
    Public Sub InitIO_RegistersThePageTheActionAndTheTriggerAndLoadsTheSettings()
        ' The fixture has already run InitIO, so this test only inspects what the host and the
        ' plug-in recorded from that call.
        Assert.Contains("ECOFanConfig (ECOFan)", Host.Pages)
        Assert.Contains(Host.Links, Function(l) l.link = "ECOFanConfig" AndAlso l.linktext = "Config")
        Assert.Equal(1, Plugin.ActionCount)
        Assert.Equal("ECOFan: Send a command to selected fan", Plugin.ActionName(1))
        Assert.True(Plugin.HasTriggers)
        Assert.Equal(1, Plugin.TriggerCount)
        Assert.Equal("ECOFan: The random value is lower than the chosen value", Plugin.TriggerName(1))
        Assert.Equal(0, Plugin.SubTriggerCount(1))
        ' "Loft" was written by ResetIni before InitIO, so seeing it here shows the settings were
        ' loaded from the INI.
        Assert.Equal("Loft", Main.plugin.Settings.Location2)
    End Sub

    <Fact>
    Public Sub ConfigPage_ShowsSettingsStoresAPostAndMakesThePostedFanOnThatPostOnly()
        Assert.Contains("name='Location2' value='Loft'", Plugin.GetPagePlugin("ECOFanConfig", "", 0, ""))

        ' The interval posted is 2147483646, one below NoTick. The timer therefore still never
        ' fires, yet the INI must show the new number.
        Assert.Equal("", Plugin.PostBackProc("ECOFanConfig", "Location=127.0.0.22&TimerInterval=2147483646", "", 0))
        Assert.Contains("Location=127.0.0.22", Ini())
        Assert.Contains("TimerInterval=2147483646", Ini())
        ' The post makes one root device, named and located by the address. It also makes 24
        ' children at that location. The root's child list must hold exactly those refs, in the
        ' same order.
        Dim root As HomeSeer.HostDevice = Dev("127.0.0.22", "127.0.0.22")
        Assert.Equal("ECOFan Root", root.Text("Device_Type_String"))
        Dim children As List(Of HomeSeer.HostDevice) = Host.Devices.Values.Where(Function(d) d.Text("Location") = "127.0.0.22" AndAlso d.Text("Device_Type_String") = "ECOFan Child").ToList()
        Assert.Equal(24, children.Count)
        Assert.Equal(children.Select(Function(d) d.Ref), root.Children)

        ' A post without Location must not add devices. The host's device count is compared before
        ' and after.
        Dim count As Integer = Host.Devices.Count
        Plugin.PostBackProc("ECOFanConfig", "Save=Save", "", 0)
        Assert.Equal(count, Host.Devices.Count)
    End Sub

    <Fact>
    Public Sub Poll_MarksTheRootConnectedAndCopiesTheFansValuesThenDisconnected()
        Plugin.PostBackProc("ECOFanConfig", "Location=127.0.0.21", "", 0)
        Dim root As HomeSeer.HostDevice = Dev("127.0.0.21", "127.0.0.21")
        Using fan As New FakeFan("127.0.0.21")
            ' The reply is "master" followed by code/value pairs: 3,1 for Power 1, 4,3 for Speed
            ' 3, 9,2 for Mode 2, &HB,55 for HumTresh 55 and &H12,45 for FilterEOLMessage 45.
            fan.Answer(Text.Encoding.ASCII.GetBytes("master").Concat(New Byte() {3, 1, 4, 3, 9, 2, &HB, 55, &H12, 45}).ToArray())
            Assert.True(Tick(Function() Dev("FilterEOLMessage", "127.0.0.21").Value = 45))
        End Using
        Assert.Equal(1.0, root.Value)
        Assert.Equal(1.0, Dev("Power", "127.0.0.21").Value)
        Assert.Equal(3.0, Dev("Speed", "127.0.0.21").Value)
        Assert.Equal(2.0, Dev("Mode", "127.0.0.21").Value)
        Assert.Equal(55.0, Dev("HumTresh", "127.0.0.21").Value)

        ' This fake fan binds the same address but never answers. The next poll therefore gets no
        ' reply and must drop Power to 0.
        Using silent As New FakeFan("127.0.0.21")
            Assert.True(Tick(Function() Dev("Power", "127.0.0.21").Value = 0))
        End Using
        ' The root's move to 0 (disconnected) is waited on separately, after the timer has been
        ' stopped again.
        Assert.True(Threading.SpinWait.SpinUntil(Function() root.Value = 0, 10000))
    End Sub

    <Fact>
    Public Sub FanControls_SendTheirCommandAndStoreTheValue()
        Using fan As New FakeFan("127.0.0.23")
            ' Each device's location carries the address that the fake fan listens on. Every
            ' control below is expected to reach that fan.
            Dim speed As Integer = NewDevice("Speed", "ECOFan Child", "127.0.0.23")
            Dim power As Integer = NewDevice("Power", "ECOFan Child", "127.0.0.23")
            Dim manSpeed As Integer = NewDevice("ManSpeed", "ECOFan Child", "127.0.0.23")
            Dim humTresh As Integer = NewDevice("HumTresh", "ECOFan Child", "127.0.0.23")
            Dim overide As Integer = NewDevice("Overide", "ECOFan Child", "127.0.0.23")
            Dim mode As Integer = NewDevice("Mode", "ECOFan Child", "127.0.0.23")
            Dim humSensorStat As Integer = NewDevice("HumSensorStat", "ECOFan Child", "127.0.0.23")
            ' HumTresh and Mode start at 60 and 1, so the later controls, 70 and 0, differ from
            ' the stored values.
            Host.SetDeviceValueByRef(humTresh, 60, False)
            Host.SetDeviceValueByRef(mode, 1, False)

            Control(speed, 3)
            Assert.Equal(Frame(4, 3), fan.Receive())
            Assert.Equal(3.0, Host.Device(speed).Value)
            ' Speed is already 3, so repeating the same control must send nothing.
            Control(speed, 3)
            Assert.Equal(0, fan.Waiting)

            Control(power, 1)
            ' Power 1 goes out as command 3 with byte 0. Every other control here sends its own
            ' value as the byte, for example Speed 3 as 4,3.
            Assert.Equal(Frame(3, 0), fan.Receive())
            Assert.Equal(1.0, Host.Device(power).Value)

            Control(manSpeed, 120)
            Assert.Equal(Frame(5, 120), fan.Receive())
            Assert.Equal(120.0, Host.Device(manSpeed).Value)

            Control(humTresh, 70)
            Assert.Equal(Frame(11, 70), fan.Receive())
            Assert.Equal(70.0, Host.Device(humTresh).Value)

            Control(mode, 0)
            Assert.Equal(Frame(9, 0), fan.Receive())
            Control(humSensorStat, 1)
            Assert.Equal(Frame(21, 1), fan.Receive())

            Control(overide, 0)
            ' Overide 0 sends no frame, and the device ends at 1 rather than the requested 0.
            Assert.Equal(0, fan.Waiting)
            Assert.Equal(1.0, Host.Device(overide).Value)
        End Using
    End Sub

    Private Shared Sub Control(ByVal ref As Integer, ByVal value As Double)
        ' Wraps a single control the way the host hands controls to SetIOMulti.
        Plugin.SetIOMulti(New List(Of CAPI.CAPIControl) From {New CAPI.CAPIControl With {.Ref = ref, .ControlValue = value}})
    End Sub

    <Fact>
    Public Sub DeviceConfigTab_SavesTheCodesAndTheTextWithTheDevice()
        Dim sample As Integer = NewDevice("Sample", "")
        ' A device with no type first shows house code A selected. After the post it shows C and
        ' 5, and the data is stored in PlugExtraData under IFACE_NAME.
        Assert.Contains("<option value='A' selected>", Plugin.ConfigDevice(sample, "", 0, True))
        Assert.Equal(Enums.ConfigDevicePostReturn.DoneAndCancel, Plugin.ConfigDevicePost(sample, "HouseCode=C&DeviceCode=5", "", 0))
        Dim page As String = Plugin.ConfigDevice(sample, "", 0, False)
        Assert.Contains("<option value='C' selected>", page)
        Assert.Contains("<option value='5' selected>", page)
        Dim saved As classes.SampleClass = PEDGet(Host.DeviceProperty(sample, "PlugExtraData"), IFACE_NAME)
        Assert.Equal("C", saved.houseCode)

        Dim advanced As Integer = NewDevice("Notes", "ECOFan Advanced")
        ' "kept+text" is form-encoded. It must come back as "kept text" in the Advanced device's
        ' text box.
        Plugin.ConfigDevicePost(advanced, "savedTextbox=kept+text", "", 0)
        Assert.Contains("value='kept text'", Plugin.ConfigDevice(advanced, "", 0, False))

        ' A root device gets no config tab at all: the page is the empty string.
        Assert.Equal("", Plugin.ConfigDevice(NewDevice("127.0.0.26", "ECOFan Root"), "", 0, False))
    End Sub

    <Fact>
    Public Sub EventAction_IsBuiltPostedAndSendsTheChosenCommandToTheChosenFan()
        NewDevice("127.0.0.24", "ECOFan Root")
        Dim page As String = Plugin.ActionBuildUI("", Info(7))
        Assert.Contains("<option value='127.0.0.24'>", page)
        Dim commands As String = page.Substring(page.IndexOf("Select Command:"))
        ' The command select after "Select Command:" must hold 80 options, written as 1 + 79.
        Assert.Equal(1 + 79, Text.RegularExpressions.Regex.Matches(commands, "<option").Count)

        ' Post keys carry the UID 7 as a suffix. DataOut holds the choices that ActionConfigured,
        ' ActionFormatUI and HandleAction read back.
        Dim answer As IPlugInAPI.strMultiReturn = Plugin.ActionProcessPostUI(Post("FanIP_7", "127.0.0.24", "Command_7", "2 Full Speed"), Info(7))
        Assert.Equal("", answer.sResult)
        Assert.True(Plugin.ActionConfigured(Info(7, answer.DataOut)))
        Assert.Contains("FanIP 127.0.0.24 and command 2 Full Speed", Plugin.ActionFormatUI(Info(7, answer.DataOut)))

        Using fan As New FakeFan("127.0.0.24")
            Assert.True(Plugin.HandleAction(Info(7, answer.DataOut)))
            ' "2 Full Speed" is expected to send the same frame as setting Speed to 3, which is
            ' 4,3.
            Assert.Equal(Frame(4, 3), fan.Receive())
            ' An action with no saved data returns False and sends nothing.
            Assert.False(Plugin.HandleAction(Info(7)))
            Assert.Equal(0, fan.Waiting)
        End Using
    End Sub

    <Fact>
    Public Sub Trigger_IsBuiltPostedAndTrueWhenTheDrawIsNotAboveTheValue()
        Assert.Contains("<select name='SomeValue_9'", Plugin.TriggerBuildUI("", Info(9)))
        Dim saved As IPlugInAPI.strMultiReturn = Plugin.TriggerProcessPostUI(Post("SomeValue_9", "50"), Info(9))
        Assert.Equal("", saved.sResult)
        Assert.True(Plugin.TriggerConfigured(Info(9, saved.DataOut)))
        Assert.Contains("picks a number lower than 50", Plugin.TriggerFormatUI(Info(9, saved.DataOut)))
        Assert.Contains("<option value='50' selected>", Plugin.TriggerBuildUI("", Info(9, saved.DataOut)))

        ' Reads the private last draw through reflection. Posting a value equal to the draw must
        ' make the trigger true, and one below it false. For example, with a draw of 40, the value
        ' 40 holds and 39 does not.
        Dim draw As Integer = CInt(GetType(CurrentPlugin).GetField("lastRandomNumber", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(Main.plugin))
        Assert.True(Plugin.TriggerTrue(Info(9, Plugin.TriggerProcessPostUI(Post("SomeValue_9", CStr(draw)), Info(9)).DataOut)))
        Assert.False(Plugin.TriggerTrue(Info(9, Plugin.TriggerProcessPostUI(Post("SomeValue_9", CStr(draw - 1)), Info(9)).DataOut)))
    End Sub

    <Fact>
    Public Sub ShutdownIO_SetsTheFlagSavesTheSettingsAndStopsTheTimer()
        Dim root As Integer = NewDevice("127.0.0.25", "ECOFan Root")
        Main.plugin.Settings.Location2 = "Shed"
        ' A 100 ms timer is started first, so that ShutdownIO has a running timer to stop.
        Main.plugin.Settings.TimerInterval = 100
        Main.plugin.RestartTimer()
        Try
            Plugin.ShutdownIO()
            Assert.True(IsShuttingDown)
            Assert.Contains("Location2=Shed", Ini())
            Threading.Thread.Sleep(300)
            ' The root is set to 7 after shutdown and must still be 7 some 500 ms later. No poll
            ' may overwrite it once the timer has stopped.
            Host.SetDeviceValueByRef(root, 7, False)
            Threading.Thread.Sleep(500)
            Assert.Equal(7.0, Host.Device(root).Value)
        Finally
            ' Clears the flag, rewrites the INI and reruns InitIO, so the remaining tests get the
            ' fixture's state back.
            IsShuttingDown = False
            ResetIni(Host)
            Plugin.InitIO("")
        End Try
    End Sub

    <Fact>
    Public Sub NameAndAccessLevel_AnswerTheHost()
        Assert.Equal("ECOFan", Plugin.Name)
        Assert.Equal(2, Plugin.AccessLevel)
    End Sub
End Class

''' <summary>
''' The rules that the host's calls rest on: the fan's status reply and command bytes, the plug-in's
''' collections, the counting of saved values, the matching of commands and the bounds of numbers.
''' </summary>
Public Class RuleTests

    ''' <summary>
    ''' Polls a fan that answers with reply, starting from a fan marked connected.
    ''' </summary>
    Private Shared Function Status(ByVal reply As Byte()) As ECOFanClass
        ' Marks the fan connected before polling, so a reply counted as offline shows up as a drop
        ' to 0.
        Using fan As New FakeFan("127.0.0.27")
            fan.Answer(reply)
            Dim polled As New ECOFanClass With {.Connected = 1}
            Return polled.StatusReq(0, "127.0.0.27", polled)
        End Using
    End Function

    <Fact>
    Public Sub StatusReq_CountsAnEmptyReplyOrOneStartingWithZeroAsOffline()
        ' Both an empty reply and one whose first byte is 0 must mark the fan offline.
        Assert.Equal(0, Status(New Byte() {}).Connected)
        Assert.Equal(0, Status(New Byte() {0, 3, 1}).Connected)
    End Sub

    <Fact>
    Public Sub StatusReq_ReadsOneAndMultiByteRecordsIntoTheirFields()
        Dim records As Byte() = {3, 1, &HE, 1, 2, 3, 9, &H1C, 10, 0, 0, 7, 0, &H1F, 1, 0, &H25, 42, 0, 4, 2}
        Dim fan As ECOFanClass = Status(Text.Encoding.ASCII.GetBytes("master").Concat(records).ToArray())
        Assert.Equal(1, fan.Connected)
        Assert.Equal(1, fan.Power)
        Assert.Equal(6, fan.PNTimerCountdown)
        Assert.Equal(0, fan.Mode)
        ' The bytes 10,0,0,7 after &H1C must come back as the text address 10.0.0.7. The trailing
        ' pair 4,2 must set Speed to 2.
        Assert.Equal("10.0.0.7", fan.SeachResponseIp)
        Assert.Equal(42, fan.i10vSensorCurrentStat)
        Assert.Equal(2, fan.Speed)
    End Sub

    <Fact>
    Public Sub SendUDP_CountsTheFrameAndAddByteCmd_LeavesTheFirstArray()
        ' Two command bytes give 10 bytes sent: 6 for "mobile", 2 for the command and 2 for CR LF,
        ' as Frame builds them.
        Assert.Equal(10, New ECOFanClass().SendUDP(New Byte() {9, 1}, "127.0.0.27"))
        Dim first As Byte() = {1, 2}
        Assert.Equal(New Byte() {1, 2, 3}, New ECOFanClass().AddByteCmd(first, New Byte() {3}))
        ' AddByteCmd must return a new array and leave its first argument unchanged.
        Assert.Equal(New Byte() {1, 2}, first)
    End Sub

    <Fact>
    Public Sub HsCollection_GivesKeysFromZeroAndValuesFromOneAndReplacesOnAdd()
        Dim collection As New classes.hsCollection
        collection.Add("first", "a")
        collection.Add("second", "b")
        ' Adding value "a" again under a new key replaces "first", leaving 2 entries. Values are
        ' then indexed from one, so index 1 gives "b". Keys are indexed from zero, so index 1
        ' gives "again".
        collection.Add("again", "a")
        Assert.Equal(2, collection.Count)
        Assert.Equal("b", collection(1))
        Assert.Equal("again", collection.Item(1))
        Assert.Equal("second", collection.Item("b"))
    End Sub

    <Fact>
    Public Sub Configured_NeedsEveryValueFilledAndATriggerValueOnlyOnce()
        ' An empty command must leave the action unconfigured. The trigger checks below cover a
        ' blank value and two posted keys that both start with SomeValue_12.
        Dim action As IPlugInAPI.strMultiReturn = Plugin.ActionProcessPostUI(Post("FanIP_11", "127.0.0.24", "Command_11", ""), Info(11))
        Assert.False(Plugin.ActionConfigured(Info(11, action.DataOut)))
        Dim blank As IPlugInAPI.strMultiReturn = Plugin.TriggerProcessPostUI(Post("SomeValue_12", ""), Info(12))
        Assert.False(Plugin.TriggerConfigured(Info(12, blank.DataOut)))
        Dim twice As IPlugInAPI.strMultiReturn = Plugin.TriggerProcessPostUI(Post("SomeValue_12", "10", "SomeValue_12x", "20"), Info(12))
        Assert.False(Plugin.TriggerConfigured(Info(12, twice.DataOut)))
    End Sub

    <Fact>
    Public Sub HandleAction_MatchesTheCommandWhateverItsCase()
        ' The saved command is in upper case but must still match. Command 79 goes out as 30,0.
        Dim saved As IPlugInAPI.strMultiReturn = Plugin.ActionProcessPostUI(Post("FanIP_13", "127.0.0.28", "Command_13", "79 MASTER FILTER RESET"), Info(13))
        Using fan As New FakeFan("127.0.0.28")
            Assert.True(Plugin.HandleAction(Info(13, saved.DataOut)))
            Assert.Equal(Frame(30, 0), fan.Receive())
        End Using
    End Sub

    <Fact>
    Public Sub ConfigDevicePost_NamesANewDeviceAndStoresNothingForAFieldNotPosted()
        Dim sample As Integer = NewDevice("Partial", "")
        ' Only HouseCode is posted. DeviceCode must stay Nothing, and the device gets the fixed
        ' sample name.
        Plugin.ConfigDevicePost(sample, "HouseCode=D", "", 0)
        Dim saved As classes.SampleClass = PEDGet(Host.DeviceProperty(sample, "PlugExtraData"), IFACE_NAME)
        Assert.Equal("D", saved.houseCode)
        Assert.Null(saved.deviceCode)
        Assert.Equal("Optional_Sample_device_name", Host.Device(sample).Text("Name"))
    End Sub

    <Fact>
    Public Sub TriggerNumbers_OutsideTheirRangesAreNotValid()
        ' Only trigger 1 is valid, and it has no subtriggers. Numbers out of range give empty
        ' names.
        Assert.False(Main.plugin.IsValidTrigger(0))
        Assert.True(Main.plugin.IsValidTrigger(1))
        Assert.False(Main.plugin.IsValidTrigger(2))
        Assert.False(Main.plugin.IsValidSubTrigger(1, 1))
        Assert.Equal("", Plugin.TriggerName(2))
        Assert.Equal("", Plugin.ActionName(0))
    End Sub

    <Fact>
    Public Sub CheckAndCreateDevices_AnswersZeroWhenADeviceNameHoldsTheAddress()
        ' The existing root's name "ECOFan fan1" contains "fan1". The call must therefore answer 0
        ' and add no devices.
        NewDevice("ECOFan fan1", "ECOFan Root")
        Dim count As Integer = Host.Devices.Count
        Assert.Equal(0, Main.plugin.CheckAndCreateDevices("fan1"))
        Assert.Equal(count, Host.Devices.Count)
    End Sub
End Class

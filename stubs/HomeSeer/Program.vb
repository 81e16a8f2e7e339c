' Stand-in for the host program: listens for the plug-in on port 10400 and makes each of the host's
' calls to it from commands typed one a line, printing what the plug-in answered.
Imports System.Text
Imports System.Web
Imports HomeSeerAPI

Module Program
    Private ReadOnly host As New Host

    Private Const USAGE As String = "pages | page NAME [QUERY] | post NAME DATA | devices | adddevice NAME [TYPE] | config REF | configpost REF DATA | set REF VALUE | actions | triggers | event NAME | action EV build|post DATA|show | condition EV build|post DATA|show | run EV | quit"

    ''' <summary>
    ''' A command typed wrong: an unknown word, a missing argument or a ref that isn't there.
    ''' </summary>
    Private Class UsageError
        Inherits Exception

        Public Sub New(ByVal usage As String)
            MyBase.New(usage)
        End Sub
    End Class

    Sub Main(ByVal args As String())
        Dim address As String = If(args.Length > 0, args(0), "127.0.0.1")
        host.Listen(address, 10400)
        Console.WriteLine("Host stand-in listening on " & address & ":10400. Commands: " & USAGE)
        Do
            Console.Write("> ")
            Dim line As String = Console.ReadLine()
            If line Is Nothing Then line = "quit"
            Dim words As String() = line.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            If words.Length = 0 Then Continue Do
            Try
                Console.WriteLine(Execute(words))
            Catch ex As UsageError
                Console.WriteLine("usage: " & ex.Message)
            Catch ex As Exception
                Console.WriteLine("error: " & ex.Message)
            End Try
            If words(0) = "quit" Then Exit Do
        Loop
    End Sub

    Private Function Arg(ByVal words As String(), ByVal index As Integer, ByVal usage As String) As String
        If words.Length <= index Then Throw New UsageError(usage)
        Return words(index)
    End Function

    Private Function DeviceArg(ByVal words As String(), ByVal usage As String) As HostDevice
        Dim ref As Integer
        If Not Integer.TryParse(Arg(words, 1, usage), ref) OrElse Not host.Devices.ContainsKey(ref) Then Throw New UsageError(usage & " (REF: a ref that `devices` lists)")
        Return host.Device(ref)
    End Function

    Private Function EventArg(ByVal words As String(), ByVal usage As String) As HostEvent
        Dim ref As Integer
        If Not Integer.TryParse(Arg(words, 1, usage), ref) OrElse Not host.Events.ContainsKey(ref) Then Throw New UsageError(usage & " (EV: a ref that `event` printed)")
        Return host.Events(ref)
    End Function

    ''' <summary>
    ''' The url-encoded DATA after EV and its subcommand, as the name/value pairs that a post carries.
    ''' </summary>
    Private Function QueryArg(ByVal words As String(), ByVal usage As String) As Collections.Specialized.NameValueCollection
        Return New Collections.Specialized.NameValueCollection(HttpUtility.ParseQueryString(Arg(words, 3, usage)))
    End Function

    Private ReadOnly Property Plugin As IPlugInAPI
        Get
            If host.Plugin Is Nothing Then Throw New InvalidOperationException("no plug-in is connected")
            Return host.Plugin
        End Get
    End Property

    Private Function Execute(ByVal words As String()) As String
        Dim report As New StringBuilder
        Select Case words(0).ToLower
            Case "pages"
                For Each page As String In host.Pages
                    report.AppendLine("page " & page)
                Next
                For Each link As WebPageDesc In host.Links
                    report.AppendLine("link " & link.link & " '" & link.linktext & "' titled '" & link.page_title & "'")
                Next
            Case "page"
                ' Every page call here passes the fixed user "admin" with rights 1, whereas
                ' HomeSeer passes the name and rights of the user who asked for the page.
                Return Plugin.GetPagePlugin(Arg(words, 1, "page NAME [QUERY]"), "admin", 1, If(words.Length > 2, words(2), ""))
            Case "post"
                Return "PostBackProc answered """ & Plugin.PostBackProc(Arg(words, 1, "post NAME DATA"), Arg(words, 2, "post NAME DATA"), "admin", 1) & """"
            Case "devices"
                For Each dv As HostDevice In host.Devices.Values.ToList()
                    report.Append(dv.Ref & " '" & dv.Text("Name") & "' location '" & dv.Text("Location") & "' type '" & dv.Text("Device_Type_String") & "' value " & dv.Value & " (" & dv.StatusText(dv.Value).Trim() & ")")
                    Dim parent As HostDevice = host.Devices.Values.FirstOrDefault(Function(d) d.Children.Contains(dv.Ref))
                    If parent IsNot Nothing Then report.Append(" parent " & parent.Ref)
                    If dv.Children.Count > 0 Then report.Append(" children " & String.Join(",", dv.Children))
                    report.AppendLine()
                Next
            Case "adddevice"
                Dim ref As Integer = host.NewDeviceRef(Arg(words, 1, "adddevice NAME [TYPE]"))
                host.DeviceProperty(ref, "Interface") = host.PluginName
                host.DeviceProperty(ref, "Device_Type_String") = String.Join(" ", words.Skip(2))
                Return "Device " & ref & " added"
            Case "config"
                ' The newDevice argument is always False here, so the plug-in never gets the call
                ' that HomeSeer makes for a device that is being newly created.
                Return Plugin.ConfigDevice(DeviceArg(words, "config REF").Ref, "admin", 1, False)
            Case "configpost"
                Dim dv As HostDevice = DeviceArg(words, "configpost REF DATA")
                Return "ConfigDevicePost answered " & Plugin.ConfigDevicePost(dv.Ref, Arg(words, 2, "configpost REF DATA"), "admin", 1).ToString
            Case "set"
                Dim dv As HostDevice = DeviceArg(words, "set REF VALUE")
                Dim value As Double
                If Not Double.TryParse(Arg(words, 2, "set REF VALUE"), value) Then Throw New UsageError("set REF VALUE (VALUE: a number)")
                Dim control As New CAPI.CAPIControl With {.Ref = dv.Ref, .ControlValue = value, .Label = dv.StatusText(value)}
                Plugin.SetIOMulti(New List(Of CAPI.CAPIControl) From {control})
                Return "SetIOMulti done; device " & dv.Ref & " holds " & dv.Value
            Case "actions"
                report.AppendLine("ActionCount: " & Plugin.ActionCount)
                For i As Integer = 1 To Plugin.ActionCount
                    report.AppendLine("ActionName(" & i & "): " & Plugin.ActionName(i))
                Next
            Case "triggers"
                report.AppendLine("HasTriggers: " & Plugin.HasTriggers & ", TriggerCount: " & Plugin.TriggerCount)
                For i As Integer = 1 To Plugin.TriggerCount
                    report.AppendLine("TriggerName(" & i & "): " & Plugin.TriggerName(i) & ", SubTriggerCount: " & Plugin.SubTriggerCount(i) & ", HasConditions: " & Plugin.HasConditions(i))
                    For j As Integer = 1 To Plugin.SubTriggerCount(i)
                        report.AppendLine("  SubTriggerName(" & i & ", " & j & "): " & Plugin.SubTriggerName(i, j))
                    Next
                Next
            Case "event"
                Dim ev As HostEvent = host.NewEvent(String.Join(" ", words.Skip(1)))
                Return "Event " & ev.Ref & " made: action UID " & ev.Action.UID & ", condition UID " & ev.Condition.UID
            Case "action"
                Const actionUsage As String = "action EV build|post DATA|show"
                Dim ev As HostEvent = EventArg(words, actionUsage)
                Select Case Arg(words, 2, actionUsage)
                    Case "build"
                        ' The sUnique argument is always empty here, whereas HomeSeer passes a
                        ' string that the plug-in adds to its control names so that several copies
                        ' of the form on one page stay apart.
                        Return Plugin.ActionBuildUI("", ev.Action)
                    Case "post"
                        Dim answer As IPlugInAPI.strMultiReturn = Plugin.ActionProcessPostUI(QueryArg(words, actionUsage), ev.Action)
                        ev.Action.DataIn = answer.DataOut
                        Return "ActionProcessPostUI sResult """ & answer.sResult & """"
                    Case "show"
                        Return "ActionFormatUI:" & Plugin.ActionFormatUI(ev.Action) & Environment.NewLine & "ActionConfigured: " & Plugin.ActionConfigured(ev.Action)
                    Case Else
                        Throw New UsageError(actionUsage)
                End Select
            Case "condition"
                Const conditionUsage As String = "condition EV build|post DATA|show"
                Dim ev As HostEvent = EventArg(words, conditionUsage)
                Select Case Arg(words, 2, conditionUsage)
                    Case "build"
                        ev.HasCondition = True
                        Return Plugin.TriggerBuildUI("", ev.Condition)
                    Case "post"
                        ev.HasCondition = True
                        Dim answer As IPlugInAPI.strMultiReturn = Plugin.TriggerProcessPostUI(QueryArg(words, conditionUsage), ev.Condition)
                        ev.Condition.DataIn = answer.DataOut
                        Return "TriggerProcessPostUI sResult """ & answer.sResult & """"
                    Case "show"
                        Return "TriggerFormatUI:" & Plugin.TriggerFormatUI(ev.Condition) & Environment.NewLine & "TriggerConfigured: " & Plugin.TriggerConfigured(ev.Condition)
                    Case Else
                        Throw New UsageError(conditionUsage)
                End Select
            Case "run"
                Return host.RunEvent(EventArg(words, "run EV"))
            Case "quit"
                If host.Plugin Is Nothing Then Return "No plug-in to shut down"
                host.Plugin.ShutdownIO()
                Return "ShutdownIO done"
            Case Else
                Throw New UsageError(USAGE)
        End Select
        Return report.ToString.TrimEnd()
    End Function
End Module

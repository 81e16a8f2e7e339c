Imports System.Text
Imports System.Web
Imports Scheduler

''' <summary>
''' The plug-in's config page. It is built while plugin is, before any setting is loaded, so the
''' constructor only keeps the page name; the page reads and writes plugin.Settings.
''' </summary>
Public Class web_config
    Public PageName As String

    Public Sub New(ByVal pageName As String)
        Me.PageName = pageName
    End Sub

    ''' <summary>
    ''' A form with a text box per setting, filled from plugin.Settings, and a Save button.
    ''' </summary>
    Public Function GetPagePlugin(ByVal pageName As String, ByVal user As String, ByVal userRights As Integer, ByVal queryString As String) As String
        Dim stb As New StringBuilder
        Dim tbLocation As New clsJQuery.jqTextBox("Location", "text", plugin.Settings.Location, Me.PageName, 30, False)
        Dim tbLocation2 As New clsJQuery.jqTextBox("Location2", "text", plugin.Settings.Location2, Me.PageName, 30, False)
        Dim tbInterval As New clsJQuery.jqTextBox("TimerInterval", "text", plugin.Settings.TimerInterval.ToString, Me.PageName, 10, False)
        Dim myButton As New clsJQuery.jqButton("Save", "Save", Me.PageName, True)

        stb.Append("<form id='frmConfig' name='ConfigPage' method='Post'>")
        stb.Append(" <table border='0' cellpadding='0' cellspacing='0' width='610'>")
        stb.Append("  <tr><td colspan='2' align='Center' style='font-size:10pt; height:30px;' nowrap>" & IFACE_NAME & " settings</td></tr>")
        stb.Append("  <tr>")
        stb.Append("   <td nowrap class='tablecolumn' width='200'>Fan IP address</td>")
        stb.Append("   <td class='tablerowodd'>" & tbLocation.Build & "</td>")
        stb.Append("  </tr>")
        stb.Append("  <tr>")
        stb.Append("   <td nowrap class='tablecolumn' width='200'>Location 2</td>")
        stb.Append("   <td class='tablerowodd'>" & tbLocation2.Build & "</td>")
        stb.Append("  </tr>")
        stb.Append("  <tr>")
        stb.Append("   <td nowrap class='tablecolumn' width='200'>Poll interval (ms)</td>")
        stb.Append("   <td class='tablerowodd'>" & tbInterval.Build & "</td>")
        stb.Append("  </tr>")
        stb.Append("  <tr><td colspan='2' class='tablerowodd' align='left'>" & myButton.Build & "</td></tr>")
        stb.Append(" </table>")
        stb.Append("</form>")
        Return stb.ToString
    End Function

    ''' <summary>
    ''' Stores each posted setting (one not posted stays as it was), saves them and restarts the poll
    ''' timer when the interval changed.
    ''' </summary>
    Public Function postBackProc(ByVal page As String, ByVal data As String, ByVal user As String, ByVal userRights As Integer) As String
        Dim parts As Collections.Specialized.NameValueCollection = HttpUtility.ParseQueryString(data)
        Dim oldInterval As Integer = plugin.Settings.TimerInterval

        If parts("Location") IsNot Nothing Then plugin.Settings.Location = parts("Location")
        If parts("Location2") IsNot Nothing Then plugin.Settings.Location2 = parts("Location2")
        If parts("TimerInterval") IsNot Nothing Then plugin.Settings.TimerInterval = CInt(parts("TimerInterval"))
        plugin.Settings.Save()

        If plugin.Settings.TimerInterval <> oldInterval Then plugin.RestartTimer()
        Return ""
    End Function
End Class

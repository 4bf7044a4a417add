Imports System.ComponentModel
Imports Datacubist.simplebim.Developer.Desktop
Imports Datacubist.simplebim.Developer.Desktop.Ribbon
Imports Datacubist.simplebim.Editor.Desktop.Common
Imports Seltator.simplebim6.Addon.SeltaDex
Imports SeltaDexWebService

''' <summary>
''' The web service stand-in on this test's own port, with a settings file beside the add-on
''' pointing at it.
''' </summary>
Friend Module Service
    ''' <summary>
    ''' Kept apart from the port in the shipped settings file, which Started swaps for this one.
    ''' </summary>
    Friend Const Port As Integer = 18932
    ''' <summary>
    ''' The settings file is found in the folder of the assembly that defines ModelViewSeltaDex, so
    ''' writing it here changes what the add-on reads.
    ''' </summary>
    Friend ReadOnly SettingsPath As String = Path.Combine(Path.GetDirectoryName(GetType(ModelViewSeltaDex).Assembly.Location), "imxSettings.ini")
    ''' <summary>
    ''' Shared by every test in the module, and Nothing until Started is first called.
    ''' </summary>
    Private _server As Server

    Friend Function Started() As Server
        ' Only the first call rewrites the settings, starts the server and loads the add-on. Later
        ' calls return the same server, so the tests may run in any order.
        If _server Is Nothing Then
            ' The port is rewritten before the add-on loads, so the add-on reads the new address.
            ' If a file was already rewritten, it holds no "18931" and Replace leaves it
            ' unchanged.
            File.WriteAllText(SettingsPath, File.ReadAllText(SettingsPath).Replace("18931", Port.ToString()))
            _server = Server.Start(Port)
            Broker.Frame.ModuleLoader.Load(New AddonSeltaDex)
        End If
        Return _server
    End Function

    Friend Function Url(path As String) As String
        Return "http://127.0.0.1:" & Port & path
    End Function

    ''' <summary>
    ''' Signs in through the ribbon's boxes and login button.
    ''' </summary>
    Friend Sub Login(o As Opened, password As String)
        ' Expects the sign-in boxes in the first group of the second ribbon tab. Any other ribbon
        ' layout makes First throw here.
        Dim tools = o.View.GetRibbonTabs()(1).Groups(0).Tools
        DirectCast(tools.First(Function(t) t.Key = "Username"), RibbonTextBox).Text = "user@example.com"
        DirectCast(tools.First(Function(t) t.Key = "Password"), RibbonTextBox).Text = password
        o.View.RibbonToolClick("Settings", "UNREADABLE_15368")
    End Sub
End Module

Public Class WebServiceTests

    ''' <summary>
    ''' Passed to WhileClosing so the failure dialog is dismissed through its OK button.
    ''' </summary>
    Private Shared Sub CloseWithOK(f As frmFail)
        f.cmdOK.PerformClick()
    End Sub

    <Fact>
    Public Sub LoginUploadsAndImportsTheResults()
        Dim server = Started()
        Dim o As New Opened
        Login(o, "secret")
        ' _loggedin is a private field of the view, read through Opened.Field.
        Assert.True(CBool(o.Field("_loggedin")))
        Dim concrete = o.Group("Class: Wall, Material: Concrete, Thickness: 200 mm")
        Assert.Equal(2700.0, Opened.Prop(concrete, 11478))
        ' A group that the service gives no result for keeps the property empty.
        Assert.Equal(Nothing, Opened.Prop(o.Group("Class: Slab, Material: Bitumen"), 11478))
        Assert.True(DirectCast(o.Field("_buttonVisualize"), RibbonButton).Enabled)

        ' The user is kept in the add-on's settings and comes back in a new view's box.
        Dim box = DirectCast(New Opened().View.GetRibbonTabs()(1).Groups(0).Tools.First(Function(t) t.Key = "Username"), RibbonTextBox)
        ' A fresh view reads back the saved user name, so the setting outlives the view that
        ' logged in.
        Assert.Equal("user@example.com", box.Text)

        ' Upload and download again with the login made.
        Dim uploads = server.Received.Count
        ' Because the count is taken before the click, exactly one upload must follow it.
        o.View.RibbonToolClick("Settings", "UNREADABLE_12376")
        Assert.Equal(uploads + 1, server.Received.Count)
        Assert.Equal(2700.0, Opened.Prop(o.Group("Class: Wall, Material: Concrete, Thickness: 200 mm"), 11478))
    End Sub

    <Fact>
    Public Sub RefusedLoginShowsTheFailedLoginPage()
        Started()
        Dim o As New Opened
        ' Login runs while the failure dialog can appear. WhileClosing closes it with OK and
        ' returns the form for the checks below.
        Dim shown = WhileClosing(Of frmFail)(Sub() Login(o, "wrong"), AddressOf CloseWithOK)
        Assert.Equal(Url("/login-failed"), shown.llblUrl.Text)
        Assert.StartsWith("The login failed. (403 ", shown.lblInfo.Text)
        Assert.False(CBool(o.Field("_loggedin")))
        ' A refused login imports nothing, so no groups appear.
        Assert.Empty(o.Groups())
    End Sub

    <Fact>
    Public Sub UploadSendsTheSheetAndBuildsTheCommitPage()
        Dim server = Started()
        Dim o As New Opened
        Dim uploads = server.Received.Count
        o.View.RibbonToolClick("Main", "UNREADABLE_3268")
        ' The last recorded request is the one this click sent.
        Dim fields = server.Received.Values.Last()
        Assert.Equal(uploads + 1, server.Received.Count)
        Assert.Equal({"UserLogin", "RevitModel", "RevitModels"}, {fields("LoginId"), fields("ProjectName"), fields("AggregateListName")})
        ' The file name carries a fresh hexadecimal identifier with hyphens, so only its shape is
        ' matched.
        Assert.Matches("name=""file""; filename=""cube_[0-9a-f-]+\.xls""\r\nContent-Type: LoadBalancerTypeName$", fields("file head"))
        ' Opening the page is where Mono stops (Process.Start throws), after the address is built.
        Assert.Equal("error: Module error: Problem uploading the Excel file: Cannot find the specified file", Messages.Shown.Last())
        ' The temporary upload folder ends up empty, even though the page could not be opened.
        Assert.Empty(Directory.GetFiles(Path.Combine(Path.GetTempPath(), "simplebim", "SeltaDex")))
    End Sub

    <Fact>
    Public Sub RefusedUploadShowsTheStatusAndTheTokenLink()
        Started()
        Dim o As New Opened
        ' Setting the login fields directly skips the login round trip and supplies a token that
        ' the service refuses.
        o.Field("_loggedin") = True
        o.Field("_loginResults") = New OptimiWebServiceAPI.LoginResult With {.token_type = "Bearer", .access_token = "unknown"}
        Dim shown = WhileClosing(Of frmFail)(Sub() o.View.RibbonToolClick("Settings", "UNREADABLE_12376"), AddressOf CloseWithOK)
        Assert.Equal(Url("/error?token=unknown"), shown.llblUrl.Text)
        Assert.Equal("The results could not be computed. (401)", shown.lblInfo.Text)
        ' WhileClosing has already closed the dialog, so it is no longer visible.
        Assert.False(shown.Visible)
    End Sub

    <Fact>
    Public Sub MissingSettingsAreReported()
        Started()
        Dim o As New Opened
        ' The text is saved so the Finally block can restore it, which keeps the rewritten port
        ' for later tests.
        Dim saved = File.ReadAllText(SettingsPath)
        File.Delete(SettingsPath)
        Try
            ' With the file gone, upload and help each report their own settings error.
            o.View.RibbonToolClick("Main", "UNREADABLE_3268")
            Assert.Equal("error: Module settings: The settings could not be loaded from imxSettings.ini.", Messages.Shown.Last())
            o.View.RibbonToolClick("Main", "UNREADABLE_3500")
            Assert.Equal("error: Error: Help url is not found!", Messages.Shown.Last())
        Finally
            File.WriteAllText(SettingsPath, saved)
        End Try
        ' With settings, help goes as far as opening its page, which Mono refuses.
        Assert.Throws(Of Win32Exception)(Sub() o.View.RibbonToolClick("Main", "UNREADABLE_3500"))
    End Sub
End Class

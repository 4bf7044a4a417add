Imports Datacubist.simplebim.Developer.Desktop.Geometry3D
Imports Datacubist.simplebim.Developer.Desktop.Ribbon
Imports Datacubist.simplebim.Developer.Desktop.Workspace
Imports Datacubist.simplebim.Editor.Core.Template
Imports Seltator.simplebim6.Addon.SeltaDex

''' <summary>
''' What the host reads and calls when it loads the add-on and its modules.
''' </summary>
Public Class StartTests

    <Fact>
    Public Sub AddonRegisters()
        Dim addon As New AddonSeltaDex
        Assert.True(addon.Enabled)
        ' The flag is cleared first so that the assertion shows ApplicationStartup sets it.
        TemplateEngine.ImportTemplateSilent = False
        addon.ApplicationStartup()
        Assert.True(TemplateEngine.ImportTemplateSilent)
        Dim value As String = Nothing
        ' The configuration's module entry holds the GUID of the first module.
        Assert.True(addon.Configuration.TryGetValue("module", value))
        Assert.Equal(addon.Modules(0), New Guid(value))
        ' There are four modules, and all of them are distinct.
        Assert.Equal(4, addon.Modules.Distinct().Count())
    End Sub

    <Fact>
    Public Sub WorkspaceLayoutsAreBuiltOnce()
        Dim workspace As New WorkspaceSeltaDex
        Dim layout = DirectCast(workspace.Layout, SimpleWorkspaceLayout)
        ' Layout returns the same instance on a second read.
        Assert.Same(layout, workspace.Layout)
        Assert.Equal(palette3DBase.PaletteTypeId, layout.DefaultPalette)
        ' The left area holds two panels sized 65 and 35, and it starts at 30.
        Assert.Equal({65, 35}, layout.AreaLeft.Panels.Select(Function(p) p.Size))
        Assert.Equal(30, layout.AreaLeft.InitialExtents.RelativeExtent)

        Dim results As New WorkspaceSeltaDexResults
        Dim resultsLayout = DirectCast(results.Layout, SimpleWorkspaceLayout)
        Assert.Equal(palette3DBase.PaletteTypeId, resultsLayout.DefaultPalette)
        ' The results layout has eight canvas entries and a single right panel that starts at 50.
        Assert.Equal(8, resultsLayout.CanvasConfiguration.Entries.Count)
        Dim panel = resultsLayout.AreaRight.Panels.Single()
        Assert.Equal(50, resultsLayout.AreaRight.InitialExtents.RelativeExtent)
        ' The right panel's tree view type is read from a nested settings path.
        Dim type = panel.PaletteSettings.Nodes("ControlSetups1").Nodes("ControlSettings").Nodes("SimpleTreeView").Nodes("Type")
        Assert.Equal("Simplebim6.Core.Common.TemplateKeybindings.dll", type.Values("TypeName").Value)
        ' The panel location is the results workspace's own name, and that workspace's Guid is not
        ' empty.
        Assert.Equal(results.Name, panel.PaletteSettings.Values("PanelLocation").Value)
        Assert.NotEqual(Guid.Empty, results.Guid)
    End Sub

    <Fact>
    Public Sub RibbonTabsAndGroupsAreBuilt()
        Dim o As New Opened
        Dim groups = o.View.RibbonGroups
        ' There are two groups: Actions and one other.
        Assert.Equal({"Actions", "UNREADABLE_3716"}, groups.Select(Function(g) g.Key))
        Assert.Equal({"Undo", "Redo", "IFC_search", "UNREADABLE_3268", "UNREADABLE_3500"}, groups(0).Tools.Select(Function(t) t.Key))
        ' The third tool of the second group is a menu button with four items, three of which the
        ' share-selection tests click.
        Dim calculator = DirectCast(groups(1).Tools(2), RibbonButton)
        Assert.Equal({"UNREADABLE_4832", "UNREADABLE_4982", "UNREADABLE_5182", "UNREADABLE_5380"}, calculator.MenuItems.Select(Function(t) t.Key))
        Dim properties = DirectCast(groups(1).Tools.First(Function(t) t.Key = "UNREADABLE_5938"), RibbonButton)
        Assert.Equal({"Info_on_properties", "Hide_unused_properties", "Show_only_configured_properties"}, properties.MenuItems.Select(Function(t) t.Key))

        Dim tabs = o.View.GetRibbonTabs()
        ' There are two tabs, Main and Settings, and Settings holds a single group.
        Assert.Equal({"Main", "Settings"}, tabs.Select(Function(t) t.Key))
        Dim tools = tabs(1).Groups.Single().Tools
        ' VisualizeImpact starts disabled.
        Assert.False(tools.First(Function(t) t.Key = "VisualizeImpact").Enabled)
        ' The placeholder, or the user a login saved.
        Assert.Contains(DirectCast(tools.First(Function(t) t.Key = "Username"), RibbonTextBox).Text, {"<insert email>", "user@example.com"})
        ' The password box masks its text with an asterisk.
        Assert.Equal("*"c, DirectCast(tools.First(Function(t) t.Key = "Password"), RibbonTextBox).PasswordChar)
        ' The settings ask for manual import, which adds the second export button.
        Assert.Contains(tools, Function(t) t.Key = "ExportToExcel")

        ' The check box beside the password box unmasks it.
        Dim show = DirectCast(tools.First(Function(t) t.Key = "ShowPassword"), RibbonCheckBox)
        show.Checked = True
        ' Checking the box clears Mask on the same password tool.
        Assert.False(DirectCast(tools.First(Function(t) t.Key = "Password"), RibbonTextBox).Mask)
    End Sub
End Class

' Registers a results workspace with the simplebim desktop host by supplying its identity, display
' text, enablement, layout and a configuration description. Layout builds a SimpleWorkspaceLayout
' on its first read. That layout is based on the 3D palette and has canvas settings, one palette
' panel in the right area, and a nested settings tree that sets up a tree-view control inside that
' panel. Layout and Configuration each cache the object they build in a field, so every later read
' returns that same instance. Nearly every key and value comes from project resources, apart from
' Constants, a few numbers and the False flags.
Imports Datacubist.simplebim.Developer.Core
Imports Datacubist.simplebim.Developer.Core.Settings
Imports Datacubist.simplebim.Developer.Desktop.Workspace
Imports Datacubist.simplebim.Editor.Desktop.Common

Public Class WorkspaceSeltaDexResults
    Implements IWorkspaceModule
    Implements IWithModuleConfiguration

    ''' <summary>
    ''' Cached layout, Nothing until the first read of Layout builds it; after that the same object
    ''' is handed out for the life of this module instance.
    ''' </summary>
    Dim _layout As SimpleWorkspaceLayout
    ''' <summary>
    ''' Cached configuration, Nothing until the first read of Configuration fills it.
    ''' </summary>
    Dim _configuration As ModuleConfiguration

    ' Gets the application unique identifier key of a workspace that implements the IWorkspaceModule interface. 
    Public ReadOnly Property Guid As Guid Implements IWorkspaceModule.Guid
        Get
            ' A new Guid is parsed from the resource string on every read, so the instances differ
            ' but compare equal; a resource that is not in a valid GUID format makes every read
            ' throw.
            Return New Guid(My.Resources.Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_Guid)
        End Get
    End Property

    ' Gets the name that describes the workspace of the IWorkspaceModule and is displayed by the Workspace Shortcut.
    ' You assign a workspace name to SimpleWorkspaceBarItem object when you implement a workspace.
    Public ReadOnly Property Name As String Implements IWorkspaceModule.Name
        Get
            Return My.Resources.Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_Name
        End Get
    End Property

    ''' <summary>
    ''' Read straight from resources on each call, with no caching.
    ''' </summary>
    Public ReadOnly Property Description As String Implements IWorkspaceModule.Description
        Get
            Return My.Resources.Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_Description
        End Get
    End Property

    'Gets the image for the Workspace Shortcut which is displayed in the ribbon.
    Public ReadOnly Property Image As Drawing.Bitmap Implements IWorkspaceModule.Image
        Get
            ' Returning Nothing means this module supplies no shortcut bitmap.
            Return Nothing
        End Get
    End Property

    ' Gets the availability of the workspace.
    ' For example, a workspace that is not supported might be disabled temporarily or permanently.
    ' When you implement the Enabled property, it determines whether the workspace should be shown in the ribbon control (Workspace Shortcut)
    Public ReadOnly Property Enabled As Boolean Implements IWorkspaceModule.Enabled
        Get
            ' Hard-coded True, so this module never reports itself as unavailable.
            Return True
        End Get
    End Property

    ' Builds the layout of the workspace and returns it in WorkSpaceLayout object
    Public ReadOnly Property Layout As WorkspaceLayoutBase Implements IWorkspaceModule.Layout
        Get
            ' Only the first read runs this block; every later read skips straight to returning
            ' the cached layout.
            If _layout Is Nothing Then
                ' Creating the layout.
                _layout = New SimpleWorkspaceLayout(New Guid(Constants.Palette3D), My.Resources.Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_LayoutName)

                ' Configuring the canvas.
                _layout.CanvasConfiguration.Add(My.Resources.Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_CanvasSetting1)
                ' Unlike the settings added with a key alone, this Add call pairs a key with a
                ' value.
                _layout.CanvasConfiguration.Add(My.Resources.Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_CanvasSetting2, My.Resources.Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_CanvasSetting2Value)
                _layout.CanvasConfiguration.Add(My.Resources.Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_CanvasSetting3, My.Resources.Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_CanvasSetting3Value)
                _layout.CanvasConfiguration.Add(My.Resources.Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_CanvasSetting4)
                ' The palette name from Constants goes with the Constants.Palette3D GUID passed
                ' when the layout was constructed.
                _layout.CanvasConfiguration.Add(My.Resources.Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_CanvasSetting5, Constants.Palette3DName)
                _layout.CanvasConfiguration.Add(My.Resources.Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_CanvasSetting6)
                _layout.CanvasConfiguration.Add(My.Resources.Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_CanvasSetting7, My.Resources.Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_CanvasSetting7Value)
                _layout.CanvasConfiguration.Add(My.Resources.Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_CanvasSetting8, My.Resources.Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_CanvasSetting8Value)

                ' Creating the palette panel and adding it to the right area of the layout.
                Dim palette As New WorkspacePalettePanel(100, New Guid(My.Resources.Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_PaletteGuid))
                ' The palette panel is the only panel this code adds to the right area.
                _layout.AreaRight.Panels.Add(palette)
                ' Setting extent for the right area.
                _layout.AreaRight.InitialExtents.RelativeExtent = 50

                ' Creating the settings of the palette panel.
                Dim _ctrlSetupsSettings As StandaloneSettings = New StandaloneSettings(My.Resources.Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_SettingsNode1)
                ' The settings object is attached to the palette first and filled in by the calls
                ' that follow.
                palette.PaletteSettings = _ctrlSetupsSettings
                ' SetOrAddValue sets the key if it exists, otherwise adds it; each panel flag from
                ' here through Maximizable is written as False.
                _ctrlSetupsSettings.SetOrAddValue(My.Resources.Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_MoveModeHandle, False)
                _ctrlSetupsSettings.SetOrAddValue(My.Resources.Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_PanelPinned, False)
                _ctrlSetupsSettings.SetOrAddValue(My.Resources.Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_PanelifyAll, False)
                _ctrlSetupsSettings.SetOrAddValue(My.Resources.Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_ShowPanelCaption, False)
                _ctrlSetupsSettings.SetOrAddValue(My.Resources.Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_Collapsible, False)
                _ctrlSetupsSettings.SetOrAddValue(My.Resources.Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_ExpandedDefault, False)
                _ctrlSetupsSettings.SetOrAddValue(My.Resources.Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_Restorable, False)
                _ctrlSetupsSettings.SetOrAddValue(My.Resources.Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_Maximizable, False)
                ' The panel location takes the same resource string that the Name property
                ' returns.
                _ctrlSetupsSettings.SetOrAddValue(My.Resources.Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_PanelLocation, My.Resources.Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_Name)

                ' Each GetOrAddNode call goes one level deeper: ControlSetups1, then
                ' ControlSettings, then SimpleTreeView, then Type. The values set on
                ' typeNode are written at the end of that path.
                Dim ctrlSetups As SettingsNode = _ctrlSetupsSettings.GetOrAddNode(My.Resources.Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_ControlSetups1)
                ' ctrlSettings is kept in a variable because the PanelSettings branch further down
                ' also hangs off this node.
                Dim ctrlSettings As SettingsNode = ctrlSetups.GetOrAddNode(My.Resources.Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_ControlSettings)
                Dim simpleTreeView As SettingsNode = ctrlSettings.GetOrAddNode(My.Resources.Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_SimpleTreeView)
                Dim typeNode As SettingsNode = simpleTreeView.GetOrAddNode(My.Resources.Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_Type)
                ' The type name value is a resource string, stored as given without being loaded
                ' or checked here.
                typeNode.SetOrAddValue(My.Resources.Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_TypeName, My.Resources.Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_Simplebim6_Core_Common_TemplateKeybindings_dll)
                typeNode.SetOrAddValue(My.Resources.Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_Id, My.Resources.Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_SimpleTreeViewId)
                typeNode.SetOrAddValue(My.Resources.Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_DescriptionKey, My.Resources.Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_DescriptionValue)
                typeNode.SetOrAddValue(My.Resources.Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_ControlSetting4, My.Resources.Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_ControlSetting4Value)
                ' The value written here is CanvasSetting8Value, the same value given to canvas
                ' setting 8 in the canvas configuration.
                typeNode.SetOrAddValue(My.Resources.Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_ControlSetting5, My.Resources.Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_CanvasSetting8Value)
                typeNode.SetOrAddValue(My.Resources.Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_ControlSetting6, My.Resources.Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_ControlSetting6Value)
                ' This key and value pair is the same one added to the canvas configuration as
                ' setting 7, now written onto the tree-view type node.
                typeNode.SetOrAddValue(My.Resources.Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_CanvasSetting7, My.Resources.Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_CanvasSetting7Value)

                ' GetOrAddNode is called on ctrlSettings again and not on typeNode, so
                ' PanelSettings becomes a sibling of SimpleTreeView at the same depth.
                Dim panelSettings As SettingsNode = ctrlSettings.GetOrAddNode(My.Resources.Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_PanelSettings)
                Dim panelContent As SettingsNode = panelSettings.GetOrAddNode(My.Resources.Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_PanelContent)
                ' The active control setup GUID is stored as the raw resource string, without
                ' being parsed into a Guid.
                panelContent.SetOrAddValue(My.Resources.Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_ActiveCtrlSetupGuid, My.Resources.Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_ActiveCtrlSetupGuidValue)
            End If
            ' Callers get the cached instance, so any changes they make to it persist through all
            ' later reads.
            Return _layout
        End Get
    End Property

    'Gets the configuration information that is displayed in the Manage configurations dialog box.
    Public ReadOnly Property Configuration As ModuleConfiguration Implements IWithModuleConfiguration.Configuration
        Get
            ' Built on the first read only, in the same way as the layout.
            If _configuration Is Nothing Then
                _configuration = New ModuleConfiguration
                ' The configuration holds a single entry: the description text shown in the Manage
                ' configurations dialog.
                _configuration.Add(My.Resources.The_WorkspaceSeltaDexResults_workspace_allows_you_to_see_results_of_CTemplates_in_SeltaDex_Tool)
            End If
            ' Every read returns the same ModuleConfiguration, so entries added by callers stay on
            ' it.
            Return _configuration
        End Get
    End Property

End Class

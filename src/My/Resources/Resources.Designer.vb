Option Strict On
Option Explicit On

Imports System

Namespace My.Resources
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),  _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>  _
    Friend Module Resources
        
        Private resourceMan As Global.System.Resources.ResourceManager
        
        Private resourceCulture As Global.System.Globalization.CultureInfo
        
        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("Seltator.simplebim6.Addon.SeltaDex.Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property
        
        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Builds a material table from the IFC mat....
        '''</summary>
        Friend ReadOnly Property AddonSeltaDex_Description() As String
            Get
                Return ResourceManager.GetString("AddonSeltaDex_Description", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to {0} needs version {2} or later of the ho....
        '''</summary>
        Friend ReadOnly Property AddonSeltaDex_NotSupportedWarning() As String
            Get
                Return ResourceManager.GetString("AddonSeltaDex_NotSupportedWarning", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Version check.
        '''</summary>
        Friend ReadOnly Property AddonSeltaDex_ValidationError() As String
            Get
                Return ResourceManager.GetString("AddonSeltaDex_ValidationError", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property co2_cloud_icon_32x32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("co2-cloud-icon-32x32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property details_icon() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("details_icon", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property Error_Circle() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Error_Circle", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property excel_export() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("excel-export", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property ghost_smooth_32x32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ghost-smooth-32x32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property ghost_with_eyes_32x32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ghost_with_eyes_32x32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property global_warming_icon_32x32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("global_warming_icon_32x32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property login_icon() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("login_icon", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property Question32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Question 32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property Reset_colors_smooth_32x32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Reset colors smooth 32x32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property select_impact_icon() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("select_impact_icon", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property select_impact_icon_32x32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("select_impact_icon-32x32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property select_intensity_icon() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("select_intensity_icon", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property select_intensity_icon_32x32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("select_intensity_icon-32x32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property select_status_32x32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("select_status-32x32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to ActiveCtrlSetupGuid.
        '''</summary>
        Friend ReadOnly Property Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_ActiveCtrlSetupGuid() As String
            Get
                Return ResourceManager.GetString("Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_ActiveCtrlSetupGuid", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to 3f8a6c2d-91b4-4e5a-8d7c-0b2e4f6a1c95.
        '''</summary>
        Friend ReadOnly Property Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_ActiveCtrlSetupGuidValue() As String
            Get
                Return ResourceManager.GetString("Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_ActiveCtrlSetupGuidValue", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to MapCanvas.
        '''</summary>
        Friend ReadOnly Property Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_CanvasSetting1() As String
            Get
                Return ResourceManager.GetString("Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_CanvasSetting1", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Map3DCanvas.
        '''</summary>
        Friend ReadOnly Property Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_CanvasSetting2() As String
            Get
                Return ResourceManager.GetString("Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_CanvasSetting2", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Map3DCanvasView.
        '''</summary>
        Friend ReadOnly Property Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_CanvasSetting2Value() As String
            Get
                Return ResourceManager.GetString("Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_CanvasSetting2Value", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to SideBarCanvas.
        '''</summary>
        Friend ReadOnly Property Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_CanvasSetting3() As String
            Get
                Return ResourceManager.GetString("Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_CanvasSetting3", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to SideBarCanvasView.
        '''</summary>
        Friend ReadOnly Property Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_CanvasSetting3Value() As String
            Get
                Return ResourceManager.GetString("Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_CanvasSetting3Value", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to DocumentPreviewCanvas.
        '''</summary>
        Friend ReadOnly Property Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_CanvasSetting4() As String
            Get
                Return ResourceManager.GetString("Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_CanvasSetting4", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to PropertyEditorCanvas.
        '''</summary>
        Friend ReadOnly Property Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_CanvasSetting5() As String
            Get
                Return ResourceManager.GetString("Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_CanvasSetting5", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to TagsEditorCanvas.
        '''</summary>
        Friend ReadOnly Property Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_CanvasSetting6() As String
            Get
                Return ResourceManager.GetString("Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_CanvasSetting6", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to TasksEditorCanvas.
        '''</summary>
        Friend ReadOnly Property Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_CanvasSetting7() As String
            Get
                Return ResourceManager.GetString("Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_CanvasSetting7", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to TasksEditorCanvasView.
        '''</summary>
        Friend ReadOnly Property Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_CanvasSetting7Value() As String
            Get
                Return ResourceManager.GetString("Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_CanvasSetting7Value", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to DocumentRelationsEditorCanvas.
        '''</summary>
        Friend ReadOnly Property Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_CanvasSetting8() As String
            Get
                Return ResourceManager.GetString("Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_CanvasSetting8", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to DocumentRelationsEditorCanvasView.
        '''</summary>
        Friend ReadOnly Property Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_CanvasSetting8Value() As String
            Get
                Return ResourceManager.GetString("Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_CanvasSetting8Value", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Collapsible.
        '''</summary>
        Friend ReadOnly Property Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_Collapsible() As String
            Get
                Return ResourceManager.GetString("Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_Collapsible", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to ControlSetting4.
        '''</summary>
        Friend ReadOnly Property Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_ControlSetting4() As String
            Get
                Return ResourceManager.GetString("Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_ControlSetting4", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to ControlSetting4Value.
        '''</summary>
        Friend ReadOnly Property Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_ControlSetting4Value() As String
            Get
                Return ResourceManager.GetString("Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_ControlSetting4Value", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to ControlSetting5.
        '''</summary>
        Friend ReadOnly Property Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_ControlSetting5() As String
            Get
                Return ResourceManager.GetString("Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_ControlSetting5", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to ControlSetting6.
        '''</summary>
        Friend ReadOnly Property Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_ControlSetting6() As String
            Get
                Return ResourceManager.GetString("Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_ControlSetting6", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to ControlSetting6Value.
        '''</summary>
        Friend ReadOnly Property Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_ControlSetting6Value() As String
            Get
                Return ResourceManager.GetString("Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_ControlSetting6Value", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to ControlSettings.
        '''</summary>
        Friend ReadOnly Property Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_ControlSettings() As String
            Get
                Return ResourceManager.GetString("Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_ControlSettings", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to ControlSetups1.
        '''</summary>
        Friend ReadOnly Property Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_ControlSetups1() As String
            Get
                Return ResourceManager.GetString("Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_ControlSetups1", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Results of the SeltaDex tool.
        '''</summary>
        Friend ReadOnly Property Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_Description() As String
            Get
                Return ResourceManager.GetString("Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_Description", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Description.
        '''</summary>
        Friend ReadOnly Property Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_DescriptionKey() As String
            Get
                Return ResourceManager.GetString("Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_DescriptionKey", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Results tree.
        '''</summary>
        Friend ReadOnly Property Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_DescriptionValue() As String
            Get
                Return ResourceManager.GetString("Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_DescriptionValue", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to ExpandedDefault.
        '''</summary>
        Friend ReadOnly Property Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_ExpandedDefault() As String
            Get
                Return ResourceManager.GetString("Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_ExpandedDefault", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to 6d0f3b5e-2a8c-4e71-9f3d-8b5a1c7e4d22.
        '''</summary>
        Friend ReadOnly Property Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_Guid() As String
            Get
                Return ResourceManager.GetString("Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_Guid", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Id.
        '''</summary>
        Friend ReadOnly Property Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_Id() As String
            Get
                Return ResourceManager.GetString("Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_Id", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to SeltaDexResultsLayout.
        '''</summary>
        Friend ReadOnly Property Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_LayoutName() As String
            Get
                Return ResourceManager.GetString("Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_LayoutName", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Maximizable.
        '''</summary>
        Friend ReadOnly Property Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_Maximizable() As String
            Get
                Return ResourceManager.GetString("Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_Maximizable", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to MoveModeHandle.
        '''</summary>
        Friend ReadOnly Property Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_MoveModeHandle() As String
            Get
                Return ResourceManager.GetString("Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_MoveModeHandle", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to SeltaDex Results.
        '''</summary>
        Friend ReadOnly Property Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_Name() As String
            Get
                Return ResourceManager.GetString("Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_Name", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to 9c2e7a41-5b6d-4f08-a3e1-7d4b2c9f6e13.
        '''</summary>
        Friend ReadOnly Property Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_PaletteGuid() As String
            Get
                Return ResourceManager.GetString("Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_PaletteGuid", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to PanelContent.
        '''</summary>
        Friend ReadOnly Property Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_PanelContent() As String
            Get
                Return ResourceManager.GetString("Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_PanelContent", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to PanelifyAll.
        '''</summary>
        Friend ReadOnly Property Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_PanelifyAll() As String
            Get
                Return ResourceManager.GetString("Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_PanelifyAll", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to PanelLocation.
        '''</summary>
        Friend ReadOnly Property Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_PanelLocation() As String
            Get
                Return ResourceManager.GetString("Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_PanelLocation", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to PanelPinned.
        '''</summary>
        Friend ReadOnly Property Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_PanelPinned() As String
            Get
                Return ResourceManager.GetString("Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_PanelPinned", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to PanelSettings.
        '''</summary>
        Friend ReadOnly Property Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_PanelSettings() As String
            Get
                Return ResourceManager.GetString("Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_PanelSettings", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Restorable.
        '''</summary>
        Friend ReadOnly Property Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_Restorable() As String
            Get
                Return ResourceManager.GetString("Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_Restorable", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to ControlSetups.
        '''</summary>
        Friend ReadOnly Property Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_SettingsNode1() As String
            Get
                Return ResourceManager.GetString("Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_SettingsNode1", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to ShowPanelCaption.
        '''</summary>
        Friend ReadOnly Property Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_ShowPanelCaption() As String
            Get
                Return ResourceManager.GetString("Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_ShowPanelCaption", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Simplebim6.Core.Common.TemplateKeybindin....
        '''</summary>
        Friend ReadOnly Property Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_Simplebim6_Core_Common_TemplateKeybindings_dll() As String
            Get
                Return ResourceManager.GetString("Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_Simplebim6_Core_Common_TemplateKeybindings_dll", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to SimpleTreeView.
        '''</summary>
        Friend ReadOnly Property Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_SimpleTreeView() As String
            Get
                Return ResourceManager.GetString("Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_SimpleTreeView", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to SimpleTreeView.
        '''</summary>
        Friend ReadOnly Property Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_SimpleTreeViewId() As String
            Get
                Return ResourceManager.GetString("Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_SimpleTreeViewId", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Type.
        '''</summary>
        Friend ReadOnly Property Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_Type() As String
            Get
                Return ResourceManager.GetString("Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_Type", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to TypeName.
        '''</summary>
        Friend ReadOnly Property Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_TypeName() As String
            Get
                Return ResourceManager.GetString("Seltator_simplebim6_Addon_SeltaDex_Workspaces_WorkspaceSeltaDexResults_TypeName", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property Small64() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("small_64", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to The WorkspaceSeltaDexResults workspace a....
        '''</summary>
        Friend ReadOnly Property The_WorkspaceSeltaDexResults_workspace_allows_you_to_see_results_of_CTemplates_in_SeltaDex_Tool() As String
            Get
                Return ResourceManager.GetString("The_WorkspaceSeltaDexResults_workspace_allows_you_to_see_results_of_CTemplates_in_SeltaDex_Tool", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property ThreeDIcon() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("3d_icon", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property visualize_smooth_32x32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("visualize-smooth-32x32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace

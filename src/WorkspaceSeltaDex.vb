' Describes one workspace module to the host: fixed identity values, an always-enabled flag, a
' default layout and a module configuration. Layout and Configuration are each built on first read
' and cached in a field. Every later read therefore returns the same instance, and changes a
' caller makes to it persist. The layout makes the 3D palette the default, registers the canvases
' the module uses, and stacks two palette panels of one palette type in the left area.
Imports Datacubist.simplebim.Developer.Desktop.Common
Imports Datacubist.simplebim.Developer.Desktop.Workspace
Imports Datacubist.simplebim.Developer.Core
Imports Datacubist.simplebim.Editor.Desktop.Common

Public Class WorkspaceSeltaDex
    Implements IWorkspaceModule
    Implements IWithModuleConfiguration
    Private _layout As SimpleWorkspaceLayout
    Private _configuration As ModuleConfiguration

    ''' <summary>
    ''' A new Guid is parsed from the same literal on every read, so each read yields an equal
    ''' value.
    ''' </summary>
    Public ReadOnly Property Guid() As Guid Implements IModule.Guid
        Get
            Return New Guid("3d3ae228-3e79-4058-b3b3-d4be9d644d13")
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements IModule.Name
        Get
            Return "ID_Name"
        End Get
    End Property

    Public ReadOnly Property Description() As String Implements IModule.Description
        Get
            Return "ID_Description"
        End Get
    End Property

    Public ReadOnly Property Image() As Bitmap Implements IModule.Image
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property Enabled() As Boolean Implements IModule.Enabled
        Get
            ' The value is constant, so the module cannot be switched off through this property.
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Return default layout.
    ''' </summary>
    Public ReadOnly Property Layout() As WorkspaceLayoutBase Implements IWorkspaceModule.Layout
        Get
            ' The layout is built only while the field is still Nothing, so everything below runs
            ' once per module instance.
            If _layout Is Nothing Then
                ' Decide what is default palette for this module and which palette model is default in the palette.
                _layout = New SimpleWorkspaceLayout(New Guid(Constants.Palette3D), "DefaultPaletteModel")

                ' Set the essential canvases for the layout.
                _layout.CanvasConfiguration.Add("MapCanvas")
                _layout.CanvasConfiguration.Add("Map3DCanvas", "Map3DCanvasView")
                _layout.CanvasConfiguration.Add("SideBarCanvas", "SideBarCanvasView")
                _layout.CanvasConfiguration.Add("DocumentPreviewCanvas")
                _layout.CanvasConfiguration.Add("PropertyEditorCanvas", Constants.Palette3DName)
                _layout.CanvasConfiguration.Add("TagsEditorCanvas")
                _layout.CanvasConfiguration.Add("TasksEditorCanvas", "TasksEditorCanvasView")
                _layout.CanvasConfiguration.Add("DocumentRelationsEditorCanvas", "DocumentRelationsEditorCanvasView")

                ' The two left panels get sizes 65 and 35, which add up to 100, and both use the
                ' palette type below.
                Dim documentPaletteSize As Integer = 65
                Dim paletteType As New Guid("{099254B9-A4D0-476c-983D-F2A9BE8B79A5}")

                Dim leftSidePanel As WorkspacePalettePanel =
                        New WorkspacePalettePanel(documentPaletteSize, paletteType)
                _layout.AreaLeft.Panels.Add(leftSidePanel)
                _layout.AreaLeft.InitialExtents.RelativeExtent = 30

                ' Add palette configuration for each document type.
                leftSidePanel.PaletteConfiguration.Add("DocumentTypeIFC")
                leftSidePanel.PaletteConfiguration.Add("WorkspaceDocumentPalette")
                leftSidePanel.PaletteConfiguration.Add("DocumentTypeCityGML")
                leftSidePanel.PaletteConfiguration.Add("TasksEditorCanvas", "TasksEditorCanvasView")
                leftSidePanel.PaletteConfiguration.Add("PaletteKey1", "DocumentRelationsEditorCanvasView")
                leftSidePanel.PaletteConfiguration.Add("PaletteKey2", "PaletteType2")
                leftSidePanel.PaletteConfiguration.Add("PaletteKey3", "PaletteType3")
                leftSidePanel.PaletteConfiguration.Add("PaletteKey4", "PaletteType4")
                leftSidePanel.PaletteConfiguration.Add("PaletteKey5", "PaletteType5")
                leftSidePanel.PaletteConfiguration.Add("PaletteKey6", "PaletteType5")

                ' Reassigning leftSidePanel means the Add calls that follow configure the second
                ' panel. The first panel, already added to the area, keeps the entries set above.
                leftSidePanel = New WorkspacePalettePanel(35, paletteType)
                _layout.AreaLeft.Panels.Add(leftSidePanel)

                ' The second panel's list differs from the first. TasksEditorCanvas and
                ' PaletteKey1 map to other values, and PaletteKey4 and PaletteKey5 are left out.
                leftSidePanel.PaletteConfiguration.Add("DocumentTypeIFC")
                leftSidePanel.PaletteConfiguration.Add("WorkspaceDocumentPalette")
                leftSidePanel.PaletteConfiguration.Add("DocumentTypeCityGML")
                leftSidePanel.PaletteConfiguration.Add("TasksEditorCanvas", "PaletteType3")
                leftSidePanel.PaletteConfiguration.Add("PaletteKey1", "TasksEditorCanvasView")
                leftSidePanel.PaletteConfiguration.Add("PaletteKey2", "PaletteType2")
                leftSidePanel.PaletteConfiguration.Add("PaletteKey3", "PaletteType3")
                leftSidePanel.PaletteConfiguration.Add("PaletteKey6", "PaletteType5")


            End If
            Return _layout
        End Get
    End Property

    ''' <summary>
    ''' Returns workspace module configuration.
    ''' </summary>
    Public ReadOnly Property Configuration() As ModuleConfiguration Implements IWithModuleConfiguration.Configuration
        Get
            ' Created lazily like the layout, so the event list is registered once and later reads
            ' return the same configuration with its entries.
            If _configuration Is Nothing Then
                _configuration = New ModuleConfiguration()

                ' Register events.
                _configuration.Add("MODULE_SHOW")
            End If

            Return _configuration
        End Get
    End Property
End Class

' Registers the add-in with the desktop host, giving it a fixed identity, name, description and
' image. Enabled refuses to load below a minimum version and warns the user, ApplicationStartup
' puts template imports into silent mode, and Modules and Configuration list the module GUIDs,
' naming the first one as the configured module.
Imports System.Collections.ObjectModel
Imports System.Drawing
Imports Datacubist.simplebim.Developer.Core
Imports Datacubist.simplebim.Developer.Desktop
Imports Datacubist.simplebim.Editor.Core.Template


Public Class AddonSeltaDex
    Implements IDesktopAddonModule

    Implements IWithModuleConfiguration

    Public ReadOnly Property Guid As Guid Implements IDesktopAddonModule.Guid
        Get
            ' Constant, so the add-in keeps one identity across reads and across runs.
            Return New Guid("e20b31b2-2dd8-4c2f-bb74-fcbd86f0efd8")
        End Get
    End Property

    Public ReadOnly Property Name As String Implements IDesktopAddonModule.Name
        Get
            Return "SeltaDex"
        End Get
    End Property

    Public ReadOnly Property Description As String Implements IDesktopAddonModule.Description
        Get
            Return My.Resources.AddonSeltaDex_Description
        End Get
    End Property

    Public ReadOnly Property Image As Bitmap Implements IDesktopAddonModule.Image
        Get
            Return My.Resources.Small64
        End Get
    End Property

    Public ReadOnly Property Enabled As Boolean Implements IDesktopAddonModule.Enabled
        Get
            Dim version As New Version(My.Application.Info.Version.ToString)
            Dim minVer As New Version(6, 1, 3, 2)

            If minVer > version Then
                ' Shown on every failing read of Enabled, before False is returned.
                MsgBox(
                    String.Format(My.Resources.AddonSeltaDex_NotSupportedWarning, Name, version.ToString, minVer.ToString),
                    MsgBoxStyle.Exclamation,
                    My.Resources.AddonSeltaDex_ValidationError
                )
                Return False
            End If

            Return True
        End Get
    End Property

    Public Sub ApplicationClose() Implements IDesktopAddonModule.ApplicationClose
    End Sub

    Public Sub ApplicationStartup() Implements IDesktopAddonModule.ApplicationStartup
        ' A shared TemplateEngine flag; ApplicationClose does not reset it.
        TemplateEngine.ImportTemplateSilent = True
    End Sub

    Public ReadOnly Property Modules As ReadOnlyCollection(Of Guid) Implements IDesktopAddonModule.Modules
        Get
            ' Rebuilt on each read and wrapped read-only, so callers cannot change the four GUIDs.
            Dim lst As New List(Of Guid)
            lst.Add(New Guid("ebb6c3f6-1dec-4b6a-9879-b8696bcb1ce1"))
            lst.Add(New Guid("fc77f01f-4bad-4179-8b26-61c6ca53db4a"))
            lst.Add(New Guid("f86e77df-0fef-44c3-a12c-1d175d96fd18"))
            lst.Add(New Guid("a5e510c9-74ba-4631-88dc-6a88a15eada4"))
            Return lst.AsReadOnly
        End Get
    End Property

    Public ReadOnly Property Configuration As ModuleConfiguration Implements IWithModuleConfiguration.Configuration
        Get
            Dim cfg As New ModuleConfiguration
            ' Same GUID as the first entry of Modules; keep the two in step.
            cfg.Add("module", "ebb6c3f6-1dec-4b6a-9879-b8696bcb1ce1")
            Return cfg
        End Get
    End Property
End Class

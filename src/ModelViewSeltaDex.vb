' Defines a model-view module that the host editor loads, and hands it a fixed identity: a GUID, a
' name, a description, a default workspace GUID, always enabled and with no image. The class
' serves as its own model view. Configuration is built lazily with a single "productsheet" entry,
' and CreateConfigurations builds a one-time material pick solver using that same key. SetPlayer
' must supply the player before any code relies on _modelPlayer.
Imports Datacubist.simplebim.Editor.Desktop.Modules.Basic
Imports Datacubist.simplebim.Developer.Core
Imports Datacubist.simplebim.Developer.Core.DataCube.Query
Imports Datacubist.simplebim.Developer.Desktop
Imports Datacubist.simplebim.Developer.Desktop.Ribbon

Partial Public Class ModelViewSeltaDex
    Inherits ModelViewEditorBase
    Implements IModelViewModule, IWithModuleConfiguration, IWithRibbonTabs

    Private _workspaceToggleStateIsResults As Boolean

    Private _ghostToggleButton As RibbonToggleButton
    Private _ghostToggleButtonCalculation As RibbonToggleButton
    Private _buttonPublishResults As RibbonButton
    Private _buttonVisualize As RibbonButton
    Private _buttonSelectImpact As RibbonButton
    Private _buttonSelectIntensity As RibbonButton
    Private _buttonSelectStatus As RibbonButton
    Private _buttonMaterialDetails As RibbonButton
    Private _buttonLogin As RibbonButton

    ''' <summary>
    ''' These controls and credential strings are Shared, so the whole class holds one set of them
    ''' rather than one per module instance.
    ''' </summary>
    Private Shared WithEvents _usernameInput As RibbonTextBox
    Private Shared WithEvents _passwordInput As RibbonTextBox
    Private Shared WithEvents _showPasswordChars As RibbonCheckBox
    Private Shared _username As String
    Private Shared _password As String
    Private _importManually As Boolean

    Private _loggedin As Boolean
    Private _loginResults As OptimiWebServiceAPI.LoginResult

    Private WithEvents _materialBrowser As FormMaterialBrowser
    Private _materialBaseUrl As String
    Private _matIdDic As Dictionary(Of Datacubist.simplebim.Developer.Core.DataCube.DataModel.Row, String)
    Private _qtyOptions As RibbonOptionSet
    Private _publishIfcQuantities As Boolean

    Private _configuration As ModuleConfiguration

    Public ReadOnly Property Guid As System.Guid Implements IModelViewModule.Guid
        Get
            ' A new Guid is built from the same literal on every read, so the host always sees the
            ' same identity for this module.
            Return New System.Guid("a2b82357-064e-4b1d-8d01-580e5322f7ce")
        End Get
    End Property
    Public ReadOnly Property Name As String Implements IModelViewModule.Name
        Get
            Return "LCA"
        End Get
    End Property
    Public ReadOnly Property Description As String Implements IModelViewModule.Description
        Get
            Return "Multi-layer design calculator, hosting important construction data used in cost calculations. Works with SeltaDex."
        End Get
    End Property
    Public ReadOnly Property Enabled As Boolean Implements IModelViewModule.Enabled
        Get
            Return True
        End Get
    End Property
    Public ReadOnly Property Image As Bitmap Implements IModelViewModule.Image
        Get
            Return Nothing
        End Get
    End Property
    Public ReadOnly Property ModelView As Datacubist.simplebim.Developer.Core.DataCube.DataModelView.ModelView Implements IModelViewModule.ModelView
        Get
            ' The class inherits ModelViewEditorBase, so the module returns itself as the model
            ' view the host works with.
            Return Me
        End Get
    End Property
    Public ReadOnly Property DefaultWorkspaceGuid As System.Guid Implements IModelViewModule.DefaultWorkspaceGuid
        Get
            Return New System.Guid("14dee724-62dd-4a66-887b-71266b96a9b2")
        End Get
    End Property

    Public Sub SetPlayer(player As Datacubist.simplebim.Developer.Desktop.Players.SingleModelPlayer) Implements IModelViewModule.SetPlayer
        ' The player is kept in the base-class field _modelPlayer rather than in a field of this
        ' class.
        _modelPlayer = player
    End Sub

    Public ReadOnly Property Configuration() As ModuleConfiguration Implements IWithModuleConfiguration.Configuration
        Get
            ' The configuration is created on the first read and cached, so every later read
            ' returns that same instance.
            If _configuration Is Nothing Then
                _configuration = New ModuleConfiguration
                ' This key matches the second argument given to MaterialPickSolver in
                ' CreateConfigurations.
                _configuration.Add("productsheet")
            End If

            Return _configuration
        End Get
    End Property


    Public Overrides ReadOnly Property IncludeAll As Boolean
        Get
            Return False
        End Get
    End Property


    Protected Overrides Sub CreateConfigurations()
        ' Create the solver with a default index
        If _pickSolvers Is Nothing Then
            Dim solvers = New PickSolverCollection
            solvers.Add(New MaterialPickSolver("material", "productsheet"))
            ' The collection is assigned before CreateDefaultHierarchy runs, so that call already
            ' sees _pickSolvers set.
            _pickSolvers = solvers
            Call CreateDefaultHierarchy()
        End If
    End Sub

End Class

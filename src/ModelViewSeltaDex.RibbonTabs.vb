' Builds the two ribbon tabs the host editor shows for this model view, through the
' IWithRibbonTabs contract. GetRibbonTabs builds a Main tab with history, unit options, export,
' help and a toggle. It then builds a Settings tab with calculation, visualization, selection,
' credential and login tools. Tools that other code of the class needs are stored in fields, and
' several of them start disabled here. The method also sets _importManually from a saved settings
' file and _username/_password from stored web service settings, which other members of the class
' share.
Imports System.Web.Script.Serialization
Imports Seltator.simplebim6.Addon.SeltaDex.RestAPI
Imports Datacubist.simplebim.Core.Application
Imports Datacubist.simplebim.Developer.Core
Imports Datacubist.simplebim.Developer.Desktop
Imports Datacubist.simplebim.Developer.Desktop.Ribbon
Imports Datacubist.simplebim.Editor.Desktop.Modules.Basic
Imports O = System.Collections.ObjectModel

Partial Public Class ModelViewSeltaDex
    Inherits ModelViewEditorBase
    Implements IWithRibbonTabs


#Region "Properties"

#End Region

#Region "Methods"

#Region "Overrides"



#End Region

#Region "Functions"

    ''' <summary>
    ''' Returns the tabs in display order, Main first and then Settings. Each call creates new tool
    ''' instances and overwrites every tool field, so references kept from an earlier call no longer
    ''' match the tools in the returned list.
    ''' </summary>
    Public Function GetRibbonTabs() As List(Of RibbonTab) Implements IWithRibbonTabs.GetRibbonTabs

        Dim ribbons As New List(Of RibbonTab)

        '
        ' SimpleBIM Control tab
        '
        Dim extensionTab = New RibbonTab("Main", "1ClickLCA")
        ribbons.Add(extensionTab)
        Dim group = New RibbonGroup("History", "Undo & Redo")
        extensionTab.Groups.Add(group)
        ' The local button variable is reused for each plain button that nothing else needs. Only
        ' tools that later code reads or enables are kept in fields.
        Dim button = CreateUndoButton()
        group.Tools.Add(button)
        button = CreateRedoButton()
        group.Tools.Add(button)

        ' The second constructor argument matches the key of the first option added below,
        ' "Length_unit". The other choice is "Mass_unit", so the set offers exactly these two
        ' units.
        _qtyOptions = New RibbonOptionSet("Qty_group", "Length_unit")

        _qtyOptions.Options.Add(New RibbonOption("Length_unit", "Length (m)"))
        _qtyOptions.Options.Add(New RibbonOption("Mass_unit", "Mass (kg)"))

        ' BeginGroup is set on the first tool of each cluster within a group: the unit options,
        ' the Main export button, the Main toggle, and several Settings tools.
        _qtyOptions.BeginGroup = True
        group.Tools.Add(_qtyOptions)

        ' This Main-tab export uses the key "Export". The Settings tab may add a second Excel
        ' export with the distinct key "ExportToExcel", so the two never share a key.
        button = New RibbonButton("Export", "Export to Excel", RibbonButtonSize.Large, False, My.Resources.Small64)
        button.BeginGroup = True
        button.ToolTipText = "To Excel"
        group.Tools.Add(button)
        button = New RibbonButton("Help", "Help", RibbonButtonSize.Large, False, My.Resources.Question32)
        button.ToolTipText = "Go to the resources of SeltaDex (open in non-headless browser)"
        group.Tools.Add(button)
        ' This toggle has the same captions, tooltip and images as the Settings-tab toggle but
        ' uses the key "CalculationState" instead of "Boo". Only the key and the field
        ' (_ghostToggleButtonCalculation versus _ghostToggleButton) tell them apart.
        _ghostToggleButtonCalculation = New RibbonToggleButton("CalculationState", "Boo", "NOTboo", RibbonButtonSize.Large, My.Resources.ghost_with_eyes_32x32, My.Resources.ghost_with_eyes_32x32, False)
        _ghostToggleButtonCalculation.BeginGroup = True
        _ghostToggleButtonCalculation.ToolTipText = "Show/Hide Ghost (Boo!)"
        group.Tools.Add(_ghostToggleButtonCalculation)

        extensionTab = New RibbonTab("Settings", "Settings")
        ribbons.Add(extensionTab)
        group = New RibbonGroup("Calculation", "Calculation")
        extensionTab.Groups.Add(group)
        ' A fresh settings object is filled from file. If loading fails, manual import falls back
        ' to False, so the optional Excel export button at the end of the Settings group is left
        ' out.
        Dim seltaDexSettings = New OneClickSettings
        Dim settingsLoaded = Me.TryLoadSeltaDexSettingsFromFile(seltaDexSettings)

        If Not settingsLoaded Then
            _importManually = False
        Else
            _importManually = seltaDexSettings.loadManually
        End If

        ' Publish, Visualize Impact, Select Indicator, Select Intensity, Select Status and Details
        ' all start with Enabled = False. They are held in fields so other code of the class can
        ' enable them; nothing in this method turns them on.
        _buttonPublishResults = New RibbonButton("3dModel", "Publish On SeltaDex", RibbonButtonSize.Large, False, My.Resources.ThreeDIcon)

        _buttonPublishResults.ToolTipText = "Publish Results on SeltaDex"
        _buttonPublishResults.Enabled = False
        group.Tools.Add(_buttonPublishResults)
        _buttonVisualize = New RibbonButton("VisualizeImpact", "Visualize Impact", RibbonButtonSize.Large, False, My.Resources.visualize_smooth_32x32)
        _buttonVisualize.ToolTipText = "Visualize Impact"
        _buttonVisualize.Enabled = False

        ' Each visualization choice is a menu item under _buttonVisualize, identified by its key:
        ' Impact_kg_per_m2, Impact_m3 or Impact_pcs. The items themselves are enabled while their
        ' parent button is not.
        Dim buttonVisualizeKgPerM2 = New RibbonMenuItem("Impact_kg_per_m2", "Environmental Impact / m2", False)
        buttonVisualizeKgPerM2.ToolTipText = "Environmental Impact / m2"
        buttonVisualizeKgPerM2.Enabled = True
        _buttonVisualize.MenuItems.Add(buttonVisualizeKgPerM2)

        Dim buttonVisualizeM3 = New RibbonMenuItem("Impact_m3", "Environmental Impact / m3", False)
        buttonVisualizeM3.ToolTipText = "Environmental Impact / m3"
        buttonVisualizeM3.Enabled = True
        _buttonVisualize.MenuItems.Add(buttonVisualizeM3)

        Dim buttonVisualizePiece = New RibbonMenuItem("Impact_pcs", "Environmental Impact / pcs (length)", False)
        buttonVisualizePiece.ToolTipText = "Environmental Impact / pcs (length)"
        buttonVisualizePiece.Enabled = True
        _buttonVisualize.MenuItems.Add(buttonVisualizePiece)

        group.Tools.Add(_buttonVisualize)

        'indicator selection
        _buttonSelectImpact = New RibbonButton("EnvironmentalImpactSelection", "Select Indicator", RibbonButtonSize.Large, False, My.Resources.select_impact_icon)
        _buttonSelectImpact.ToolTipText = "Select indicator to visualize"
        _buttonSelectImpact.Enabled = False

        Dim subButton = New RibbonMenuItem("Global_warming_potential", "Global warming potential (kg CO2e)", False)
        subButton.ToolTipText = "Global warming potential (kg CO2e)"
        subButton.Enabled = True

        _buttonSelectImpact.MenuItems.Add(subButton)

        subButton = New RibbonMenuItem("Ozone_depletion_potential", "Ozone depletion potential (kg CFC-11e)", False)
        subButton.ToolTipText = "Ozone depletion potential (kg CFC-11e)"
        subButton.Enabled = True

        _buttonSelectImpact.MenuItems.Add(subButton)

        subButton = New RibbonMenuItem("Acidification_potential_of_land_and_water", "Acidification potential of land and water (kg SO2e)", False)
        subButton.ToolTipText = "Acidification potential of land and water (kg SO2e)"
        subButton.Enabled = True

        _buttonSelectImpact.MenuItems.Add(subButton)

        subButton = New RibbonMenuItem("Eutrophication_potential", "Eutrophication potential (kg PO43-e)", False)
        subButton.ToolTipText = "Eutrophication potential (kg PO43-e)"
        subButton.Enabled = True

        _buttonSelectImpact.MenuItems.Add(subButton)

        group.Tools.Add(_buttonSelectImpact)

        'select intensity

        _buttonSelectIntensity = New RibbonButton("IntensitySelection", "Select Intensity", RibbonButtonSize.Large, False, My.Resources.select_intensity_icon)
        _buttonSelectIntensity.ToolTipText = "Select intensity"
        _buttonSelectIntensity.Enabled = False

        Dim subButtonIntensity = New RibbonMenuItem("kg_CO2e_m2", "kg CO2e/m2", False)
        subButtonIntensity.ToolTipText = "kg CO2e/m2"
        subButtonIntensity.Enabled = True

        _buttonSelectIntensity.MenuItems.Add(subButtonIntensity)

        subButtonIntensity = New RibbonMenuItem("kg_CO2e_m3", "kg CO2e/m3", False)
        subButtonIntensity.ToolTipText = "kg CO2e/m3"
        subButtonIntensity.Enabled = True

        _buttonSelectIntensity.MenuItems.Add(subButtonIntensity)

        subButtonIntensity = New RibbonMenuItem("kg_CO2e_m_based_piece", "kg CO2e/m", False)
        subButtonIntensity.ToolTipText = "kg CO2e/m"
        subButtonIntensity.Enabled = True

        _buttonSelectIntensity.MenuItems.Add(subButtonIntensity)

        subButtonIntensity = New RibbonMenuItem("kg_CO2e_piece", "kg CO2e/pcs (length based)", False)
        subButtonIntensity.ToolTipText = "kg CO2e/pcs (length based)"
        subButtonIntensity.Enabled = True

        _buttonSelectIntensity.MenuItems.Add(subButtonIntensity)

        group.Tools.Add(_buttonSelectIntensity)

        _buttonSelectStatus = New RibbonButton("SelectStatus", "Select Status", RibbonButtonSize.Large, False, My.Resources.select_status_32x32)
        _buttonSelectStatus.ToolTipText = "Make a selection of objects based on configuration status"
        _buttonSelectStatus.Enabled = False

        ' The status items split objects by material configuration, per their tooltips. The first
        ' selects objects that have the service's material configured and no other materials. The
        ' second selects objects with other materials only.
        Dim subButtonStatus = New RibbonMenuItem("1ClickLCA_object_specified", "1ClickLCA Specified And Others", False)
        subButtonStatus.ToolTipText = "Objects that have 1ClickLCA material configurated and does not have other materials than 1ClickLCA configurated"
        subButtonStatus.Enabled = True
        _buttonSelectStatus.MenuItems.Add(subButtonStatus)

        subButtonStatus = New RibbonMenuItem("1ClickLca_object_forgotten", "Others Only", False)
        subButtonStatus.ToolTipText = "Objects that do not have 1ClickLCA material configurated and does have other material configurated"
        subButtonStatus.Enabled = True
        _buttonSelectStatus.MenuItems.Add(subButtonStatus)

        group.Tools.Add(_buttonSelectStatus)

        ' This Settings-tab toggle is kept in _ghostToggleButton and starts a new cluster within
        ' the Calculation group.
        _ghostToggleButton = New RibbonToggleButton("Boo", "Boo", "NOTboo", RibbonButtonSize.Large, My.Resources.ghost_with_eyes_32x32, My.Resources.ghost_with_eyes_32x32, False)
        _ghostToggleButton.ToolTipText = "Show/Hide Ghost (Boo!)"
        _ghostToggleButton.BeginGroup = True
        group.Tools.Add(_ghostToggleButton)

        ' Visualize Climate and Reset Colors are always added enabled and are not stored in
        ' fields, so only their keys identify them.
        button = New RibbonButton("VisualizeClimate", "Visualize Climate", RibbonButtonSize.Large, False, My.Resources.visualize_smooth_32x32)
        button.ToolTipText = "Visualize Climate"
        group.Tools.Add(button)
        button = New RibbonButton("Reset", "Reset Colors", RibbonButtonSize.Large, False, My.Resources.Reset_colors_smooth_32x32)
        button.ToolTipText = "Reset Colors"
        group.Tools.Add(button)

        ' Details opens a new cluster and stays disabled until other code of the class enables it
        ' through _buttonMaterialDetails.
        _buttonMaterialDetails = New RibbonButton("MaterialDetails", "Details", RibbonButtonSize.Large, False, My.Resources.details_icon)
        _buttonMaterialDetails.ToolTipText = "Open details for materials and environmental impacts on the new window"
        _buttonMaterialDetails.BeginGroup = True
        _buttonMaterialDetails.Enabled = False
        group.Tools.Add(_buttonMaterialDetails)

        _usernameInput = New RibbonTextBox("Username", "Enter Email:")
        _usernameInput.BeginGroup = True
        _usernameInput.ToolTipText = "Input the SeltaDex username"
        _usernameInput.InitialWidth = 300
        ' The stored username and password are read into the shared fields. An empty or missing
        ' username shows the placeholder "<insert email>", so the box text alone does not show
        ' whether a username exists.
        OptimiWebServiceAPI.TryGetSettings(_username, _password)
        If Not String.IsNullOrEmpty(_username) Then
            _usernameInput.Text = _username
        Else
            _usernameInput.Text = "<insert email>"
        End If
        group.Tools.Add(_usernameInput)

        ' The password box is filled only when a stored password exists, otherwise it stays empty.
        ' The "*" PasswordChar masks typed characters.
        _passwordInput = New RibbonTextBox("Password", "Enter_password")
        _passwordInput.ToolTipText = "Input the SeltaDex password"
        _passwordInput.PasswordChar = "*"
        _passwordInput.InitialWidth = 300
        If Not String.IsNullOrEmpty(_password) Then
            _passwordInput.Text = _password
        End If

        group.Tools.Add(_passwordInput)
        ' The show-password check box is held in a field so other code of the class can read its
        ' state. Nothing here links it to the masking.
        _showPasswordChars = New RibbonCheckBox("ShowPassword", "Show password")
        group.Tools.Add(_showPasswordChars)

        ' Login comes after the credential boxes in the same group, so its handler can read both
        ' text boxes through their fields.
        _buttonLogin = New RibbonButton("Login", "Login", RibbonButtonSize.Large, False, My.Resources.login_icon)
        _buttonLogin.ToolTipText = "Login to the 1ClickLCA portal"
        group.Tools.Add(_buttonLogin)

        ' The extra Excel export is appended last, only when the loaded settings asked for manual
        ' import. With no settings file or loadManually False, the Settings tab ends at Login.
        If _importManually Then
            button = New RibbonButton("ExportToExcel", "Export To Excel", RibbonButtonSize.Large, False, My.Resources.excel_export)
            button.ToolTipText = "Export to Excel"
            button.BeginGroup = True
            group.Tools.Add(button)
        End If

        Return ribbons

    End Function

#End Region

#End Region
End Class

' Builds the editor's ribbon as two groups and appends them to the inherited _ribbonGroups list.
' The first group holds undo and redo, an option set and two buttons. The second holds export and
' visualisation buttons, several with drop-down menus, a ghost toggle and a reset button. The
' option set and the toggle are kept in fields, so other parts of the class can reach them after
' this method has run. Everything else is reachable only through the groups' Tools collections.
Imports Datacubist.simplebim.Developer.Core
Imports Datacubist.simplebim.Developer.Desktop
Imports Datacubist.simplebim.Developer.Desktop.Ribbon
Imports Datacubist.simplebim.Editor.Desktop.Modules.Basic

Partial Public Class ModelViewSeltaDex
    Inherits ModelViewEditorBase
    Implements IModelViewModule
    Implements IWithModuleConfiguration
    Implements IWithRibbonTabs


    ''' <summary>
    ''' Appends two groups on each call and never clears _ribbonGroups first, so a second call would
    ''' leave four groups in the list. The first group is added before the second, which sets their
    ''' order in the list.
    ''' </summary>
    Protected Overrides Sub CreateRibbonGroups()
        Dim group As New RibbonGroup("Actions", LookupString(76))
        ' Undo and redo come from base-class helpers, and both are added to the group before any
        ' other tool.
        Dim button As RibbonButton = CreateUndoButton()
        group.Tools.Add(button)
        button = CreateRedoButton()
        group.Tools.Add(button)

        ' The second constructor argument, "IFC_model", matches the key of the first option added
        ' below. Without an option with that key, the set would name a default that none of its
        ' entries carries.
        _qtyOptions = New RibbonOptionSet("IFC_search", "IFC_model")
        _qtyOptions.Options.Add(New RibbonOption("IFC_model", "IFC model"))
        _qtyOptions.Options.Add(New RibbonOption("Model_data", "Model data"))
        ' BeginGroup marks the option set as the start of a new section of the group, which
        ' divides it from undo and redo.
        _qtyOptions.BeginGroup = True
        group.Tools.Add(_qtyOptions)

        ' The button variable is reused for each new button. Reassigning it is harmless because
        ' every earlier button is already held by group.Tools.
        button = New RibbonButton(LookupString(3268), LookupString(76), RibbonButtonSize.Large, False, My.Resources.Small64)
        button.BeginGroup = True
        button.ToolTipText = LookupString(3306)
        group.Tools.Add(button)

        button = New RibbonButton(LookupString(3500), LookupString(3532), RibbonButtonSize.Large, False, My.Resources.Question32)
        button.ToolTipText = LookupString(3554)
        group.Tools.Add(button)
        ' The first group is appended only after all of its tools are in place.
        _ribbonGroups.Add(group)

        ' Reassigning group does not affect the first group, because _ribbonGroups already holds a
        ' reference to it.
        group = New RibbonGroup(LookupString(3716), LookupString(3734))

        ' Here the fourth constructor argument is False. Each button below that receives MenuItems
        ' passes True, although the last button passes True and gets none.
        button = New RibbonButton("Export_data", "Export", RibbonButtonSize.Large, False, My.Resources.excel_export)
        button.ToolTipText = "Export model properties and LCA data from elements to Microsoft Excel report."
        group.Tools.Add(button)

        ' This single menu-item variable is reused for every drop-down entry under the next three
        ' buttons. Each item is added to its button before the variable is reassigned.
        Dim ribbonMenuItem As RibbonMenuItem
        button = New RibbonButton("Scopeonline_export", "Scope Online", RibbonButtonSize.Large, True, My.Resources.visualize_smooth_32x32)
        button.ToolTipText = "Connect simplebim with Scope Online to track your project or help organizations reduce their emissions and offer their customers net-zero emissions goods and services. You can sign up for a Scope Online subscription here"
        button.Enabled = True
        ribbonMenuItem = New RibbonMenuItem("Activate_scope_online", "Export data", False)
        ribbonMenuItem.ToolTipText = "With Scope Online it is easy to export data and share the project’s impact with colleagues, clients or directly to social"
        ribbonMenuItem.Enabled = True
        button.MenuItems.Add(ribbonMenuItem)
        ribbonMenuItem = New RibbonMenuItem(LookupString(4276), LookupString(4318), False)
        ribbonMenuItem.ToolTipText = LookupString(4354)
        ribbonMenuItem.Enabled = True
        button.MenuItems.Add(ribbonMenuItem)
        ribbonMenuItem = New RibbonMenuItem(LookupString(4500), LookupString(4536), False)
        ribbonMenuItem.ToolTipText = LookupString(4552)
        ribbonMenuItem.Enabled = True
        button.MenuItems.Add(ribbonMenuItem)
        group.Tools.Add(button)

        ' This button's menu items and those under the next button share caption and tooltip
        ' lookups. For example, both first items read tooltip 4876. Only their first constructor
        ' arguments differ, which keeps the entries distinct.
        button = New RibbonButton("Open_calculator", "Open calculator", RibbonButtonSize.Large, True, My.Resources.visualize_smooth_32x32)
        button.ToolTipText = "Open Calculator"
        button.Enabled = True
        ' The caption is a literal string, while the key comes from a lookup. The button above and
        ' the one below follow the same pattern.
        ribbonMenuItem = New RibbonMenuItem(LookupString(4832), "Export data", False)
        ribbonMenuItem.ToolTipText = LookupString(4876)
        ribbonMenuItem.Enabled = True
        button.MenuItems.Add(ribbonMenuItem)
        ribbonMenuItem = New RibbonMenuItem(LookupString(4982), LookupString(5014), False)
        ribbonMenuItem.ToolTipText = LookupString(5054)
        ribbonMenuItem.Enabled = True
        button.MenuItems.Add(ribbonMenuItem)
        ribbonMenuItem = New RibbonMenuItem(LookupString(5182), LookupString(5214), False)
        ribbonMenuItem.ToolTipText = LookupString(5254)
        ribbonMenuItem.Enabled = True
        button.MenuItems.Add(ribbonMenuItem)
        ribbonMenuItem = New RibbonMenuItem(LookupString(5380), LookupString(5422), False)
        ribbonMenuItem.ToolTipText = LookupString(5452)
        ribbonMenuItem.Enabled = True
        button.MenuItems.Add(ribbonMenuItem)
        group.Tools.Add(button)

        button = New RibbonButton("Visualise_life_span", "Phase data", RibbonButtonSize.Large, True, My.Resources.visualize_smooth_32x32)
        button.ToolTipText = "Visualise life cycle phases (for example impact data for end of life phase or reference service life)"
        button.Enabled = True
        ribbonMenuItem = New RibbonMenuItem(LookupString(5764), "Export data", False)
        ribbonMenuItem.ToolTipText = LookupString(4876)
        ribbonMenuItem.Enabled = True
        button.MenuItems.Add(ribbonMenuItem)
        ribbonMenuItem = New RibbonMenuItem(LookupString(5814), LookupString(5014), False)
        ribbonMenuItem.ToolTipText = LookupString(5054)
        ribbonMenuItem.Enabled = True
        button.MenuItems.Add(ribbonMenuItem)
        ribbonMenuItem = New RibbonMenuItem(LookupString(5852), LookupString(5214), False)
        ribbonMenuItem.ToolTipText = LookupString(5254)
        ribbonMenuItem.Enabled = True
        button.MenuItems.Add(ribbonMenuItem)
        ribbonMenuItem = New RibbonMenuItem(LookupString(5890), LookupString(5422), False)
        ribbonMenuItem.ToolTipText = LookupString(5452)
        ribbonMenuItem.Enabled = True
        button.MenuItems.Add(ribbonMenuItem)
        group.Tools.Add(button)

        button = New RibbonButton(LookupString(5938), LookupString(5966), RibbonButtonSize.Large, True, My.Resources.visualize_smooth_32x32)
        button.ToolTipText = LookupString(5996)
        button.Enabled = True

        ' These three items use separate variables instead of the shared menu-item variable, but
        ' they are added to the button in the same way.
        Dim infoButton As New RibbonMenuItem("Info_on_properties", "Info on properties", False)
        infoButton.ToolTipText = "Show info on IFC Properties, their categories and the values they may take."
        infoButton.Enabled = True
        button.MenuItems.Add(infoButton)

        Dim unusedProperty As New RibbonMenuItem("Hide_unused_properties", "Hide unused properties", False)
        unusedProperty.ToolTipText = "Help i can not see all properties"
        unusedProperty.Enabled = True
        button.MenuItems.Add(unusedProperty)

        Dim configuredProperty As New RibbonMenuItem("Show_only_configured_properties", "Show only configured properties", False)
        configuredProperty.ToolTipText = "Show only properties tagged to categories. Import alternative settings tab from the configuration files tab."
        configuredProperty.Enabled = True
        button.MenuItems.Add(configuredProperty)
        group.Tools.Add(button)

        ' The toggle is stored in a field so that other code in the class can read or change its
        ' state. It takes two images, one for each of its states, and the final True is passed in
        ' the constructor.
        _ghostToggleButton = New RibbonToggleButton("Ghost_settings", "Ghost", "Change the transparency of the unselected elements.", RibbonButtonSize.Large, My.Resources.ghost_smooth_32x32, My.Resources.ghost_with_eyes_32x32, True)
        _ghostToggleButton.ToolTipText = "Make unselected elements partially transparent or adjust the level of transparency."
        group.Tools.Add(_ghostToggleButton)

        button = New RibbonButton("Reset", "Reset", RibbonButtonSize.Large, False, My.Resources.Reset_colors_smooth_32x32)
        button.ToolTipText = "Reset colours to what they were before making changes"
        group.Tools.Add(button)

        ' This button has the same literal string for its key and its caption.
        button = New RibbonButton("Ifc_elements_to_library", "Ifc_elements_to_library", RibbonButtonSize.Large, True, My.Resources.Question32)
        button.ToolTipText = "Show a list of IFC product families"
        button.Enabled = True
        group.Tools.Add(button)

        ' The second group is appended after the first, completing the two groups that this method
        ' contributes.
        _ribbonGroups.Add(group)

    End Sub

End Class

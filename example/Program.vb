Imports Datacubist.simplebim.Developer.Core
Imports Datacubist.simplebim.Developer.Core.DataCube.DataModel
Imports Datacubist.simplebim.Developer.Core.DataCube.DataModelView
Imports Datacubist.simplebim.Developer.Core.DataCube.Query
Imports Datacubist.simplebim.Developer.Desktop.Geometry3D
Imports Datacubist.simplebim.Developer.Desktop.Players
Imports Datacubist.simplebim.Developer.Desktop.Ribbon
Imports Datacubist.simplebim.Developer.Desktop.Workspace
Imports Datacubist.simplebim.Editor.Core.Template
Imports Datacubist.simplebim.Editor.Desktop.Common
Imports Seltator.simplebim6.Addon.SeltaDex

''' <summary>
''' The example host: does the host program's part for the add-on. It registers the add-on, creates
''' its modules, opens the model file given on the command line, applies the template tools and
''' shows the host frame with the module's ribbon, the model's tables and the 3D palette's objects.
''' </summary>
Module Program
    Private addonView As ModelViewSeltaDex
    Private player As SingleModelPlayer
    Private palette As palette3DBase
    Private tableBox As ComboBox
    Private grid As DataGridView
    Private objects As ListView
    Private statusLabel As ToolStripStatusLabel
    Private busy As Boolean
    ' Each ribbon control's refresh from its ribbon tool, run after every click.
    Private ReadOnly syncs As New List(Of Action)

    Sub Main(args As String())
        ' Without a model path the program prints the usage line and exits before the add-on is
        ' created.
        If args.Length < 1 Then Console.WriteLine("usage: SeltaDexHost <model file>") : Return

        ' 1. Add-on registration.
        Dim addon As New AddonSeltaDex
        ' A disabled add-on stops the program before startup or module loading, so
        ' ApplicationClose is never reached either.
        If Not addon.Enabled Then Return
        addon.ApplicationStartup()
        Broker.Frame.ModuleLoader.Load(addon)
        ' Each module entry is printed through its ToString, joined with commas.
        Console.WriteLine("add-on " & addon.Name & " modules: " & String.Join(", ", addon.Modules.Select(Function(g) g.ToString())))
        Console.WriteLine("add-on " & addon.Name & " configuration: " & Entries(addon.Configuration))
        TemplateEngine.Templates("IFC2x3") = New TemplateInfo("IFC2x3", "1")

        ' 2. The modules the add-on offers.
        addonView = New ModelViewSeltaDex
        Console.WriteLine("model view: " & addonView.Guid.ToString() & " " & addonView.Name & " (" & Entries(addonView.Configuration) & ")")
        ' Both workspaces are cast to IWithModuleConfiguration for printing, so a workspace that
        ' does not implement it makes DirectCast throw here.
        For Each workspace In New IWorkspaceModule() {New WorkspaceSeltaDex, New WorkspaceSeltaDexResults}
            Dim layout = workspace.Layout
            Console.WriteLine("workspace: " & workspace.Guid.ToString() & " " & workspace.Name & " (" & layout.GetType().Name & "; " & Entries(DirectCast(workspace, IWithModuleConfiguration).Configuration) & ")")
        Next
        Dim toolAdd As New ToolAddMaterialTable
        Dim toolPopulate As New ToolPopulateMaterialTable

        ' 3. The model: the view is built for it, gets its player, and the template tools run on it.
        Dim model = ModelFile.Load(args(0))
        ' Order matters: the view is opened on the model first, then gets a player built from that
        ' model and view, and only then do the template tools run on it.
        addonView.Open(model)
        player = New SingleModelPlayer(model, addonView)
        addonView.SetPlayer(player)
        toolAdd.Apply(addonView)
        toolPopulate.Apply(addonView)
        ' Takes the first 3D palette instance the player holds; an empty result makes the index
        ' throw.
        palette = DirectCast(player.GetPaletteInstances(palette3DBase.PaletteTypeId)(0), palette3DBase)

        ' 4. The host frame: ribbon groups and tabs, the tables beside the 3D palette, a status line.
        Dim frame = Broker.Frame
        frame.Text = addon.Name & " - " & model.Name
        frame.Size = New Size(1200, 800)
        ' The host's own tab holds the module's ribbon groups; the module's ribbon tabs follow it.
        Dim tabs As New TabControl With {.Dock = DockStyle.Top, .Height = 120}
        tabs.TabPages.Add(New TabPage(addonView.Name))
        ' The host tab carries no Tag, so selecting it later raises no RibbonTabClick; its tools
        ' go through ClickGroupTool instead.
        tabs.TabPages(0).Controls.Add(BuildStrip(addonView.RibbonGroups, Sub(key) Act(Sub() addonView.ClickGroupTool(key))))
        For Each ribbonTab In addonView.GetRibbonTabs()
            Dim page As New TabPage(ribbonTab.Caption) With {.Tag = ribbonTab.Key}
            ' Tools on module tabs report both the tab key and the tool key, and go through Act so
            ' the ribbon and panes refresh after the click.
            page.Controls.Add(BuildStrip(ribbonTab.Groups, Sub(key) Act(Sub() addonView.RibbonToolClick(ribbonTab.Key, key))))
            tabs.TabPages.Add(page)
        Next
        ' Only module tabs have a Tag, which holds the tab key sent to the add-on.
        AddHandler tabs.Selected, Sub(sender, e) If e.TabPage.Tag IsNot Nothing Then Act(Sub() addonView.RibbonTabClick(CStr(e.TabPage.Tag)))

        tableBox = New ComboBox With {.Dock = DockStyle.Top, .DropDownStyle = ComboBoxStyle.DropDownList}
        tableBox.Items.AddRange(model.Tables.ToArray())
        ' Choosing a table rebuilds the grid from that table's in-scope rows.
        AddHandler tableBox.SelectedIndexChanged, Sub() ShowTable()
        grid = New DataGridView With {.Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False, .RowHeadersVisible = False,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect}
        ' The busy flag keeps grid rebuilds in ShowTable from pushing selections to the player;
        ' each row's Tag holds the RowView that ShowTable stored.
        AddHandler grid.SelectionChanged, Sub() If Not busy Then Run(Sub() player.SetRowViewSelection(New RowViewCollection(grid.SelectedRows.Cast(Of DataGridViewRow)().Select(Function(r) DirectCast(r.Tag, RowView)))))
        objects = New ListView With {.Dock = DockStyle.Fill, .View = View.Details, .FullRowSelect = True, .MultiSelect = False, .HideSelection = False}
        Array.ForEach({"Object", "Table", "Colour", "Transparency", "Visible"}, Sub(header) objects.Columns.Add(header, 90))
        ' MultiSelect is off, so the first selected item is the whole pick; busy suppresses the
        ' events raised while ShowPalette clears and refills the list.
        AddHandler objects.SelectedIndexChanged, Sub() If Not busy AndAlso objects.SelectedItems.Count > 0 Then Run(Sub() Pick(DirectCast(objects.SelectedItems(0).Tag, RowView)))
        ' Any palette change re-reads the object list, so visibility and colours stay current.
        AddHandler palette.Changed, Sub() ShowPalette()
        Dim split As New SplitContainer With {.Dock = DockStyle.Fill, .Width = 1200, .SplitterDistance = 720}
        ' Windows Forms docks controls in reverse of their order in the collection, so the
        ' Top-docked box takes its strip first and the Fill grid takes the rest; the same
        ' reasoning orders the frame's controls below.
        split.Panel1.Controls.AddRange(New Control() {grid, tableBox})
        split.Panel2.Controls.AddRange(New Control() {objects, New Label With {.Text = "3D palette: object rows", .Dock = DockStyle.Top, .Height = 22}})
        Dim status As New StatusStrip
        statusLabel = New ToolStripStatusLabel("Pick an object in the 3D palette list.")
        status.Items.Add(statusLabel)
        frame.Controls.AddRange(New Control() {split, status, tabs})

        ' Setting SelectedItem raises SelectedIndexChanged, which fills the grid before the frame
        ' opens; if the keyed lookup gives Nothing, the first table is used, and with no tables
        ' nothing is selected.
        tableBox.SelectedItem = If(model.Tables("UNREADABLE_1180"), model.Tables.FirstOrDefault())
        ' The first RefreshAll waits for Shown so every control registered in syncs takes its
        ' tool's state once the window exists.
        AddHandler frame.Shown, Sub() RefreshAll()
        ' Pairs with ApplicationStartup above.
        AddHandler frame.FormClosed, Sub() addon.ApplicationClose()

        ' Lets a check close the window by itself: SELTADEX_HOST_EXIT_AFTER_MS=5000.
        Dim exitAfter = Environment.GetEnvironmentVariable("SELTADEX_HOST_EXIT_AFTER_MS")
        If Not String.IsNullOrEmpty(exitAfter) Then
            ' The variable must hold a whole number of milliseconds for CInt; the Windows Forms
            ' timer ticks on the UI thread, where Close can run directly.
            Dim timer As New Timer With {.Interval = CInt(exitAfter)}
            AddHandler timer.Tick, Sub() frame.Close()
            timer.Start()
        End If
        System.Windows.Forms.Application.Run(frame)
    End Sub

    Function Entries(configuration As ModuleConfiguration) As String
        ' An entry with no value prints as its key alone; for example, key a with Nothing and key
        ' b with 1 give "a, b=1".
        Return String.Join(", ", configuration.Entries.Select(Function(e) If(e.Value Is Nothing, e.Key, e.Key & "=" & e.Value)))
    End Function

    ''' <summary>Runs an add-on call; what it throws is written to the console.</summary>
    Sub Run(action As Action)
        Try
            action()
        Catch ex As Exception
            ' Only the message is kept, and the caller carries on, so Act still refreshes after a
            ' failed call.
            Console.WriteLine("exception: " & ex.Message)
        End Try
    End Sub

    ''' <summary>A click: the add-on's call, then the ribbon states and the panes are read again.</summary>
    Sub Act(action As Action)
        Run(action)
        RefreshAll()
    End Sub

    Sub RefreshAll()
        ' Runs each control's refresh in the order the controls were built, before the panes are
        ' redrawn.
        syncs.ForEach(Sub(sync) sync())
        ShowTable()
        ShowPalette()
    End Sub

    Function BuildStrip(groups As List(Of RibbonGroup), click As Action(Of String)) As ToolStrip
        Dim strip As New ToolStrip With {.Dock = DockStyle.Fill, .GripStyle = ToolStripGripStyle.Hidden, .LayoutStyle = ToolStripLayoutStyle.Flow}
        For Each group In groups
            ' A separator goes only between groups, never before the first one.
            If strip.Items.Count > 0 Then strip.Items.Add(New ToolStripSeparator)
            strip.Items.Add(New ToolStripLabel(group.Caption & ":") With {.ForeColor = Color.Gray})
            For Each tool In group.Tools
                AddTool(strip.Items, tool, click)
            Next
        Next
        Return strip
    End Function

    Sub AddTool(items As ToolStripItemCollection, tool As RibbonToolBase, click As Action(Of String))
        ' A tool without a caption is shown by its key.
        Dim text = If(String.IsNullOrEmpty(tool.Caption), tool.Key, tool.Caption)
        Dim item As ToolStripItem
        ' A BeginGroup tool adds a separator only when something is already in the collection, so
        ' no list starts with one.
        If tool.BeginGroup AndAlso items.Count > 0 Then items.Add(New ToolStripSeparator)
        ' A button with menu items becomes a split button; its items are built by the same method
        ' into the drop-down and report their own keys through the same click.
        If TypeOf tool Is RibbonButton AndAlso DirectCast(tool, RibbonButton).MenuItems.Count > 0 Then
            Dim split As New ToolStripSplitButton(text)
            For Each menuItem In DirectCast(tool, RibbonButton).MenuItems
                AddTool(split.DropDownItems, menuItem, click)
            Next
            AddHandler split.ButtonClick, Sub() click(tool.Key)
            item = split
        ElseIf TypeOf tool Is RibbonMenuItem Then
            item = New ToolStripMenuItem(text)
            AddHandler item.Click, Sub() click(tool.Key)
        ElseIf TypeOf tool Is RibbonToggleButton Then
            Dim toggle = DirectCast(tool, RibbonToggleButton)
            Dim button As New ToolStripButton(text)
            AddHandler button.Click, Sub()
                                         ' The toggle state is flipped before the click is
                                         ' reported, so the add-on reads the new state; the sync
                                         ' below then copies the tool's state back to the button.
                                         toggle.IsChecked = Not toggle.IsChecked
                                         click(tool.Key)
                                     End Sub
            syncs.Add(Sub() button.Checked = toggle.IsChecked)
            item = button
        ElseIf TypeOf tool Is RibbonTextBox Then
            Dim textBox = DirectCast(tool, RibbonTextBox)
            items.Add(New ToolStripLabel(text))
            ' The box is half the tool's initial width, so 240 gives 120; a width of zero or less
            ' falls back to 120.
            Dim box As New ToolStripTextBox With {.Text = textBox.Text, .AutoSize = False, .Width = If(textBox.InitialWidth > 0, textBox.InitialWidth \ 2, 120)}
            ' Typing writes straight to the tool without Act, so no refresh follows a keystroke.
            AddHandler box.TextChanged, Sub() textBox.Text = box.Text
            syncs.Add(Sub()
                          ' Text is copied back only when it differs, leaving unchanged text as
                          ' the user left it.
                          If box.Text <> textBox.Text Then box.Text = textBox.Text
                          ' ChrW(0) turns masking off, so an unmasked tool shows plain text.
                          box.TextBox.PasswordChar = If(textBox.Mask, textBox.PasswordChar, ChrW(0))
                      End Sub)
            item = box
        ElseIf TypeOf tool Is RibbonCheckBox Then
            Dim checkBox = DirectCast(tool, RibbonCheckBox)
            Dim box As New CheckBox With {.Text = text}
            ' Click fires after the CheckBox has flipped its own Checked, so the new state is
            ' written to the tool inside Act and then resynced.
            AddHandler box.Click, Sub() Act(Sub() checkBox.Checked = box.Checked)
            syncs.Add(Sub() box.Checked = checkBox.Checked)
            ' The host is sized to the measured caption plus 24 pixels, since a hosted control
            ' does not size itself in the strip.
            item = New ToolStripControlHost(box) With {.AutoSize = False, .Size = New Size(TextRenderer.MeasureText(text, SystemFonts.MenuFont).Width + 24, 22)}
        ElseIf TypeOf tool Is RibbonOptionSet Then
            Dim optionSet = DirectCast(tool, RibbonOptionSet)
            Dim combo As New ToolStripComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
            combo.Items.AddRange(optionSet.Options.Select(Function(o) o.Caption).ToArray())
            ' Index -1 comes from the sync clearing the selection and is ignored, so it never
            ' writes a key.
            AddHandler combo.SelectedIndexChanged, Sub() If combo.SelectedIndex >= 0 Then optionSet.SelectedKey = optionSet.Options(combo.SelectedIndex).Key
            ' A selected key found in no option gives FindIndex -1, which clears the combo;
            ' setting the index also raises the handler above, which writes the same key back.
            syncs.Add(Sub() combo.SelectedIndex = optionSet.Options.FindIndex(Function(o) o.Key = optionSet.SelectedKey))
            item = combo
        Else
            item = New ToolStripButton(text)
            AddHandler item.Click, Sub() click(tool.Key)
        End If
        item.Image = tool.Image
        item.ToolTipText = tool.ToolTipText
        ' Every built item, of whatever kind, follows its tool's Enabled state on each refresh.
        syncs.Add(Sub() item.Enabled = tool.Enabled)
        items.Add(item)
    End Sub

    ''' <summary>The selected table's rows, one column per column.</summary>
    Sub ShowTable()
        Dim table = TryCast(tableBox.SelectedItem, Table)
        If table Is Nothing Then Return
        ' Clearing and refilling raise SelectionChanged, which busy keeps away from the player.
        busy = True
        grid.Rows.Clear()
        grid.Columns.Clear()
        For Each column In table.Columns
            grid.Columns.Add(column.Key, column.Name)
        Next
        ' A DataGridView cannot take rows without columns, so a table without columns shows an
        ' empty grid.
        If grid.Columns.Count > 0 Then
            For Each rowView In addonView.InScopeTables(table).InScopeRows
                Dim row = rowView.ModelRow
                ' Cells are read in table column order, matching the grid columns added above; a
                ' Nothing value shows as an empty cell.
                Dim index = grid.Rows.Add(table.Columns.Select(Function(c) If(row.Cells(c).Value Is Nothing, "", row.Cells(c).Value.ToString())).ToArray())
                grid.Rows(index).Tag = rowView
            Next
        End If
        ' Clears any selection the grid makes by itself, so a rebuild selects nothing in the
        ' player.
        grid.ClearSelection()
        busy = False
    End Sub

    ''' <summary>The 3D palette's objects: filtered-in rows with reference geometry.</summary>
    Sub ShowPalette()
        busy = True
        ' BeginUpdate holds back repainting until EndUpdate, so the list draws once after
        ' refilling.
        objects.BeginUpdate()
        objects.Items.Clear()
        For Each tableView In addonView.FilteredInTables
            For Each rowView In tableView.FilteredInRows.Where(Function(r) r.ModelRow.HasReferenceGeometry)
                Dim item = objects.Items.Add(rowView.Name)
                item.Tag = rowView
                ' Without this the item style overrides the sub-items and the colour cell's
                ' BackColor would not show.
                item.UseItemStyleForSubItems = False
                item.SubItems.Add(tableView.Name)
                ' ColorTranslator.ToHtml writes an HTML colour string and drops alpha; rows
                ' without a colour get an empty cell.
                Dim colour = item.SubItems.Add(If(rowView.Color.HasValue, ColorTranslator.ToHtml(rowView.Color.Value), ""))
                If rowView.Color.HasValue Then colour.BackColor = rowView.Color.Value
                item.SubItems.Add(If(rowView.Transparency Is Nothing, "", rowView.Transparency.ToString()))
                item.SubItems.Add(If(palette.IsVisible(rowView), "yes", "no"))
            Next
        Next
        objects.EndUpdate()
        busy = False
    End Sub

    ''' <summary>A pick in the 3D palette goes through the module's pick solver, as the host's does.</summary>
    Sub Pick(rowView As RowView)
        ' Only the module's first pick solver is used.
        Dim solver = addonView.PickSolvers(0)
        Dim candidates As New RowViewCollection(rowView)
        solver.GetPickedRow(candidates)
        ' The solver may widen the pick, so the selection sent to the player, and the count shown,
        ' can hold more than the clicked row.
        Dim picked = solver.GetPickedRows(candidates)
        player.SetRowViewSelection(picked)
        Dim data = solver.GetPickData(rowView, picked, PickDataStyle.NameAndDataTypeStyle)
        ' The status line falls back to a placeholder when the solver returns no pick data.
        statusLabel.Text = rowView.Name & ": " & If(data Is Nothing, "(no pick data)", data.Title) & " - " & picked.Count & " row(s) selected"
    End Sub
End Module

' Drives the model view's 3D appearance: it shows all objects in the 3D palettes, colours objects
' by whether their material group has details, reapplies stored appearance overrides and exports
' the model view to an Excel file. VisualizeEnumeration sorts filtered-in material rows into
' buckets by fill colour. TryGetObjectInstanceRowsFromMaterialRows turns each bucket into the
' object rows it references, and SetColor applies one appearance command per bucket. Both
' colouring paths suspend model view events and open one undo scope before issuing commands, then
' close the scope and resume events in reverse order.
Imports Datacubist.simplebim.Editor.Desktop.Common
Imports Datacubist.simplebim.Developer.Core.DataCube
Imports Datacubist.simplebim.Developer.Core.DataCube.DataModelView
Imports Datacubist.simplebim.Editor.Desktop.Modules.Basic
Imports Datacubist.simplebim.Developer.Desktop
Imports Datacubist.simplebim.Developer.Core.DataCube.Commands
Imports Datacubist.simplebim.Developer.Core.DataCube.Identification
Imports Datacubist.simplebim.Developer.Core.DataCube.ReferenceGeometry
Imports Datacubist.simplebim.Developer.Desktop.Geometry3D
Imports Datacubist.simplebim.Developer.Desktop.Players
Imports Datacubist.simplebim.Developer.Core.DataCube.DataModel.CellValues
Imports System.Collections.ObjectModel

Partial Public Class ModelViewSeltaDex
    Inherits ModelViewEditorBase

    ''' <summary>
    ''' Each palette instance returned for the 3D palette id is cast with DirectCast to
    ''' palette3DBase, so every instance must be of that type or the cast throws.
    ''' </summary>
    Private Sub ShowAllObjects()
        Dim paletteInstances As ReadOnlyCollection(Of IPaletteModule) = _modelPlayer.GetPaletteInstances(New Guid(Constants.Palette3D))
        For Each paletteInstance As IPaletteModule In paletteInstances
            DirectCast(paletteInstance, palette3DBase).ShowAllObjects(False)
        Next
    End Sub

    Private Sub VisualizeEnumeration(ByVal modelview As ModelView, ByVal propertyIdentity As IdentityBase)

        Dim materialClassification As ClassificationBase = modelview.Cube.Classifications(Constants.MaterialClassificationKey)
        ' Only filtered-in rows are grouped, one group per material classification entry.
        Dim materialGroups As ReadOnlyCollection(Of RowViewGroup) = modelview.FilteredInGroups.GetGroupsByClassification(materialClassification, False)

        Dim colorDict As New Dictionary(Of Drawing.Color, RowViewCollection)

        Dim undefinedFillColor As Drawing.Color
        Dim groupFillColor As Drawing.Color

        ' An alpha of 0 marks this colour. The second loop detects it by testing A = 0 rather than
        ' by comparing colours.
        undefinedFillColor = Drawing.Color.FromArgb(0, 125, 125, 125)
        ' Three-argument FromArgb sets alpha to 255, so this colour never takes the transparent
        ' branch below.
        groupFillColor = Drawing.Color.FromArgb(0, 255, 0)

        For Each materialGroup As RowViewGroup In materialGroups

            Dim materialColor As Drawing.Color
            Dim filteredRows As RowViewCollection

            ' Groups named NoDetails get the undefined colour and every other group shares the
            ' green one, so colorDict ends up with at most two keys.
            If materialGroup.Name = Constants.NoDetails Then
                materialColor = undefinedFillColor
            Else
                materialColor = groupFillColor
            End If
            filteredRows = New RowViewCollection(materialGroup.FilteredInRows)

            ' Groups with no filtered-in rows are skipped, so no colour key is created without
            ' rows.
            If Not filteredRows Is Nothing AndAlso filteredRows.Count > 0 Then

                ' Merging into the existing collection makes all detailed material groups end up
                ' in one green bucket.
                If colorDict.ContainsKey(materialColor) Then
                    colorDict(materialColor).Merge(filteredRows)
                Else
                    Dim rows As New RowViewCollection
                    rows.Merge(filteredRows)
                    colorDict.Add(materialColor, rows)
                End If
            End If
        Next


        ' Suspending events and opening a single undo scope lets all the colour commands be undone
        ' as one step.
        modelview.SuspendEvents(True)
        CommandEngine.Create.BeginUndoScope()
        For Each objectColor As Drawing.Color In colorDict.Keys
            Dim objectsCollection As RowViewCollection = Nothing
            ' A colour is skipped when none of its material rows leads to an eligible object row.
            If TryGetObjectInstanceRowsFromMaterialRows(colorDict(objectColor), objectsCollection) Then
                ' For example, the gray key has A = 0 and is applied with 50% transparency, while
                ' the green key with A = 255 is applied as a colour with no transparency.
                If objectColor.A = 0 Then
                    SetColor(modelview, objectsCollection, undefinedFillColor, New Transparency(TransparencyType.Transparent50))
                Else
                    Me.SetColor(modelview, objectsCollection, objectColor, Nothing)
                End If
            End If
        Next

        CommandEngine.Create.EndUndoScope()
        modelview.ResumeEvents(False)
    End Sub


    ''' <summary>
    ''' Maps material rows to the object rows they reference. On False, objectInstanceRows is not
    ''' assigned, so callers must use it only after a True result.
    ''' </summary>
    Private Function TryGetObjectInstanceRowsFromMaterialRows(ByVal materialRows As RowViewCollection, ByRef objectInstanceRows As RowViewCollection) As Boolean
        Dim objectRowsToColor As New RowViewCollection()

        For Each rv As RowView In materialRows
            Dim objectRefValue As ReferenceValue = Nothing
            ' Material rows without a complex object reference are ignored.
            If Not rv.ModelRow.Helper.TryGetReferenceValue(Constants.ComplexObjectReferenceKey, objectRefValue) Then
                Continue For
            End If
            Dim objectRowView As RowView = Nothing
            ' The referenced object must be filtered in and have reference geometry. Otherwise it
            ' cannot be shown in 3D and is left out.
            If Not Me.TryGetFilteredInRow(objectRefValue, objectRowView) OrElse Not RowHasReferenceGeometry(objectRowView.ModelRow) Then
                Continue For
            End If
            objectRowsToColor.Add(objectRowView)
        Next

        If Not objectRowsToColor.Count > 0 Then
            Return False
        End If
        objectInstanceRows = objectRowsToColor

        Return True
    End Function


    ''' <summary>
    ''' Chooses the SetRowViewAppearance overload. With no transparency, only the colour is set.
    ''' With a transparency and Color.Empty, only the transparency is set. Otherwise both are set.
    ''' The command runs with undo, inside the caller's undo scope.
    ''' </summary>
    Private Sub SetColor(ByVal modelview As ModelView, ByVal rowviews As RowViewCollection, ByVal color As Drawing.Color, ByVal transparency As Transparency)
        Dim setAppearance As SetRowViewAppearance
        If transparency = Nothing Then
            setAppearance = New SetRowViewAppearance(rowviews, color)
        Else
            If color = Drawing.Color.Empty Then
                setAppearance = New SetRowViewAppearance(rowviews, transparency)
            Else
                setAppearance = New SetRowViewAppearance(rowviews, color, transparency)
            End If
        End If

        CommandEngine.Create.DoModelViewCommandWithUndo(modelview, setAppearance)

    End Sub

    ''' <summary>
    ''' Groups in-scope rows by their stored appearance override and reapplies it. A row override
    ''' takes precedence over its table's override, and rows with neither override are left
    ''' untouched.
    ''' </summary>
    Private Sub ResetAppearances(modelview As ModelView)

        Dim rowsByAppearance As Dictionary(Of Appearance3D, RowViewCollection)
        rowsByAppearance = New Dictionary(Of Appearance3D, RowViewCollection)

        Dim instanceAppearance As Appearance3D

        For Each tv As Datacubist.simplebim.Developer.Core.DataCube.DataModelView.TableView In modelview.InScopeTables

            ' The table override is read once per table and shared by all its rows that have no
            ' override of their own.
            Dim tableAppearance As Appearance3D = Nothing

            If tv.ModelTable.HasAppearance3DOverride Then
                tableAppearance = tv.ModelTable.Appearance3DOverride
            End If

            For Each rowView As Datacubist.simplebim.Developer.Core.DataCube.DataModelView.RowView In tv.InScopeRows

                instanceAppearance = Nothing

                If rowView.ModelRow.HasAppearance3DOverride Then
                    instanceAppearance = rowView.ModelRow.Appearance3DOverride
                Else
                    If Not tableAppearance Is Nothing Then
                        If rowsByAppearance.ContainsKey(tableAppearance) Then
                            rowsByAppearance(tableAppearance).Add(rowView)
                        Else
                            Dim rows As New RowViewCollection
                            rows.Add(rowView)
                            rowsByAppearance.Add(tableAppearance, rows)
                        End If
                    End If
                    ' This skips the row-override grouping below, because the row has already been
                    ' handled through its table's appearance.
                    Continue For
                End If

                If rowsByAppearance.ContainsKey(instanceAppearance) Then
                    rowsByAppearance(instanceAppearance).Add(rowView)
                Else
                    Dim rows As New RowViewCollection
                    rows.Add(rowView)
                    rowsByAppearance.Add(instanceAppearance, rows)
                End If
            Next
        Next

        ' When no row has an override, no undo scope is opened and events are not suspended.
        If rowsByAppearance.Count > 0 Then
            modelview.SuspendEvents(True)
            CommandEngine.Create.BeginUndoScope()

            For Each appearance As Appearance3D In rowsByAppearance.Keys
                ' One command is issued per distinct appearance, carrying both its colour and its
                ' transparency.
                Dim setAppearance As New SetRowViewAppearance(rowsByAppearance(appearance), appearance.Color, appearance.Transparency)
                CommandEngine.Create.DoModelViewCommandWithUndo(modelview, setAppearance)
            Next
            CommandEngine.Create.EndUndoScope()
            modelview.ResumeEvents(False)
        End If
    End Sub

    Private Sub ExportToExcel()

        Dim exportError As Exception = Nothing

        Dim sfd As New SaveFileDialog()

        With sfd
            .AddExtension = True
            .Title = "Select save location for excel file"
            ' The suggested file name is built from the active model's name plus
            ' "_ModelView.xlsx".
            .FileName = String.Concat(StripFileExtension(GetModelName(_modelPlayer.ActiveModel)), "_ModelView.xlsx")
            .DefaultExt = "xlsx"
            .Filter = "Excel files (*.xlsx)|*.xlsx"
        End With

        ' Cancelling the dialog ends the method with no export and no message.
        If sfd.ShowDialog = DialogResult.OK Then
            Dim fileName As String = sfd.FileName

            ' The dialog title is reused as the caption of the success or failure message.
            If ExportToExcelFile(fileName, exportError) Then
                Messages.ShowInfo(sfd.Title, "Export to excel file completed.", Broker.Frame)
            Else
                Messages.ShowError(sfd.Title, "Failed to export to excel file.", Broker.Frame)
            End If
        End If
    End Sub

End Class

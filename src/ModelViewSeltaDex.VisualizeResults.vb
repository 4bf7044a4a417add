' Colors model objects by a numeric group property, and writes each group's percentage share of
' that property to another property. Both SetResultPercentages and VisualizeResults read the
' view's filtered-in groups classified under the results label. They take each group's resolved
' double value, with Double.MinValue standing for empty, and apply their changes inside one undo
' scope while view events are suspended. VisualizeResults splits the distinct values into four
' intervals, maps each interval to a color lookup item and groups rows by color before painting.
' GetClusterNameFromID gives a label for an interval index, and RevealObjects isolates or hides
' rows in a 3D palette.
Imports System.Collections.ObjectModel
Imports System.Drawing
Imports Seltator.simplebim6.Core.Template
Imports Datacubist.simplebim.Developer.Core
Imports Datacubist.simplebim.Developer.Core.DataCube.Commands
Imports Datacubist.simplebim.Developer.Core.DataCube.DataModel
Imports Datacubist.simplebim.Developer.Core.DataCube.DataModel.CellValues
Imports Datacubist.simplebim.Developer.Core.DataCube.DataModelView
Imports Datacubist.simplebim.Developer.Core.DataCube.Identification
Imports Datacubist.simplebim.Developer.Core.DataCube.ReferenceGeometry
Imports Datacubist.simplebim.Developer.Core.Runtime.Logging
Imports Datacubist.simplebim.Developer.Core.Runtime.Messages
Imports Datacubist.simplebim.Developer.Desktop
Imports Datacubist.simplebim.Developer.Desktop.CadBase
Imports Datacubist.simplebim.Developer.Desktop.Geometry3D
Imports Datacubist.simplebim.Editor.Desktop.Modules.Basic
Imports Infragistics.Documents.Excel

Partial Public Class ModelViewSeltaDex
    Inherits ModelViewEditorBase

#Region "Methods"

    ''' <summary>
    ''' Writes to setIdentity each group's share of the propertyIdentity total, in percent rounded
    ''' to one decimal. A first pass builds the total. A second pass writes only to groups that
    ''' carry the property and have filtered-in rows, so groups without visible rows keep whatever
    ''' value they already had.
    ''' </summary>
    Private Sub SetResultPercentages(view As ModelView, propertyIdentity As IdentityBase, setIdentity As IdentityBase)
        Dim totResultClassification As ClassificationBase = view.Cube.Classifications.Item(Consts.Trans.resultsLabel)

        ' The total covers every group carrying a value other than the Double.MinValue marker,
        ' including groups with no filtered-in rows, so the written shares need not add up to
        ' 100. Example: values 30 and 70 give 30.0 and 70.0.
        Dim sum As Double = 0
        Dim groups As ReadOnlyCollection(Of RowViewGroup) = view.FilteredInGroups.GetGroupsByClassification(totResultClassification, False)
        For Each grp As RowViewGroup In groups

            Dim prop As RowGroupProperty = Nothing
            If grp.ModelGroup.GroupProperties.Contains(propertyIdentity.Key) Then

                prop = grp.ModelGroup.GroupProperties.Item(propertyIdentity)
                Dim value As CellValueBase = Nothing
                value = prop.ResolvedValue
                Dim dblValue As DoubleValue = CType(value, DoubleValue)

                If (value IsNot Nothing AndAlso dblValue.Value <> Double.MinValue) Then
                    sum = sum + dblValue.Value
                End If
            End If
        Next

        ' Events stay suspended and every write falls inside one undo scope, so the whole set of
        ' shares is undone as a single step. The scope is closed and events resumed only after the
        ' loop finishes.
        view.SuspendEvents(True)

        CommandEngine.Create.BeginUndoScope()

        For Each grp As RowViewGroup In groups

            Dim prop As RowGroupProperty = Nothing
            If grp.ModelGroup.GroupProperties.Contains(propertyIdentity.Key) Then
                prop = grp.ModelGroup.GroupProperties.Item(propertyIdentity)
                Dim value As CellValueBase = Nothing
                value = prop.ResolvedValue
                Dim dblValue As DoubleValue = CType(value, DoubleValue)

                If (grp.HasFilteredInRows) Then

                    ' Double.MinValue is treated as the empty marker, the same one
                    ' VisualizeResults uses, and gets a share of 0, as every group does when
                    ' the total is 0.
                    If (value IsNot Nothing AndAlso dblValue.Value <> Double.MinValue AndAlso sum <> 0) Then
                        ' Example: a value of 25 against a total of 75 gives 33.333..., written as
                        ' 33.3.
                        Dim result As Double = Math.Round((dblValue.Value / sum) * 100, 1)

                        Dim setCommand As New SetRowGroupPropertyValue(grp.ModelGroup, setIdentity, New DoubleValue(result))

                        CommandEngine.Create.DoModelCommandWithUndo(view.Model, setCommand)
                    Else
                        Dim setCommand As New SetRowGroupPropertyValue(grp.ModelGroup, setIdentity, New DoubleValue(0))

                        CommandEngine.Create.DoModelCommandWithUndo(view.Model, setCommand)
                    End If
                End If
            End If

        Next

        CommandEngine.Create.EndUndoScope()

        view.ResumeEvents(False)
    End Sub

    ''' <summary>
    ''' Maps an interval index from 0 to 3 to a display label, using one of two label tables
    ''' depending on whether the percentage split was used. Any other index gives the
    ''' invalid-cluster label. Two of the percentage labels come from AppResources and the rest from
    ''' Consts.Trans.
    ''' </summary>
    Private Function GetClusterNameFromID(id As Integer, percentages As Boolean) As String
        If percentages Then
            Select Case id
                Case 0
                    Return AppResources("clusterNameLowDatabase")
                Case 1
                    Return Consts.Trans.clusterNameMid
                Case 2
                    Return AppResources("clusterNameExcellentDatabase")
                Case 3
                    Return Consts.Trans.clusterNameHigh
                Case Else
                    Return Consts.Trans.clusterNameInvalid
            End Select
        Else
            Select Case id
                Case 0
                    Return Consts.Trans.clusterNameExcellent
                Case 1
                    Return Consts.Trans.clusterNameGood
                Case 2
                    Return Consts.Trans.clusterNameReference
                Case 3
                    Return Consts.Trans.clusterNameLow
                Case Else
                    Return Consts.Trans.clusterNameInvalid
            End Select
        End If
    End Function

    ''' <summary>
    ''' Colors each visible group's object rows by which of four value intervals its property falls
    ''' in, and uses half-transparent gray for groups whose value is missing or the marker. A first
    ''' pass collects min, max, the distinct values and their sum. The split into intervals then
    ''' depends on usePercentages, and a last pass buckets rows by color before one undoable
    ''' coloring pass.
    ''' </summary>
    Private Sub VisualizeResults(view As ModelView, propertyIdentity As IdentityBase, usePercentages As Boolean)
        'findmin
        Dim totResultClassification As ClassificationBase = view.Cube.Classifications.Item(Consts.Trans.resultsLabel)
        Dim groups As ReadOnlyCollection(Of RowViewGroup) = view.FilteredInGroups.GetGroupsByClassification(totResultClassification, False)
        ' These stay 0 when no group has a real value, since they are set only at the first real
        ' one.
        Dim maxResult As Double
        Dim minResult As Double
        ' A group that carries the property but has no value, or this marker as its value, is
        ' recorded once under this marker, so it still takes a place in valueList.
        Dim emptyValue As Double = Double.MinValue
        Dim valueList As New List(Of Double)
        Dim firstRequired As Boolean = True
        Dim countPerGroup As Integer
        Dim accumulatedValue As Double = 0
        Dim dblValue As DoubleValue = Nothing
        For Each grp As RowViewGroup In groups
            Dim prop As RowGroupProperty = Nothing
            If grp.ModelGroup.GroupProperties.Contains(propertyIdentity.Key) Then

                prop = grp.ModelGroup.GroupProperties.Item(propertyIdentity)
                Dim value As CellValueBase = Nothing
                value = prop.ResolvedValue
                dblValue = CType(value, DoubleValue)

                If (value IsNot Nothing AndAlso dblValue.Value <> emptyValue) Then

                    'setup min and max
                    If firstRequired Then

                        firstRequired = False
                        minResult = dblValue.Value
                        maxResult = dblValue.Value
                    End If

                    If maxResult < dblValue.Value Then

                        maxResult = dblValue.Value
                    End If

                    If minResult > dblValue.Value Then

                        minResult = dblValue.Value
                    End If

                    ' Only distinct values are kept, so the interval split counts values, not
                    ' groups, and each counts once toward the total.
                    If (Not valueList.Contains(dblValue.Value)) Then

                        valueList.Add(dblValue.Value)
                        accumulatedValue = accumulatedValue + dblValue.Value
                    End If

                Else

                    If (Not valueList.Contains(emptyValue)) Then
                        valueList.Add(emptyValue)
                    End If
                End If
            End If
        Next

        ' Ascending sort in both modes, so the empty marker comes first when present.
        valueList.Sort()

        ' This is the target number of distinct values per interval. Math.Round rounds halves to
        ' even, so 10 values give 2 and 6 values also give 2.
        countPerGroup = Math.Round(valueList.Count / 4.0, 0)

        ' Alpha 0 marks this as the empty bucket's color; the coloring pass recognizes it by its
        ' alpha and applies half transparency instead.
        Dim emptyColor As Color = Color.FromArgb(0, 125, 125, 125)

        Dim lowColor As ColorLookUpTableItem
        Dim lowMidColor As ColorLookUpTableItem
        Dim midHighColor As ColorLookUpTableItem
        Dim highColor As ColorLookUpTableItem

        Dim counter As Integer = 0
        Dim intervalCount As Integer = 1
        Dim intervalMins(3) As Double
        Dim intervalMaxs(3) As Double

        ' Every interval bound starts at the overall min or max, so any bound the split loops
        ' below do not move keeps spanning the full range.
        intervalMins(0) = minResult
        intervalMins(1) = minResult
        intervalMins(2) = minResult
        intervalMins(3) = minResult
        intervalMaxs(0) = maxResult
        intervalMaxs(1) = maxResult
        intervalMaxs(2) = maxResult
        intervalMaxs(3) = maxResult

        Dim previousValue As Double = 0
        ' With no group carrying the property the list is empty and this gives 0.
        previousValue = valueList.FirstOrDefault()

        If usePercentages Then
            ' The cut points sit at 33, 50, 80 and 100 percent of the distinct-value sum. Example:
            ' values 10, 20, 30, 40 (sum 100) give running totals 10, 30, 60, 100. At 60 the total
            ' passes 33, so interval 0 ends at 20; at 100 it passes 50, so interval 1 ends at 30.
            ' Interval 2 keeps its full-range bounds.
            Dim thresholds As Double() = {accumulatedValue * 0.33, accumulatedValue * 0.5, accumulatedValue * 0.8, accumulatedValue * 1.0}
            Dim runningTotal As Double = 0
            intervalCount = 0
            previousValue = valueList.FirstOrDefault()
            For Each value As Double In valueList

                ' Every value but the empty marker is added to the running sum.
                If value <> emptyValue Then
                    runningTotal = runningTotal + value

                    ' At most one cut point is passed per value, since the index moves by one each
                    ' time.
                    If (runningTotal > thresholds(intervalCount)) Then

                        intervalMins(intervalCount) = value
                        ' The boundary falls between the previous value and the value that
                        ' crossed the threshold.
                        intervalMaxs(intervalCount) = previousValue

                        intervalCount = intervalCount + 1
                    End If

                    previousValue = value
                End If
            Next

            ' The three lower items all start at minResult and so overlap. The coloring loop below
            ' tries the items in this order and stops at the first that returns a color, so the
            ' earlier item wins wherever ranges overlap.
            lowColor = New ColorLookUpTableItem(minResult, intervalMaxs(0), countPerGroup, Color.FromArgb(118, 205, 2), Color.FromArgb(223, 254, 0))
            lowMidColor = New ColorLookUpTableItem(minResult, intervalMaxs(1), countPerGroup, Color.FromArgb(255, 215, 5), Color.FromArgb(254, 176, 5))
            midHighColor = New ColorLookUpTableItem(minResult, intervalMaxs(2), countPerGroup, Color.FromArgb(234, 121, 3), Color.FromArgb(255, 93, 0))
            highColor = New ColorLookUpTableItem(intervalMins(2), maxResult, countPerGroup, Color.FromArgb(217, 61, 0), Color.FromArgb(218, 0, 0))
        Else
            For Each value As Double In valueList

                ' A cut falls after each run of countPerGroup plus one values, counted from the
                ' start of the list. Example: 8 distinct values with countPerGroup 2 are cut at
                ' indices 3, 5 and 7, giving intervals of indices 0-2, 3-4, 5-6 and 7. When the
                ' empty marker is present it sits at index 0 and counts here.
                If (counter > countPerGroup * intervalCount) Then

                    intervalMins(intervalCount - 1) = value
                    intervalMaxs(intervalCount - 1) = previousValue

                    intervalCount = intervalCount + 1
                End If

                previousValue = value
                counter = counter + 1
            Next

            ' Each item runs from the start of its interval, which the loop stored in the previous
            ' slot's min, up to its own stored max.
            lowColor = New ColorLookUpTableItem(minResult, intervalMaxs(0), countPerGroup, Color.FromArgb(118, 205, 2), Color.FromArgb(223, 254, 0))
            lowMidColor = New ColorLookUpTableItem(intervalMins(0), intervalMaxs(1), countPerGroup, Color.FromArgb(255, 215, 5), Color.FromArgb(254, 176, 5))
            midHighColor = New ColorLookUpTableItem(intervalMins(1), intervalMaxs(2), countPerGroup, Color.FromArgb(234, 121, 3), Color.FromArgb(255, 93, 0))
            highColor = New ColorLookUpTableItem(intervalMins(2), maxResult, countPerGroup, Color.FromArgb(217, 61, 0), Color.FromArgb(218, 0, 0))
        End If

        Dim intervalColors As ColorLookUpTableItem() = {lowColor, lowMidColor, midHighColor, highColor}
        ' Rows from every group that resolves to the same color are merged into one collection, so
        ' each color is applied only once.
        Dim colorPerResult As New Dictionary(Of Color, RowViewCollection)

        Dim groupRows As RowViewCollection

        For Each grp As RowViewGroup In groups

            Dim prop As RowGroupProperty = Nothing
            If grp.ModelGroup.GroupProperties.Contains(propertyIdentity.Key) Then

                prop = grp.ModelGroup.GroupProperties.Item(propertyIdentity)
                Dim value As CellValueBase = Nothing
                value = prop.ResolvedValue
                Dim groupValue As DoubleValue = CType(value, DoubleValue)

                ' Groups without filtered-in rows are skipped here, so their objects are not
                ' recolored.
                If (grp.HasFilteredInRows) Then
                    groupRows = New RowViewCollection(grp.FilteredInRows)
                Else
                    Continue For
                End If

                If (value IsNot Nothing AndAlso groupValue.Value <> emptyValue) Then

                    For i As Integer = 0 To intervalColors.Length - 1

                        Dim intervalStart As Boolean = False
                        Dim intervalEnd As Boolean = False
                        Dim resultColor As Color

                        ' The first and last items are flagged as the outer ends of the
                        ' four-interval range when passed to TryGetColorForValue.
                        If (i = 0) Then
                            intervalStart = True
                        End If

                        If (i = intervalColors.Length - 1) Then
                            intervalEnd = True
                        End If

                        If (intervalColors(i).TryGetColorForValue(groupValue.Value, intervalStart, intervalEnd, resultColor)) Then

                            If (colorPerResult.ContainsKey(resultColor)) Then

                                colorPerResult.Item(resultColor).Merge(groupRows)
                            Else
                                Dim rw As New RowViewCollection

                                rw.Merge(groupRows)

                                colorPerResult.Add(resultColor, rw)
                            End If

                            Exit For
                        End If

                    Next

                Else
                    ' Groups with a missing or marker value all join the single empty-color
                    ' bucket.
                    If (colorPerResult.ContainsKey(emptyColor)) Then
                        colorPerResult.Item(emptyColor).Merge(groupRows)
                    Else
                        Dim rw As New RowViewCollection
                        rw.Merge(groupRows)
                        colorPerResult.Add(emptyColor, rw)
                    End If

                End If

            End If
        Next

        view.SuspendEvents(True)

        CommandEngine.Create.BeginUndoScope()

        For Each keyColor As Color In colorPerResult.Keys

            Dim objectRowViews As RowViewCollection = Nothing

            ' A bucket for which TryGetObjectInstanceRowsFromMaterialRows returns False is left
            ' uncolored.
            If TryGetObjectInstanceRowsFromMaterialRows(colorPerResult.Item(keyColor), objectRowViews) Then

                ' Alpha 0 identifies the empty bucket built from emptyColor. Those rows get half
                ' transparency, while the others get the lookup color with no transparency
                ' argument.
                If (keyColor.A = 0) Then
                    SetColor(view, objectRowViews, emptyColor, New Transparency(TransparencyType.Half))
                Else
                    SetColor(view, objectRowViews, keyColor, Nothing)
                End If

            End If

        Next

        CommandEngine.Create.EndUndoScope()

        view.ResumeEvents(False)
    End Sub

    ''' <summary>
    ''' Isolates the given rows in the palette found through the GuidPalette3DM resource, or hides
    ''' all objects when rowviews is Nothing or empty. Every branch returns inside the loop, so only
    ''' the first palette instance is acted on, and nothing happens when there is none.
    ''' </summary>
    Private Sub RevealObjects(rowviews As RowViewCollection)
        Dim palettemodules As ReadOnlyCollection(Of IPaletteModule) = _modelPlayer.GetPaletteInstances(New Guid(AppResources("GuidPalette3DM")))

        For Each palettemodule As IPaletteModule In palettemodules
            If rowviews Is Nothing Then
                CType(palettemodule, palette3DBase).HideAllObjects(True)
                Return
            End If

            If rowviews.Count = 0 Then
                CType(palettemodule, palette3DBase).HideAllObjects(True)
                Return
            End If

            CType(palettemodule, palette3DBase).IsolateObjects(rowviews, True)
            Return

        Next

    End Sub

#End Region 'Methods
End Class

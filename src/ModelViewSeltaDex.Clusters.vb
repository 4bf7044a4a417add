' Ranks groups of one classification, looked up through LookupString(7632), by a numeric property
' on each group. TrySelectObjectsFromGroup buckets each group's filtered-in rows by that value,
' walks the buckets from highest to lowest and hands the rows above or below a share of the summed
' distinct values to RevealObjects. SetResultClusters reads the same property to find the range
' and the distinct values, splits them into four clusters, then writes each group's cluster name
' into a second property through undoable commands. Both methods use Double.MinValue as the marker
' for a missing value.
Imports System.Collections.ObjectModel
Imports Datacubist.simplebim.Developer.Core
Imports Datacubist.simplebim.Developer.Core.DataCube
Imports Datacubist.simplebim.Developer.Core.DataCube.DataModel
Imports Datacubist.simplebim.Developer.Core.DataCube.DataModelView
Imports Datacubist.simplebim.Developer.Core.DataCube.Identification
Imports Datacubist.simplebim.Developer.Desktop

Partial Public Class ModelViewSeltaDex
    Inherits Datacubist.simplebim.Editor.Desktop.Modules.Basic.ModelViewEditorBase
    Implements Datacubist.simplebim.Developer.Desktop.IModelViewModule, Datacubist.simplebim.Developer.Core.IWithModuleConfiguration, Datacubist.simplebim.Developer.Desktop.Ribbon.IWithRibbonTabs

#Region "Select larger than"

    ''' <summary>
    ''' Selects the groups whose impact values make up a share of the summed distinct impact
    ''' values, taken from the highest values down or from the lowest values up. The percentage
    ''' is a fraction, so 0.2 means 20%. Returns True only when at least one row was selected.
    ''' </summary>
    Private Function TrySelectObjectsFromGroup(ByVal propertyIdentity As IdentityBase, ByVal percentage As Double, ByVal fromTop As Boolean) As Boolean

        ' Double.MinValue acts as the empty-value marker and as the dictionary key for groups that
        ' lack the property.
        Dim minValue = Double.MinValue
        Dim selectTop As Boolean = True
        ' Sum of each distinct valid value once; the walk below compares running sums against
        ' total * percentage.
        Dim total = 0.0
        Dim highestValue As Double
        Dim lowestValue As Double

        ' Keyed by impact value, so groups with equal values share one entry, and their value
        ' counts once toward the total. The keys stay in ascending order.
        Dim mergedDictionary As New SortedDictionary(Of Double, RowViewCollection)

        Dim classification = Me.ModelView.Cube.Classifications(LookupString(7632))
        Dim groups = Me.ModelView.FilteredInGroups.GetGroupsByClassification(classification, False)

        For Each group In groups
            If group.HasFilteredInRows Then

                ' Rows are copied into a new collection so merging them into a dictionary entry
                ' leaves the group's own collection untouched.
                Dim current As New RowViewCollection(group.FilteredInRows)

                Dim groupProperty As RowGroupProperty = Nothing

                If group.ModelGroup.GroupProperties.Contains(propertyIdentity.Key) Then

                    groupProperty = group.ModelGroup.GroupProperties(propertyIdentity)
                    Dim cellValue As CellValueBase = Nothing

                    cellValue = groupProperty.ResolvedValue
                    Dim numericValue As DataModel.CellValues.DoubleValue = cellValue

                    ' Groups whose property resolves to Nothing or to the Double.MinValue marker
                    ' count toward neither the total nor any dictionary entry, so they are never
                    ' selected.
                    If cellValue IsNot Nothing AndAlso numericValue.Value <> minValue Then

                        If selectTop Then
                            highestValue = numericValue.Value
                            lowestValue = numericValue.Value
                            selectTop = False
                        Else
                            If highestValue < numericValue.Value Then
                                highestValue = numericValue.Value
                            End If

                            If lowestValue > numericValue.Value Then
                                lowestValue = numericValue.Value
                            End If
                        End If

                        Dim existingGroupPropertyValueRows As RowViewCollection = Nothing
                        ' A repeated value merges its rows into the existing entry, and total
                        ' grows only when the key is new.
                        If mergedDictionary.TryGetValue(numericValue.Value, existingGroupPropertyValueRows) Then
                            existingGroupPropertyValueRows.Merge(current)
                        Else
                            existingGroupPropertyValueRows = New RowViewCollection
                            existingGroupPropertyValueRows.Merge(current)
                            mergedDictionary.Add(numericValue.Value, existingGroupPropertyValueRows)
                            total += numericValue.Value
                        End If
                    End If
                Else

                    ' Groups without the property are pooled under the Double.MinValue key, which
                    ' sorts first, so the descending walk reaches them last.
                    Dim existingGroupPropertyValueRowsMergedDictionary As RowViewCollection = Nothing
                    If mergedDictionary.TryGetValue(minValue, existingGroupPropertyValueRowsMergedDictionary) Then
                        existingGroupPropertyValueRowsMergedDictionary.Merge(current)
                    Else
                        existingGroupPropertyValueRowsMergedDictionary = New RowViewCollection
                        existingGroupPropertyValueRowsMergedDictionary.Merge(current)
                        mergedDictionary.Add(minValue, existingGroupPropertyValueRowsMergedDictionary)
                    End If
                End If

            End If
        Next

        ' Enumerable.Reverse over the ascending dictionary yields the entries from the highest
        ' value down.
        Dim reverseResults = mergedDictionary.Reverse()
        Dim selectedRows = New RowViewCollection
        Dim totalSeen As Double = 0
        Dim previousMin As Boolean = False

        For Each propertyValueRows In reverseResults
            ' When the walk reaches the Double.MinValue entry, totalSeen drops to about
            ' Double.MinValue, so it is at or below the threshold from then on.
            totalSeen += propertyValueRows.Key
            ' Top mode keeps entries while the running sum stays within the threshold and also
            ' keeps the first entry that crosses it. For values 50, 30 and 20, the total is 100;
            ' with percentage 0.6 the threshold is 60. 50 gives a sum of 50 and is kept; 30 gives
            ' 80, is kept, and the walk stops.
            If fromTop Then
                If totalSeen <= (total * percentage) Then
                    selectedRows.Merge(propertyValueRows.Value)
                    Continue For
                End If
                selectedRows.Merge(propertyValueRows.Value)
                Exit For
            End If
            ' Bottom mode skips entries until the sum first passes the threshold. The crossing
            ' entry is skipped too, and only previousMin is set. With 50, 30, 20 and 0.6, 50 is
            ' skipped, 30 crosses and is skipped, and 20 is selected.
            If previousMin = False AndAlso totalSeen <= (total * percentage) Then
                Continue For
            End If
            If previousMin Then
                selectedRows.Merge(propertyValueRows.Value)
            Else
                previousMin = True
            End If
        Next

        RevealObjects(selectedRows)

        ' An empty result, for example when the first crossing entry is the last one in bottom
        ' mode, returns False.
        Return selectedRows.Count > 0
    End Function

#End Region

#Region "Set Results to Clusters"

    ''' <summary>
    ''' Assigns each group with filtered-in rows to one of four clusters by its property value and
    ''' writes the cluster name, or the LookupString(7696) text for a missing value, into
    ''' setIdentity. usePercentages chooses between running-total borders and equal counts of
    ''' distinct values.
    ''' </summary>
    Private Sub SetResultClusters(ByVal targetModelView As Datacubist.simplebim.Developer.Core.DataCube.DataModelView.ModelView, ByVal propertyIdentity As IdentityBase, ByVal setIdentity As IdentityBase, ByVal usePercentages As Boolean)
        Dim allColorLookUps As ColorLookUpTableItem()
        Dim emptyValue As Double
        Dim first As Boolean
        Dim i As Integer
        Dim clusterIndex As Integer
        Dim maxValue As Double
        Dim clusterMax As Double()
        Dim minValue As Double
        Dim clusterMin As Double()
        Dim groups As ReadOnlyCollection(Of RowViewGroup)
        Dim countPerCluster As Integer
        Dim valuesTotal As Double
        Dim uniqueValues As List(Of Double)
        Dim runningTotal As Double
        Dim previousValue As Double
        Dim index As Integer
        Dim clusterColor As Color
        Dim greenLookup, yellowLookup, orangeLookup, redLookup As ColorLookUpTableItem

        ' first marks that minValue and maxValue have not yet been seeded from a real value.
        first = True
        emptyValue = Double.MinValue
        valuesTotal = 0
        uniqueValues = New List(Of Double)

        Dim classification As ClassificationBase = targetModelView.Cube.Classifications(LookupString(7632))
        groups = targetModelView.FilteredInGroups.GetGroupsByClassification(classification, False)

        'GET THE MAX VALUE
        For Each group In groups
            Dim groupProperty As RowGroupProperty = Nothing

            ' Groups lacking the property are left out of the scan here and get no assignment in
            ' the apply loop below.
            If group.ModelGroup.GroupProperties.Contains(propertyIdentity.Key) Then

                groupProperty = group.ModelGroup.GroupProperties(propertyIdentity)
                Dim cellValue As CellValueBase = Nothing

                cellValue = groupProperty.ResolvedValue
                Dim numericValue As DataModel.CellValues.DoubleValue = cellValue

                If cellValue IsNot Nothing AndAlso numericValue.Value <> emptyValue Then
                    If first Then
                        maxValue = numericValue.Value
                        minValue = numericValue.Value
                        first = False
                    Else
                        If maxValue < numericValue.Value Then
                            maxValue = numericValue.Value
                        End If

                        If minValue > numericValue.Value Then
                            minValue = numericValue.Value
                        End If
                    End If

                    ' Each distinct value counts once toward the total, as the percentage walk
                    ' below takes it.
                    If Not uniqueValues.Contains(numericValue.Value) Then
                        uniqueValues.Add(numericValue.Value)
                        valuesTotal += numericValue.Value
                    End If
                Else
                    ' Every group whose property resolves to Nothing or to the marker shares
                    ' one Double.MinValue entry. It adds a position to the list but changes
                    ' neither the total nor minValue or maxValue.
                    If Not uniqueValues.Contains(emptyValue) Then uniqueValues.Add(emptyValue)
                End If
            End If
        Next

        ' Both modes walk the values in ascending order, the empty marker first.
        uniqueValues.Sort()

        ' Math.Round rounds halves to even by default: 10 values give 2.5, rounded to 2; 6 values
        ' give 1.5, rounded to 2.
        countPerCluster = CInt(Math.Round(uniqueValues.Count / 4, 0))
        i = 0
        clusterIndex = 1
        clusterMin = New Double(3) {}
        clusterMax = New Double(3) {}

        ' Every cluster border starts at the full range, so a border the walk never passes keeps
        ' minValue or maxValue.
        clusterMin(0) = minValue
        clusterMin(1) = minValue
        clusterMin(2) = minValue
        clusterMin(3) = minValue
        clusterMax(0) = maxValue
        clusterMax(1) = maxValue
        clusterMax(2) = maxValue
        clusterMax(3) = maxValue

        ' With no group carrying the property the list is empty and this gives 0.
        previousValue = uniqueValues.FirstOrDefault()

        ' Percentage mode places borders at 33%, 50% and 80% of valuesTotal, measured on the
        ' ascending running sum.
        If usePercentages Then

            'get using percentages
            'ONE
            Dim lowBorder = valuesTotal * 0.33
            'TWO
            Dim middleBorder = valuesTotal * 0.5
            'THREE
            Dim highBorder = valuesTotal * 0.8
            'FOUR ... valuesTotal
            Dim borders As Double() = {lowBorder, middleBorder, highBorder, valuesTotal * 1.0}

            runningTotal = 0
            clusterIndex = 0
            previousValue = uniqueValues.FirstOrDefault()

            ' Every value but the empty marker is added to runningTotal. At most one border is
            ' passed per value.
            For Each currentValue In uniqueValues
                If currentValue = emptyValue Then
                    Continue For
                End If

                runningTotal += currentValue
                ' For values 10, 20, 30 and 40 the total is 100. The sum reaches 60 at 30, which
                ' passes 33, so cluster 0 ends at 20. It reaches 100 at 40, which passes 50, so
                ' cluster 1 ends at 30. Cluster 2 keeps the initial range 10 to 40.
                If runningTotal > borders(clusterIndex) Then
                    clusterMin(clusterIndex) = currentValue
                    clusterMax(clusterIndex) = previousValue
                    clusterIndex += 1
                End If
                previousValue = currentValue
            Next

            'GET THE VALUES THAT ARES BELOW THE LIMIT AND ABOVE < 33 50 80 100 >
            greenLookup = New ColorLookUpTableItem(minValue, clusterMax(0), countPerCluster, Color.FromArgb(118, 205, 2), Color.FromArgb(223, 254, 0))
            ' Green, yellow and orange all start at minValue, so their ranges overlap. The apply
            ' loop stops at the first lookup that matches, so the order green, yellow, orange, red
            ' decides overlapping values.
            yellowLookup = New ColorLookUpTableItem(minValue, clusterMax(1), countPerCluster, Color.FromArgb(255, 215, 5), Color.FromArgb(254, 176, 5))
            orangeLookup = New ColorLookUpTableItem(minValue, clusterMax(2), countPerCluster, Color.FromArgb(234, 121, 3), Color.FromArgb(255, 93, 0))
            ' Red starts where cluster 2 was closed, or at minValue if that border was never
            ' passed.
            redLookup = New ColorLookUpTableItem(clusterMin(2), maxValue, countPerCluster, Color.FromArgb(217, 61, 0), Color.FromArgb(218, 0, 0))

        Else
            'get using median
            For Each currentValue In uniqueValues
                ' For 8 sorted values, countPerCluster is 2. Borders fall after positions 2, 4
                ' and 6, giving green 0 to 2, yellow 3 to 4, orange 5 to 6 and red from 7.
                If i > countPerCluster * clusterIndex Then
                    ' When present, the empty marker sits at position 0 and counts as a position
                    ' here, which shifts every border one value toward the low end.
                    clusterMin(clusterIndex - 1) = currentValue
                    clusterMax(clusterIndex - 1) = previousValue
                    clusterIndex += 1
                End If
                previousValue = currentValue
                i += 1
            Next

            ' Each cluster after green starts at the value that closed the previous one. Green
            ' starts at minValue, which never includes the marker.
            greenLookup = New ColorLookUpTableItem(minValue, clusterMax(0), countPerCluster, Color.FromArgb(118, 205, 2), Color.FromArgb(223, 254, 0))
            yellowLookup = New ColorLookUpTableItem(clusterMin(0), clusterMax(1), countPerCluster, Color.FromArgb(255, 215, 5), Color.FromArgb(254, 176, 5))
            orangeLookup = New ColorLookUpTableItem(clusterMin(1), clusterMax(2), countPerCluster, Color.FromArgb(234, 121, 3), Color.FromArgb(255, 93, 0))
            redLookup = New ColorLookUpTableItem(clusterMin(2), maxValue, countPerCluster, Color.FromArgb(217, 61, 0), Color.FromArgb(218, 0, 0))
        End If

        'SET COLORS
        allColorLookUps = {greenLookup, yellowLookup, orangeLookup, redLookup}

        ' Events stay suspended while the commands run and are resumed after the undo scope
        ' closes.
        targetModelView.SuspendEvents(True)
        ' All commands issued below run between this BeginUndoScope and the EndUndoScope call
        ' after the loop.
        DataCube.Commands.CommandEngine.Create().BeginUndoScope()

        For Each group In groups
            Dim groupProperty As RowGroupProperty = Nothing

            If group.ModelGroup.GroupProperties.Contains(propertyIdentity.Key) Then

                groupProperty = group.ModelGroup.GroupProperties(propertyIdentity)
                Dim cellValue As CellValueBase = Nothing

                cellValue = groupProperty.ResolvedValue
                Dim numericValue As DataModel.CellValues.DoubleValue = cellValue

                ' Groups with no filtered-in rows keep their current setIdentity value.
                If group.HasFilteredInRows Then
                    Dim filteredRows = New RowViewCollection(group.FilteredInRows)

                    'Check on all rows
                    If cellValue Is Nothing OrElse numericValue.Value = emptyValue Then

                        'CREATE COMMAND TO APPLY
                        Dim setGroupPropertyValueNULL As New DataCube.Commands.SetRowGroupPropertyValue(group.ModelGroup, setIdentity, New DataCube.DataModel.CellValues.StringValue(LookupString(7696)))

                        'execute the command
                        DataCube.Commands.CommandEngine.Create().DoModelCommandWithUndo(targetModelView.Model, setGroupPropertyValueNULL)
                    Else
                        ' If no lookup accepts the value, no command is issued and the group keeps
                        ' its current value.
                        For index = 0 To allColorLookUps.Length - 1

                            ' Only the first lookup gets startPointToZero and only the last gets
                            ' endPointToZero; both are passed to TryGetColorForValue.
                            Dim startPointToZero As Boolean = False
                            Dim endPointToZero As Boolean = False

                            'DETERMINE IF THIS IS FLOOR OR CEILING;
                            If index = 0 Then
                                startPointToZero = True
                            End If

                            If index = allColorLookUps.Length - 1 Then
                                endPointToZero = True
                            End If

                            If allColorLookUps(index).TryGetColorForValue(numericValue.Value, startPointToZero, endPointToZero, clusterColor) Then

                                ' The cluster name comes from the lookup's position and the mode,
                                ' not from the color that is returned.
                                Dim setGroupPropertyValue As New DataCube.Commands.SetRowGroupPropertyValue(group.ModelGroup, setIdentity, New DataCube.DataModel.CellValues.StringValue(GetClusterNameFromID(index, usePercentages)))

                                'execute the command
                                DataCube.Commands.CommandEngine.Create().DoModelCommandWithUndo(targetModelView.Model, setGroupPropertyValue)

                                ' Stopping here gives each group at most one cluster name, taken
                                ' from the first lookup that matches.
                                Exit For
                            End If
                        Next
                    End If
                End If
            End If
        Next

        ' Closes the scope opened before the loop. It is reached only if no command in the loop
        ' throws.
        DataCube.Commands.CommandEngine.Create().EndUndoScope()

        targetModelView.ResumeEvents(False)

    End Sub

#End Region

End Class

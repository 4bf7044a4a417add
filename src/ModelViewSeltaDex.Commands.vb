' Handles the module's ribbon commands and table customization for a model view editor. Ribbon
' keys are compared against string-table entries and dispatched to export, upload, visualization,
' workspace, ghosting and selection actions, some of which only set fields that other members
' read. Tables whose identities contain a particular string-table key get a
' MaterialTableViewSeltaDex view, pass the table filter, and resolve their referenced actors
' through a reference cell instead of the base logic. The selection helpers walk the filtered-in
' groups of one classification, gather their filtered-in rows into a single collection and pass it
' to RevealObjects. After each model reload, GetOrAddResultsClassification is called again.
Imports System.Collections.ObjectModel
Imports Datacubist.simplebim.Developer.Core
Imports Datacubist.simplebim.Developer.Core.DataCube
Imports Datacubist.simplebim.Developer.Core.DataCube.DataModel
Imports Datacubist.simplebim.Developer.Core.DataCube.DataModel.CellValues
Imports Datacubist.simplebim.Developer.Core.DataCube.DataModelView
Imports Datacubist.simplebim.Developer.Core.DataCube.Identification
Imports Datacubist.simplebim.Developer.Core.DataCube.Query
Imports Datacubist.simplebim.Developer.Desktop
Imports Datacubist.simplebim.Developer.Desktop.Players
Imports Datacubist.simplebim.Developer.Desktop.Ribbon
Imports Datacubist.simplebim.Editor.Desktop.Modules.Basic
Imports Datacubist.simplebim.Editor.Core.Template


Partial Public Class ModelViewSeltaDex
    Inherits ModelViewEditorBase
    Implements IModelViewModule, IWithModuleConfiguration, IWithRibbonTabs

#Region "commands"


    ''' <summary>
    ''' Returns True when the key matched a command and False otherwise. Each key is looked up in
    ''' the string table on every call, and Select Case takes the first case that is equal.
    ''' </summary>
    Protected Overrides Function HandleRibbonToolClick(key As String) As Boolean

        Select Case key

            Case StringResources.StringTable.GetString(7092)
                ExportToExcel()
                Return True

            Case StringResources.StringTable.GetString(3268)
                TryUploadToWebService()
                Return True
            Case StringResources.StringTable.GetString(3500)
                GoToWebSite()
                Return True
            Case StringResources.StringTable.GetString(3142)
                ' The two cases here and below set _publishIfcQuantities explicitly to True or
                ' False, so pressing the same key twice does not flip it back.
                _publishIfcQuantities = True
                Return True
            Case StringResources.StringTable.GetString(3030)
                _publishIfcQuantities = False
                Return True
            Case StringResources.StringTable.GetString(6856)
                ' The flag records which workspace opens next: when it is True the first GUID is
                ' opened, and the flag is then inverted, so repeated clicks alternate between the
                ' two workspaces.
                If _workspaceToggleStateIsResults Then
                    _modelPlayer.OpenWorkspace(New Guid(StringResources.StringTable.GetString(718)))
                Else
                    _modelPlayer.OpenWorkspace(New Guid(StringResources.StringTable.GetString(7122)))
                End If
                _workspaceToggleStateIsResults = Not _workspaceToggleStateIsResults
                Return True

            Case StringResources.StringTable.GetString(4072)
                ' The identity is looked up by key in the cube. This case and the next differ only
                ' in the identity and in the True or False passed to VisualizeResults.
                Dim id As IdentityBase = Me.ModelView.Cube.Identities(StringResources.StringTable.GetString(7198))
                VisualizeResults(Me, id, True)
                Return True
            Case StringResources.StringTable.GetString(4276)
                Dim id As IdentityBase = Me.ModelView.Cube.Identities(StringResources.StringTable.GetString(7250))
                VisualizeResults(Me, id, False)
                Return True
            Case StringResources.StringTable.GetString(4500)
                Dim id As IdentityBase = Me.ModelView.Cube.Identities(StringResources.StringTable.GetString(7302))
                VisualizeEnumeration(Me, id)
                Return True

            Case StringResources.StringTable.GetString(3782)
                ImportResultsFromExcel()
                Return True
            Case StringResources.StringTable.GetString(6720)
                ResetAppearances(Me)
                Return True

            Case StringResources.StringTable.GetString(6562)
                ' When the button is Nothing, no message is sent, but the key still counts as
                ' handled. Otherwise the button's checked state, read after the click, picks which
                ' of two messages goes to the model player.
                If _ghostToggleButton IsNot Nothing Then
                    If _ghostToggleButton.IsChecked Then
                        _modelPlayer.SendMessage(StringResources.StringTable.GetString(7350))
                    Else
                        _modelPlayer.SendMessage(StringResources.StringTable.GetString(7376))
                    End If
                End If
                Return True

            Case StringResources.StringTable.GetString(5764)
                ' These four cases share one identity and differ only in the value a group's
                ' property must equal. The Boolean result of the selection is ignored.
                Dim id As IdentityBase = Me.ModelView.Cube.Identities(StringResources.StringTable.GetString(7398))
                TrySelectObjectsFromGroup(id, StringResources.StringTable.GetString(7466))
                Return True
            Case StringResources.StringTable.GetString(5814)
                Dim id As IdentityBase = Me.ModelView.Cube.Identities(StringResources.StringTable.GetString(7398))
                TrySelectObjectsFromGroup(id, StringResources.StringTable.GetString(7484))
                Return True
            Case StringResources.StringTable.GetString(5852)
                Dim id As IdentityBase = Me.ModelView.Cube.Identities(StringResources.StringTable.GetString(7398))
                TrySelectObjectsFromGroup(id, StringResources.StringTable.GetString(7510))
                Return True
            Case StringResources.StringTable.GetString(5890)
                Dim id As IdentityBase = Me.ModelView.Cube.Identities(StringResources.StringTable.GetString(7398))
                ' This case and the next three have no Return of their own. Visual Basic cases do
                ' not fall through, so each ends at the Return True after End Select.
                Me.TrySelectObjectsFromGroup(id, StringResources.StringTable.GetString(7534))

            ' The last three selection cases use the same identity as the enumeration
            ' visualization above.
            Case StringResources.StringTable.GetString(6102)
                Dim id As IdentityBase = Me.ModelView.Cube.Identities(StringResources.StringTable.GetString(7302))
                Me.TrySelectObjectsFromGroup(id, StringResources.StringTable.GetString(1996))

            Case StringResources.StringTable.GetString(6238)
                Dim id As IdentityBase = Me.ModelView.Cube.Identities(StringResources.StringTable.GetString(7302))
                Me.TrySelectObjectsFromGroup(id, StringResources.StringTable.GetString(6282))

            Case StringResources.StringTable.GetString(6392)
                Dim id As IdentityBase = Me.ModelView.Cube.Identities(StringResources.StringTable.GetString(7302))
                Me.TrySelectObjectsFromGroup(id, StringResources.StringTable.GetString(6440))

            ' Keys that match no case are reported as not handled.
            Case Else
                Return False
        End Select
        Return True
    End Function
#End Region

#Region "tables"
#Region "table creation"

    ''' <summary>
    ''' A table whose identities contain the key gets the module's material view, and every other
    ''' table gets the base view.
    ''' </summary>
    Protected Overrides Function GetNewTable(modelTable As Table) As TableView
        If modelTable.Identities.Contains(StringResources.StringTable.GetString(1180)) = True Then
            Return New MaterialTableViewSeltaDex(Me, modelTable)
        Else
            Return MyBase.GetNewTable(modelTable)
        End If
    End Function

    ''' <summary>
    ''' Material views are always kept, whatever the base filter would decide for them.
    ''' </summary>
    Protected Overrides Function TableFilter(item As TableView) As Boolean
        If TypeOf item Is MaterialTableViewSeltaDex = True Then Return True
        Return MyBase.TableFilter(item)
    End Function


    ''' <summary>
    ''' For material tables, actors come from one reference cell. Nothing is added if the row lacks
    ''' that cell, if the referenced row is not filtered in, or if it is not a RowReferenceGeometry.
    ''' Other tables use the base logic unchanged.
    ''' </summary>
    Protected Overrides Sub AddActorsReferencedByRow(item As RowView, actors As ActorKeyCollection)

        Dim filteredInRowView As RowView = Nothing
        Dim referenceValue As ReferenceValue = Nothing

        If item.Table.Identities.Contains(StringResources.StringTable.GetString(1180)) = False Then
            MyBase.AddActorsReferencedByRow(item, actors)
            Return
        End If

        If Not item.ModelRow.Helper.TryGetReferenceValue(StringResources.StringTable.GetString(7550), referenceValue) Then Return

        ' AndAlso stops filteredInRowView from being dereferenced when the lookup fails. Because
        ' the TypeOf test passes first, TryCast cannot yield Nothing here.
        If Me.TryGetFilteredInRow(referenceValue, filteredInRowView) AndAlso TypeOf filteredInRowView.ModelRow Is RowReferenceGeometry Then
            actors.Merge(TryCast(filteredInRowView.ModelRow, RowReferenceGeometry))
        End If

    End Sub


    Protected Overrides Sub AfterCreateTables(inScopeTables As ModelViewInscopeTableCollection)

        ' The base work runs first, then the template engine gets a fixed import template key with
        ' its silent flag set.
        MyBase.AfterCreateTables(inScopeTables)
        TemplateEngine.ImportTemplateKey = StringResources.StringTable.GetString(7590)
        TemplateEngine.ImportTemplateSilent = True
    End Sub

#End Region

#End Region

    ''' <summary>
    ''' Runs on every ModelReloaded event, so GetOrAddResultsClassification is applied to each
    ''' reloaded model.
    ''' </summary>
    Private Sub ModelViewSeltaDex_ModelReloaded(source As ModelView, e As ModelViewReloadEventArgs) Handles MyBase.ModelReloaded
        Me.GetOrAddResultsClassification()
    End Sub
#Region "utility methods"

    ''' <summary>
    ''' With success True, rows from every group except the one whose name equals the string-table
    ''' value are gathered; with success False, only that group's rows are gathered. RevealObjects
    ''' is called even with an empty collection, and the return value tells whether any row was
    ''' found.
    ''' </summary>
    Private Function TrySelectObjectsBasedOnSuccess(success As Boolean) As Boolean
        Dim classification As ClassificationBase
        classification = Me.ModelView.Cube.Classifications(StringResources.StringTable.GetString(7632))
        Dim groups As ReadOnlyCollection(Of RowViewGroup) = Me.ModelView.FilteredInGroups.GetGroupsByClassification(classification, False)
        Dim selectRows As New RowViewCollection
        For Each group As RowViewGroup In groups
            If success = True Then
                If group.Name = StringResources.StringTable.GetString(6282) Then Continue For

                If group.HasFilteredInRows = True Then
                    Dim groupRows As New RowViewCollection(group.FilteredInRows)
                    selectRows.Merge(groupRows)
                End If
                Continue For
            ElseIf group.Name <> StringResources.StringTable.GetString(6282) Then
                Continue For
            End If

            If group.HasFilteredInRows Then
                Dim groupRows As New RowViewCollection(group.FilteredInRows)
                selectRows.Merge(groupRows)
            End If
        Next

        RevealObjects(selectRows)
        If selectRows.Count > 0 Then

            Return True
        End If

        Return False

    End Function

    ''' <summary>
    ''' Groups lacking a property for the identity, or whose property resolves to Nothing, are
    ''' skipped. Rows from every matching group go into one collection, so RevealObjects is called
    ''' once.
    ''' </summary>
    Private Function TrySelectObjectsFromGroup(identity As IdentityBase, findValue As String) As Boolean
        Dim classification As ClassificationBase
        classification = Me.ModelView.Cube.Classifications(StringResources.StringTable.GetString(7632))
        Dim groups As ReadOnlyCollection(Of RowViewGroup) = Me.ModelView.FilteredInGroups.GetGroupsByClassification(classification, False)
        Dim selectRows As New RowViewCollection

        For Each group As RowViewGroup In groups
            If group.ModelGroup.GroupProperties.Contains(identity.Key) = True Then

                Dim groupProperty As RowGroupProperty = Nothing
                groupProperty = group.ModelGroup.GroupProperties(identity)
                Dim cellValue As CellValueBase = Nothing
                cellValue = groupProperty.ResolvedValue
                If cellValue Is Nothing Then Continue For

                ' get string value
                Dim resolvedValue As StringValue = DirectCast(cellValue, StringValue)
                ' The resolved value must be a StringValue, because DirectCast throws for any
                ' other type. Only groups whose value equals findValue exactly contribute rows.
                If resolvedValue.Value <> findValue Then Continue For

                If group.HasFilteredInRows = True Then

                    Dim groupRows As New RowViewCollection(group.FilteredInRows)
                    selectRows.Merge(groupRows)
                End If

            End If
        Next

        RevealObjects(selectRows)
        ' True only when at least one row was gathered and revealed.
        If selectRows.Count > 0 Then

            Return True
        End If

        Return False
    End Function
#End Region

End Class

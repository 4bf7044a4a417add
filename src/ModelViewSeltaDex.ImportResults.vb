' Reads material results from the first worksheet of an Excel workbook, maps header names to
' column positions, and builds one MaterialResult per data row. It then removes the groups
' returned for the results classification and creates one manual row group per result, holding the
' material rows that result matches. Each group gets its classification, material, result values
' and description, and a row-to-details map is built in _matIdDic along the way. In-scope material
' rows that no result matched go into one extra group, and then result percentages and clusters
' are recomputed and events resumed.
Imports System.IO
Imports Datacubist.simplebim.Developer.Core.DataCube
Imports Datacubist.simplebim.Developer.Core.DataCube.Identification
Imports Datacubist.simplebim.Developer.Desktop.Players
Imports Infragistics.Documents.Excel

Partial Public Class ModelViewSeltaDex
    Inherits Datacubist.simplebim.Editor.Desktop.Modules.Basic.ModelViewEditorBase

    ''' <summary>
    ''' Loading and parsing finish before any group is touched, so a failure in either returns with
    ''' the model's groups unchanged.
    ''' </summary>
    Private Sub ImportResultsFromExcel(filepath As String)

        Dim resultInventory As List(Of MaterialResult) = Nothing
        Dim res As MaterialResult
        Dim columns As Dictionary(Of String, Integer)
        Dim header As String
        Dim rowIndex As Integer
        Dim colIndex As Integer
        Dim excelRow As WorksheetRow

        ' Fetched before the Try so that both catch branches can use the same error title.
        Dim errorTitle As String = StringResources.StringTable.ol99ukmDA(10570)

        Try
            Dim excelBook As Workbook = Workbook.Load(filepath)
            ' Only the first worksheet is read; any other sheets are ignored.
            Dim sheet As Worksheet = excelBook.Worksheets(0)

            ' Keys compare case-insensitively, so a header "NAME" updates the preloaded key
            ' "Name". Every expected column starts at index 100, so a column missing from the
            ' header row is read from column 100 instead of raising KeyNotFoundException.
            columns = New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
            columns.Add(StringResources.StringTable.ol99ukmDA(8324), 100)
            columns.Add(StringResources.StringTable.ol99ukmDA(8346), 100)
            columns.Add(StringResources.StringTable.ol99ukmDA(8532), 100)
            columns.Add(StringResources.StringTable.ol99ukmDA(10728), 100)
            columns.Add(StringResources.StringTable.ol99ukmDA(10758), 100)
            columns.Add(StringResources.StringTable.ol99ukmDA(10792), 100)
            columns.Add(StringResources.StringTable.ol99ukmDA(10828), 100)
            columns.Add(StringResources.StringTable.ol99ukmDA(10860), 100)
            columns.Add(StringResources.StringTable.ol99ukmDA(8602), 100)

            ' Read the column positions from the header row
            rowIndex = 0
            colIndex = 0
            ' The header scan stops at the first empty cell in row 0. With headers in A to D and E
            ' blank, colIndex ends at 4, and any header after the gap is never registered.
            Do While sheet.Rows(rowIndex).Cells(colIndex).Value IsNot Nothing
                header = sheet.Rows(rowIndex).Cells(colIndex).Value.ToString().Trim()
                If columns.ContainsKey(header) Then
                    ' A known header takes its real position. If a header appears twice, the later
                    ' column wins because each match overwrites the stored index.
                    columns(header) = colIndex
                Else
                    columns.Add(header, colIndex)
                End If
                colIndex += 1
            Loop

            resultInventory = New List(Of MaterialResult)()
            ' Data starts on the second sheet row, directly below the header row.
            rowIndex = 1
            Dim hasDetails As Boolean = columns.ContainsKey(StringResources.StringTable.ol99ukmDA(8602))

            ' The number of rows read is decided only by the column keyed by resource 8324. The
            ' first row whose cell there is empty ends the import, even if later rows hold data.
            Do While sheet.Rows(rowIndex).Cells(columns(StringResources.StringTable.ol99ukmDA(8324))).Value IsNot Nothing
                excelRow = sheet.Rows(rowIndex)
                If hasDetails Then
                    ' Arguments are passed in a fixed order, with text columns read through
                    ' GetExcelString and numeric columns through GetExcelDouble, so blank or
                    ' non-numeric numbers arrive as Nothing.
                    res = New MaterialResult(GetExcelString(excelRow.Cells(columns(StringResources.StringTable.ol99ukmDA(8324)))),
                                             GetExcelString(excelRow.Cells(columns(StringResources.StringTable.ol99ukmDA(8346)))),
                                             GetExcelDouble(excelRow.Cells(columns(StringResources.StringTable.ol99ukmDA(8532)))),
                                             GetExcelString(excelRow.Cells(columns(StringResources.StringTable.ol99ukmDA(10728)))),
                                             GetExcelDouble(excelRow.Cells(columns(StringResources.StringTable.ol99ukmDA(10758)))),
                                             GetExcelDouble(excelRow.Cells(columns(StringResources.StringTable.ol99ukmDA(10792)))),
                                             GetExcelString(excelRow.Cells(columns(StringResources.StringTable.ol99ukmDA(10860)))),
                                             GetExcelString(excelRow.Cells(columns(StringResources.StringTable.ol99ukmDA(8602)))))
                Else
                    res = New MaterialResult(GetExcelString(excelRow.Cells(columns(StringResources.StringTable.ol99ukmDA(8324)))),
                                             GetExcelString(excelRow.Cells(columns(StringResources.StringTable.ol99ukmDA(8346)))),
                                             GetExcelDouble(excelRow.Cells(columns(StringResources.StringTable.ol99ukmDA(8532)))),
                                             GetExcelString(excelRow.Cells(columns(StringResources.StringTable.ol99ukmDA(10728)))),
                                             GetExcelDouble(excelRow.Cells(columns(StringResources.StringTable.ol99ukmDA(10758)))),
                                             GetExcelDouble(excelRow.Cells(columns(StringResources.StringTable.ol99ukmDA(10792)))),
                                             GetExcelString(excelRow.Cells(columns(StringResources.StringTable.ol99ukmDA(10860)))),
                                             String.Empty)
                End If
                resultInventory.Add(res)
                rowIndex += 1
            Loop

        Catch ex As IOException
            ' IO failures get their own message. Any other exception, such as a malformed
            ' workbook, falls through to the general message below.
            Datacubist.simplebim.Developer.Desktop.Messages.ShowError(errorTitle, StringResources.StringTable.ol99ukmDA(10878), Datacubist.simplebim.Editor.Desktop.Common.Broker.Frame)
            Return
        Catch ex As Exception
            Datacubist.simplebim.Developer.Desktop.Messages.ShowError(errorTitle, StringResources.StringTable.ol99ukmDA(11236), Datacubist.simplebim.Editor.Desktop.Common.Broker.Frame)
            Return
        End Try

        Dim resultsClassification = GetOrAddResultsClassification()
        Dim classificationTitleParameter = ModelView.Cube.Identities(Parameter.TypeClassificationName)
        Dim materialParameter As IdentityBase = ModelView.Cube.Identities(Parameter.IfcMaterial)
        Dim descriptionParameter = ModelView.Cube.Identities(Parameter.Description)
        Dim idParameter = ModelView.Cube.Identities(Parameter.CUID)
        Dim materialDescriptionParameter = ModelView.Cube.Identities(Parameter.OneClickMaterialDescription)

        Dim absIdentity As IdentityBase = ModelView.Cube.Identities(Parameter.Result_Absolute_Weight_kg_per_A1_A3)
        Dim VolumetricIdentity As IdentityBase = ModelView.Cube.Identities(Parameter.Result_Absolute_Weight_kg_per_A1_A3_per_m3)
        Dim WeightIdentity As IdentityBase = ModelView.Cube.Identities(Parameter.Weight_kg)
        Dim VerifiedProductIdentity As IdentityBase = ModelView.Cube.Identities(Parameter.VerifiedEPDId)
        Dim AreaIdentity As IdentityBase = ModelView.Cube.Identities(Parameter.Result_Absolute_Weight_kg_per_A1_A3_per_m2)

        ' The groups are copied into a separate list before removal, so that no group is removed
        ' while resultGroups is still being enumerated.
        Dim resultGroups = _model.Groups.GetGroupsByClassification(resultsClassification, True)

        Dim deleteList = New List(Of Datacubist.simplebim.Developer.Core.DataCube.DataModel.RowGroupBase)()
        For Each gr In resultGroups
            deleteList.Add(gr)
        Next
        For Each rowgr In deleteList
            _model.Groups.Remove(rowgr.Key)
        Next
        deleteList.Clear()
        deleteList = Nothing

        'Add new results
        Dim resultGroup As Datacubist.simplebim.Developer.Core.DataCube.DataModel.RowGroupBase
        Dim resultView As Datacubist.simplebim.Developer.Core.DataCube.DataModelView.RowViewGroup

        Dim materialRows As Query.RowCollection
        Dim inScopeRows As New Query.RowCollection()
        Dim allMaterialRows As New Query.RowCollection()

        ' The map is rebuilt from scratch on each import, so details from an earlier import never
        ' carry over.
        _matIdDic = New Dictionary(Of Datacubist.simplebim.Developer.Core.DataCube.DataModel.Row, String)()

        For Each res In resultInventory

            ' allMaterialRows collects the union of all matched rows, which is later used to find
            ' in-scope rows that no result covers.
            materialRows = res.GetRows(_model, _publishIfcQuantities)
            allMaterialRows.Merge(materialRows)
            resultGroup = _model.Groups.Add(res.Name(_model.LengthUnit), Datacubist.simplebim.Developer.Core.DataCube.DataModel.RowGroupType.Manual, resultsClassification)

            ' The cast holds because the group was created with RowGroupType.Manual on the line
            ' above.
            DirectCast(resultGroup, Datacubist.simplebim.Developer.Core.DataCube.DataModel.ManualRowGroup).SetRows(materialRows)

            resultGroup.GroupProperties.TrySetValue(classificationTitleParameter, New Datacubist.simplebim.Developer.Core.DataCube.DataModel.CellValues.StringValue(res.Class))
            resultGroup.GroupProperties.TrySetValue(materialParameter, New Datacubist.simplebim.Developer.Core.DataCube.DataModel.CellValues.StringValue(res.IfcMaterial))

            MaterialHasThickness(res)

            ' Result values are written only when the result reports having them; otherwise the
            ' group leaves those properties unset.
            If res.HasAbsolute Then
                resultGroup.GroupProperties.TrySetValue(absIdentity, New Datacubist.simplebim.Developer.Core.DataCube.DataModel.CellValues.DoubleValue(res.Absolute))
            End If

            If res.HasByVolume Then
                resultGroup.GroupProperties.TrySetValue(VolumetricIdentity, New Datacubist.simplebim.Developer.Core.DataCube.DataModel.CellValues.DoubleValue(res.ByVolume))
            End If

            resultGroup.GroupProperties.TrySetValue(descriptionParameter, New Datacubist.simplebim.Developer.Core.DataCube.DataModel.CellValues.StringValue(GetMaterialFullName(res)))

            ' set ID -> row mapping
            If Not String.IsNullOrEmpty(res.Details) Then
                For Each row In materialRows
                    ' If one material row matches two results, it keeps the details of the first
                    ' result in file order, because later results are skipped.
                    If Not _matIdDic.ContainsKey(row) Then
                        _matIdDic.Add(row, res.Details)
                    End If
                Next
            End If

            ' The group is added to the in-scope set, and its view is added to the filtered set,
            ' so it appears alongside the other groups.
            resultView = InScopeGroups.Add(resultGroup)
            FilteredInGroups.Add(resultView)

        Next

        ' Uses the Materials table of the player's active model view; if that table is not in
        ' scope, no leftover group is created.
        Dim matTable = AppPlayer.ActiveModelView.ModelView.InScopeTables(Parameter.Materials)

        If matTable IsNot Nothing Then
            For Each modelRowView In matTable.InScopeRows
                ' A row is a leftover only if no result's GetRows returned it.
                If Not allMaterialRows.Contains(modelRowView.ModelRow) Then
                    inScopeRows.Add(modelRowView.ModelRow)
                End If
            Next
        End If

        ' The catch-all group is created only when at least one leftover row exists. Its
        ' classification and material are both set to the Results constant.
        If inScopeRows.Count > 0 Then
            resultGroup = _model.Groups.Add(Parameter.InScopeGroup, Datacubist.simplebim.Developer.Core.DataCube.DataModel.RowGroupType.Manual, resultsClassification)
            DirectCast(resultGroup, Datacubist.simplebim.Developer.Core.DataCube.DataModel.ManualRowGroup).SetRows(inScopeRows)
            resultGroup.GroupProperties.TrySetValue(classificationTitleParameter, New Datacubist.simplebim.Developer.Core.DataCube.DataModel.CellValues.StringValue(ValueConstants.MaterialResults.Results))
            resultGroup.GroupProperties.TrySetValue(materialParameter, New Datacubist.simplebim.Developer.Core.DataCube.DataModel.CellValues.StringValue(ValueConstants.MaterialResults.Results))

            resultView = InScopeGroups.Add(resultGroup)
            FilteredInGroups.Add(resultView)
        End If

        ' Runs only after every result group exists, so percentages are computed over the full,
        ' final set of groups.
        SetResultPercentages(ModelView, absIdentity, VerifiedProductIdentity)
        SetResultClusters(ModelView, VolumetricIdentity, AreaIdentity, False)

        ResumeEvents(True)

    End Sub

    Private Function MaterialHasThickness(res As MaterialResult) As Boolean
        Return res.HasThickness
    End Function

    ''' <summary>
    ''' The description of a result group is the material's full name.
    ''' </summary>
    Private Function GetMaterialFullName(res As MaterialResult) As String
        Return res.FullName
    End Function

    ''' <summary>
    ''' Returns an empty string for an empty cell, so callers never receive Nothing. Unlike header
    ''' cells, the text is not trimmed.
    ''' </summary>
    Private Function GetExcelString(cell As WorksheetCell) As String
        If cell.Value Is Nothing Then
            Return String.Empty
        End If
        Return cell.Value.ToString()
    End Function

    ''' <summary>
    ''' Returns Nothing for an empty cell or for text that Double.TryParse rejects under the current
    ''' culture. For example, "12.5" gives 12.5 in a culture that uses a dot decimal separator,
    ''' while "n/a" gives Nothing.
    ''' </summary>
    Private Function GetExcelDouble(cell As WorksheetCell) As Double?
        Dim d As Double
        If cell.Value Is Nothing OrElse Not Double.TryParse(cell.Value.ToString(), d) Then
            Return Nothing
        End If

        Return d
    End Function

End Class

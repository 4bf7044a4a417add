' Turns a pick on any row into the material-component rows that reference it, keeping only rows
' that the model view's active filters let through. GetPickedRow, GetPickedRows and
' ExpandPickedRow all share the _singleObject flag that IsSingleObject reports. GetPickedRow sets
' the flag to True, and every later material lookup can only clear it. The flag therefore reflects
' the sequence of calls made since GetPickedRow last ran. GetPickData then builds a title and
' sections for the picked rows, based on how many rows there are and the requested style.
Imports Datacubist.simplebim.Developer.Core.DataCube.DataModelView
Imports Datacubist.simplebim.Developer.Core.DataCube.DataModel
Imports Datacubist.simplebim.Developer.Core.DataCube.Query

Public Class MaterialPickSolver
    Inherits PickSolverBase

    ''' <summary>
    ''' Holds state between calls: set by GetPickedRow and GetPickedRows, cleared by
    ''' GetReferencedByMaterialRows whenever it finds a visible material row.
    ''' </summary>
    Private _singleObject As Boolean

    Public Sub New(ByVal name As String, ByVal description As String)
        MyBase.New(name, description)
    End Sub

    Public Overrides Function IsRelevant(modelView As ModelView) As Boolean
        Return True
    End Function

    Public Overrides ReadOnly Property IsSingleObject As Boolean
        Get
            Return _singleObject
        End Get
    End Property

    Public Overrides Function GetPickedRow(ByVal candidates As RowViewCollection) As RowView

        ' This is the only place the flag becomes True; later lookups decide whether it stays that
        ' way.
        _singleObject = True
        'best candidate for initial pick row is the first in list
        Return candidates.First

    End Function

    ''' <summary>
    ''' Follows the candidate's ReferencedBy list and keeps only references from the
    ''' material-component table that the filtered view contains; if none qualify, the candidate
    ''' itself is returned.
    ''' </summary>
    Private Function GetReferencedByMaterialRows(ByVal candidate As RowView) As RowViewCollection

        Dim materialRowView As RowView = Nothing
        Dim materialTable As TableView
        Dim candidateModel As Model
        Dim candidateReferences As CellValues.ReferenceValueList
        Dim candidateReference As CellValues.ReferenceValue
        Dim referencingRow As Row
        Dim rowReference As String = String.Empty

        'Get materials from model view (important for Filters)
        materialTable = candidate.Table.ModelView.InScopeTables.Item(Constants.Tables.MATERIAL_COMPONENT)

        candidateReferences = candidate.ModelRow.ReferencedBy
        candidateModel = candidate.ModelRow.Model

        Dim allRelevantRows As New RowViewCollection

        If candidateReferences IsNot Nothing Then
            If candidateReferences.Count > 0 Then
                For Each candidateReference In candidateReferences
                    referencingRow = Nothing
                    ' References that cannot be resolved in the candidate's own model are skipped
                    ' without error.
                    If candidateReference.TryGetRow(candidateModel, referencingRow) Then
                        ' Compares by reference against the model table behind the view's material
                        ' table, so rows from other tables are ignored.
                        If referencingRow.Table Is materialTable.ModelTable Then 'only look for material rows
                            'Check if the model view actually contains the material row
                            ' Material rows hidden by the active filters are skipped.
                            If candidate.Table.ModelView.TryGetFilteredInRow(referencingRow.Reference, materialRowView) Then
                                ' A single visible material row is enough to mark the pick as not
                                ' a single object.
                                _singleObject = False
                                allRelevantRows.Add(materialRowView)
                            End If
                        End If
                    End If
                Next
            End If
        End If

        ' The fallback means callers never get an empty collection, e.g. a row with no visible
        ' materials is returned as the only row.
        If allRelevantRows.Count <= 0 Then
            'no material references found
            Return New RowViewCollection(candidate)
        Else
            Return allRelevantRows
        End If

    End Function

    Public Overrides Function GetPickedRows(ByVal candidates As RowViewCollection) As RowViewCollection
        Dim materialRows As RowViewCollection
        Dim isFirstRow As Boolean = True
        Dim singleObject As Boolean = False

        'get pick rows
        materialRows = New RowViewCollection
        ' Each candidate's material rows, or the candidate itself, are merged into one result.
        For Each pickRow In candidates
            materialRows.Merge(GetReferencedByMaterialRows(pickRow))
            ' The first candidate copies the current flag and later ones can only clear it. For
            ' example, if GetPickedRow left True and neither of two candidates has visible
            ' materials, the result stays True; one material row anywhere makes it False.
            If isFirstRow Then
                isFirstRow = False
                singleObject = IsSingleObject
            ElseIf Not IsSingleObject Then
                singleObject = False
            End If
        Next
        ' Writes the combined value back so IsSingleObject reports it for the whole pick.
        _singleObject = singleObject

        Return materialRows

    End Function

    Public Overrides Function ExpandPickedRow(ByVal sampleRow As RowView) As RowViewCollection
        ' Uses the same lookup, so expanding a row can also clear the flag.
        Return GetReferencedByMaterialRows(sampleRow)
    End Function

    Public Overrides Function GetPickData(sampleRow As RowView, pickedRows As RowViewCollection, style As PickDataStyle) As PickData
        Dim result As PickData = Nothing
        Dim tableName As String

        ' The title's table name comes from the first picked row when there is one, and otherwise
        ' from the sample row's table.
        If pickedRows Is Nothing Then
            tableName = sampleRow.Table.Name
        Else
            If pickedRows.Count > 0 Then
                tableName = pickedRows.First.Table.Name
            Else
                tableName = sampleRow.Table.Name
            End If
        End If

        If pickedRows Is Nothing OrElse pickedRows.Count = 0 Then
            result = New PickData(String.Format(Constants.Layouts.PICKDATA_TITLE_SINGLE, tableName, sampleRow.Table.Name))
        ElseIf pickedRows.Count > 1 Then
            Select Case style
                Case PickDataStyle.NameAndDataTypeStyle
                    result = New PickData(String.Format(Constants.Layouts.PICKDATA_TITLE_MULTIPLE, tableName, pickedRows.Count.ToString))

                    Dim materialSection As New PickDataSectionSingle(Constants.Layouts.PICKDATA_HEADER_MATERIAL, Constants.Layouts.PICKDATA_COUNT_MATERIAL, True)

                    ' Groups rows by name: three rows named Concrete and one named Steel produce
                    ' two items, with counts 3 and 1.
                    Dim materialCounts As New Dictionary(Of String, Integer)

                    For Each row In pickedRows
                        If Not materialCounts.ContainsKey(row.Name) Then
                            materialCounts.Add(row.Name, 1)
                        Else
                            materialCounts(row.Name) += 1
                        End If
                    Next
                    For Each entry In materialCounts
                        materialSection.Items.Add(entry.Key, entry.Value.ToString)
                    Next
                    result.Sections.Add(materialSection)
                Case PickDataStyle.DetailsStyle
                    result = New PickData(tableName)
                    result.Sections.Add(PickHelper.GetIdentificationSection(pickedRows, False))
                    result.Sections.Add(PickHelper.GetMeasureValuesSection(pickedRows, False))
                Case PickDataStyle.MeasureValuesStyle
                    result = New PickData(tableName)
                    result.Sections.Add(PickHelper.GetIdentificationSection(pickedRows, True))
                    result.Sections.Add(PickHelper.GetMeasureValuesSection(pickedRows, True))
                Case Else
                    'If you end up here, your PickDataStyle has probably been expanded with another style which you haven't created a pick data section for
                    result = Nothing
            End Select
        Else
            ' Exactly one picked row; styles not listed here leave result as Nothing.
            Select Case style
                Case PickDataStyle.NameAndDataTypeStyle
                    result = New PickData(String.Format(Constants.Layouts.PICKDATA_TITLE_MULTIPLE, tableName, pickedRows.First.Name))
                Case PickDataStyle.DetailsStyle
                    result = New PickData(tableName)
                    result.Sections.Add(PickHelper.GetIdentificationSection(pickedRows.First, False))
                    result.Sections.Add(PickHelper.GetMeasureValuesSection(pickedRows.First, False))

                Case PickDataStyle.MeasureValuesStyle
                    result = New PickData(tableName)
                    result.Sections.Add(PickHelper.GetIdentificationSection(pickedRows.First, True))
                    result.Sections.Add(PickHelper.GetMeasureValuesSection(pickedRows.First, True))
            End Select
        End If
        ' May be Nothing when the style matches no case.
        Return result
    End Function

End Class

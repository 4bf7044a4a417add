' Table view editor that wraps model columns and rows in plain ColumnView and RowView objects. It
' shows all of them, since both filters accept every item.
Imports Datacubist.simplebim.Developer.Core.DataCube.DataModel
Imports Datacubist.simplebim.Developer.Core.DataCube.DataModelView
Imports Datacubist.simplebim.Editor.Desktop.Modules.Basic

Public Class MaterialTableViewSeltaDex
    Inherits TableViewEditor

    Public Sub New(model As ModelView, modelTable As Table)
        MyBase.New(model, modelTable)
    End Sub

    Protected Overrides Function GetNewColumn(modelColumn As ColumnBase) As ColumnView
        Return New ColumnView(Me, modelColumn)
    End Function

    Protected Overrides Function GetNewRow(modelRow As Row) As RowView
        Return New RowView(Me, modelRow)
    End Function

    ''' <summary>
    ''' Returning True keeps each column. A narrower filter would hide columns from the view.
    ''' </summary>
    Protected Overrides Function ColumnFilter(item As ColumnView) As Boolean
        Return True
    End Function

    Protected Overrides Function RowFilter(item As RowView) As Boolean
        Return True
    End Function

End Class

' Wraps one data-cube Cell and exposes its content as a number, as plain text or as display text
' with a unit; a Nothing cell counts as an empty value. The numeric and string forms read only
' MeasureValue, DoubleValue and IntegerValue contents, and fall back to Double.MinValue or "-" for
' anything else. Equals and GetHashCode look at the cell's content, not the cell object. CompareTo
' puts empty values first and compares numbers only in measure columns.
Imports Datacubist.simplebim.Developer.Core.DataCube.DataModel
Imports Datacubist.simplebim.Developer.Core.DataCube.DataModel.CellValues
Imports Datacubist.simplebim.Developer.Core.DataCube.DataModel.Columns
Imports Datacubist.simplebim.Developer.Core.Application

Public Class Value
    Implements IComparable(Of Value)


    ''' <summary>
    ''' Set once by the constructor and never changed. Nothing is the only state IsEmpty reports as
    ''' empty, and every other member checks for it before reading the cell.
    ''' </summary>
    Private _cell As Cell

    Public Sub New(cell As Cell)
        _cell = cell
    End Sub

    Public Function IsEmpty() As Boolean
        If _cell Is Nothing Then
            Return True
        End If
        Return False

    End Function

    '''<summary>
    '''Returns value as double, or Double.MinValue if the value is empty or something else.
    '''</summary>
    Public Function GetDoubleValue() As Double
        ' Double.MinValue marks both an empty cell and a non-numeric content type, so callers
        ' cannot tell either case apart from a stored Double.MinValue.
        If _cell Is Nothing Then
            Return [Double].MinValue
        End If
        If TypeOf _cell.Value Is MeasureValue Then
            Return CType(_cell.Value, MeasureValue).Value
        End If
        If TypeOf _cell.Value Is DoubleValue Then
            Return CType(_cell.Value, DoubleValue).Value
        End If
        If TypeOf _cell.Value Is IntegerValue Then
            Return CType(_cell.Value, IntegerValue).Value
        End If
        Return [Double].MinValue
    End Function

    ''' <summary>
    ''' Gets string representation for the value neglecting unit.
    ''' </summary>
    Public Function GetValueAsString() As String
        ' Empty cells and non-numeric content types, such as StringValue, print as "-". Numbers
        ' use the current culture's ToString format.
        If IsEmpty() Then
            Return "-"
        End If
        If TypeOf _cell.Value Is MeasureValue Then
            Dim number As Double = CType(_cell.Value, MeasureValue).Value
            Return number.ToString()
        End If
        If TypeOf _cell.Value Is DoubleValue Then
            Dim number As Double = CType(_cell.Value, DoubleValue).Value
            Return number.ToString()
        End If
        If TypeOf _cell.Value Is IntegerValue Then
            Dim number As Integer = CType(_cell.Value, IntegerValue).Value
            Return number.ToString()
        End If
        Return "-"
    End Function

    ''' <summary>
    ''' Gets string representation for UI with values with proper unit.
    ''' </summary>
    Public Function GetValueAsUIString() As String
        If IsEmpty() Then
            Return "-"
        End If
        If TypeOf _cell.Value Is MeasureValue Then
            ' Get value specific unit and convert the value to it.
            Dim measure As MeasureValue = CType(_cell.Value, MeasureValue)
            ' Unlike GetValueAsString, a measure is formatted with its column's unit, so the
            ' cell's column must be a MeasureValueColumn or CType throws InvalidCastException.
            Dim measureColumn As MeasureValueColumn = CType(_cell.Column, MeasureValueColumn)
            Return UnitUtility.MeasureValueString(measure.Value, measureColumn.Unit)
        End If
        If TypeOf _cell.Value Is DoubleValue Then
            Dim number As Double = CType(_cell.Value, DoubleValue).Value
            Return number.ToString()
        End If
        If TypeOf _cell.Value Is IntegerValue Then
            Dim number As Integer = CType(_cell.Value, IntegerValue).Value
            Return number.ToString()
        End If
        Return "-"
    End Function

    ''' <summary>
    ''' Hashes the primitive inside the content rather than the content object. Empty cells and
    ''' content types not listed below both hash to 0, so they share a bucket.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        If IsEmpty() Then
            Return 0
        End If
        If TypeOf _cell.Value Is StringValue Then
            Dim text As String = CType(_cell.Value, StringValue).Value
            Return text.GetHashCode()
        End If
        If TypeOf _cell.Value Is DoubleValue Then
            Dim number As Double = CType(_cell.Value, DoubleValue).Value
            Return number.GetHashCode()
        End If
        If TypeOf _cell.Value Is MeasureValue Then
            Dim number As Double = CType(_cell.Value, MeasureValue).Value
            Return number.GetHashCode()
        End If
        If TypeOf _cell.Value Is IntegerValue Then
            Dim number As Integer = CType(_cell.Value, IntegerValue).Value
            Return number.GetHashCode()
        End If
        If TypeOf _cell.Value Is BooleanValue Then
            Dim flag As Boolean = CType(_cell.Value, BooleanValue).Value
            Return flag.GetHashCode()
        End If
        If TypeOf _cell.Value Is LogicalValue Then
            Dim logical As LogicalValueType = CType(_cell.Value, LogicalValue).Value
            Return logical.GetHashCode()
        End If
        Return 0
    End Function

    Public Overrides Function Equals(obj As Object) As Boolean
        If obj Is Nothing OrElse Not TypeOf obj Is Value Then
            Return False
        End If
        Dim otherValue As Value = CType(obj, Value)
        ' Two empty Values are equal, and an empty Value never equals a non-empty one.
        If _cell Is Nothing AndAlso otherValue._cell Is Nothing Then
            Return True
        End If
        If _cell Is Nothing OrElse otherValue._cell Is Nothing Then
            Return False
        End If

        ' Only the contents are compared, so Values wrapping different cells are equal when their
        ' contents are equal by the content type's own Equals.
        Return _cell.Value.Equals(otherValue._cell.Value)
    End Function

    ''' <summary>
    ''' Implementation of the IComparable interface.
    ''' </summary>
    Public Function CompareTo(other As Value) As Integer Implements IComparable(Of Value).CompareTo
        ' A Nothing argument sorts before any Value, and an empty Value sorts before any non-empty
        ' one. For example, sorting 5, empty and 3 in a measure column gives empty, 3, 5.
        If other Is Nothing Then
            Return 1
        End If
        If _cell Is Nothing AndAlso other._cell Is Nothing Then
            Return 0
        End If
        If _cell Is Nothing Then
            Return -1
        End If
        If other._cell Is Nothing Then
            Return 1
        End If

        ' The column type is taken from this Value's cell only, and both contents are read as
        ' DoubleValue.
        If _cell.Column.ColumnType = ColumnType.Measure Then
            Dim number As Double = CType(_cell.Value, DoubleValue).Value
            Return number.CompareTo(CType(other._cell.Value, DoubleValue).Value)
        End If
        ' Cells in every other column type compare as equal.
        Return 0
    End Function
End Class

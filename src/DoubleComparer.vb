' Orders keyed row collections by descending key when passed to a sort, so larger keys come first.
Imports System.Collections.Generic
Imports Datacubist.Simplebim.Developer.Core.DataCube.DataModelView

Public Class DoubleComparer
    Implements IComparer(Of KeyValuePair(Of Double, RowViewCollection))


    Public Function Compare(ByVal d1 As KeyValuePair(Of Double, RowViewCollection), ByVal d2 As KeyValuePair(Of Double, RowViewCollection)) As Integer Implements IComparer(Of KeyValuePair(Of Double, RowViewCollection)).Compare

        If d1.Key = d2.Key Then
            Return 0
        ElseIf d1.Key < d2.Key Then
            ' A smaller first key returns 1: keys 2.0 and 5.0 give 1, placing 5.0 before 2.0.
            Return 1
        Else
            Return -1
        End If

    End Function

End Class

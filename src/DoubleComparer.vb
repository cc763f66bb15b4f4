' Orders Double-keyed pairs from largest key to smallest, ignoring the row collections.
Imports Datacubist.simplebim.Developer.Core.DataCube
Imports Datacubist.simplebim.Developer.Core.DataCube.DataModelView
Public Class DoubleComparer
    Implements System.Collections.Generic.IComparer(Of KeyValuePair(Of Double, RowViewCollection))

    Public Function Compare(d1 As KeyValuePair(Of Double, RowViewCollection),
                   d2 As KeyValuePair(Of Double, RowViewCollection)) _
                   As Integer Implements IComparer(Of KeyValuePair(Of Double, RowViewCollection)).Compare

        If d1.Key = d2.Key Then
            Return 0
        ElseIf d1.Key < d2.Key Then
            ' Returning 1 for the smaller key sorts keys 2.0 and 5.0 as 5.0, 2.0.
            Return 1
        Else
            Return -1
        End If
    End Function
End Class

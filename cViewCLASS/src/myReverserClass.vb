''' <summary>
''' Compares its arguments in swapped order, ignoring case, so sorting with it gives descending
''' order.
''' </summary>
Public Class myReverserClass : Implements IComparer
    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer _
    Implements IComparer.Compare

        ' Compare the two files

        Compare = New CaseInsensitiveComparer().Compare(y, x)

    End Function ' IComparer.Compare

End Class

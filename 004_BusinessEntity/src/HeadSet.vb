''' <summary>
''' ArrayList of Head objects, with a typed add and indexer.
''' </summary>
Public Class HeadSet
    Inherits ArrayList


    Function Add(oValue As Head) As Integer

        If oValue IsNot Nothing Then
            Return MyBase.Add(oValue)
        End If

    End Function


    Default Public Property Item(iIndex As Integer) As Head
        Get
            ' DirectCast throws InvalidCastException if the stored element is not a Head.
            Return DirectCast(MyBase.Item(iIndex), Head)
        End Get
        Set(ByVal Value As Head)
            MyBase.Item(iIndex) = Value
        End Set
    End Property


End Class

''' <summary>
''' ArrayList of Boot objects, with a typed add and indexer.
''' </summary>
Public Class BootSet
    Inherits ArrayList


    Function Add(oValue As Boot) As Integer

        ' Nothing is not stored; the function then returns 0, the Integer default.
        If oValue IsNot Nothing Then
            Return MyBase.Add(oValue)
        End If

    End Function


    Default Public Property Item(iIndex As Integer) As Boot
        Get
            Return DirectCast(MyBase.Item(iIndex), Boot)
        End Get
        Set(ByVal Value As Boot)
            MyBase.Item(iIndex) = Value
        End Set
    End Property

End Class

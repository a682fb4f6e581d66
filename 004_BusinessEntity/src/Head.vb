''' <summary>
''' Head with an integer ID, and by inheritance itself a HeadSet.
''' </summary>
Public Class Head
    Inherits HeadSet

    Sub New()
        MyBase.New()
    End Sub    'New

    Sub New(iHeadID As Integer)
        MyBase.New()
        Me._iHeadID = iHeadID
    End Sub    'New


    Property iHeadID() As Integer

End Class

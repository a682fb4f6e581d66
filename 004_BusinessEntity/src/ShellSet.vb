''' <summary>
''' ArrayList of Shell objects, with a typed add and indexer.
''' </summary>
Public Class ShellSet
    Inherits ArrayList


    Function Add(oValue As Shell) As Integer

        If oValue IsNot Nothing Then
            ' Returns the new element's index; a Nothing argument is skipped and yields 0.
            Return MyBase.Add(oValue)
        End If

    End Function


    Default Public Property Item(iIndex As Integer) As Shell
        Get
            Return DirectCast(MyBase.Item(iIndex), Shell)
        End Get
        Set(ByVal Value As Shell)
            MyBase.Item(iIndex) = Value
        End Set
    End Property

End Class

''' <summary>
''' Shell with an integer ID, and by inheritance itself a ShellSet.
''' </summary>
Public Class Shell
    Inherits ShellSet


    Sub New()
        MyBase.New()
    End Sub    'New

    Sub New(iShellID As Integer)
        MyBase.New()
        Me._iShellID = iShellID
    End Sub    'New


    Property iShellID() As Integer

End Class

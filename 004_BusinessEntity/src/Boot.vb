''' <summary>
''' Holds a boot's head and shell collections plus its ID, either starting each collection with one
''' default member or taking caller-supplied sets.
''' </summary>
Public Class Boot

#Region "    Constructors    "

    ''' <summary>
    ''' Each set starts with one default member, so index 0 can be read at once.
    ''' </summary>
    Public Sub New()
        Me._oHeadSet = New HeadSet
        Dim oHead As New Head
        Me._oHeadSet.Add(oHead)

        Me._oShellSet = New ShellSet
        Dim oShell As New Shell
        Me._oShellSet.Add(oShell)
    End Sub

    Public Sub New(oHeadSet As HeadSet, oShellSet As ShellSet, iBootID As Integer, iBootTypeID As Integer, iVesselID As Integer)
        Me._oHeadSet = oHeadSet
        Me._oShellSet = oShellSet

        Me._iBootID = iBootID

    End Sub

#End Region

#Region "   Properties  "

    Public Property oHeadSet() As New HeadSet
    Public Property oShellSet() As New ShellSet
    Public Property iBootID() As Integer

#End Region

End Class

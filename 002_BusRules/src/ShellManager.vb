' Does for vessel shells what the head manager does for heads, handing material lookups, shell
' queries, saves and updates unchanged to one ShellDAL instance. Diameter and thickness text is
' checked here for a positive number.
Imports DAL
Imports BusinessEntity
Imports System.Data
Imports System.Data.SqlClient

Public Class ShellManager
    ''' <summary>
    ''' Shared by every method and Public, so callers can reach or replace it.
    ''' </summary>
    Public oDal As New ShellDAL


    Public Function GetAllMaterials() As DataSet

        Return oDal.GetAllMaterials()

    End Function

    Public Function GetAllShellsByVesselID(ByVal iVesselID As Integer) As ShellSet
        Return oDal.GetAllShellsByVesselID(iVesselID)
    End Function

    Public Function SaveNewMaterial(ByVal strMaterialName As String, Optional ByVal strMaterialDescription As String = "", Optional ByVal strComments As String = "") As Boolean
        Return (oDal.SaveNewMaterial(strMaterialName, strMaterialDescription, strComments))
    End Function

    Public Function SaveNewShell(ByVal _oShellSet As ShellSet) As Boolean
        Return (oDal.SaveNewShell(_oShellSet))
    End Function

    Public Function UpdateShell(ByVal _oShellSet As ShellSet) As Boolean
        Return (oDal.UpdateShell(_oShellSet))
    End Function

    ''' <summary>
    ''' True when the text is a number greater than zero.
    ''' </summary>
    Public Function ValidateDiameter(ByVal strDiameterText As String) As Boolean
        ' IsNumeric guards CDbl through AndAlso, so non-numeric text returns False without an
        ' exception; zero or negative values also return False.
        Return IsNumeric(strDiameterText) AndAlso CDbl(strDiameterText) > 0

    End Function

    Public Function ValidateThickness(ByVal strThicknessText As String) As Boolean
        ' Same positive-number rule as ValidateDiameter.
        Return IsNumeric(strThicknessText) AndAlso CDbl(strThicknessText) > 0

    End Function


    Public Function GetShellDataByShellID(ByVal iShellID As Integer) As Shell
        Return (oDal.GetShellDataByShellID(iShellID))

    End Function

End Class

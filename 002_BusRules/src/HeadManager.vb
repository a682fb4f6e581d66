' Forwards vessel head queries, saves and updates, plus the material, location and shape lookups,
' unchanged to one HeadDAL instance and returns whatever it gives back. Its only logic of its own
' checks that diameter and thickness text holds a positive number.
Imports DAL
Imports BusinessEntity
Imports System.Data
Imports System.Data.SqlClient

Public Class HeadManager
    ''' <summary>
    ''' One DAL object per manager, shared by every method; being Public, callers can reach or
    ''' replace it.
    ''' </summary>
    Public oDal As New HeadDAL


    Public Function GetAllMaterials() As DataSet

        Return oDal.GetAllMaterials()

    End Function

    Public Function GetAllHeadsByVesselID(ByVal iVesselID As Integer) As HeadSet
        Return oDal.GetAllHeadsByVesselID(iVesselID)
    End Function

    Public Function SaveNewHead(ByVal _oHeadSet As HeadSet) As Boolean
        Return (oDal.SaveNewHead(_oHeadSet))
    End Function


    Public Function GetAllLocations() As DataSet
        Return oDal.GetAllLocations()
    End Function

    Public Function GetAllShapes() As DataSet
        Return oDal.GetAllShapes()
    End Function

    Public Function SaveNewMaterial(ByVal strMaterialName As String, Optional ByVal strMaterialDescription As String = "", Optional ByVal strComments As String = "") As Boolean
        Return (oDal.SaveNewMaterial(strMaterialName, strMaterialDescription, strComments))
    End Function

    Public Function UpdateHead(ByVal _oHeadSet As HeadSet) As Boolean
        Return (oDal.UpdateHead(_oHeadSet))
    End Function

    ''' <summary>
    ''' True when the text is a number greater than zero.
    ''' </summary>
    Public Function ValidateDiameter(ByVal strDiameterText As String) As Boolean
        ' AndAlso runs CDbl only when IsNumeric succeeds, so "abc" gives False instead of
        ' throwing; "0" and "-2" are numeric but fail the test, while "12.5" passes.
        Return IsNumeric(strDiameterText) AndAlso CDbl(strDiameterText) > 0

    End Function

    ''' <summary>
    ''' Applies the same positive-number rule as ValidateDiameter.
    ''' </summary>
    Public Function ValidateThickness(ByVal strThicknessText As String) As Boolean
        Return IsNumeric(strThicknessText) AndAlso CDbl(strThicknessText) > 0

    End Function


    Public Function GetHeadDataByHeadID(ByVal iHeadID As Integer) As Head

        Return (oDal.GetHeadDataByHeadID(iHeadID))
    End Function

End Class

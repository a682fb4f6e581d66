Imports DAL
Imports BusinessEntity
Imports System.Data
Imports System.Data.SqlClient
''' <summary>
''' Passes boot requests to its own BootDAL and returns the data layer's results and success flags
''' unchanged.
''' </summary>
Public Class BootManager
    ''' <summary>
    ''' The one BootDAL instance that every boot method in this class calls; it is a public field,
    ''' so callers can swap it out.
    ''' </summary>
    Public oDal As New BootDAL


    ''' <summary>
    ''' Materials come from a new HeadDAL on each call, not from oDal, so any replacement of oDal
    ''' does not affect this method.
    ''' </summary>
    Public Function GetAllMaterials() As DataSet
        Return New HeadDAL().GetAllMaterials()
    End Function

    Public Function GetAllBootsByVesselID(ByVal iVesselID As Integer) As BootSet
        Return oDal.GetAllBootsByVesselID(iVesselID)
    End Function

    ''' <summary>
    ''' Description and comments default to empty strings when omitted, and the returned flag is
    ''' HeadDAL's own result.
    ''' </summary>
    Public Function SaveNewMaterial(ByVal strMaterialName As String, Optional ByVal strMaterialDescription As String = "", Optional ByVal strComments As String = "") As Boolean
        Return (New HeadDAL().SaveNewMaterial(strMaterialName, strMaterialDescription, strComments))
    End Function

    Public Function SaveNewBoot(ByVal _oBootSet As BootSet) As Boolean
        Return (oDal.SaveNewBoot(_oBootSet))
    End Function

    Public Function UpdateBoot(ByVal _oBootSet As BootSet) As Boolean
        Return (oDal.UpdateBoot(_oBootSet))
    End Function

    ''' <summary>
    ''' True when the text is a number greater than zero.
    ''' </summary>
    Public Function ValidateDiameter(ByVal strDiameterText As String) As Boolean
        ' AndAlso stops before CDbl on non-numeric text, so "abc" returns False instead of
        ' throwing; "2.5" passes, "0" and "-1" fail.
        Return IsNumeric(strDiameterText) AndAlso CDbl(strDiameterText) > 0

    End Function

    ''' <summary>
    ''' Same rule as ValidateDiameter: "0.75" passes, "0" fails.
    ''' </summary>
    Public Function ValidateThickness(ByVal strThicknessText As String) As Boolean
        Return IsNumeric(strThicknessText) AndAlso CDbl(strThicknessText) > 0

    End Function


    Public Function GetBootDataByBootID(ByVal iBootID As Integer) As Boot
        Return oDal.GetBootDataByBootID(iBootID)
    End Function

    Public Function GetBootTypes() As DataSet

        Return oDal.GetBootTypes()

    End Function
End Class

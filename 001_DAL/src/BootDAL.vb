' Loads and saves boots through stored procedures, each boot carrying one head id and one shell
' id. Reads go through FillBootData, which runs a procedure with one id and data level 1, and then
' through DataSetToBootSet, which pairs boot ids from the first result table with head and shell
' ids from the second. That conversion writes the public oBootSet, oBoot, oHead and oShell fields,
' so they hold whatever was loaded most recently. Saves and updates make one procedure call per
' boot on a single opened connection, with no transaction around them.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Xml.Serialization

Public Class BootDAL
    Inherits DLHelper

    Dim objDALHelper As DLHelper = New DLHelper
    ''' <summary>
    ''' Replaced by each DataSetToBootSet call. The set that call returns is this same object, so a
    ''' later load repoints the field but leaves sets already returned as they were.
    ''' </summary>
    Public oBootSet As BusinessEntity.BootSet
    Public oHead As BusinessEntity.Head
    Public oShell As BusinessEntity.Shell
    Public oBoot As BusinessEntity.Boot
    Public oHeadSet As BusinessEntity.HeadSet
    Public oShellSet As BusinessEntity.ShellSet

    Function GetAllBootsByVesselID(ByVal _iVesselID As Integer) As BusinessEntity.BootSet
        ' Errors from the query reach the caller. A vessel with no boots gives an empty set, as
        ' long as the procedure still returns both result tables.
        Return DataSetToBootSet(FillBootData("usp_UIBootOutputFullByVesselId", "@VesselId", _iVesselID))
    End Function

    ''' <summary>
    ''' An unknown id gives a blank Boot, as GetHeadDataByHeadID does for heads.
    ''' </summary>
    Public Function GetBootDataByBootID(ByVal iBootID As Integer) As BusinessEntity.Boot
        Dim oFoundBoot As New BusinessEntity.Boot
        Try
            ' Indexing (0) on an empty set throws. The empty Catch swallows that and any database
            ' error, so the blank Boot created above is returned.
            oFoundBoot = DataSetToBootSet(FillBootData("usp_UIBootOutputFullByBootId", "@BootId", iBootID))(0)
        Catch exc As Exception
        End Try
        Return oFoundBoot
    End Function

    ''' <summary>
    ''' The procedure takes an id and a data level, and this method always sends level 1.
    ''' Errors from Open or Fill reach the caller once the connection is closed.
    ''' </summary>
    Private Function FillBootData(ByVal strProc As String, ByVal strIDParam As String, ByVal iID As Integer) As DataSet
        Dim sqlCon As SqlConnection = objDALHelper.CreateDataConnection()
        Dim sqlComm As SqlCommand = objDALHelper.CreateProcCmd(strProc, sqlCon)
        Dim oDs As DataSet = New DataSet
        Dim sqlDA As SqlDataAdapter = New SqlDataAdapter(sqlComm)

        ' The caller supplies the id parameter's name, so this one helper serves both the vessel
        ' procedure and the boot procedure.
        sqlComm.Parameters.Add(strIDParam, SqlDbType.Int)
        sqlComm.Parameters(strIDParam).Value = iID

        sqlComm.Parameters.Add("@DataLevel", SqlDbType.Int)
        sqlComm.Parameters("@DataLevel").Value = 1


        Try
            sqlCon.Open()
            sqlDA.Fill(oDs)

        Catch exc As Exception
            Throw
        Finally
            If Not sqlCon.State = ConnectionState.Closed Then
                sqlCon.Close()
            End If

            sqlCon = Nothing
            sqlComm = Nothing
            sqlDA = Nothing
        End Try

        Return oDs
    End Function

    ''' <summary>
    ''' Lookup list of boot function types. The empty Catch swallows any error, so a failed query
    ''' returns an empty or partly filled DataSet instead of throwing.
    ''' </summary>
    Public Function GetBootTypes() As DataSet

        Dim sqlCon As SqlConnection = objDALHelper.CreateDataConnection()
        Dim sqlComm As SqlCommand = objDALHelper.CreateProcCmd("usp_UIReturnBootFunctionTypeList", sqlCon)
        Dim oDS As DataSet = New DataSet
        Dim sqlDA As SqlDataAdapter = New SqlDataAdapter(sqlComm)

        Try
            sqlCon.Open()
            sqlDA.Fill(oDS)

        Catch exc As Exception

        Finally
            If Not sqlCon.State = ConnectionState.Closed Then
                sqlCon.Close()
            End If

            sqlCon = Nothing
            sqlComm = Nothing
            sqlDA = Nothing
        End Try

        Return oDS

    End Function

  
    Public Function SaveNewBoot(ByVal _oBootSet As BusinessEntity.BootSet) As Integer

        Dim SqlCon As SqlConnection = objDALHelper.CreateDataConnection()
        Dim sqlComm As SqlCommand = objDALHelper.CreateProcCmd("usp_UIBootCreate", SqlCon)
        Dim sqlDA As SqlDataAdapter
        ' Open sits outside the Try, so a failed Open throws straight to the caller. After it, any
        ' error makes the method return 0.
        SqlCon.Open()

        ' Each boot is created by its own call; the new id of the last one is returned.
        Try
            For Each oBoot As BusinessEntity.Boot In _oBootSet
                With sqlComm
                    .Parameters.Clear()
                    sqlDA = New SqlDataAdapter(sqlComm)
                    .Parameters.Add("@HeadID", SqlDbType.Int)
                    ' Only the first head and first shell of each boot are sent. A boot with an
                    ' empty HeadSet or ShellSet throws here and the method returns 0, while boots
                    ' created earlier in the loop stay created.
                    .Parameters("@HeadID").Value = oBoot.oHeadSet(0).iHeadID
                    .Parameters.Add("@ShellID", SqlDbType.Int)
                    .Parameters("@ShellID").Value = oBoot.oShellSet(0).iShellID
                End With
                sqlComm.Parameters.Add("@NewBootId", SqlDbType.Int)
                sqlComm.Parameters("@NewBootId").Direction = ParameterDirection.Output
                sqlComm.ExecuteNonQuery()
            Next
            ' With an empty set the loop never adds @NewBootId, so this lookup throws and 0 is
            ' returned. A null output value fails the Integer conversion in the same way.
            Return sqlComm.Parameters("@NewBootId").Value
        Catch exc As Exception
            Return 0
        Finally
            If Not SqlCon.State = ConnectionState.Closed Then
                SqlCon.Close()
            End If

            SqlCon = Nothing
            sqlComm = Nothing
            sqlDA = Nothing

        End Try

    End Function

    ''' <summary>
    ''' Returns True only when every boot's ExecuteNonQuery completes without an exception. Every boot
    ''' sends data level 1.
    ''' </summary>
    Public Function UpdateBoot(ByVal _oBootSet As BusinessEntity.BootSet) As Boolean
        Dim SqlCon As SqlConnection = objDALHelper.CreateDataConnection()
        Dim sqlComm As SqlCommand = objDALHelper.CreateProcCmd("usp_UIBootUpdate", SqlCon)
        Dim sqlDA As SqlDataAdapter


        SqlCon.Open()
        Dim n As Integer
        Dim bSuccess As Boolean = False
        Try
            For Each oBoot As BusinessEntity.Boot In _oBootSet
                With sqlComm
                    .Parameters.Clear()
                    sqlDA = New SqlDataAdapter(sqlComm)
                    .Parameters.Add("@HeadID", SqlDbType.Int)
                    ' n starts at 0 and rises by one per pass, so the values are read by position
                    ' from _oBootSet rather than from oBoot.
                    .Parameters("@HeadID").Value = _oBootSet(n).oHeadSet(0).iHeadID
                    .Parameters.Add("@ShellID", SqlDbType.Int)
                    .Parameters("@ShellID").Value = _oBootSet(n).oShellSet(0).iShellID
                    .Parameters.Add("@BootID", SqlDbType.Int)
                    .Parameters("@BootID").Value = _oBootSet(n).iBootID

                    .Parameters.Add("@DataLevel", SqlDbType.Int)
                    .Parameters("@DataLevel").Value = 1
                End With
                ' If a later boot fails, the updates already run stay in the database. An empty
                ' set runs nothing and returns True.
                sqlComm.ExecuteNonQuery()
                n += 1
            Next
            bSuccess = True
        Catch exc As Exception
            bSuccess = False
        Finally
            If Not SqlCon.State = ConnectionState.Closed Then
                SqlCon.Close()
            End If

            SqlCon = Nothing
            sqlComm = Nothing
            sqlDA = Nothing
        End Try
        Return bSuccess
    End Function

    ''' <summary>
    ''' Needs at least two result tables. Each row of table 1 gives a head id and a shell id, and
    ''' the row at the same position in table 0 gives the boot id, so table 0 needs at least as many
    ''' rows. For example, three rows in table 1 give three boots with ids from rows 0 to 2 of table
    ''' 0.
    ''' </summary>
    Private Function DataSetToBootSet(ByVal oDS As DataSet) As BusinessEntity.BootSet
        Dim iRows As Integer = 0
        Dim oRow As DataRow
        oBootSet = New BusinessEntity.BootSet
        For Each oRow In oDS.Tables(1).Rows

            oBoot = New BusinessEntity.Boot
            oHead = New BusinessEntity.Head
            oShell = New BusinessEntity.Shell

            With oBoot
                .iBootID = oDS.Tables(0).Rows(iRows).Item("BootID")
            End With

            With oHead
                ' ZeroIfNull turns a null head id or shell id into 0 instead of failing.
                .iHeadID = ZeroIfNull(oDS.Tables(1).Rows(iRows).Item("HeadId"))
            End With

            With oShell
                .iShellID = ZeroIfNull(oDS.Tables(1).Rows(iRows).Item("ShellId"))
            End With

            With oBoot
                .oHeadSet = New BusinessEntity.HeadSet
                .oShellSet = New BusinessEntity.ShellSet
                .oHeadSet.Add(oHead)
                .oShellSet.Add(oShell)
            End With

            oBootSet.Add(oBoot)

            iRows += 1
        Next
        Return oBootSet
    End Function
End Class

''' <summary>
''' Runs stored procedures for material composition types and vessel shells, each public method
''' taking a fresh connection and command from objDALHelper, binding its parameters and closing the
''' connection in a Finally block. Reads fill a DataSet, and shell lists pass through
''' DataSetToShellSet to become a ShellSet of Shell objects that carry only their ID. Writes walk a
''' ShellSet and call the procedure once per shell. Failures are handled differently per method:
''' some let the exception reach the caller, while others swallow it and return False, 0 or a Shell
''' with no ID set.
''' </summary>
Public Class ShellDAL
    Inherits DLHelper

#Region "Fields"
    ''' <summary>
    ''' Connections and commands come from this separate helper instance rather than from the
    ''' inherited DLHelper members.
    ''' </summary>
    Dim objDALHelper As DLHelper = New DLHelper
#End Region

#Region "Methods"
    Public Function GetAllMaterials() As DataSet
        Dim oConn As SqlClient.SqlConnection = objDALHelper.CreateDataConnection
        Dim oCmd As SqlClient.SqlCommand = objDALHelper.CreateProcCmd("usp_UIReturnMaterialCompositionTypeList", oConn)
        Dim oDS As New DataSet
        Dim oDA As SqlClient.SqlDataAdapter

        ' Open is outside the Try, so a failed open throws before any cleanup, and an exception
        ' from Fill still reaches the caller after the Finally closes the connection.
        oConn.Open()
        oDA = New SqlClient.SqlDataAdapter(oCmd)
        Try
            oDA.Fill(oDS)
        Finally
            If oConn.State <> ConnectionState.Closed Then
                oConn.Close()
            End If
        End Try
        oConn = Nothing
        oCmd = Nothing
        oDA = Nothing
        Return oDS
    End Function

    Public Function SaveNewMaterial(ByVal strMaterialName As String, _
        Optional ByVal strMaterialDescription As String = "", _
        Optional ByVal strComments As String = "") As Integer
        Dim oConn As SqlClient.SqlConnection = objDALHelper.CreateDataConnection
        Dim oCmd As SqlClient.SqlCommand = objDALHelper.CreateProcCmd("usp_UIMaterialCompositionTypeAdd", oConn)
        Dim oDA As SqlClient.SqlDataAdapter
        Dim iNewMaterialTypeId As Integer

        oConn.Open()
        oDA = New SqlClient.SqlDataAdapter(oCmd)

        Try
            ' Each VarChar size is the length of its own string, so "steel" is sent as a
            ' 5-character parameter with the value "STEEL"; a description or comment passed as
            ' Nothing gets size 0 and the value "".
            oCmd.Parameters.Add("@NewMaterialName", SqlDbType.VarChar, Len(strMaterialName))
            oCmd.Parameters("@NewMaterialName").Value = strMaterialName.ToUpper
            oCmd.Parameters.Add("@NewDescription", SqlDbType.VarChar, Len(strMaterialDescription))
            oCmd.Parameters("@NewDescription").Value = If(strMaterialDescription, "").ToUpper
            oCmd.Parameters.Add("@NewComments", SqlDbType.VarChar, Len(strComments))
            oCmd.Parameters("@NewComments").Value = If(strComments, "").ToUpper

            oCmd.Parameters.Add("@NewMaterialTypeId", SqlDbType.Int)
            oCmd.Parameters("@NewMaterialTypeId").Direction = ParameterDirection.Output

            oCmd.ExecuteNonQuery()

            ' The new id is read only after ExecuteNonQuery, because the procedure fills the
            ' output parameter during that call.
            iNewMaterialTypeId = oCmd.Parameters("@NewMaterialTypeId").Value
        Finally
            If oConn.State <> ConnectionState.Closed Then
                oConn.Close()
            End If
        End Try
        oConn = Nothing
        oCmd = Nothing
        oDA = Nothing

        Return iNewMaterialTypeId

    End Function

    Public Function UpdateShell(ByVal _oShellSet As BusinessEntity.ShellSet) As Boolean
        Dim oConn As SqlClient.SqlConnection = objDALHelper.CreateDataConnection
        Dim oCmd As SqlClient.SqlCommand = objDALHelper.CreateProcCmd("usp_UIVesselShellUpdate", oConn)
        Dim bStatus As Boolean
        oConn.Open()

        Dim iUserId As Integer
        Dim oDA As SqlClient.SqlDataAdapter
        Dim i As Integer

        ' Any exception during the calls is swallowed, so False is the caller's only sign of
        ' failure.
        bStatus = False
        Try
            For Each oShell As BusinessEntity.Shell In _oShellSet
                With oCmd
                    ' Clearing first stops the parameters from a previous pass from piling up on
                    ' the shared command.
                    oCmd.Parameters.Clear()
                    oDA = New SqlClient.SqlDataAdapter(oCmd)
                    oCmd.Parameters.Add("@ShellId", SqlDbType.Int)
                    ' The id comes from the index i and not from oShell, and i rises once after
                    ' each execution, so on the third pass Item(2) is the element being looped
                    ' over.
                    oCmd.Parameters("@ShellId").Value = _oShellSet.Item(i).iShellID

                    ' Every update is sent with user id 1, passed as an NVarChar.
                    iUserId = 1

                    oCmd.Parameters.Add("@UserId", SqlDbType.NVarChar, 256)
                    oCmd.Parameters("@UserId").Value = iUserId


                End With

                ' This runs once for each shell, with the parameters added for it.
                oCmd.ExecuteNonQuery()
                i += 1
            Next
            ' True is set only after every shell has run, and a failure partway leaves the earlier
            ' calls already executed.
            bStatus = True

        Catch ex As Exception
            bStatus = False

        Finally
            If oConn.State <> ConnectionState.Closed Then
                oConn.Close()
            End If
            oConn = Nothing
            oCmd = Nothing
            oDA = Nothing

        End Try

        Return bStatus
        
    End Function

    Public Function SaveNewShell(ByVal _oShellSet As BusinessEntity.ShellSet) As Integer
        Dim oConn As SqlClient.SqlConnection = objDALHelper.CreateDataConnection
        Dim oCmd As SqlClient.SqlCommand = objDALHelper.CreateProcCmd("usp_UIVesselShellAdd", oConn)

        oConn.Open()

        Dim oDA As SqlClient.SqlDataAdapter

        ' Each shell is added by its own call; the new id of the last one is returned.
        Try
            For Each oShell As BusinessEntity.Shell In _oShellSet
                With oCmd
                    oCmd.Parameters.Clear()
                    oDA = New SqlClient.SqlDataAdapter(oCmd)
                

                    Dim iUserId As Integer = 1  '** Default
                    ' User id 1 is bound as an NVarChar. No shell fields are bound, so each call
                    ' in the loop sends the same parameters.
                    oCmd.Parameters.Add("@UserId", SqlDbType.NVarChar,256)
                    oCmd.Parameters("@UserId").Value = iUserId

                    oCmd.Parameters.Add("@NewShellId", SqlDbType.Int)
                    oCmd.Parameters("@NewShellId").Direction = ParameterDirection.Output

                End With
                oCmd.ExecuteNonQuery()
            Next
            ' The output value is read from the command after the last call. The Finally block
            ' still closes the connection before this value leaves the method.
            Return oCmd.Parameters("@NewShellId").Value
        Catch ex As Exception
            ' Any failure, whether on execution or on reading the output, comes back as 0, so the
            ' caller can't tell which shell failed.
            Return 0

        Finally
            If oConn.State <> ConnectionState.Closed Then
                oConn.Close()
            End If
            oConn = Nothing
            oCmd = Nothing
            oDA = Nothing
        End Try
    End Function

    Public Function GetShellDataByShellID(ByVal iShellID As Integer) As BusinessEntity.Shell
        Dim oConn As SqlClient.SqlConnection = objDALHelper.CreateDataConnection
        Dim oCmd As SqlClient.SqlCommand = objDALHelper.CreateProcCmd("usp_UIVesselShellListByShellId", oConn)
        Dim oDS As New DataSet
        Dim oDA As New SqlClient.SqlDataAdapter(oCmd)

        oCmd.Parameters.Add("@ShellId", SqlDbType.Int)
        oCmd.Parameters("@ShellId").Value = iShellID

        Dim oShell As New BusinessEntity.Shell

        Try
            ' Unlike the other methods, Open is inside the Try, so a connection failure is also
            ' swallowed.
            oConn.Open()
            oDA.Fill(oDS)
            With oShell
                ' With no matching row, Rows(0) throws, the empty Catch swallows it, and the
                ' caller gets a new Shell whose iShellID was never set.
                .iShellID = oDS.Tables(0).Rows(0).Item("ID")
            End With

        Catch ex As Exception
        Finally
            If oConn.State <> ConnectionState.Closed Then
                oConn.Close()
            End If
            oConn = Nothing
            oCmd = Nothing
            oDA = Nothing
        End Try
        Return oShell
    End Function

    Public Function GetAllShellsByVesselID(ByVal _iVesselID As Integer) As BusinessEntity.ShellSet
        Dim oConn As SqlClient.SqlConnection = objDALHelper.CreateDataConnection
        Dim oCmd As SqlClient.SqlCommand = objDALHelper.CreateProcCmd("usp_UIVesselShellListByVesselId", oConn)
        Dim oDS As New DataSet
        Dim oDA As New SqlClient.SqlDataAdapter(oCmd)

        oCmd.Parameters.Add("@VesselId", SqlDbType.Int)
        oCmd.Parameters("@VesselId").Value = _iVesselID

        Try

            oConn.Open()
            oDA.Fill(oDS)

        Catch ex As Exception
            ' A bare Throw rethrows the original exception with its stack trace after the Finally
            ' has closed the connection.
            Throw
        Finally
            If oConn.State <> ConnectionState.Closed Then
                oConn.Close()
            End If
            oConn = Nothing
            oCmd = Nothing
            oDA = Nothing
        End Try

        ' This runs outside the Try, only after a fill that did not fail.
        Return DataSetToShellSet(oDS)

    End Function

    Private Function DataSetToShellSet(ByVal oDS As DataSet) As BusinessEntity.ShellSet
        Dim oShellSet As New BusinessEntity.ShellSet
        Dim iIndex As Integer = 0
        ' An empty first table gives an empty ShellSet. oDS must have at least one table, or
        ' Tables(0) throws.
        For Each oRow As DataRow In oDS.Tables(0).Rows
            Dim oShell As New BusinessEntity.Shell
            With oShell
                ' iIndex counts in step with the loop, so this reads the same row as oRow; the
                ' "ID" value is converted to iShellID implicitly.
                .iShellID = oDS.Tables(0).Rows(iIndex).Item("ID")

            End With
            oShellSet.Add(oShell)
            iIndex += 1
        Next
        Return oShellSet
    End Function
#End Region

End Class

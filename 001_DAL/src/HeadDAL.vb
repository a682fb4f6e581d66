' Reads and writes heads and their lookup lists through stored procedures. The query and save
' methods each build their own connection and command through the objDALHelper instance, then
' open, run and close it. Head queries turn their first result table into a HeadSet filled only
' from the ID column, while lookup lists come back as raw DataSets. Saves and updates make one
' call per head on one connection, and DataSetToXML writes a table to the file named in app
' settings.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Configuration
Imports System.Xml.Serialization

Public Class HeadDAL
    Inherits DLHelper

    Dim sqlconConnectionString As String = System.Configuration.ConfigurationManager.AppSettings("ConnectionString")
    Dim objDALHelper As DLHelper = New DLHelper
    ''' <summary>
    ''' Read once when the object is built. DataSetToXML writes to this path.
    ''' </summary>
    Dim strXMLDataPath As String = System.Configuration.ConfigurationManager.AppSettings("strXMLDataPath")
    ''' <summary>
    ''' Errors from Open or Fill reach the caller, once an opened connection is closed.
    ''' </summary>
    Public Function GetAllMaterials() As DataSet
        Dim sqlCon As SqlConnection = objDALHelper.CreateDataConnection()
        ' Takes no parameters, and the DataSet holds whatever tables the procedure returns.
        Dim sqlComm As SqlCommand = objDALHelper.CreateProcCmd("usp_UIReturnMaterialCompositionTypeList", sqlCon)

        Dim oDS As DataSet = New DataSet
        sqlCon.Open()
        Dim sqlDA As SqlDataAdapter = New SqlDataAdapter(sqlComm)
        Try
            sqlDA.Fill(oDS)
        Finally
            If Not sqlCon.State = ConnectionState.Closed Then
                sqlCon.Close()
            End If
        End Try

        sqlCon = Nothing
        sqlComm = Nothing
        sqlDA = Nothing

        Return oDS
    End Function

    ''' <summary>
    ''' The procedure takes only the vessel id. Errors from Open or Fill reach the caller once the
    ''' connection is closed.
    ''' </summary>
    Function GetAllHeadsByVesselID(ByVal _iVesselID As Integer) As BusinessEntity.HeadSet
        Dim sqlCon As SqlConnection = objDALHelper.CreateDataConnection()
        Dim sqlComm As SqlCommand = objDALHelper.CreateProcCmd("usp_UIHeadListByVesselId", sqlCon)

        Dim oDS As DataSet = New DataSet
        Dim sqlDA As SqlDataAdapter = New SqlDataAdapter(sqlComm)

        sqlComm.Parameters.Add("@VesselId", SqlDbType.Int)
        sqlComm.Parameters("@VesselId").Value = _iVesselID

        Try
            sqlCon.Open()
            sqlDA.Fill(oDS)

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

        ' The conversion runs after the connection is closed. A vessel with no heads gives an
        ' empty HeadSet.
        Return DataSetToHeadSet(oDS)
    End Function

    Public Function SaveNewHead(ByVal _oHeadSet As BusinessEntity.HeadSet) As Integer

        Dim SqlCon As SqlConnection = objDALHelper.CreateDataConnection()
        Dim sqlComm As SqlCommand = objDALHelper.CreateProcCmd("usp_UIHeadAddByVesselID", SqlCon)
        Dim sqlDA As SqlDataAdapter
        ' Opened outside the Try, so a failed Open reaches the caller instead of returning 0.
        SqlCon.Open()

        ' Each head is added by its own call; the new id of the last one is returned.
        Try
            For Each oHead As BusinessEntity.Head In _oHeadSet
                With sqlComm
                    .Parameters.Clear()
                    sqlDA = New SqlDataAdapter(sqlComm)

                End With
                sqlComm.Parameters.Add("@NewHeadId", SqlDbType.Int)
                sqlComm.Parameters("@NewHeadId").Direction = ParameterDirection.Output
                sqlComm.ExecuteNonQuery()
            Next
            ' With an empty set the loop never adds @NewHeadId, so this lookup throws and 0 is
            ' returned. A null output value fails the Integer conversion in the same way.
            Return sqlComm.Parameters("@NewHeadId").Value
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
    ''' Lookup list. Errors from Open or Fill reach the caller, once an opened connection is closed.
    ''' </summary>
    Function GetAllLocations() As DataSet
        Dim sqlCon As SqlConnection = objDALHelper.CreateDataConnection()
        Dim sqlComm As SqlCommand = objDALHelper.CreateProcCmd("usp_UIReturnLocationOnObjectTypeList", sqlCon)

        Dim oDS As DataSet = New DataSet
        sqlCon.Open()
        Dim sqlDA As SqlDataAdapter = New SqlDataAdapter(sqlComm)
        Try
            sqlDA.Fill(oDS)
        Finally
            If Not sqlCon.State = ConnectionState.Closed Then
                sqlCon.Close()
            End If
        End Try

        sqlCon = Nothing
        sqlComm = Nothing
        sqlDA = Nothing

        Return oDS
    End Function

    ''' <summary>
    ''' Lookup list of head types. Errors from Open or Fill reach the caller, once an opened
    ''' connection is closed.
    ''' </summary>
    Public Function GetAllShapes() As DataSet
        Dim sqlCon As SqlConnection = objDALHelper.CreateDataConnection()
        Dim sqlComm As SqlCommand = objDALHelper.CreateProcCmd("usp_UIReturnHeadTypeList", sqlCon)

        Dim oDS As DataSet = New DataSet
        sqlCon.Open()
        Dim sqlDA As SqlDataAdapter = New SqlDataAdapter(sqlComm)
        Try
            sqlDA.Fill(oDS)
        Finally
            If Not sqlCon.State = ConnectionState.Closed Then
                sqlCon.Close()
            End If
        End Try

        sqlCon = Nothing
        sqlComm = Nothing
        sqlDA = Nothing

        Return oDS
    End Function
    Public Function SaveNewMaterial(ByVal strMaterialName As String, Optional ByVal strMaterialDescription As String = "", Optional ByVal strComments As String = "") As Integer
        Dim iID As Integer
        Dim SqlCon As SqlConnection = objDALHelper.CreateDataConnection()
        Dim sqlComm As SqlCommand = objDALHelper.CreateProcCmd("usp_UIMaterialCompositionTypeAdd", SqlCon)
        ' Open is outside the Try and there is no Catch, so every error reaches the caller.
        SqlCon.Open()
        Dim sqlDA As SqlDataAdapter = New SqlDataAdapter(sqlComm)

        Try
            With sqlComm
                ' Each VarChar size is the length of its value, and every value is sent in upper
                ' case: a name of steel goes as STEEL with size 5. A Nothing name throws on
                ' ToUpper, while a Nothing description or comment goes as an empty string with
                ' size 0.
                .Parameters.Add("@NewMaterialName", SqlDbType.VarChar, Len(strMaterialName))
                .Parameters("@NewMaterialName").Value = strMaterialName.ToUpper()
                .Parameters.Add("@NewDescription", SqlDbType.VarChar, Len(strMaterialDescription))
                .Parameters("@NewDescription").Value = If(strMaterialDescription, "").ToUpper()
                .Parameters.Add("@NewComments", SqlDbType.VarChar, Len(strComments))
                .Parameters("@NewComments").Value = If(strComments, "").ToUpper()
                .Parameters.Add("@NewMaterialTypeId", SqlDbType.Int)
                .Parameters("@NewMaterialTypeId").Direction = ParameterDirection.Output

                ' A failed insert throws to the caller, once the connection is closed, before the
                ' output id is read.
                .ExecuteNonQuery()
                ' A null output id fails the conversion to Integer, and that error also reaches
                ' the caller.
                iID = .Parameters("@NewMaterialTypeId").Value
            End With
        Finally
            If Not SqlCon.State = ConnectionState.Closed Then
                SqlCon.Close()
            End If
        End Try

        SqlCon = Nothing
        sqlComm = Nothing
        sqlDA = Nothing

        Return iID
    End Function

    ''' <summary>
    ''' Works on the passed DataSet in place and returns the same object. If the first table has no
    ''' HeadName column, one of type Decimal is added with null in every existing row, and
    ''' AcceptChanges then marks the table unchanged.
    ''' </summary>
    Function DataSetToXML(ByVal dsetHead As DataSet) As DataSet

        If ColumnExists(dsetHead.Tables(0), "HeadName") = False Then
            dsetHead.Tables(0).Columns.Add(New DataColumn("HeadName", Type.GetType("System.Decimal")))
            dsetHead.Tables(0).AcceptChanges()
        End If
        Dim i As Integer
        For i = dsetHead.Tables(0).Rows.Count - 1 To 0 Step -1
            Dim oHead As New BusinessEntity.Head
            With oHead
            End With
        Next i
        dsetHead.Tables(0).AcceptChanges()
        ' Writes the rows without a schema to the strXMLDataPath file, replacing any file already
        ' there.
        dsetHead.Tables(0).WriteXml(strXMLDataPath, XmlWriteMode.IgnoreSchema)
        Return dsetHead

    End Function

    ''' <summary>
    ''' Reads only the ID column of each row in the first table, by position. An empty table gives
    ''' an empty HeadSet, and a result with no tables throws on Tables(0).
    ''' </summary>
    Private Function DataSetToHeadSet(ByVal oDs As DataSet) As BusinessEntity.HeadSet
        Dim oHeadSet As New BusinessEntity.HeadSet
        Dim iRows As Integer = 0
        Dim oRow As DataRow
        For Each oRow In oDs.Tables(0).Rows
            Dim oHead As New BusinessEntity.Head
            With oHead
                .iHeadID = oDs.Tables(0).Rows(iRows).Item("ID")
            End With
            oHeadSet.Add(oHead)
            iRows += 1
        Next


        Return oHeadSet
    End Function

    ''' <summary>
    ''' Compares every column name with = and keeps scanning after a match, which gives the same
    ''' result. For example, a table holding HeadName returns True for HeadName.
    ''' </summary>
    Public Function ColumnExists(ByVal DataTable As DataTable, ByVal ColumnName As String) As Boolean
        Dim Found As Boolean = False
        For Each col As DataColumn In DataTable.Columns
            If col.ColumnName = ColumnName Then Found = True
        Next
        Return Found
    End Function

    ''' <summary>
    ''' Returns True only when every head's ExecuteNonQuery completes without an exception.
    ''' </summary>
    Public Function UpdateHead(ByVal _oHeadSet As BusinessEntity.HeadSet) As Boolean
        Dim SqlCon As SqlConnection = objDALHelper.CreateDataConnection()
        Dim sqlComm As SqlCommand = objDALHelper.CreateProcCmd("usp_UIHeadUpdateByHeadId", SqlCon)
        Dim sqlDA As SqlDataAdapter

        ' Opened outside the Try, so a failed Open reaches the caller instead of returning False.
        SqlCon.Open()
        Dim n As Integer
        Dim bSuccess As Boolean = False
        Try
            For Each oHead As BusinessEntity.Head In _oHeadSet
                With sqlComm
                    .Parameters.Clear()
                    sqlDA = New SqlDataAdapter(sqlComm)
                    .Parameters.Add("@HeadId", SqlDbType.Int)
                    ' Only the head id is sent. n follows the loop from 0, so values are read from
                    ' _oHeadSet by position.
                    .Parameters("@HeadId").Value = _oHeadSet(n).iHeadID
                End With
                ' If a later head fails, the updates already run stay in the database. An empty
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

    Public Function GetHeadDataByHeadID(ByVal iHeadID As Integer) As BusinessEntity.Head
        Dim sqlCon As SqlConnection = objDALHelper.CreateDataConnection()
        Dim sqlComm As SqlCommand = objDALHelper.CreateProcCmd("usp_UIReturnHeadListByHeadId", sqlCon)

        Dim oDS As DataSet = New DataSet
        Dim sqlDA As SqlDataAdapter = New SqlDataAdapter(sqlComm)

        sqlComm.Parameters.Add("@HeadId", SqlDbType.Int)
        sqlComm.Parameters("@HeadId").Value = iHeadID

        Dim oHead As New BusinessEntity.Head
        Try
            sqlCon.Open()
            sqlDA.Fill(oDS)
            With oHead
                ' An unknown id returns no rows, so Rows(0) throws. The empty Catch swallows that
                ' and any database error, and the blank Head created above is returned.
                .iHeadID = oDS.Tables(0).Rows(0).Item("ID")
            End With

        Catch exc As Exception

        Finally
            If Not sqlCon.State = ConnectionState.Closed Then
                sqlCon.Close()
            End If

            sqlCon = Nothing
            sqlComm = Nothing
            sqlDA = Nothing
        End Try
        Return oHead
    End Function

End Class

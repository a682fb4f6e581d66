' Shared helpers for the data classes. They build an unopened connection and a stored-procedure
' command, add parameters, and map flag letters and database nulls to plain values.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Configuration

Public Class DLHelper

    ''' <summary>
    ''' str is untyped, and Nothing converts to an empty string, which gives False.
    ''' </summary>
    Public Function YtoB(ByVal str) As Boolean
        If CStr(str) = "Y" Then
            Return True
        End If

        Return False
    End Function
    Public Function TtoB(ByVal str As String) As Boolean
        If str = "T" Then
            Return True
        End If

        Return False
    End Function

    Public Function CreateDataConnection() As SqlConnection

        Dim oCon As SqlConnection
        oCon = New SqlConnection


        ' The connection string is read from app settings on every call. The connection is
        ' returned unopened, so callers open and close it.
        oCon.ConnectionString = ConfigurationManager.AppSettings("ConnectionString")
        Return oCon

    End Function

    Public Function CreateProcCmd(ByVal Command As String, ByVal oCon As SqlConnection) As SqlCommand

        Dim cmd As New SqlCommand
        cmd.CommandText = Command
        cmd.CommandType = CommandType.StoredProcedure
        ' Every command gets a 90-second timeout and starts with no parameters.
        cmd.CommandTimeout = 90
        cmd.Connection = oCon
        Return cmd

    End Function
    Public Sub AppendParameter(ByRef cmd As SqlCommand, ByVal ParamName As String, ByVal ParamValue As Object, ByVal ParamType As SqlDbType, ByVal Size As Integer, Optional ByVal direction As ParameterDirection = ParameterDirection.Input)
        Dim param As New SqlParameter(ParamName, ParamType)
        ' A Nothing value adds no parameter at all, so it is left out of the call. DBNull.Value is
        ' not Nothing and is added.
        If Not ParamValue Is Nothing Then
            param.Value = ParamValue

            param.Size = Size
            param.SqlDbType = ParamType
            param.Direction = direction
            cmd.Parameters.Add(param)
        End If
    End Sub
    Function EmptyIfNull(ByVal value As Object) As Object
        If value Is DBNull.Value Then
            Return ""
        Else
            Return value
        End If
    End Function
    Function EmptyIfNothing(ByVal value As Object) As Object

        If value Is Nothing Then
            Return ""
        Else
            Return value
        End If
    End Function
    Public Function NothingIfNull(ByVal value As Object) As Object
        If value Is DBNull.Value Then
            Return Nothing
        Else
            Return value
        End If
    End Function
    Function ZeroIfNull(ByVal Value As Object) As Object
        If Value Is DBNull.Value Then

            ' Returns a Double 0.0, not an Integer.
            Return 0.0
        Else
            Return Value

        End If
    End Function
End Class

Imports System.Data.SqlClient
Imports DAL
Imports Xunit

Public Class DLHelperTests
    ''' <summary>
    ''' xUnit builds a new instance of the test class for each test, so every test gets its own
    ''' DLHelper.
    ''' </summary>
    Private ReadOnly oHelper As New DLHelper

    <Fact>
    Public Sub FlagsAreTrueOnlyForTheExactUpperCaseLetter()
        ' Only an exact upper-case letter counts as true. Lower case and other letters give False,
        ' and TtoB must take Nothing without throwing.
        Assert.True(oHelper.YtoB("Y"))
        Assert.False(oHelper.YtoB("y"))
        Assert.False(oHelper.YtoB("N"))
        Assert.True(oHelper.TtoB("T"))
        Assert.False(oHelper.TtoB("t"))
        Assert.False(oHelper.TtoB(Nothing))
    End Sub

    <Fact>
    Public Sub NullConversionsReplaceOnlyTheirOwnNull()
        ' Each converter replaces only its own kind of null. EmptyIfNothing passes DBNull through
        ' as the same object, and ZeroIfNull gives the Double 0.0.
        Assert.Equal("", oHelper.EmptyIfNull(DBNull.Value))
        Assert.Equal("abc", oHelper.EmptyIfNull("abc"))
        Assert.Equal("", oHelper.EmptyIfNothing(Nothing))
        Assert.Same(DBNull.Value, oHelper.EmptyIfNothing(DBNull.Value))
        Assert.Null(oHelper.NothingIfNull(DBNull.Value))
        Assert.Equal(7, oHelper.NothingIfNull(7))
        Assert.Equal(0.0, oHelper.ZeroIfNull(DBNull.Value))
        Assert.Equal(5, oHelper.ZeroIfNull(5))
    End Sub

    <Fact>
    Public Sub AppendParameterSendsItsValue()
        Dim oCmd As New SqlCommand
        ' The parameter is stored under the name exactly as given, "@" prefix included, and
        ' looking it up by that name must find the value 7.
        oHelper.AppendParameter(oCmd, "@HeadId", 7, SqlDbType.Int, 4)
        Assert.Equal(7, oCmd.Parameters("@HeadId").Value)
    End Sub
End Class

Imports System.Configuration
Imports System.IO
Imports BusinessEntity
Imports BusRules
Imports Xunit

' The tests share one database, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class BootManagerTests
    Private ReadOnly oManager As New BootManager

    ''' <summary>
    ''' Index 0 of oHeadSet and oShellSet is assigned directly, so a new Boot must already hold one
    ''' head and one shell. An iBootID of 0 is used for boots being saved as new; a real id is
    ''' passed for updates.
    ''' </summary>
    Private Shared Function NewBootSet(iHeadID As Integer, iShellID As Integer, Optional iBootID As Integer = 0) As BootSet
        Dim oBoot As New Boot With {.iBootID = iBootID}
        oBoot.oHeadSet(0).iHeadID = iHeadID
        oBoot.oShellSet(0).iShellID = iShellID
        Dim oBootSet As New BootSet
        oBootSet.Add(oBoot)
        Return oBootSet
    End Function

    <Fact>
    Public Sub ListsTheVesselsBootsWithTheirHeadsAndShells()
        Dim oBoots As BootSet = oManager.GetAllBootsByVesselID(30)
        ' Vessel 30 must list boot 1 with head 1 and shell 1 first, then boot 2 with head 2 and
        ' shell 2.
        Assert.Equal({1, 1, 1, 2, 2, 2}, {oBoots(0).iBootID, oBoots(0).oHeadSet(0).iHeadID, oBoots(0).oShellSet(0).iShellID,
                                          oBoots(1).iBootID, oBoots(1).oHeadSet(0).iHeadID, oBoots(1).oShellSet(0).iShellID})
        ' Boot 1 belongs to vessel 30, so it must not appear in vessel 31's list.
        Assert.DoesNotContain(oManager.GetAllBootsByVesselID(31).Cast(Of Boot)(), Function(b) b.iBootID = 1)
    End Sub

    <Fact>
    Public Sub ANewBootIsListedForTheVesselOfItsHead()
        ' Counts are taken before and after, not fixed, because the shared database keeps every
        ' boot that earlier tests and runs have added to vessel 31.
        Dim iBefore As Integer = oManager.GetAllBootsByVesselID(31).Count
        Assert.True(oManager.SaveNewBoot(NewBootSet(3, 1)))
        Dim oBoots As BootSet = oManager.GetAllBootsByVesselID(31)
        Assert.Equal(iBefore + 1, oBoots.Count)
        ' The new boot is expected in the last position of the list, with shell 1.
        Assert.Equal(1, oBoots(oBoots.Count - 1).oShellSet(0).iShellID)
    End Sub

    <Fact>
    Public Sub SetsOfTwoBootsAreSavedAndUpdatedBootByBoot()
        Dim oBootSet As BootSet = NewBootSet(3, 1)
        ' The second boot is taken out of a second one-boot set and added to the first set.
        oBootSet.Add(NewBootSet(3, 2)(0))
        Dim iBefore As Integer = oManager.GetAllBootsByVesselID(31).Count
        Assert.True(oManager.SaveNewBoot(oBootSet))
        Dim oBoots As BootSet = oManager.GetAllBootsByVesselID(31)
        Assert.Equal(iBefore + 2, oBoots.Count)
        ' The last two listed boots are the two just saved. Both are rebuilt with their real ids
        ' and shell 3, so UpdateBoot must write every boot in the set, not only the first.
        oBootSet = NewBootSet(3, 3, oBoots(oBoots.Count - 2).iBootID)
        oBootSet.Add(NewBootSet(3, 3, oBoots(oBoots.Count - 1).iBootID)(0))
        Assert.True(oManager.UpdateBoot(oBootSet))
        ' Each boot is read back separately by its id to confirm that it now has shell 3.
        Assert.All(oBootSet.Cast(Of Boot)(), Sub(b) Assert.Equal(3, oManager.GetBootDataByBootID(b.iBootID).oShellSet(0).iShellID))
    End Sub

    <Fact>
    Public Sub ABootBuiltFromSetsHoldsThem()
        Dim oHeadSet As New HeadSet From {New Head(2)}
        Dim oShellSet As New ShellSet From {New Shell(3)}
        ' Only the two sets and the id 4 are asserted; the other two arguments are not checked.
        Dim oBoot As New Boot(oHeadSet, oShellSet, 4, 1, 30)
        Assert.Equal({2, 3, 4}, {oBoot.oHeadSet(0).iHeadID, oBoot.oShellSet(0).iShellID, oBoot.iBootID})
        Assert.Equal({1, 1}, {oBoot.oHeadSet.Count, oBoot.oShellSet.Count})
    End Sub

    <Fact>
    Public Sub UpdateSetsTheBootsHeadAndShell()
        ' Boot 3 is moved to shell 2 and then back to shell 3, which leaves the shared row as the
        ' later tests expect it.
        Assert.True(oManager.UpdateBoot(NewBootSet(3, 2, 3)))
        Assert.Equal(2, oManager.GetBootDataByBootID(3).oShellSet(0).iShellID)
        Assert.True(oManager.UpdateBoot(NewBootSet(3, 3, 3)))
        Assert.Equal(3, oManager.GetBootDataByBootID(3).oShellSet(0).iShellID)
    End Sub

    <Fact>
    Public Sub GetBootDataGivesTheBootOrABlankOne()
        Dim oBoot As Boot = oManager.GetBootDataByBootID(2)
        Assert.Equal({2, 2, 2}, {oBoot.iBootID, oBoot.oHeadSet(0).iHeadID, oBoot.oShellSet(0).iShellID})
        ' An id with no row gives a blank Boot with zero ids and one empty head and shell, not
        ' Nothing or an exception.
        oBoot = oManager.GetBootDataByBootID(999999)
        Assert.Equal({0, 0, 0}, {oBoot.iBootID, oBoot.oHeadSet(0).iHeadID, oBoot.oShellSet(0).iShellID})
    End Sub

    <Fact>
    Public Sub LookupsListTheirRows()
        Dim oHeadManager As New HeadManager
        ' Six lookup DataSets from three managers are checked alike. The first table of each needs
        ' at least three rows and a non-empty Name in its first row.
        For Each oDS As DataSet In {oManager.GetBootTypes(), oManager.GetAllMaterials(), New ShellManager().GetAllMaterials(),
                                    oHeadManager.GetAllMaterials(), oHeadManager.GetAllLocations(), oHeadManager.GetAllShapes()}
            Assert.True(oDS.Tables(0).Rows.Count >= 3)
            Assert.False(String.IsNullOrEmpty(oDS.Tables(0).Rows(0).Item("Name")))
        Next
        ' "Support" must be the first boot type, so the lookup's order matters.
        Assert.Equal("Support", oManager.GetBootTypes().Tables(0).Rows(0).Item("Name"))
    End Sub

    <Fact>
    Public Sub NewMaterialsAreStoredInUpperCase()
        ' Each saver wraps a different signature; its extra arguments are fixed values that the
        ' test does not check.
        Dim oSavers As New Dictionary(Of String, Func(Of String, Boolean)) From {
            {"boot", Function(s) oManager.SaveNewMaterial(s)},
            {"head", Function(s) New HeadManager().SaveNewMaterial(s, "desc", Nothing)},
            {"shell", Function(s) New ShellManager().SaveNewMaterial(s, Nothing, "note")}}
        For Each oSaver In oSavers
            ' The Guid suffix makes each name unique, so repeated runs against the same database
            ' never meet a name stored earlier.
            Dim strName As String = oSaver.Key & " alloy " & Guid.NewGuid().ToString("N")
            Assert.True(oSaver.Value(strName))
            ' All three saves are looked for in BootManager's material list, stored in upper case.
            ' For example, "head alloy 1f…" must appear as "HEAD ALLOY 1F…".
            Assert.Contains(oManager.GetAllMaterials().Tables(0).Rows.Cast(Of DataRow)(), Function(r) r.Item("Name") = strName.ToUpper())
        Next
    End Sub

    <Fact>
    Public Sub DiameterAndThicknessMustBeNumbersAboveZero()
        Dim oHead As New HeadManager, oShell As New ShellManager
        Dim oRules As Func(Of String, Boolean)() = {AddressOf oManager.ValidateDiameter, AddressOf oManager.ValidateThickness,
            AddressOf oHead.ValidateDiameter, AddressOf oHead.ValidateThickness, AddressOf oShell.ValidateDiameter, AddressOf oShell.ValidateThickness}
        For Each oRule In oRules
            ' "12.5" passes, so decimals are accepted. Zero, negatives, empty text, Nothing and
            ' non-numbers must all give False rather than throw.
            Assert.True(oRule("12.5"))
            Assert.False(oRule("0"))
            Assert.False(oRule("-3"))
            Assert.False(oRule(""))
            Assert.False(oRule(Nothing))
            Assert.False(oRule("abc"))
        Next
    End Sub
End Class

Public Class HeadAndShellManagerTests
    <Fact>
    Public Sub HeadsAreListedCreatedUpdatedAndFound()
        Dim oManager As New HeadManager
        ' Take(2) allows more heads, but the first two listed for vessel 30 must be 1 and then 2.
        Assert.Equal({1, 2}, oManager.GetAllHeadsByVesselID(30).Cast(Of Head)().Select(Function(h) h.iHeadID).Take(2))
        Assert.Equal(1, oManager.GetHeadDataByHeadID(1).iHeadID)
        Assert.Equal(0, oManager.GetHeadDataByHeadID(999999).iHeadID)
        Dim oHeadSet As New HeadSet From {New Head(1), New Head(2)}
        ' The same two heads are saved as new and then updated; only the Boolean results are
        ' checked.
        Assert.True(oManager.SaveNewHead(oHeadSet))
        Assert.True(oManager.UpdateHead(oHeadSet))
    End Sub

    <Fact>
    Public Sub ShellsAreListedCreatedUpdatedAndFound()
        Dim oManager As New ShellManager
        Assert.Equal({1, 2}, oManager.GetAllShellsByVesselID(30).Cast(Of Shell)().Select(Function(s) s.iShellID).Take(2))
        Assert.Equal(2, oManager.GetShellDataByShellID(2).iShellID)
        Assert.Equal(0, oManager.GetShellDataByShellID(999999).iShellID)
        Dim oShellSet As New ShellSet From {New Shell(1), New Shell(2)}
        Assert.True(oManager.SaveNewShell(oShellSet))
        Assert.True(oManager.UpdateShell(oShellSet))
    End Sub

    <Fact>
    Public Sub HeadDataIsExportedToTheConfiguredFile()
        Dim oDS As New DataSet
        oDS.Tables.Add("Head").Columns.Add("ID", GetType(Integer))
        oDS.Tables(0).Rows.Add(7)
        ' The file is deleted first, so reading it back proves that this export wrote it.
        Dim strPath As String = ConfigurationManager.AppSettings("strXMLDataPath")
        File.Delete(strPath)
        Call New HeadManager().oDal.DataSetToXML(oDS)
        Dim oRead As New DataSet
        oRead.ReadXml(strPath)
        ' The value comes back as the string "7": ReadXml without a schema infers every column as
        ' text.
        Assert.Equal("7", oRead.Tables(0).Rows(0).Item("ID"))
    End Sub
End Class

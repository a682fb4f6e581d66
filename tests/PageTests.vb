Imports System.Collections.Specialized
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions
Imports BusinessEntity
Imports BusRules
Imports Xunit

' Drives Default.aspx as a browser does, on the site that ../run starts.
Public Class PageTests
    ''' <summary>
    ''' The site must already be running at this local address.
    ''' </summary>
    Private Const strUrl As String = "http://127.0.0.1:8080/Default.aspx"

    ''' <summary>
    ''' A plain GET gives the page in its first state, with no view state carried over from other
    ''' tests.
    ''' </summary>
    Private Shared Function Open() As String
        Using oClient As New WebClient
            Return oClient.DownloadString(strUrl)
        End Using
    End Function

    ''' <summary>The names of the page's controls with this id, in row order.</summary>
    Private Shared Function Names(strPage As String, strID As String) As List(Of String)
        ' ASP.NET names controls inside repeated rows with a container prefix ending in "$" and
        ' the id. The matches follow page order, so index 0 is the first row.
        Return Regex.Matches(strPage, "name=""([^""]*\$" & strID & ")""").Cast(Of Match)().Select(Function(m) m.Groups(1).Value).ToList()
    End Function

    Private Shared Function Attribute(strTag As String, strName As String) As String
        ' A missing attribute gives "" because a failed match's group value is empty. Decoding
        ' makes posted names and values match what a browser sends.
        Return WebUtility.HtmlDecode(Regex.Match(strTag, "\b" & strName & "=""([^""]*)""").Groups(1).Value)
    End Function

    ''' <summary>Posts the form's enabled fields back with the named image button pressed.</summary>
    Private Shared Function Press(strPage As String, strButton As String, Optional oChanges As NameValueCollection = Nothing) As String
        Dim oFields As New NameValueCollection
        ' Singleline lets a select's options span lines, and the group holds its options.
        For Each oTag As Match In Regex.Matches(strPage, "<input [^>]*>|<select [^>]*>(.*?)</select>", RegexOptions.Singleline)
            ' Only the opening tag is kept, so attributes of the options cannot match.
            Dim strTag As String = oTag.Value.Split(">"c)(0)
            ' As a browser does, disabled fields are not posted, and an image button is posted
            ' only when it is the one pressed.
            If strTag.Contains("disabled=") OrElse Attribute(strTag, "type") = "image" Then Continue For
            Dim strValue As String = Attribute(strTag, "value")
            If strTag.StartsWith("<select") Then
                ' The pattern expects "selected" before "value", as ASP.NET writes it. With no
                ' selected option, the first option's value is posted, as a browser would.
                Dim oOption As Match = Regex.Match(oTag.Groups(1).Value, "<option selected=""selected"" value=""([^""]*)""")
                If Not oOption.Success Then oOption = Regex.Match(oTag.Groups(1).Value, "value=""([^""]*)""")
                strValue = oOption.Groups(1).Value
            End If
            oFields(Attribute(strTag, "name")) = strValue
        Next
        ' The requested changes overwrite the collected fields, for example a hidden id changed
        ' before saving.
        For Each strName As String In If(oChanges, New NameValueCollection)
            oFields(strName) = oChanges(strName)
        Next
        ' A pressed image button is posted as its name with ".x" and ".y" coordinates, and ASP.NET
        ' raises the click from these.
        oFields(strButton & ".x") = "1"
        oFields(strButton & ".y") = "1"
        Using oClient As New WebClient
            Return Encoding.UTF8.GetString(oClient.UploadValues(strUrl, oFields))
        End Using
    End Function

    <Fact>
    Public Sub ListsTheVesselsBoots()
        Dim strPage As String = Open()
        ' Boots 1 and 2 of the shown vessel must appear, while boot 3, which other tests put under
        ' head 3, must not. On first load no row is in edit mode, so no save buttons are shown.
        Assert.Contains("1 / 1 / 1", strPage)
        Assert.Contains("2 / 2 / 2", strPage)
        Assert.DoesNotContain("3 / 3 / 3", strPage)
        Assert.Empty(Names(strPage, "ibtnSaveBootRow"))
        Assert.Empty(Names(strPage, "ibtnSaveNewBoot"))
    End Sub

    <Fact>
    Public Sub RowListsHoldTheLookups()
        Dim strPage As String = Open()
        ' The slice runs from the first boot-type list to the first edit button, so it covers only
        ' the first row's lists.
        Dim strRow As String = strPage.Substring(strPage.IndexOf("cboBootType"), strPage.IndexOf("ibtnEditBootRow") - strPage.IndexOf("cboBootType"))
        For Each strName In {"Support", "Drain", "Top", "Side", "Elliptical", "Flat"}
            Assert.Contains(">" & strName & "</option>", strRow)
        Next
        strPage = Press(strPage, Names(strPage, "ibtnAddNewBoot")(0))
        ' After Add, the new boot's type list must start with "Support".
        Assert.Matches("cboNewBootType""[^>]*>\s*<option[^>]*>Support<", strPage)
    End Sub

    <Fact>
    Public Sub EditThenSaveStoresTheRowAndLocksIt()
        Dim strPage As String = Open()
        ' Index 1 puts the second row, boot 2, into edit mode.
        strPage = Press(strPage, Names(strPage, "ibtnEditBootRow")(1))
        Assert.Single(Names(strPage, "ibtnSaveBootRow"))
        ' Exactly one head-location list may be enabled, the edited row's. ASP.NET marks disabled
        ' controls with the aspNetDisabled class or a disabled attribute.
        Assert.Single(Names(strPage, "cboListHeadLocations"), Function(n) Not Regex.IsMatch(strPage, "name=""" & Regex.Escape(n) & """[^>]*(aspNetDisabled|disabled=)"))
        Dim oChanges As New NameValueCollection From {{Names(strPage, "hfShellID")(1), "1"}}
        strPage = Press(strPage, Names(strPage, "ibtnSaveBootRow")(0), oChanges)
        Assert.Empty(Names(strPage, "ibtnSaveBootRow"))
        Dim oManager As New BootManager
        ' The save must have written shell 1 to boot 2. It is then set back to shell 2 so the
        ' shared data stays as other tests expect.
        Assert.Equal(1, oManager.GetBootDataByBootID(2).oShellSet(0).iShellID)
        Dim oBootSet As New BootSet From {oManager.GetBootDataByBootID(2)}
        oBootSet(0).oShellSet(0).iShellID = 2
        Assert.True(oManager.UpdateBoot(oBootSet))
    End Sub

    <Fact>
    Public Sub EditThenCancelLocksTheRowWithoutSaving()
        Dim strPage As String = Open()
        strPage = Press(strPage, Names(strPage, "ibtnEditBootRow")(0))
        ' The first row's hidden shell id is changed to 2 before Cancel, so a Cancel that saved
        ' would leave boot 1 with shell 2.
        Dim oChanges As New NameValueCollection From {{Names(strPage, "hfShellID")(0), "2"}}
        strPage = Press(strPage, Names(strPage, "ibtnCancelEditBootRow")(0), oChanges)
        Assert.Empty(Names(strPage, "ibtnSaveBootRow"))
        Assert.Equal(1, New BootManager().GetBootDataByBootID(1).oShellSet(0).iShellID)
    End Sub

    <Fact>
    Public Sub AddThenCancelHidesTheNewBootControlsAndAddThenSaveListsTheNewBoot()
        Dim strPage As String = Open()
        Dim iRows As Integer = Names(strPage, "ibtnEditBootRow").Count
        strPage = Press(strPage, Names(strPage, "ibtnAddNewBoot")(0))
        Assert.Contains("lblEnterBoot", strPage)
        strPage = Press(strPage, Names(strPage, "ibtnCancelNewBoot")(0))
        Assert.DoesNotContain("lblEnterBoot", strPage)
        ' A fresh page confirms that Cancel stored no new boot.
        Assert.Equal(iRows, Names(Open(), "ibtnEditBootRow").Count)
        strPage = Press(strPage, Names(strPage, "ibtnAddNewBoot")(0))
        strPage = Press(strPage, Names(strPage, "ibtnSaveNewBoot")(0))
        Assert.DoesNotContain("lblEnterBoot", strPage)
        ' The saved boot stays in the database, so every later run starts with one more row.
        Assert.Equal(iRows + 1, Names(strPage, "ibtnEditBootRow").Count)
    End Sub
End Class

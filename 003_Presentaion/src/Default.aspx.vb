' Code-behind for a page whose grid lists the boots of one vessel, lets the user edit a row in
' place, and adds a boot from the footer. Page_Load sets the vessel id and binds the grid only on
' the first request. LoadGrid fetches the boots through BootManager and rebinds, which raises
' RowDataBound for each row to fill its drop-down lists. Grid buttons arrive as RowCommand, which
' dispatches by command name to the edit, save and cancel methods. Those methods toggle Enabled
' and Visible on controls found by id in each row and in the footer, so every id they look up must
' exist in the grid markup.
#Region " Imports Statements "
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports BusinessEntity
Imports BusRules
#End Region

Partial Class _Default
    Inherits System.Web.UI.Page

#Region " Local Variables "

    ''' <summary>
    ''' Filled by LoadGrid with the vessel's boots and used as the grid's data source; GetHeadID and
    ''' GetShellID read its first boot. On a postback that does not call LoadGrid it is still the
    ''' empty set created with the page.
    ''' </summary>
    Dim _oBootSet As New BootSet
    Dim _oBootManager As New BootManager
    Dim _oHeadManager As New HeadManager
    Dim _oShellManager As New ShellManager
    Dim _oBoot As New Boot
    ''' <summary>
    ''' Set in Page_Load on every request, before LoadGrid reads it.
    ''' </summary>
    Dim _iVesselID As Integer
    ''' <summary>
    ''' The lookup DataSet of each drop-down list on the grid, by control id, read once per request
    ''' by the first grdBoots_RowDataBound.
    ''' </summary>
    Dim _oLookupLists As Dictionary(Of String, DataSet)

#End Region

#Region " Public Methods "

    ''' <summary>
    ''' Puts one row into edit mode. DisableAllDataRows first locks every row, then the row whose
    ''' RowIndex equals iCurrentIndex gets its location and shape lists and its material and
    ''' orientation panels enabled, and its save and cancel buttons shown. The footer add button is
    ''' hidden so no new boot can start during the edit. cboBootType stays disabled, so a row's boot
    ''' type cannot change here. FindControl results are used unchecked, so a missing control id
    ''' raises a NullReferenceException.
    ''' </summary>
    Public Sub EnableControlsforEdit(iCurrentIndex As Integer)
        Dim oRow As GridViewRow
        Dim ddlHeadLocation As DropDownList
        Dim ddlHeadShape As DropDownList
        Dim pnlOrentiation As Panel
        Dim pnlListShellMaterials As Panel
        Dim pnlListHeadMaterials As Panel
        Dim ibtnCancelEditBootRow As ImageButton
        Dim ibtnAddNewBoot As ImageButton
        Dim ibtnSaveBootRow As ImageButton
        'First disable all datarows
        DisableAllDataRows()

        ''set those items just for the row in edit mode
        For Each oRow In grdBoots.Rows
            If oRow.RowIndex = iCurrentIndex Then
                ddlHeadLocation = oRow.FindControl("cboListHeadLocations")
                ddlHeadLocation.Enabled = True

                pnlListShellMaterials = oRow.FindControl("pnlListShellMaterials")
                pnlListShellMaterials.Enabled = True

                pnlOrentiation = oRow.FindControl("pnlOrientation")
                pnlOrentiation.Enabled = True

                ddlHeadShape = oRow.FindControl("cboHeadShape")
                ddlHeadShape.Enabled = True

                pnlListHeadMaterials = oRow.FindControl("pnlListHeadMaterials")
                pnlListHeadMaterials.Enabled = True

                ibtnSaveBootRow = oRow.FindControl("ibtnSaveBootRow")
                ibtnSaveBootRow.Visible = True

                ibtnCancelEditBootRow = oRow.FindControl("ibtnCancelEditBootRow")
                ibtnCancelEditBootRow.Visible = True

                ibtnAddNewBoot = CType(grdBoots.FooterRow.FindControl("ibtnAddNewBoot"), ImageButton)
                ibtnAddNewBoot.Visible = False

            Else
                pnlListShellMaterials = oRow.FindControl("pnlListShellMaterials")
                ddlHeadShape = oRow.FindControl("cboHeadShape")
                pnlListHeadMaterials = oRow.FindControl("pnlListHeadMaterials")
                ibtnSaveBootRow = oRow.FindControl("ibtnSaveBootRow")
                ibtnCancelEditBootRow = oRow.FindControl("ibtnCancelEditBootRow")
                ibtnAddNewBoot = CType(grdBoots.FooterRow.FindControl("ibtnAddNewBoot"), ImageButton)
            End If

        Next

    End Sub

    ''' <summary>
    ''' Hides the new-boot controls; with bAddNewBoot True it does the reverse, for the add button.
    ''' </summary>
    Public Sub CancelAddNewBoot(Optional ByVal bAddNewBoot As Boolean = False)
        ' True shows the footer label, type list, save and cancel buttons and hides the add
        ' button; False gives the opposite, the same add-button state DisableAllDataRows leaves.
        Dim lblEnterBoot As Label = grdBoots.FooterRow.FindControl("lblEnterBoot")
        lblEnterBoot.Visible = bAddNewBoot

        Dim cboNewBootType As DropDownList = CType(grdBoots.FooterRow.FindControl("cboNewBootType"), DropDownList)
        cboNewBootType.Visible = bAddNewBoot

        Dim ibtnAddNewBoot As ImageButton = CType(grdBoots.FooterRow.FindControl("ibtnAddNewBoot"), ImageButton)
        ibtnAddNewBoot.Visible = Not bAddNewBoot

        Dim ibtnSaveNewBoot As ImageButton = grdBoots.FooterRow.FindControl("ibtnSaveNewBoot")
        ibtnSaveNewBoot.Visible = bAddNewBoot

        Dim ibtnCancelNewBoot As ImageButton = CType(grdBoots.FooterRow.FindControl("ibtnCancelNewBoot"), ImageButton)
        ibtnCancelNewBoot.Visible = bAddNewBoot

        ' Each row's edit button is disabled while a new boot is being entered, so a row edit
        ' cannot start alongside it, and is re-enabled on cancel or after a successful save.
        For Each oNavRow As GridViewRow In grdBoots.Rows
            If oNavRow.RowType = DataControlRowType.DataRow Then
                Dim ibtnEditBootRow As ImageButton = CType(oNavRow.FindControl("ibtnEditBootRow"), ImageButton)
                ibtnEditBootRow.Enabled = Not bAddNewBoot
            End If
        Next
    End Sub

    ''' <summary>
    ''' Ends a row edit without saving by resetting every row through DisableAllDataRows; the grid
    ''' is not rebound.
    ''' </summary>
    Public Sub CancelEditBootRow(iCurrentIndex As Integer)
        DisableAllDataRows()
    End Sub

    ''' <summary>
    ''' Builds a one-boot BootSet from the footer's hidden head and shell ids and passes it to
    ''' BootManager.SaveNewBoot. An empty hidden field becomes id 0; for example hfHeadID "" and
    ''' hfShellID "7" give iHeadID 0 and iShellID 7. On success the footer closes and LoadGrid
    ''' rebinds so the new boot shows.
    ''' </summary>
    Public Function SaveNewBoot() As Integer
        Dim oBoot As New Boot
        Dim oBootSet As New BootSet

        Dim oHead As New Head
        Dim oShell As New Shell

        Dim hfHeadID As HiddenField = grdBoots.FooterRow.FindControl("hfHeadID")
        Dim hfShellID As HiddenField = grdBoots.FooterRow.FindControl("hfShellID")

        With oHead
            If hfHeadID.Value <> "" Then
                .iHeadID = CType(hfHeadID.Value, Integer)
            Else
                .iHeadID = 0
            End If
        End With

        With oShell
            If hfShellID.Value <> "" Then
                .iShellID = CType(hfShellID.Value, Integer)
            Else
                .iShellID = 0
            End If
        End With

        oBoot.oHeadSet = New HeadSet
        oBoot.oShellSet = New ShellSet

        oBoot.oHeadSet.Add(oHead)
        oBoot.oShellSet.Add(oShell)
        oBootSet.Add(oBoot)

        ' After a failed save the new-boot controls stay open, so the user can try again or cancel.
        If _oBootManager.SaveNewBoot(oBootSet) = True Then
            Me.CancelAddNewBoot()

            'Refresh the grid after a save
            Me.LoadGrid()
        End If

    End Function

    ''' <summary>
    ''' Builds a BootSet holding the boot at iCurrentIndex, with one head and one shell taken from
    ''' that row's hidden id fields, and passes it to BootManager.UpdateBoot. Unlike SaveNewBoot,
    ''' these ids have no empty check, so an empty hidden field makes CType throw. On a successful
    ''' update every row is locked again. The result is returned, though grdBoots_RowCommand does
    ''' not use it.
    ''' </summary>
    Public Function SaveBootRow(iCurrentIndex As Integer) As Boolean
        Dim oBoot As New Boot
        Dim oBootSet As New BootSet

        Dim oHead As New Head
        Dim oShell As New Shell
        Dim hfBootID As HiddenField
        Dim hfHeadID As HiddenField
        Dim hfShellID As HiddenField
        Dim ibtnAddNewBoot As ImageButton

        'Need to build the bootset object
        For Each oNavRow As GridViewRow In grdBoots.Rows

            hfBootID = CType(oNavRow.FindControl("hfBootID"), HiddenField)
            hfHeadID = CType(oNavRow.FindControl("hfHeadID"), HiddenField)
            hfShellID = CType(oNavRow.FindControl("hfShellID"), HiddenField)

            If oNavRow.RowIndex = iCurrentIndex Then
                oBoot.iBootID = CType(hfBootID.Value, Integer)
                With oHead
                    .iHeadID = CType(hfHeadID.Value, Integer)
                End With

                With oShell
                    .iShellID = CType(hfShellID.Value, Integer)
                End With

                oBoot.oHeadSet = New HeadSet
                oBoot.oShellSet = New ShellSet

                oBoot.oHeadSet.Add(oHead)
                oBoot.oShellSet.Add(oShell)
            End If

            ibtnAddNewBoot = grdBoots.FooterRow.FindControl("ibtnAddNewBoot")
            ibtnAddNewBoot.Visible = True
        Next

        ''Call the Business layer
        oBootSet.Add(oBoot)
        Dim bSaved As Boolean = _oBootManager.UpdateBoot(oBootSet)
        If bSaved = True Then
            Me.DisableAllDataRows()
        End If
        Return bSaved

    End Function

    ''' <summary>
    ''' Returns the grid to read-only. For every row it disables the three lists and the orientation
    ''' and material panels and hides the save and cancel buttons, then shows the footer add button.
    ''' EnableControlsforEdit, CancelEditBootRow and a successful SaveBootRow all rely on this
    ''' reset.
    ''' </summary>
    Public Sub DisableAllDataRows()
        Dim oRow As GridViewRow
        Dim cboHeadLocation As DropDownList
        Dim cboBootType As DropDownList
        Dim ibtnCancelEditBootRow As ImageButton
        Dim ibtnSaveBootRow As ImageButton
        Dim pnlOrientation As Panel
        Dim ibtnAddNewBoot As ImageButton
        Dim cboHeadShape As DropDownList
        Dim pnlListShellMaterials As Panel
        Dim pnlListHeadMaterials As Panel

        For Each oRow In grdBoots.Rows()
            cboBootType = oRow.FindControl("cboBootType")
            cboBootType.Enabled = False

            cboHeadLocation = oRow.FindControl("cboListHeadLocations")
            cboHeadLocation.Enabled = False

            pnlOrientation = oRow.FindControl("pnlOrientation")
            pnlOrientation.Enabled = False

            cboHeadShape = oRow.FindControl("cboHeadShape")
            cboHeadShape.Enabled = False

            pnlListShellMaterials = oRow.FindControl("pnlListShellMaterials")
            pnlListShellMaterials.Enabled = False

            pnlListHeadMaterials = oRow.FindControl("pnlListHeadMaterials")
            pnlListHeadMaterials.Enabled = False

            ibtnSaveBootRow = oRow.FindControl("ibtnSaveBootRow")
            ibtnSaveBootRow.Visible = False

            ibtnCancelEditBootRow = oRow.FindControl("ibtnCancelEditBootRow")
            ibtnCancelEditBootRow.Visible = False
        Next

        ibtnAddNewBoot = CType(grdBoots.FooterRow.FindControl("ibtnAddNewBoot"), ImageButton)
        ibtnAddNewBoot.Visible = True
    End Sub

    ''' <summary>
    ''' Dispatches grid button clicks by CommandName. e.CommandArgument is converted implicitly to
    ''' the Integer row index the edit methods expect, so buttons sending those commands must carry
    ''' a numeric argument; a name not listed is ignored.
    ''' </summary>
    Private Sub grdBoots_RowCommand(sender As Object, _
        e As System.Web.UI.WebControls.GridViewCommandEventArgs) _
        Handles grdBoots.RowCommand

        Dim sCommand As String

        sCommand = e.CommandName
        Select Case sCommand
            Case "EnableControlsforEdit" : EnableControlsforEdit(e.CommandArgument)
            Case "SaveBootRow" : SaveBootRow(e.CommandArgument)
            Case "CancelEditBootRow" : CancelEditBootRow(e.CommandArgument)
            Case "AddNewBoot" : CancelAddNewBoot(True)
            Case "SaveNewBoot" : SaveNewBoot()
            Case "CancelAddNewBoot" : CancelAddNewBoot()
        End Select
    End Sub

    ''' <summary>
    ''' Runs once per bound row. The lookup DataSets are read on the first call in a request and
    ''' reused for later rows, so each lookup is fetched once per request rather than once per row;
    ''' cboBootType and cboNewBootType share one boot-type DataSet.
    ''' </summary>
    Private Sub grdBoots_RowDataBound(sender As System.Object, _
        e As System.Web.UI.WebControls.GridViewRowEventArgs) _
        Handles grdBoots.RowDataBound

        Dim oHeadMgr As New HeadManager

        If _oLookupLists Is Nothing Then
            Dim oBootTypes As DataSet = _oBootManager.GetBootTypes()
            _oLookupLists = New Dictionary(Of String, DataSet) From {
                {"cboBootType", oBootTypes}, {"cboNewBootType", oBootTypes},
                {"cboListHeadLocations", oHeadMgr.GetAllLocations()}, {"cboHeadShape", oHeadMgr.GetAllShapes()}}
        End If
        ' Data rows hold cboBootType, cboListHeadLocations and cboHeadShape, and the footer
        ' cboNewBootType; other rows hold none.
        For Each oList As KeyValuePair(Of String, DataSet) In _oLookupLists
            Dim cboList As DropDownList = e.Row.FindControl(oList.Key)
            If cboList IsNot Nothing Then
                cboList.DataSource = oList.Value
                cboList.DataBind()
            End If
        Next
    End Sub

    ''' <summary>
    ''' Reads the first head of the first boot in _oBootSet, so LoadGrid must have filled the set in
    ''' this request with at least one boot, or the index fails.
    ''' </summary>
    Public Function GetHeadID() As String
        Return _oBootSet(0).oHeadSet(0).iHeadID.ToString

    End Function

    ''' <summary>
    ''' Same precondition as GetHeadID, for the first boot's first shell.
    ''' </summary>
    Public Function GetShellID() As String
        Return _oBootSet(0).oShellSet(0).iShellID.ToString
    End Function

    ''' <summary>
    ''' Replaces _oBootSet with the boots of _iVesselID and rebinds, which raises
    ''' grdBoots_RowDataBound for every row and resets row and footer controls to their bound state.
    ''' </summary>
    Public Sub LoadGrid() 'Employs business logic class to load class data
        _oBootSet = _oBootManager.GetAllBootsByVesselID(_iVesselID)
        grdBoots.DataSource = _oBootSet
        grdBoots.DataBind()

    End Sub

    ''' <summary>
    ''' Builds a one-table DataSet named Boots with integer columns iBootID, HeadId and ShellId,
    ''' with iBootID written as an XML attribute. Its one row is built from a single value, a new
    ''' Head's iHeadID, so only the first column is set, and AcceptChanges marks that row unchanged.
    ''' </summary>
    Private Function BuildEmptyDataSet() As DataSet
        Dim ds As New DataSet("Boots")
        Dim dt As DataTable = ds.Tables.Add("Boots")
        dt.Columns.Add("iBootID", GetType(Integer))
        dt.Columns.Add("HeadId", GetType(Integer))
        dt.Columns.Add("ShellId", GetType(Integer))

        dt.Columns("iBootID").ColumnMapping = MappingType.Attribute

        Dim oHead As New Head
        dt.Rows.Add(New Object() {oHead.iHeadID})

        dt.AcceptChanges()
        ds.AcceptChanges()

        Return ds
    End Function

    ''' <summary>
    ''' When the first table is empty, adds one blank row to the caller's DataSet so the grid
    ''' renders a data row, then replaces that row's cells with a single cell spanning them all; for
    ''' example, 5 cells become one cell with ColumnSpan 5 showing the no-records text. Any
    ''' exception is caught and the grid is left as it stood.
    ''' </summary>
    Public Sub BuildNoRecords(ByVal gridView As GridView, ByVal ds As DataSet)
        Try
            If ds.Tables(0).Rows.Count = 0 Then
                ds.Tables(0).Rows.Add(ds.Tables(0).NewRow())
                gridView.DataSource = ds
                gridView.DataBind()

                Dim totalCells As Integer = gridView.Rows(0).Cells.Count
                gridView.Rows(0).Cells.Clear()
                gridView.Rows(0).Cells.Add(New TableCell())
                gridView.Rows(0).Cells(0).ColumnSpan = totalCells
                gridView.Rows(0).Cells(0).Text = "No Records Found."
            End If
        Catch ex As Exception
        End Try

    End Sub


#End Region

#Region " Event Handlers "

    ''' <summary>
    ''' _iVesselID is set on every request because page fields do not survive postbacks. The grid is
    ''' bound only on the first request; later requests use the grid's view state until a save calls
    ''' LoadGrid.
    ''' </summary>
    Protected Sub Page_Load(sender As Object, e As System.EventArgs) Handles Me.Load
        _iVesselID = 30

        If Page.IsPostBack = False Then

            LoadGrid()
        End If
    End Sub

#End Region

End Class

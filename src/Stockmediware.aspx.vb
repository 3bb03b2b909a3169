Imports Cylaza.Mediware.CAS.Domain
Imports Cylaza.Mediware.CAS.Core
Imports Cylaza.Mediware.CAS
Imports System.Web.UI.WebControls
Imports System
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Data
Imports System.Data.SqlClient
Imports System.Globalization
Imports System.Web.Script.Services
Imports System.Web.Services
Imports System.Web

Partial Class PharmacyStore_Stockmediware
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Shared helper used throughout the page to run client-side script through RunScript, log
    ''' exceptions, and format and parse dates in dd/MM/yyyy.
    ''' </summary>
    Dim _genFn As New GenFunction
    ''' <summary>
    ''' Instance used only by FillRepeaterAndDetails; the other methods create a fresh
    ''' PharmacyStoreBLL for each call.
    ''' </summary>
    Dim objBLL As New Cylaza.Mediware.CAS.Domain.PharmacyStoreBLL
    ''' <summary>
    ''' Decimal places for MRP and purchase-rate rounding, read from HON_INVENTORYDECIMAL on every
    ''' request in Page_Load and again in FillRepeaterAndDetails.
    ''' </summary>
    Public InveDecimal As Integer
    ''' <summary>
    ''' No statement in this class assigns it, so it keeps its default of 0. Quantities rounded with
    ''' it in DrawDetails therefore come out as whole numbers, for example 2.6 becomes 3.
    ''' </summary>
    Public QtyDecimal As Integer
    ''' <summary>
    ''' Canteen issue outlet code, reloaded on every request in Page_Load. btnSave_ServerClick
    ''' refuses to save while it is empty, and copies it into every master and detail record it
    ''' builds.
    ''' </summary>
    Public outletcode As String
    ''' <summary>
    ''' Decimal places for line amounts and totals in btnSave_ServerClick, read from
    ''' HON_AMOUNTDECIMAL in Page_Load.
    ''' </summary>
    Public ADecimal As Integer

    'Page Load

    Protected Sub Page_Load(sender As Object, e As System.EventArgs) Handles Me.Load

        ' Any exception in the steps below is only logged. For example, if the hospital settings
        ' table has no rows, Rows(0) throws, and LoadDetails and CheckParam are skipped for that
        ' request.
        Try
            'Check Session
            If Len(Session("UserCode")) <= 0 Then
                ' Stops before any data access when no user code is in session. The page then
                ' renders with this message written ahead of its normal markup.
                Response.Write("Session Expired Please Login.")
                Exit Sub
            End If

            ' The default range and the first list load happen only on the initial GET. On
            ' postbacks the date fields keep their posted values, and the repeater is restored
            ' from view state.
            If Not Page.IsPostBack Then
                txtToDate.Value = Date.Now.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture)
                ' The default window runs from three months back to today, both formatted
                ' dd/MM/yyyy with the invariant culture.
                txtFrmDate.Value = Date.Now.AddMonths(-3).ToString("dd/MM/yyyy", CultureInfo.InvariantCulture)
                FillRepeaterAndDetails()
            End If

            ' Runs on every request, including postbacks. Load fires before click events, so
            ' btnSave_ServerClick sees a current outletcode.
            Dim Dt As DataTable = New Cylaza.Mediware.CAS.Domain.PharmacyStoreBLL().GetCanteenOutletCode()
            If Dt.Rows.Count > 0 Then
                outletcode = Dt.Rows(0)("HOC_CANTEENISSUEOUTLET").ToString()
            Else
                outletcode = ""
            End If
            Dt = New PharmacyStoreBLL().GetInventorySettingsForHospital()
            ' These assume at least one settings row. Rows(0) on an empty table throws, and the
            ' catch below handles it.
            InveDecimal = CInt(Dt.Rows(0)("HON_INVENTORYDECIMAL"))
            ADecimal = CInt(Dt.Rows(0)("HON_AMOUNTDECIMAL"))
            ' Rebuilds the dynamic details table on every request from the selection that
            ' btndummy_ServerClick saved in the hidden fields. Its hidden inputs must exist again
            ' before btnSave_ServerClick looks them up with FindControl. On the first GET both
            ' values are empty, so only the header row is drawn.
            LoadDetails(hidSlno.Value, hidrefno.Value)

            'Checking  application setting
            CheckParam()

            ' Queues a client script that hides the return list block after the page loads.
            _genFn.RunScript(Me, "$('#divReturnList').hide();", True)

        Catch ex As Exception
            _genFn.AddToLogFile("Method : " + System.Reflection.MethodInfo.GetCurrentMethod().Name + " , " + "Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try

    End Sub

    ''' <summary>
    ''' Shows or hides every element with class checkParam on the client, depending on the
    ''' CentralStore hospital setting. It is called at the end of both Page_Load and
    ''' FillRepeaterAndDetails, so each response carries one of the two scripts.
    ''' </summary>
    Public Sub CheckParam()
        Dim CentralStoreReturn As String = ""
        ' Maps the Boolean setting to "Y" or "N" and then tests it again below; only True gives
        ' "Y".
        CentralStoreReturn = If(New SettingsBLL().GetHospitalSettings().CentralStore = True, "Y", "N")
        If CentralStoreReturn = "Y" Then
            _genFn.RunScript(Me, "$('.checkParam').show();", True)
        Else
            _genFn.RunScript(Me, "$('.checkParam').hide();", True)
        End If

    End Sub
    ''' <summary>
    ''' Returns "" for DBNull. A value whose trimmed text is longer than 16 characters is cut to its
    ''' first 16 characters. Anything else is returned as it is, converted to String.
    ''' </summary>
    Protected Function TrimString(ByVal Val As Object) As String
        If IsDBNull(Val) Then Return ""
        ' The length test uses the trimmed text, but Substring cuts the untrimmed text. Leading
        ' spaces therefore count toward the 16 kept characters.
        If Val.ToString.Trim.Length > 16 Then
            TrimString = Val.ToString.Substring(0, 16)
        Else
            ' Assigns the Object directly, so VB's implicit conversion produces the string; no
            ' trimming is applied on this branch.
            TrimString = Val
        End If
    End Function

#Region "  Fill Data  "

    ''' <summary>
    ''' Reloads the pending returns list for the item code in hdnItemcode and toggles the list,
    ''' details and info panels. It also enables or disables the save button on the client to match.
    ''' </summary>
    Private Sub FillRepeaterAndDetails()
        Try
            ' hdnItemcode is trimmed before the query; an empty value is passed through unchanged.
            Dim dtRet As DataTable = objBLL.GetStoreReturn_mediware(hdnItemcode.Value.Trim)

            'Bind repeater
            If dtRet.Rows.Count > 0 Then
                ' With rows present, the repeater and the right-hand details are shown, the info
                ' message is hidden, and btnSave is re-enabled in the browser.
                rptReturns.DataSource = dtRet
                rptReturns.DataBind()
                divRpt.Visible = True
                divRightDetails.Visible = True
                infodiv.Visible = False
                _genFn.RunScript(Me, "$('input[id*=btnSave]').removeAttr('disabled')", True)

            Else
                divRpt.Visible = False
                divRightDetails.Visible = False
                infodiv.Visible = True
                ' With no rows, the panels flip the other way. CheckBoxValueCheckedCheck is run on
                ' the client and btnSave is disabled, so the user cannot post an empty save.
                _genFn.RunScript(Me, "CheckBoxValueCheckedCheck(); $('input[id*=btnSave]').attr('disabled','disabled')", True)
            End If

            ' Re-reads the rounding setting. InveDecimal is then current even when this method
            ' runs before Page_Load reaches its own read on the first GET.
            Dim Dt As DataTable = New PharmacyStoreBLL().GetInventorySettingsForHospital()
            InveDecimal = CInt(Dt.Rows(0)("HON_INVENTORYDECIMAL"))

        Catch ex As Exception
            _genFn.AddToLogFile("Method Name : " + System.Reflection.MethodInfo.GetCurrentMethod().Name + ", " + "Exception Name: " + ex.Message + " " + _
                                "Exception Source : " + ex.Source + "", Nothing, "", "")
            ' The failure is logged with method name, message and source, and the user sees a
            ' generic error; the panels keep their previous visibility.
            _genFn.RunScript(Me, "ShowError('Error','Failed to load List !');", True)
        End Try
        ' Runs after the Try block, so the checkParam elements are toggled even when loading the
        ' list failed.
        CheckParam()

    End Sub

#End Region

    ''' <summary>
    ''' Reloads the list using the current hdnItemcode and date fields.
    ''' </summary>
    Protected Sub btnShow_ServerClick(sender As Object, e As EventArgs) Handles btnShow.ServerClick
        FillRepeaterAndDetails()
    End Sub

    ''' <summary>
    ''' Collects the selected repeater rows into quoted, comma-separated lists and redraws the
    ''' details for them. For example, two checked rows with hidSlno A and B give "'A','B'".
    ''' </summary>
    Protected Sub btndummy_ServerClick(sender As Object, e As EventArgs) Handles btndummy.ServerClick
        Dim finYears As String = ""
        Dim refNo As String = ""
        Dim retValues As String = ""
        Dim sTrim As Char() = {","c}
        ' Rows are taken in repeater order. The three lists therefore line up position by
        ' position: the nth entry of each comes from the same checked row.
        For i = 0 To rptReturns.Items.Count - 1 Step 1
            With rptReturns
                If CType((.Items(i).FindControl("chkItems")), HtmlInputCheckBox).Checked Then
                    ' Each value is wrapped in single quotes and followed by a comma; the trailing
                    ' comma is removed after the loop.
                    finYears += "'" + (CType((.Items(i).FindControl("hidSlno")), HtmlInputHidden)).Value + "',"
                    refNo += "'" + (CType((.Items(i).FindControl("hidrefno")), HtmlInputHidden)).Value + "',"
                    retValues += "'" + (CType((.Items(i).FindControl("hidADecimalval")), HtmlInputHidden)).Value + "',"
                End If
            End With
        Next
        ' TrimEnd strips every trailing comma. With nothing checked, all three lists stay empty.
        finYears = finYears.TrimEnd(sTrim)
        refNo = refNo.TrimEnd(sTrim)
        retValues = retValues.TrimEnd(sTrim)
        ' Storing the lists in page-level hidden fields lets Page_Load on later postbacks rebuild
        ' the same details table before btnSave_ServerClick runs.
        hidADecimalval.Value = retValues
        hidSlno.Value = finYears
        hidrefno.Value = refNo
        ' Page_Load already drew the table for the previous selection earlier in this request.
        ' This call clears it and draws the new selection.
        LoadDetails(finYears, refNo)

    End Sub
    ''' <summary>
    ''' Draws the details table for the given quoted lists. An empty finYears draws a header-only
    ''' table, so the placeholder still contains tblMasterItems.
    ''' </summary>
    Private Sub LoadDetails(Optional ByVal finYears As String = "", Optional ByVal refno As String = "")
        LoadDiv.Visible = True

        Dim DtData As DataTable
        ' Only finYears decides whether to query; refno is passed through QuoteSqlList as it is,
        ' even when empty.
        If finYears <> "" Then
            DtData = New Cylaza.Mediware.CAS.Domain.PharmacyStoreBLL().GetStockReturnDetails(QuoteSqlList(finYears), QuoteSqlList(refno))
            If Not IsNothing(DtData) Then
                DrawDetails(DtData)
            End If
        Else
            ' An empty DataTable has no rows, so DrawDetails adds just the header row.
            DrawDetails(New DataTable)
        End If
        LoadDiv.Visible = False
    End Sub
    ''' <summary>
    ''' Normalises a comma-separated list so each item appears once wrapped in single quotes. One
    ''' pair of surrounding quotes is stripped, and any inner quote is doubled before re-wrapping.
    ''' For example, "'A', B" gives "'A','B'", and "O'K" gives "'O''K'". Empty or Nothing input is
    ''' returned unchanged.
    ''' </summary>
    Private Shared Function QuoteSqlList(ByVal list As String) As String
        If String.IsNullOrEmpty(list) Then Return list
        Dim parts() As String = list.Split(","c)
        For p As Integer = 0 To parts.Length - 1
            Dim item As String = parts(p).Trim()
            ' A lone quote character has length 1 and is not treated as a wrapping pair. It goes
            ' straight to the doubling step and becomes "''''".
            If item.Length >= 2 AndAlso item.StartsWith("'") AndAlso item.EndsWith("'") Then
                item = item.Substring(1, item.Length - 2)
            End If
            ' Doubling happens after the outer quotes are removed, so an item that arrives already
            ' quoted is not quoted twice.
            parts(p) = "'" + item.Replace("'", "''") + "'"
        Next
        Return String.Join(",", parts)
    End Function
    ''' <summary>
    ''' Rebuilds the details table inside plhreturns. Each return reference gets a group row,
    ''' followed by one row per item line. Each item row carries a cell of hidden inputs that
    ''' btnSave_ServerClick reads back to build the save records.
    ''' </summary>
    Private Sub DrawDetails(ByVal DtData As DataTable)

        Dim chka As HtmlInputCheckBox
        Dim HTmlTabl As New Table
        ' Clearing first keeps only one tblMasterItems in the placeholder, because
        ' btnSave_ServerClick finds the table by that ID.
        plhreturns.Controls.Clear()
        HTmlTabl.CellPadding = 5
        HTmlTabl.CellSpacing = 0
        HTmlTabl.Attributes.Add("class", "RulledTable CommonTable")
        ' btnSave_ServerClick looks the table up by this exact ID.
        HTmlTabl.ID = "tblMasterItems"
        HTmlTabl.Style.Add("margin-bottom", "25px")
        HTmlTabl.Style.Add("margin-top", "0px")
        HTmlTabl.Style.Add("line-height", "15px")
        HTmlTabl.Style.Add("cursor", "pointer")
        HTmlTabl.Style.Add("text-align", "left")
        HTmlTabl.Style.Add("width", "100%")

        'Header row
        Dim HeaderRow As New TableRow
        HeaderRow.Style.Add("background-color", "#e3e2e2")
        ' The shead attribute marks a non-item row. btnSave_ServerClick skips every row that has
        ' it, both this header and each group row, when it counts item rows.
        HeaderRow.Attributes.Add("shead", "1")
        HeaderRow.TableSection = TableRowSection.TableHeader
        Dim hdrBatch, hdrCategory, hdrCheck, hdrExpDate, hdrItem, hdrMrp, hdrQty As TableCell

        Dim hdrSlNo As New TableCell
        hdrSlNo.Style.Add("width", "4%")
        hdrSlNo.Text = "<b>Sl#</b>"
        HeaderRow.Controls.Add(hdrSlNo)

        hdrItem = New TableCell
        hdrItem.Style.Add("width", "20%")
        hdrItem.Text = "<b>Item</b>"
        HeaderRow.Controls.Add(hdrItem)

        hdrCategory = New TableCell
        hdrCategory.Style.Add("width", "10%")
        hdrCategory.Text = "<b>Category</b>"
        HeaderRow.Controls.Add(hdrCategory)

        hdrBatch = New TableCell
        hdrBatch.Style.Add("width", "8%")
        hdrBatch.Text = "<b>Batch</b>"
        HeaderRow.Controls.Add(hdrBatch)

        Dim hdrSupplier As New TableCell
        hdrSupplier.Style.Add("width", "28%")
        hdrSupplier.Text = "<b>Supplier</b>"
        HeaderRow.Controls.Add(hdrSupplier)

        hdrExpDate = New TableCell
        hdrExpDate.Style.Add("width", "8%")
        hdrExpDate.Text = "<b>Exp Date</b>"
        HeaderRow.Controls.Add(hdrExpDate)

        hdrQty = New TableCell
        hdrQty.Style.Add("width", "10%")
        hdrQty.Style.Add("text-align", "center")
        hdrQty.Text = "<b>Qty</b>"
        HeaderRow.Controls.Add(hdrQty)

        hdrMrp = New TableCell
        hdrMrp.Style.Add("width", "10%")
        hdrMrp.Style.Add("text-align", "center")
        hdrMrp.Text = "<b>MRP</b>"
        HeaderRow.Controls.Add(hdrMrp)

        hdrCheck = New TableCell
        hdrCheck.Style.Add("width", "4%")
        chka = New HtmlInputCheckBox
        ' The check column header cell is added empty; chka is never placed in the table.
        HeaderRow.Controls.Add(hdrCheck)
        HTmlTabl.Controls.Add(HeaderRow)

        Dim dtHeader As DataTable
        Dim dvheader As DataView
        Dim CellI As Integer
        Dim dr As DataRow()
        Dim HtmlRight As TableCell
        Dim HtmlRo As TableRow
        Dim dtItem As DataTable
        Dim res() As String
        Dim batchNo As String
        Dim newDr As DataRow
        Dim itemCode As String
        Dim poItemno As String
        Dim docType As String
        Dim cmedirow As TableRow
        Dim cmte, cmti, cmtb, cmte1, cmtd As TableCell
        Dim cmtHidden As TableCell
        Dim hidsucode, hidItemPrate, hidItemexpdate, hidItemtype, hidItemOrgMrp, hidItemdocdate, hidItemactMrp, hidItemMRPtype As HtmlInputHidden
        Dim hidItemstrip, hidItemslno, hidItempack, hidtaxcode, hidstockable, hidbatchrqd, hidsiccancel, hidbarcode, hidsaleper As HtmlInputHidden
        Dim hidItemfy, hidItemcode, hiditemdesc, hiditcdocno, hidsicslno, hidItemmrp, hiditddocdt, hidbatchno, hidItembqty, hidRefnum, hidItemdocType As HtmlInputHidden

        ' A Nothing or empty table leaves only the header row, which is still added to the
        ' placeholder at the end.
        If Not IsNothing(DtData) Then
            If DtData.Rows.Count > 0 Then

                'Get grouped data by headers
                dvheader = New DataView(DtData)
                ' Distinct reference numbers give one group per return, in the order of the sort
                ' below.
                dtHeader = dvheader.ToTable(True, "INVNREF_NO")

                ' CopyToDataTable is safe from an empty result here, because the source table has
                ' at least one row and so at least one distinct reference.
                dtHeader = dtHeader.Select("", "INVNREF_NO ASC").CopyToDataTable()

                ' btnSave_ServerClick reads this table back from view state to filter by the
                ' selected reference.
                ViewState("HeaderTable") = dtHeader

                ' CellI numbers item rows from 1 across all groups without resetting per group. It
                ' becomes both the visible Sl# and the suffix of every hidden input ID, so IDs
                ' stay unique in the table.
                CellI = 1
                If Not IsNothing(dtHeader) Then
                    chka.Checked = True

                    'iterating by headers
                    For cntH = 0 To dtHeader.Rows.Count - 1 Step 1

                        HtmlRo = New TableRow()
                        HtmlRight = New TableCell()

                        ' One cell spanning all nine columns forms the group banner row.
                        HtmlRight.ColumnSpan = 9
                        HtmlRight.Style.Add("padding", "2px")
                        HtmlRight.Style.Add("font-size", "12px")
                        HtmlRight.Style.Add("text-align", "left")
                        HtmlRight.Style.Add("background-color", "#CBC2C2")
                        ' Group rows are marked shead so they are not counted as item rows on
                        ' save.
                        HtmlRo.Attributes.Add("shead", "1")

                        HtmlRight.Text = "<b>Ret#  </b>" + dtHeader.Rows(cntH).Item("INVNREF_NO").ToString() + " "
                        HtmlRo.Controls.Add(HtmlRight)
                        HTmlTabl.Controls.Add(HtmlRo)

                        'filtering by transaction no and iterating through it
                        dr = DtData.Select("[INVNREF_NO]='" + dtHeader.Rows(cntH).Item("INVNREF_NO").ToString() + "'")
                        ' Select returns an array that may be empty; the loop then adds nothing
                        ' for that group.
                        If Not IsNothing(dr) Then

                            For Each newDr In dr

                                cmedirow = New TableRow
                                itemCode = newDr("CMEDI_ITEMCODE").ToString()
                                ' CBATCH_NO must hold the batch number, a "$", and then at least
                                ' four comma-separated keys. For example, "B1$10,PO,55,3" gives
                                ' batch B1, poItemno 10, docType PO, docNo 55 and itc_cslno 3. A
                                ' value without "$" or with fewer keys fails at the indexing
                                ' below.
                                res = newDr("CBATCH_NO").Split("$")
                                batchNo = res(0)
                                Dim purchaseKeys As String = res(1)
                                Dim keys() As String = purchaseKeys.Split(",")
                                poItemno = keys(0)
                                docType = keys(1)
                                Dim docNo As String = keys(2)
                                Dim itc_cslno As String = keys(3)

                                'item details
                                dtItem = New Cylaza.Mediware.CAS.Domain.PharmacyStoreBLL().GetItemDetails(itemCode, poItemno, docType, docNo, itc_cslno)

                                'SlNo
                                cmte = New TableCell
                                cmte.Style.Add("width", "4%")
                                ' The serial number shown is the running CellI, which matches the
                                ' suffix used for this row's hidden inputs.
                                cmte.Text = CellI.ToString()
                                cmedirow.Controls.Add(cmte)

                                ' The code only tests dtItem for Nothing. It assumes that a
                                ' returned table has at least one row before it reads Rows(0).
                                If Not IsNothing(dtItem) Then

                                    'Item 
                                    cmte1 = New TableCell
                                    cmte1.Style.Add("width", "20%")
                                    cmte1.Text = dtItem.Rows(0).Item("ITC_DESC").ToString().Trim
                                    cmedirow.Controls.Add(cmte1)

                                    'Category
                                    cmte = New TableCell
                                    cmte.Style.Add("width", "10%")
                                    cmte.Text = dtItem.Rows(0).Item("MCC_DESC").ToString().Trim
                                    cmedirow.Controls.Add(cmte)
                                Else

                                    ' Empty placeholder cells keep the column count the same as in
                                    ' the header when item details are missing.
                                    cmtd = New TableCell
                                    cmtd.Style.Add("width", "20%")
                                    cmtd.Text = ""
                                    cmedirow.Controls.Add(cmtd)

                                    cmte = New TableCell
                                    cmte.Style.Add("width", "10%")
                                    cmte.Text = ""
                                    cmedirow.Controls.Add(cmte)

                                End If

                                cmti = New TableCell
                                cmti.Style.Add("width", "8%")
                                cmti.Text = batchNo
                                cmedirow.Controls.Add(cmti)


                                If Not IsNothing(dtItem) Then
                                    'Supplier Name
                                    cmtd = New TableCell
                                    cmtd.Style.Add("width", "28%")
                                    cmtd.Text = dtItem.Rows(0).Item("SUC_NAME").ToString().Trim
                                    cmedirow.Controls.Add(cmtd)
                                Else
                                    'Supplier Name
                                    cmtd = New TableCell
                                    cmtd.Style.Add("width", "28%")
                                    cmtd.Text = ""
                                    cmedirow.Controls.Add(cmtd)
                                End If

                                'expiry date
                                cmtb = New TableCell
                                cmtb.Style.Add("width", "8%")
                                cmtb.Text = _genFn.GetDateString(newDr("EXPIRY_DATE"), "dd/MM/yyyy")
                                cmedirow.Controls.Add(cmtb)

                                cmte1 = New TableCell
                                cmte1.Style.Add("width", "5%")
                                cmte1.Style.Add("text-align", "center")
                                ' The Double result is assigned to Text through implicit
                                ' conversion; QtyDecimal controls the rounding.
                                cmte1.Text = Math.Round(newDr("INVNQTY"), QtyDecimal)

                                cmedirow.Controls.Add(cmte1)


                                If Not IsNothing(dtItem) Then
                                    'Item MRP
                                    cmtd = New TableCell
                                    cmtd.Style.Add("width", "10%")
                                    cmtd.Style.Add("text-align", "left")
                                    ' MRP is rounded to InveDecimal places. For example, 12.3456
                                    ' with InveDecimal 2 shows 12.35, under Math.Round's default
                                    ' banker's rounding.
                                    cmtd.Text = Math.Round(dtItem.Rows(0).Item("ITN_MRP"), InveDecimal)
                                    cmedirow.Controls.Add(cmtd)
                                Else
                                    cmtd = New TableCell
                                    cmtd.Style.Add("width", "10%")
                                    cmtd.Style.Add("text-align", "center")
                                    cmtd.Text = ""
                                    cmedirow.Controls.Add(cmtd)
                                End If


                                ' This last cell holds every hidden input for the row. Each ID is
                                ' a name plus CellI plus "_0", for example "hidqty3_0" for the
                                ' third item row.
                                cmtHidden = New TableCell()
                                cmtHidden.Style.Add("width", "4%")

                                ' These item-detail inputs exist only when dtItem was found.
                                ' btnSave_ServerClick treats a missing hiditem_prate as "No Item
                                ' Found" and stops.
                                If Not IsNothing(dtItem) Then

                                    'Supplier code
                                    hidsucode = New HtmlInputHidden()
                                    ' Values are trimmed so the round trip through the hidden
                                    ' inputs adds no padding.
                                    hidsucode.ID = "hidsucode" + CStr(CellI) + "_" + "0"
                                    hidsucode.Value = dtItem.Rows(0).Item("SU_CODE").ToString().Trim
                                    cmtHidden.Controls.Add(hidsucode)

                                    hidItemPrate = New HtmlInputHidden()
                                    hidItemPrate.ID = "hiditem_prate" + CStr(CellI) + "_" + "0"
                                    ' The purchase rate is stored already rounded to InveDecimal;
                                    ' btnSave_ServerClick multiplies this rounded value by the
                                    ' quantity.
                                    hidItemPrate.Value = Math.Round(dtItem.Rows(0).Item("itn_prate"), InveDecimal)
                                    cmtHidden.Controls.Add(hidItemPrate)

                                    hidItemexpdate = New HtmlInputHidden()
                                    hidItemexpdate.ID = "hiditem_expdate" + CStr(CellI) + "_" + "0"
                                    hidItemexpdate.Value = _genFn.GetDateString(newDr("EXPIRY_DATE"), "dd/MM/yyyy")
                                    cmtHidden.Controls.Add(hidItemexpdate)

                                    hidItemtype = New HtmlInputHidden()
                                    hidItemtype.ID = "hiditem_purtype" + CStr(CellI) + "_" + "0"
                                    hidItemtype.Value = dtItem.Rows(0).Item("ITC_PURTYPE").ToString().Trim
                                    cmtHidden.Controls.Add(hidItemtype)

                                    hidItemOrgMrp = New HtmlInputHidden()
                                    hidItemOrgMrp.ID = "hiditem_orginalmrp" + CStr(CellI) + "_" + "0"
                                    hidItemOrgMrp.Value = dtItem.Rows(0).Item("ITN_ORIGINALMRP").ToString().Trim
                                    cmtHidden.Controls.Add(hidItemOrgMrp)

                                    hidItemdocdate = New HtmlInputHidden()
                                    hidItemdocdate.ID = "hiditem_docdate" + CStr(CellI) + "_" + "0"
                                    ' The document date is first turned into a string and then
                                    ' formatted dd/MM/yyyy. btnSave_ServerClick parses it back
                                    ' with the same pattern.
                                    hidItemdocdate.Value = _genFn.GetDateString(dtItem.Rows(0).Item("itd_docdt").ToString().Trim, "dd/MM/yyyy")
                                    cmtHidden.Controls.Add(hidItemdocdate)

                                    hidItemactMrp = New HtmlInputHidden()
                                    hidItemactMrp.ID = "hiditem_actualmrp" + CStr(CellI) + "_" + "0"
                                    hidItemactMrp.Value = dtItem.Rows(0).Item("ITN_MRP").ToString().Trim
                                    cmtHidden.Controls.Add(hidItemactMrp)

                                    hidItemMRPtype = New HtmlInputHidden()
                                    hidItemMRPtype.ID = "hiditemrptype" + CStr(CellI) + "_" + "0"
                                    hidItemMRPtype.Value = dtItem.Rows(0).Item("ITC_MRPTYPE").ToString().Trim
                                    cmtHidden.Controls.Add(hidItemMRPtype)

                                    hidItemstrip = New HtmlInputHidden()
                                    hidItemstrip.ID = "hiditm_strip" + CStr(CellI) + "_" + "0"
                                    hidItemstrip.Value = dtItem.Rows(0).Item("ITN_STRIP").ToString().Trim
                                    cmtHidden.Controls.Add(hidItemstrip)


                                    hidItemslno = New HtmlInputHidden()
                                    hidItemslno.ID = "hiditc_slno" + CStr(CellI) + "_" + "0"
                                    hidItemslno.Value = dtItem.Rows(0).Item("ITC_SLNO").ToString().Trim
                                    cmtHidden.Controls.Add(hidItemslno)

                                    hidItempack = New HtmlInputHidden()
                                    hidItempack.ID = "hiditm_pack" + CStr(CellI) + "_" + "0"
                                    hidItempack.Value = dtItem.Rows(0).Item("ITN_PACK").ToString().Trim
                                    cmtHidden.Controls.Add(hidItempack)
                                    'Tax Code

                                    hidtaxcode = New HtmlInputHidden()
                                    hidtaxcode.ID = "hidtaxcode" + CStr(CellI) + "_" + "0"
                                    hidtaxcode.Value = dtItem.Rows(0).Item("TX_CODE").ToString().Trim
                                    cmtHidden.Controls.Add(hidtaxcode)

                                    hidstockable = New HtmlInputHidden()
                                    hidstockable.ID = "hidstockable" + CStr(CellI) + "_" + "0"
                                    hidstockable.Value = dtItem.Rows(0).Item("MCC_STOCKABLE").ToString().Trim
                                    cmtHidden.Controls.Add(hidstockable)

                                    hidbatchrqd = New HtmlInputHidden()
                                    hidbatchrqd.ID = "hidbatchrqd" + CStr(CellI) + "_" + "0"
                                    hidbatchrqd.Value = dtItem.Rows(0).Item("MCC_BATCHRQD").ToString().Trim
                                    cmtHidden.Controls.Add(hidbatchrqd)

                                    hidsiccancel = New HtmlInputHidden()
                                    hidsiccancel.ID = "hidsiccancel" + CStr(CellI) + "_" + "0"
                                    hidsiccancel.Value = dtItem.Rows(0).Item("SIC_CANCEL").ToString().Trim
                                    cmtHidden.Controls.Add(hidsiccancel)

                                    hidbarcode = New HtmlInputHidden()
                                    hidbarcode.ID = "hidbarcode" + CStr(CellI) + "_" + "0"
                                    hidbarcode.Value = dtItem.Rows(0).Item("PDN_BARCODE").ToString().Trim
                                    cmtHidden.Controls.Add(hidbarcode)

                                    hidsaleper = New HtmlInputHidden()
                                    hidsaleper.ID = "hidsaleper" + CStr(CellI) + "_" + "0"
                                    hidsaleper.Value = dtItem.Rows(0).Item("TXN_SALPER").ToString().Trim
                                    cmtHidden.Controls.Add(hidsaleper)
                                End If

                                ' Financial Year
                                hidItemfy = New HtmlInputHidden()
                                ' From here on, inputs are added for every row whether or not
                                ' dtItem was found. They come from the return row itself or from
                                ' the parsed CBATCH_NO keys.
                                hidItemfy.ID = "hidfinyear" + CStr(CellI) + "_" + "0"
                                hidItemfy.Value = newDr("INVCFIN_YEAR").ToString()
                                cmtHidden.Controls.Add(hidItemfy)

                                'itemCode
                                hidItemcode = New HtmlInputHidden()
                                hidItemcode.ID = "hiditcode" + CStr(CellI) + "_" + "0"
                                hidItemcode.Value = itemCode
                                cmtHidden.Controls.Add(hidItemcode)

                                'itemdescription
                                hiditemdesc = New HtmlInputHidden()
                                hiditemdesc.ID = "hiditemname" + CStr(CellI) + "_" + "0"
                                ' Falls back to "" when no item details exist, so the input always
                                ' has a value.
                                hiditemdesc.Value = If(IsNothing(dtItem), "", dtItem.Rows(0).Item("ITC_DESC").ToString().Trim)
                                cmtHidden.Controls.Add(hiditemdesc)

                                'docno
                                hiditcdocno = New HtmlInputHidden()
                                hiditcdocno.ID = "hiditcdocno" + CStr(CellI) + "_" + "0"
                                hiditcdocno.Value = docNo
                                cmtHidden.Controls.Add(hiditcdocno)

                                hidsicslno = New HtmlInputHidden()
                                hidsicslno.ID = "hidsicslno" + CStr(CellI) + "_" + "0"
                                hidsicslno.Value = poItemno
                                cmtHidden.Controls.Add(hidsicslno)

                                hidItemmrp = New HtmlInputHidden()
                                hidItemmrp.ID = "hiditemmrp" + CStr(CellI) + "_" + "0"
                                ' Holds the same rounded MRP shown in the visible MRP cell, or ""
                                ' when there are no item details.
                                hidItemmrp.Value = If(IsNothing(dtItem), "", Math.Round(dtItem.Rows(0).Item("ITN_MRP"), InveDecimal))
                                cmtHidden.Controls.Add(hidItemmrp)

                                hiditddocdt = New HtmlInputHidden()
                                hiditddocdt.ID = "hiditddocdt" + CStr(CellI) + "_" + "0"
                                ' Despite its ID, this input carries itc_cslno, the fourth key
                                ' parsed from CBATCH_NO.
                                hiditddocdt.Value = itc_cslno
                                cmtHidden.Controls.Add(hiditddocdt)

                                hidbatchno = New HtmlInputHidden()
                                hidbatchno.ID = "hidbatchno" + CStr(CellI) + "_" + "0"
                                hidbatchno.Value = batchNo
                                cmtHidden.Controls.Add(hidbatchno)

                                hidItembqty = New HtmlInputHidden()
                                hidItembqty.ID = "hidqty" + CStr(CellI) + "_" + "0"
                                ' The quantity is rounded the same way as the visible cell.
                                ' btnSave_ServerClick reads it with CDec and uses it in the
                                ' amount.
                                hidItembqty.Value = Math.Round(newDr("INVNQTY"), QtyDecimal)
                                cmtHidden.Controls.Add(hidItembqty)

                                hidRefnum = New HtmlInputHidden()
                                hidRefnum.ID = "hidrefnum" + CStr(CellI) + "_" + "0"
                                hidRefnum.Value = newDr("INVNREF_NO").ToString()
                                cmtHidden.Controls.Add(hidRefnum)

                                hidItemdocType = New HtmlInputHidden()
                                hidItemdocType.ID = "hiditcdoctype" + CStr(CellI) + "_" + "0"
                                hidItemdocType.Value = docType
                                cmtHidden.Controls.Add(hidItemdocType)

                                cmedirow.Controls.Add(cmtHidden)
                                HTmlTabl.Controls.Add(cmedirow)

                                ' Incremented only for item rows, so the next row's suffix follows
                                ' on without gaps.
                                CellI = CellI + 1
                            Next

                        End If
                    Next
                    ' Stored as one more than the number of item rows drawn; for example, three
                    ' item rows store 4.
                    ViewState("TotalCount") = CellI

                End If
            Else
                chka.Checked = False
            End If
        End If

        ' Added even when there are no rows, so tblMasterItems always exists after this method
        ' runs.
        plhreturns.Controls.Add(HTmlTabl)
    End Sub


    ''' <summary>
    ''' Builds one master record for each checked repeater row, and for each one collects the item
    ''' lines of the details table whose reference matches. Everything is saved in a single
    ''' SaveCanteenReturn call. Any early exit saves nothing at all.
    ''' </summary>
    Protected Sub btnSave_ServerClick(sender As Object, e As EventArgs) Handles btnSave.ServerClick

        Dim tprice As Double = 0
        Dim finyear As String = ""
        Dim refnum As String = ""
        Dim totvalue1 As String = ""

        Dim Data As Boolean

        ' outletcode was loaded in Page_Load earlier in this request; without it the save stops
        ' with an info message.
        If outletcode = "" Then
            _genFn.RunScript(Me, "ShowError('info','Canteen Issue/Return Outlet not set');", True)
            Exit Sub
        End If
        ' This list is filled with one record per checked row and passed whole to
        ' SaveCanteenReturn.
        Dim retMst As New List(Of Cylaza.Mediware.CAS.Core.StoreReturnMedMasterDTO)

        ' The outlet stock value is fetched once and copied into every master and detail record.
        Dim Ocstock As String = New Cylaza.Mediware.CAS.Domain.PharmacyStoreBLL().GetOutletstock(outletcode)
        For i As Int32 = 0 To rptReturns.Items.Count - 1 Step 1
            Dim checkbox1 As HtmlInputCheckBox = CType((rptReturns.Items(i).FindControl("chkItems")), HtmlInputCheckBox)
            If Not IsNothing(checkbox1) Then
                ' Only checked rows are saved. Their hidden values come from the repeater item
                ' itself, not from the page-level hidden fields.
                If checkbox1.Checked Then
                    Dim retDet As New Cylaza.Mediware.CAS.Core.StoreReturnMedMasterDTO
                    Dim cnt As Integer = 0
                    ' finyear and the total are stored wrapped in single quotes. refnum gets a
                    ' leading space instead, because it is spliced unquoted into a numeric filter
                    ' below.
                    finyear = "'" + (CType((rptReturns.Items(i).FindControl("hidSlno")), HtmlInputHidden)).Value + "'"
                    ' refnum also feeds Val for row matching; Val(" 12") gives 12.
                    refnum = " " + (CType((rptReturns.Items(i).FindControl("hidrefno")), HtmlInputHidden)).Value + ""
                    totvalue1 = "'" + (CType((rptReturns.Items(i).FindControl("hidADecimalval")), HtmlInputHidden)).Value + "'"

                    With retDet
                        .refnum = refnum
                        .finyear = finyear
                        .Totamount = totvalue1
                        .OuCode = outletcode
                        .RetBy = "CMS"
                        .UserCode = Session("UserCode")
                        .RecBy = Session("UserCode")
                        .SmcFinYr = New SettingsBLL().GetFinancialYear(Date.Now.Date)

                        ' A return number is requested separately for each checked row.
                        ' Session("StoreCounter") must be set, or ToString throws.
                        .SmNo = New PharmacyStoreBLL().GetStoreRetNumber(Session("StoreCounter").ToString())
                        .SmcType = "S"
                        .StCode = CStr(Session("StoreCounter"))
                        .MultiHospitalCode = Session("HoCode")
                        .SmcMark = "Y"
                        .ouc_stock = Ocstock
                        ' Every master record points at the same retMst list object, not at a copy
                        ' of it.
                        .StoremstDetMed = retMst
                        ' This finds the table that Page_Load rebuilt for the current selection;
                        ' the hidden inputs read below come from it.
                        Dim tblData As Table = CType(plhreturns.FindControl("tblMasterItems"), Table)

                        Dim retDets As New List(Of Cylaza.Mediware.CAS.Core.StoreReturnDetMEDDTO)
                        ' HeaderTable must already be in view state from an earlier DrawDetails
                        ' call on this page.
                        Dim DtData As DataTable = ViewState("HeaderTable")
                        ' Filters the stored references with an unquoted numeric comparison.
                        ' CopyToDataTable throws if no reference matches, for example when the
                        ' checked row was not part of the drawn selection.
                        Dim results As DataTable = DtData.Select("INVNREF_NO = " + refnum + " ").CopyToDataTable()
                        Dim totvalue As Double = 0
                        ' Walks every table row. cnt is advanced only for rows without shead, so
                        ' it follows the same sequence as CellI in DrawDetails and rebuilds each
                        ' row's input IDs.
                        For s As Integer = 0 To tblData.Rows.Count - 1
                            ' The header and group rows carry shead and are skipped. Item rows
                            ' have no such attribute, so Attributes returns Nothing for them.
                            If IsNothing(tblData.Rows(s).Attributes("shead")) Then

                                cnt = cnt + 1

                                Dim ititcode As String = CType(tblData.FindControl("hiditcode" + CType(cnt, String) + "_" + "0"), HtmlInputHidden).Value
                                ' Val turns the stored reference into a number for comparison;
                                ' text that is not numeric gives 0.
                                Dim rowRefNo As Integer = Val(CType(tblData.FindControl("hidrefnum" + CType(cnt, String) + "_" + "0"), HtmlInputHidden).Value)
                                If IsNothing(ititcode) = False Then
                                    ' Lines belonging to other checked references are skipped here
                                    ' and picked up when their own repeater row is processed.
                                    If rowRefNo = Val(refnum) Then
                                        ' The prate input exists only for rows whose item details
                                        ' were found. A single such row aborts the whole save,
                                        ' including records already built for other checked rows.
                                        If IsNothing(tblData.FindControl("hiditem_prate" + CStr(cnt) + "_" + "0")) Then
                                            _genFn.RunScript(Me, "ShowError('Warning','No Item Found');", False)
                                            Exit Sub
                                        End If

                                        Dim retMstDet As New StoreReturnDetMEDDTO

                                        With retMstDet
                                            .ItCode = CType(tblData.FindControl("hiditcode" + CStr(cnt) + "_" + "0"), HtmlInputHidden).Value
                                            .Batchno = CType(tblData.FindControl("hidbatchno" + CStr(cnt) + "_" + "0"), HtmlInputHidden).Value
                                            .DocNo = CType(tblData.FindControl("hiditcdocno" + CStr(cnt) + "_" + "0"), HtmlInputHidden).Value

                                            ' ConvertToDate writes the parsed dd/MM/yyyy value
                                            ' into the DocDate property passed to it.
                                            _genFn.ConvertToDate(CType(tblData.FindControl("hiditem_docdate" + CStr(cnt) + "_" + "0"), HtmlInputHidden).Value, .DocDate, "dd/MM/yyyy")

                                            .DocType = CType(tblData.FindControl("hiditcdoctype" + CStr(cnt) + "_" + "0"), HtmlInputHidden).Value
                                            .PRate = Val(CType(tblData.FindControl("hiditem_prate" + CStr(cnt) + "_" + "0"), HtmlInputHidden).Value)

                                            .Qty = CDec(CType(tblData.FindControl("hidqty" + CStr(cnt) + "_" + "0"), HtmlInputHidden).Value)

                                            ' The line price is the rounded purchase rate times
                                            ' the rounded quantity. For example, 12.5 times 3
                                            ' gives 37.5.
                                            tprice = CDbl(CType(tblData.FindControl("hiditem_prate" + CStr(cnt) + "_" + "0"), HtmlInputHidden).Value) * CDbl(CType(tblData.FindControl("hidqty" + CStr(cnt) + "_" + "0"), HtmlInputHidden).Value)

                                            ' Formats to ADecimal places with digit grouping and
                                            ' parses the text back. For example, 37.5 with
                                            ' ADecimal 2 gives "37.50" and then 37.5.
                                            .Amount = CDec(FormatNumber(tprice, ADecimal, TriState.UseDefault, TriState.UseDefault, TriState.True))

                                            .PurType = CType(tblData.FindControl("hiditem_purtype" + CStr(cnt) + "_" + "0"), HtmlInputHidden).Value
                                            .Mrp = Val(CType(tblData.FindControl("hiditemmrp" + CStr(cnt) + "_" + "0"), HtmlInputHidden).Value)
                                            .ActualMrp = Val(CType(tblData.FindControl("hiditem_actualmrp" + CStr(cnt) + "_" + "0"), HtmlInputHidden).Value)
                                            .OriginalMrp = Val(CType(tblData.FindControl("hiditem_orginalmrp" + CStr(cnt) + "_" + "0"), HtmlInputHidden).Value)
                                            .MrpType = CType(tblData.FindControl("hiditemrptype" + CStr(cnt) + "_" + "0"), HtmlInputHidden).Value

                                            .StripQty = Val(CType(tblData.FindControl("hiditm_strip" + CStr(cnt) + "_" + "0"), HtmlInputHidden).Value)
                                            .PackQty = Val(CType(tblData.FindControl("hiditm_pack" + CStr(cnt) + "_" + "0"), HtmlInputHidden).Value)
                                            .ItcSlno = CType(tblData.FindControl("hiditc_slno" + CStr(cnt) + "_" + "0"), HtmlInputHidden).Value

                                            .SuCode = CType(tblData.FindControl("hidsucode" + CStr(cnt) + "_" + "0"), HtmlInputHidden).Value

                                            .Stockable = CType(tblData.FindControl("hidstockable" + CStr(cnt) + "_" + "0"), HtmlInputHidden).Value

                                            .BatchRqd = CType(tblData.FindControl("hidbatchrqd" + CStr(cnt) + "_" + "0"), HtmlInputHidden).Value

                                            .Smccancel = CType(tblData.FindControl("hidsiccancel" + CStr(cnt) + "_" + "0"), HtmlInputHidden).Value


                                            .TaxCode = CType(tblData.FindControl("hidtaxcode" + CStr(cnt) + "_" + "0"), HtmlInputHidden).Value


                                            .TaxSalPer = CType(tblData.FindControl("hidsaleper" + CStr(cnt) + "_" + "0"), HtmlInputHidden).Value

                                            .Barcode = CType(tblData.FindControl("hidbarcode" + CStr(cnt) + "_" + "0"), HtmlInputHidden).Value
                                            .refnumber = CType(tblData.FindControl("hidrefnum" + CStr(cnt) + "_" + "0"), HtmlInputHidden).Value

                                            .OuCode = outletcode
                                            .OucStock = Ocstock
                                            .SicSlno = CType(tblData.FindControl("hidsicslno" + CStr(cnt) + "_" + "0"), HtmlInputHidden).Value
                                            _genFn.ConvertToDate(CType(tblData.FindControl("hiditem_expdate" + CStr(cnt) + "_" + "0"), HtmlInputHidden).Value, .ExpDate, "dd/MM/yyyy")

                                            .MultiHospitalCode = Session("HoCode")
                                            ' totvalue adds up the unformatted line prices, and
                                            ' Amounttot is overwritten after each line. After the
                                            ' loop it holds the rounded total for this reference;
                                            ' for example, 37.5 plus 10.25 gives 47.75.
                                            totvalue = totvalue + tprice
                                            retDet.Amounttot = CDec(FormatNumber(totvalue, ADecimal, TriState.UseDefault, TriState.UseDefault, TriState.True))
                                            retDets.Add(retMstDet)


                                        End With

                                    End If
                                End If

                            End If
                        Next
                        ' The master is added before its lines are checked. If none are found, the
                        ' handler exits below and nothing is saved.
                        retMst.Add(retDet)
                        ' Counts collected lines whose Removed flag is False; zero means no line
                        ' matched the checked reference.
                        Dim sunum As Integer = retDets.FindAll(Function(Item) Item.Removed = False).Count
                        If sunum = 0 Then
                            _genFn.RunScript(Me, "ShowError('Warning','No Item Found');", False)
                            _genFn.RunScript(Me, "$('#SummaryDiv').css('height', $(window).height() - $('#IndentDataDiv').height()-$('#DivitemInformation').height());", True)
                            Exit Sub
                        End If
                        ' Assigned after the master was added to retMst; the list holds the same
                        ' object, so the save sees these lines.
                        .StoreRetDetMed = retDets
                    End With
                End If
            End If
        Next
        ' Sends all master records to SaveCanteenReturn in one call with type "S"; its Boolean
        ' result decides which message is shown.
        Data = New Cylaza.Mediware.CAS.Domain.PharmacyStoreBLL().SaveCanteenReturn(retMst, "S")
        If Data = True Then
            _genFn.RunScript(Me, "ShowError('info','Data Saved Successfully !');", True)
            ' After a successful save, the pending list is reloaded and the details table is
            ' redrawn empty.
            FillRepeaterAndDetails()
            LoadDetails("", "")
        Else
            _genFn.RunScript(Me, "ShowError('Error','Error On Save');", True)
        End If
    End Sub



    ''' <summary>
    ''' A change of the counter control reloads the pending returns list.
    ''' </summary>
    Protected Sub btnCounterChange_ServerChange(sender As Object, e As EventArgs) Handles btnCounterChange.ServerChange
        FillRepeaterAndDetails()
    End Sub

End Class

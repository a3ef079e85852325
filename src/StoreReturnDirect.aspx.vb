Option Explicit On

Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Cylaza.Mediware.CAS.Core
Imports Cylaza.Mediware.CAS.Domain
Imports System.Web.UI.HtmlControls
Imports System.Reflection
Imports System.Web.Services

''' <summary>
''' Lets a store record a direct return of items that were issued to an outlet, and shows a saved
''' return read-only when the request carries a SlNo value. Page_Load reads decimal settings and
''' store parameters for the session's store on every request. On first load it then either fills
''' the header defaults for a new return or calls LoadRepeater to display a saved one in
''' RptStoreReturnn. While a new return is being built, the rows of RptStoreReturn live only in
''' hidden inputs of each repeater item: RptStoreReturn_ItemCommand reads them back into a
''' DataTable, applies the footer entry, an edit or a delete, and rebinds. btSave_ServerClick turns
''' the same hidden inputs into DTOs for SaveStoreReturn. The shared web methods return HTML
''' fragments for the client: a period chooser and a clickable list of issued batches.
''' </summary>
Public Class PharmacyStore_StoreReturnDirect
    Inherits System.Web.UI.Page

    Protected WithEvents ScriptManager1 As System.Web.UI.ScriptManager
    Protected WithEvents divLoadMessage As System.Web.UI.UpdateProgress
    Protected WithEvents hdnDecimalQty As HtmlInputHidden
    Protected WithEvents hdnStoreCode As HtmlInputHidden
    Protected WithEvents txtReturnNo As HtmlInputText
    Protected WithEvents txtReturnDate As HtmlInputText
    Protected WithEvents txtClinic As HtmlInputText
    ''' <summary>
    ''' Code of the selected clinic. Page_Load defaults it to the session's HoCode, and when
    ''' hidMultiStatus is not "Y" it forces it back to HoCode on every request. btSave_ServerClick
    ''' sends it as the master's MultiHospitalCode and compares it with HoCode to set SmcMark.
    ''' </summary>
    Protected WithEvents hidClinic As HtmlInputHidden
    ''' <summary>
    ''' Holds the GetMultiHostpitalCheck result for the session's hospital and is refreshed on every
    ''' load. "Y" keeps the clinic cell visible and makes ValidatePage require a clinic name.
    ''' </summary>
    Protected WithEvents hidMultiStatus As HtmlInputHidden
    Protected WithEvents tdClinic As HtmlTableCell
    Protected WithEvents txtOutlet As HtmlInputText
    ''' <summary>
    ''' Outlet code chosen on the client or loaded by LoadRepeater. ValidatePage checks this code
    ''' rather than the txtOutlet text, and it becomes OuCode on the master and on every detail DTO.
    ''' </summary>
    Protected WithEvents hidOutlet As HtmlInputHidden
    Protected WithEvents hidStockable As HtmlInputHidden
    Protected WithEvents hdnInveDecimal As HtmlInputHidden
    Protected WithEvents hdnQtyDecimal As HtmlInputHidden
    Protected WithEvents divStockable As HtmlGenericControl
    Protected WithEvents txtReturnedBy As HtmlInputText
    Protected WithEvents txtReceivedBy As HtmlInputText
    Protected WithEvents IndentDataDiv As HtmlGenericControl
    Protected WithEvents DivFunctionKeys As HtmlGenericControl
    Protected WithEvents txtAmount As HtmlInputText
    ''' <summary>
    ''' Edit flag. EditRow sets it to "E". The next AddRow that finds the footer's hidfootitemslno
    ''' among the rows clears it and overwrites that row instead of adding a new one.
    ''' </summary>
    Protected WithEvents hdnMode As HtmlInputHidden
    ''' <summary>
    ''' Serial number of the saved return being displayed. LoadRepeater takes it from the SlNo query
    ''' value and passes it to both the detail and the master lookups.
    ''' </summary>
    Protected WithEvents hdnSmcSlNo As HtmlInputHidden
    Protected WithEvents hdnslno As HtmlInputHidden
    ''' <summary>
    ''' RptStoreReturn is the editable grid whose footer is the entry row. RptStoreReturnn only
    ''' shows a saved return's rows in view mode.
    ''' </summary>
    Protected WithEvents RptStoreReturn As Repeater
    Protected WithEvents RptStoreReturnn As Repeater
    Protected WithEvents div_medIssueList As HtmlGenericControl
    Protected WithEvents SummaryDiv As HtmlGenericControl
    Protected WithEvents hdnChanged As HtmlInputHidden
    Protected WithEvents hdnNetAmount As HtmlInputHidden
    Protected WithEvents div1 As HtmlGenericControl
    Protected WithEvents txtRemarks As HtmlTextArea
    Protected WithEvents btSave As HtmlButton
    Protected WithEvents BtnClose As Button
    Protected WithEvents btnPrint As HtmlInputButton
    Protected WithEvents divFooterTools As HtmlGenericControl
    Protected WithEvents divDisplay As HtmlGenericControl
    Protected WithEvents UpdatePanel1 As System.Web.UI.UpdatePanel
    Protected WithEvents ItemWiseSearch As HtmlGenericControl
    Protected WithEvents hdnTotalval As HtmlInputHidden
    Protected WithEvents hidQtyDecimal As HtmlInputHidden
    Protected WithEvents hidADecimal As HtmlInputHidden
    Protected WithEvents hidInveDecimal As HtmlInputHidden
    Protected WithEvents hidnItmCode As HtmlInputHidden
    Protected WithEvents hidnBatchNo As HtmlInputHidden
    ''' <summary>
    ''' Server code here only reads this value, as OucType on the master and OucStock on each
    ''' detail. It must therefore arrive filled in the posted form before saving.
    ''' </summary>
    Protected WithEvents hdnStockable As HtmlInputHidden
    Protected WithEvents hdnAmountType As HtmlInputHidden
    Protected WithEvents form1 As HtmlForm

    ''' <summary>
    ''' Helper used across the page for session checks, client script registration, date formatting
    ''' and logging to file.
    ''' </summary>
    Dim _GenFun As New GenFunction
    ''' <summary>
    ''' Decimal settings assigned in Page_Load on every request, so they are set before any postback
    ''' event handler runs. ADecimal is the digit count used whenever this page formats an amount.
    ''' </summary>
    Public InveDecimal As Integer
    Public ADecimal As Integer
    Public QtyDecimal As Integer
    ''' <summary>
    ''' Business-layer instance shared by the instance handlers for settings, numbering, lookups and
    ''' saving. The shared web methods create their own instances because they run without a page
    ''' object.
    ''' </summary>
    Public _PSBLL As New PharmacyStoreBLL

    ''' <summary>
    ''' Runs on every request, first load and postbacks alike, before the repeater and button events
    ''' fire. The decimal and store values it sets are what those handlers format and save with.
    ''' Only on first load does it set the default date, bind the empty repeater, and choose between
    ''' view mode through LoadRepeater and the clinic defaults.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim _Criteria As New Criteria
        Dim MultiHospitalbll As New MultiHospitalBLL
        Dim dtGrn As DataTable
        ' Session values are read right after this, so the session check has to come first.
        _GenFun.CheckSession()
        ' Only the first row of the hospital inventory settings is used. HON_DECIMAL becomes
        ' ADecimal for amount formatting, and HON_INVENTORYDECIMAL is exposed through
        ' hidInveDecimal.
        Dim dt As DataTable = _PSBLL.GetInventorySettingsForHospital()
        hidInveDecimal.Value = dt.Rows(0)("HON_INVENTORYDECIMAL")
        InveDecimal = dt.Rows(0)("HON_INVENTORYDECIMAL")
        hidADecimal.Value = dt.Rows(0)("HON_DECIMAL")
        ADecimal = dt.Rows(0)("HON_DECIMAL")
        ' Store parameters are keyed by the StoreCounter session value. PSN_GRNQTYDECIMAL is
        ' copied into hidQtyDecimal and QtyDecimal.
        dtGrn = _PSBLL.GetStoreParams(Session("StoreCounter"))
        hidQtyDecimal.Value = dtGrn.Rows(0)("PSN_GRNQTYDECIMAL")

        ' A fixed "M" for the page markup; nothing on the server reads hdnAmountType back.
        hdnAmountType.Value = "M"
        QtyDecimal = _PSBLL.GetStoreParams(Session("StoreCounter")).Rows(0)("PSN_GRNQTYDECIMAL")

        hdnStoreCode.Value = Session("StoreCounter")
        If Not IsPostBack Then
            ' The return date defaults to today as dd/MM/yyyy. The print button starts hidden, and
            ' LoadRepeater shows it again when a saved return is displayed.
            txtReturnDate.Value = _GenFun.GetDateString(Date.Now.Date, "dd/MM/yyyy")
            _GenFun.RunScript(Me, "$('#btnPrint').hide();", True)
        End If
        ' Registered on every response, postbacks included, so the client rounding runs again
        ' after each rebind of the grid.
        _GenFun.RunScript(Me, "DecimalPlaceRounding();", True)
        'Amount Decimal Setting
        txtReturnNo.Value = _PSBLL.GetStoreRetNumber(Session("StoreCounter").ToString)
        If Not IsPostBack Then


            ' Binding an empty table on first load makes the repeater render its footer, which
            ' holds the entry fields AddRow reads, before any row exists.
            RptStoreReturn.DataSource = New DataTable
            RptStoreReturn.DataBind()
            ' A SlNo query value switches to view mode. A SlNo that is present but blank skips
            ' both view mode and the clinic defaults below, leaving an empty entry grid.
            If Not IsNothing(Request("SlNo")) Then

                If Request("SlNo").Trim.Length > 0 Then
                    LoadRepeater(Request("SlNo").Trim)
                End If
            Else

                ' The clinic name comes from the HoName session value in upper case. When HoName
                ' is missing, it comes from the MultiHospital record whose MH_Code equals HoCode,
                ' and nothing is shown if that lookup returns no row. In both cases hidClinic gets
                ' HoCode.
                If Not IsNothing(Session("HoName")) Then
                    txtClinic.Value = StrConv(CStr(Session("HoName")), VbStrConv.Uppercase).Trim
                Else
                    _Criteria.Clear()
                    _Criteria.Add("MH_Code", "=", Session("HoCode").ToString, "")
                    Dim HospitalCodeDT As DataTable = MultiHospitalbll.RetrieveAsDt(_Criteria)
                    If Not IsNothing(HospitalCodeDT) Then
                        If HospitalCodeDT.Rows.Count > 0 Then
                            txtClinic.Value = CStr(HospitalCodeDT.Rows(0)("MultiHospitalName"))
                        End If
                    End If
                End If
                hidClinic.Value = CStr(Session("HoCode"))
            End If

            ' hdnDecimalQty also carries PSN_GRNQTYDECIMAL, and it is set only on first load.
            Dim dtStock As DataTable = _PSBLL.GetStoreParams(Session("StoreCounter"))
            If Not IsNothing(dtStock) And dtStock.Rows.Count > 0 Then
                hdnDecimalQty.Value = dtStock.Rows(0)("PSN_GRNQTYDECIMAL")
            End If
        End If

        ' Runs after LoadRepeater on first load and again on every postback. Any value other than
        ' "Y" pins hidClinic to the session's HoCode and hides the clinic cell. Because this
        ' happens before btSave_ServerClick, a single-hospital setup saves against its own
        ' hospital code.
        hidMultiStatus.Value = _PSBLL.GetMultiHostpitalCheck(Session("HoCode").ToString)


        If hidMultiStatus.Value = "Y" Then

        Else
            hidClinic.Value = Session("HoCode").ToString
            tdClinic.Attributes.Add("style", "display:none !important")
        End If
    End Sub


    ''' <summary>
    ''' Switches the page into a read-only view of a saved return. The editable repeater and save
    ''' button are hidden, RptStoreReturnn shows the rows from GetStoreReturnDetailsForCancel, and
    ''' the header is filled from GetStoreReturnMaster. The header is loaded only when detail rows
    ''' exist. Any exception is logged and swallowed, so the page renders with whatever had been set
    ''' before it.
    ''' </summary>
    Private Sub LoadRepeater(ByVal SmcSlno As String)
        hdnSmcSlNo.Value = SmcSlno

        RptStoreReturn.Visible = False
        btSave.Visible = False
        _GenFun.RunScript(Me, "$('#btnPrint').show();", True)

        RptStoreReturnn.Visible = True
        Try
            ' Both lookups use the session's store and the serial number kept in hdnSmcSlNo.
            Dim dt As DataTable = _PSBLL.GetStoreReturnDetailsForCancel(Session("StoreCounter"), hdnSmcSlNo.Value)

            If dt.Rows.Count > 0 And Not IsNothing(dt) Then
                RptStoreReturnn.DataSource = dt
                RptStoreReturnn.DataBind()
                Dim dtMaster As DataTable = _PSBLL.GetStoreReturnMaster(Session("StoreCounter"), hdnSmcSlNo.Value)
                If dtMaster.Rows.Count > 0 Then
                    txtReturnNo.Value = dtMaster.Rows(0)("SM_NO")
                    txtReturnDate.Value = _GenFun.GetDateString(CDate(dtMaster.Rows(0)("SMD_DATE")), "dd/MM/yyyy")
                    txtOutlet.Value = dtMaster.Rows(0)("OUC_DESC")
                    ' DBNull names become empty strings, and a DBNull amount becomes 0 before
                    ' formatting.
                    txtReturnedBy.Value = IIf(IsDBNull(dtMaster.Rows(0)("SMC_RETURBY")) = True, "", dtMaster.Rows(0)("SMC_RETURBY"))
                    txtReceivedBy.Value = IIf(IsDBNull(dtMaster.Rows(0)("SMC_RECVDBY")) = True, "", dtMaster.Rows(0)("SMC_RECVDBY"))
                    Dim AMOUNT As String = IIf(IsDBNull(dtMaster.Rows(0)("SMN_AMOUNT")) = True, 0, dtMaster.Rows(0)("SMN_AMOUNT"))
                    txtRemarks.Value = dtMaster.Rows(0)("SMC_ENTREMARKS").ToString()
                    ' FormatNumber rounds to ADecimal digits with digit grouping. For example,
                    ' 1234.5 with ADecimal 2 gives 1,234.50 under a culture that groups with
                    ' commas.
                    txtAmount.Value = FormatNumber(CDbl(AMOUNT), ADecimal, , , True)
                    hidOutlet.Value = dtMaster.Rows(0)("OU_CODE")
                    txtClinic.Value = dtMaster.Rows(0)("MHC_DESC")
                    hidClinic.Value = dtMaster.Rows(0)("SMC_MHCODE")
                    ' OUC_STOCK "Y" forces divStockable and div1 to display as block. Any other
                    ' value clears the inline display so the stylesheet decides, and DBNull leaves
                    ' both untouched. Each branch then sizes SummaryDiv to the window height minus
                    ' the heights of IndentDataDiv and DivitemInformation.
                    If IsDBNull(dtMaster.Rows(0)("OUC_STOCK")) = False Then
                        If dtMaster.Rows(0)("OUC_STOCK") = "Y" Then
                            _GenFun.RunScript(Me.Page, "document.getElementById('divStockable').style.display='block';document.getElementById('div1').style.display='block';", True)
                            _GenFun.RunScript(Me.Page, "$('#SummaryDiv').css('height', $(window).height() - $('#IndentDataDiv').height()-$('#DivitemInformation').height());", True)
                        Else
                            _GenFun.RunScript(Me.Page, "document.getElementById('divStockable').style.display='';document.getElementById('div1').style.display='';", True)
                            _GenFun.RunScript(Me.Page, "$('#SummaryDiv').css('height', $(window).height() - $('#IndentDataDiv').height()-$('#DivitemInformation').height());", True)
                        End If
                    End If

                    ' The header inputs are disabled and the function keys hidden, so the
                    ' displayed return cannot be edited from this view.
                    txtReturnNo.Disabled = True
                    txtReturnDate.Disabled = True
                    txtOutlet.Disabled = True
                    txtReturnedBy.Disabled = True
                    txtReceivedBy.Disabled = True
                    txtClinic.Disabled = True
                    DivFunctionKeys.Visible = False
                    If hidMultiStatus.Value = "N" Then
                        tdClinic.Attributes.Add("style", "display:none !important")
                        _GenFun.RunScript(Me.Page, "$('#SummaryDiv').css('height', $(window).height() - $('#IndentDataDiv').height()-$('#DivitemInformation').height());", True)
                    End If
                    _GenFun.RunScript(Me.Page, "DecimalPlaceRounding();", True)

                End If
            Else
                ' With no detail rows only a warning is shown. The master header is not loaded, so
                ' the fields keep the values Page_Load gave them.
                _GenFun.RunScript(Me.Page, "ShowError('Warning','No Item Found');", False)
                _GenFun.RunScript(Me.Page, "$('#SummaryDiv').css('height', $(window).height() - $('#IndentDataDiv').height()-$('#DivitemInformation').height());", True)
            End If
        Catch ex As Exception
            ' The error is only written to the log file; no message reaches the user from this
            ' path.
            _GenFun.AddToLogFile("Method : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")

        End Try

    End Sub

    ''' <summary>
    ''' Handles the repeater's commands. The repeater keeps no bound data between postbacks, so
    ''' AddRow and DeleteRow rebuild a DataTable from each item's hidden inputs, change it and
    ''' rebind it. EditRow copies one row into the footer, and ClearTxt empties the footer. The
    ''' footer is always reached as the repeater's last child control. Any exception, such as CDbl
    ''' failing on non-numeric quantity text, is logged and reported as a processing error.
    ''' </summary>
    Protected Sub RptStoreReturn_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.RepeaterCommandEventArgs) Handles RptStoreReturn.ItemCommand
        Try

            ' Every column is added without a type, so each holds strings. The totals below rely
            ' on late-bound conversion of those strings to numbers.
            Dim dt As New DataTable
            dt.Columns.Add("MC_CODE")
            dt.Columns.Add("MCC_ALIAS")
            dt.Columns.Add("IT_CODE")
            dt.Columns.Add("ITC_DESC")
            dt.Columns.Add("SI_NO")
            dt.Columns.Add("SI_DATE")
            dt.Columns.Add("ITC_BATCH")
            dt.Columns.Add("IT_BATCH")
            dt.Columns.Add("ITD_EXPDT")
            dt.Columns.Add("ITN_QTY")
            dt.Columns.Add("ITN_RATE")
            dt.Columns.Add("ITN_TOTAMNT")
            dt.Columns.Add("SU_CODE")
            dt.Columns.Add("ITNBATCH_QTY")
            dt.Columns.Add("ITC_DOCTYPE")
            dt.Columns.Add("ITC_DOCNO")
            dt.Columns.Add("ITD_DOCDATE")
            dt.Columns.Add("ITC_SLNO")
            dt.Columns.Add("ITN_PRATE")
            dt.Columns.Add("ITN_PURTYPE")
            dt.Columns.Add("ITN_MRPTYPE")
            dt.Columns.Add("ITN_MRPRATE")
            dt.Columns.Add("ITN_STRIP")
            dt.Columns.Add("ITN_PACK")
            dt.Columns.Add("MCC_BATCHRQD")
            dt.Columns.Add("MCC_STOCKABLE")
            dt.Columns.Add("PDN_BARCODE")
            dt.Columns.Add("TX_CODE")
            dt.Columns.Add("ITN_QOH")
            dt.Columns.Add("SAVED")
            dt.Columns.Add("REMOVED")
            dt.Columns.Add("TXN_SALPER")
            dt.Columns.Add("ItemSlno")

            Select Case e.CommandName
                Case "AddRow"
                    '================================Validation========================================
                    Dim Ctrl = RptStoreReturn.Controls(RptStoreReturn.Controls.Count - 1).Controls(0)

                    ' Checks run in a fixed order, stop at the first failure and focus the
                    ' offending field. The order is: item, batch when hdnbatchMandatory is "Y",
                    ' quantity present, quantity not zero, then rate present.
                    If CType(Ctrl.FindControl("txtFooterItemDesc"), HtmlInputText).Value.Trim.Length = 0 Then
                        _GenFun.RunScript(Me, "ShowError('Warning','Item Name Cannot be Empty');", False)
                        CType(Ctrl.FindControl("txtFooterItemDesc"), HtmlInputText).Focus()
                        Exit Sub
                    End If

                    Dim batchval As String = CType(Ctrl.FindControl("hdnbatchMandatory"), HtmlInputHidden).Value.Trim()

                    If batchval = "Y" Then
                        If CType(Ctrl.FindControl("txtFooterBatchName"), HtmlInputText).Value.Trim.Length = 0 Then
                            _GenFun.RunScript(Me, "ShowError('Warning','Batch Name Cannot be Empty');", False)
                            CType(Ctrl.FindControl("txtFooterBatchName"), HtmlInputText).Focus()
                            Exit Sub
                        End If
                    End If

                    If CType(Ctrl.FindControl("txtFooterQty"), HtmlInputText).Value.Trim.Length = 0 Then
                        _GenFun.RunScript(Me, "ShowError('Warning','Quantity Cannot be Empty');", False)
                        CType(Ctrl.FindControl("txtFooterQty"), HtmlInputText).Focus()
                        Exit Sub
                    End If
                    ' Only a value equal to zero is rejected here. Text that CDbl cannot parse
                    ' throws and ends in the Catch block.
                    If CDbl(CType(Ctrl.FindControl("txtFooterQty"), HtmlInputText).Value.Trim) = 0 Then
                        _GenFun.RunScript(Me, "ShowError('Warning','Quantity Must be greater than 0');", False)
                        CType(Ctrl.FindControl("txtFooterQty"), HtmlInputText).Focus()
                        Exit Sub
                    End If

                    If CType(Ctrl.FindControl("txtFooterRate"), HtmlInputText).Value.Trim.Length = 0 Then
                        _GenFun.RunScript(Me, "ShowError('Warning','Rate Cannot be Empty');", False)
                        CType(Ctrl.FindControl("txtFooterRate"), HtmlInputText).Focus()
                        Exit Sub
                    End If
                    Ctrl = Nothing
                    '===========================Adding current Data Source===========================
                    For Count As Integer = 0 To RptStoreReturn.Items.Count - 1
                        With RptStoreReturn
                            Dim dr As DataRow = dt.NewRow()
                            dr("MC_CODE") = (CType(.Items(Count).FindControl("hidItemmccode"), HtmlInputHidden)).Value
                            dr("MCC_ALIAS") = (CType(.Items(Count).FindControl("hidItemmcalias"), HtmlInputHidden)).Value
                            dr("IT_CODE") = (CType(.Items(Count).FindControl("hiditemitcode"), HtmlInputHidden)).Value
                            dr("ITC_DESC") = (CType(.Items(Count).FindControl("hiditemitcdesc"), HtmlInputHidden)).Value
                            dr("SI_NO") = (CType(.Items(Count).FindControl("hiditemsino"), HtmlInputHidden)).Value
                            dr("SI_DATE") = (CType(.Items(Count).FindControl("hiditemsidate"), HtmlInputHidden)).Value
                            dr("ITC_BATCH") = (CType(.Items(Count).FindControl("hiditembatchno"), HtmlInputHidden)).Value
                            dr("IT_BATCH") = (CType(.Items(Count).FindControl("hidbatch"), HtmlInputHidden)).Value
                            dr("ITD_EXPDT") = (CType(.Items(Count).FindControl("hiditemexpdt"), HtmlInputHidden)).Value
                            dr("ITN_QTY") = (CType(.Items(Count).FindControl("hiditemqty"), HtmlInputHidden)).Value
                            dr("ITN_RATE") = (CType(.Items(Count).FindControl("hiditemrate"), HtmlInputHidden)).Value
                            dr("ITN_TOTAMNT") = (CType(.Items(Count).FindControl("hiditemtotamt"), HtmlInputHidden)).Value
                            dr("SU_CODE") = (CType(.Items(Count).FindControl("hiditemsucode"), HtmlInputHidden)).Value
                            dr("ITNBATCH_QTY") = (CType(.Items(Count).FindControl("hiditembatchqty"), HtmlInputHidden)).Value
                            dr("ITC_DOCTYPE") = (CType(.Items(Count).FindControl("hiditemdoctype"), HtmlInputHidden)).Value
                            dr("ITC_DOCNO") = (CType(.Items(Count).FindControl("hiditemdocno"), HtmlInputHidden)).Value
                            dr("ITD_DOCDATE") = (CType(.Items(Count).FindControl("hiditemdocdt"), HtmlInputHidden)).Value
                            dr("ITC_SLNO") = (CType(.Items(Count).FindControl("hiditemitcslno"), HtmlInputHidden)).Value
                            dr("ITN_PRATE") = (CType(.Items(Count).FindControl("hiditemprate"), HtmlInputHidden)).Value
                            dr("ITN_PURTYPE") = (CType(.Items(Count).FindControl("hiditempurtype"), HtmlInputHidden)).Value
                            dr("ITN_MRPTYPE") = (CType(.Items(Count).FindControl("hiditemmrptype"), HtmlInputHidden)).Value
                            dr("ITN_MRPRATE") = (CType(.Items(Count).FindControl("hiditemmrprate"), HtmlInputHidden)).Value
                            dr("ITN_STRIP") = (CType(.Items(Count).FindControl("hiditemitnstrip"), HtmlInputHidden)).Value
                            dr("ITN_PACK") = (CType(.Items(Count).FindControl("hiditemitnbox"), HtmlInputHidden)).Value
                            dr("MCC_STOCKABLE") = (CType(.Items(Count).FindControl("hiditemstockable"), HtmlInputHidden)).Value
                            dr("PDN_BARCODE") = (CType(.Items(Count).FindControl("hiditembarcode"), HtmlInputHidden)).Value
                            dr("TX_CODE") = (CType(.Items(Count).FindControl("hiditemtxcode"), HtmlInputHidden)).Value
                            dr("ITN_QOH") = (CType(.Items(Count).FindControl("hiditemPQoh"), HtmlInputHidden)).Value
                            dr("SAVED") = (CType(.Items(Count).FindControl("hidSaved"), HtmlInputHidden)).Value
                            dr("REMOVED") = (CType(.Items(Count).FindControl("hidRemoved"), HtmlInputHidden)).Value
                            dr("TXN_SALPER") = (CType(.Items(Count).FindControl("hidTxnsalper"), HtmlInputHidden)).Value
                            dr("ItemSlno") = (CType(.Items(Count).FindControl("hidItemSlno"), HtmlInputHidden)).Value
                            Dim btchCode As String
                            btchCode = CType(.Items(Count).FindControl("lblSlno"), Label).Text
                            If btchCode = "" Then
                                dr("MCC_BATCHRQD") = "N"
                            Else
                                dr("MCC_BATCHRQD") = "Y"
                            End If
                            dt.Rows.Add(dr)
                        End With
                    Next
                    '=================================Adding Footer Data Source=================================
                    Dim Ctrl2 = RptStoreReturn.Controls(RptStoreReturn.Controls.Count - 1).Controls(0)

                    Dim drr As DataRow
                    ' In edit mode, the footer's hidfootitemslno picks the existing row to
                    ' overwrite, and the mode is cleared. Otherwise a new row is made only if no
                    ' row shares the footer's document type, document number, ITC_SLNO and item
                    ' code. A match is reported as a batch already added, and nothing changes.
                    If Not (dt.Select("ItemSlno='" & CType(Ctrl2.FindControl("hidfootitemslno"), HtmlInputHidden).Value & "'").Count = 0) And hdnMode.Value = "E" Then
                        hdnMode.Value = ""
                        drr = dt.Select("ItemSlno='" & CType(Ctrl2.FindControl("hidfootitemslno"), HtmlInputHidden).Value & "'").FirstOrDefault
                    Else
                        If dt.Select(("ITC_DOCTYPE='" & CType(Ctrl2.FindControl("hidfooterdoctype"), HtmlInputHidden).Value & "' AND [ITC_DOCNO]='" & CType(Ctrl2.FindControl("hidfooterdocno"), HtmlInputHidden).Value & "' AND [ITC_SLNO]='" & CType(Ctrl2.FindControl("hidfooteritcslno"), HtmlInputHidden).Value & "' AND [IT_CODE]='" & CType(Ctrl2.FindControl("hidFooterItemCode"), HtmlInputHidden).Value & "' ")).Count = 0 Then
                            ' New rows start unsaved and not removed; both flags are later
                            ' compared with 1.
                            drr = dt.NewRow()
                            drr("SAVED") = 0
                            drr("REMOVED") = 0
                        Else
                            _GenFun.RunScript(Me, "ShowError('Warning','Batch Already added');", False)
                            CType(Ctrl2.FindControl("txtFooterBatchName"), HtmlInputText).Focus()
                            Exit Sub
                        End If
                    End If

                    ' The footer values are written into the chosen row, whether it is new or the
                    ' one being edited.
                    drr("MC_CODE") = CType(Ctrl2.FindControl("hidFoooterCategoryCode"), HtmlInputHidden).Value
                    drr("MCC_ALIAS") = CType(Ctrl2.FindControl("txtFooterCategoryName"), HtmlInputText).Value
                    drr("IT_CODE") = CType(Ctrl2.FindControl("hidFooterItemCode"), HtmlInputHidden).Value
                    drr("ITC_DESC") = CType(Ctrl2.FindControl("txtFooterItemDesc"), HtmlInputText).Value
                    drr("SI_NO") = CType(Ctrl2.FindControl("txtFooterIssno"), HtmlInputText).Value
                    drr("SI_DATE") = CType(Ctrl2.FindControl("txtFooterIssueDt"), HtmlInputText).Value
                    drr("ITC_BATCH") = CType(Ctrl2.FindControl("hidFooterBatchCode"), HtmlInputHidden).Value
                    drr("IT_BATCH") = CType(Ctrl2.FindControl("hid_batch"), HtmlInputHidden).Value
                    drr("ITD_EXPDT") = CType(Ctrl2.FindControl("hidFooterExpDate"), HtmlInputHidden).Value
                    drr("ITN_QTY") = CType(Ctrl2.FindControl("txtFooterQty"), HtmlInputText).Value
                    drr("ITN_RATE") = CType(Ctrl2.FindControl("txtFooterRate"), HtmlInputText).Value
                    drr("ITN_TOTAMNT") = CType(Ctrl2.FindControl("txtFooterAmt"), HtmlInputText).Value
                    drr("SU_CODE") = CType(Ctrl2.FindControl("hidfootersucode"), HtmlInputHidden).Value
                    drr("ITNBATCH_QTY") = CType(Ctrl2.FindControl("hidfooterbatchqty"), HtmlInputHidden).Value
                    drr("ITC_DOCTYPE") = CType(Ctrl2.FindControl("hidfooterdoctype"), HtmlInputHidden).Value
                    drr("ITC_DOCNO") = CType(Ctrl2.FindControl("hidfooterdocno"), HtmlInputHidden).Value
                    drr("ITD_DOCDATE") = CType(Ctrl2.FindControl("hidfooterdocdt"), HtmlInputHidden).Value
                    drr("ITC_SLNO") = CType(Ctrl2.FindControl("hidfooteritcslno"), HtmlInputHidden).Value
                    drr("ITN_PRATE") = CType(Ctrl2.FindControl("hidfooterprate"), HtmlInputHidden).Value
                    drr("ITN_PURTYPE") = CType(Ctrl2.FindControl("hidfooterpurtype"), HtmlInputHidden).Value
                    drr("ITN_MRPTYPE") = CType(Ctrl2.FindControl("hidfootermrptype"), HtmlInputHidden).Value
                    drr("ITN_MRPRATE") = CType(Ctrl2.FindControl("hidfootermrprate"), HtmlInputHidden).Value
                    drr("ITN_STRIP") = CType(Ctrl2.FindControl("hidfooteritnstrip"), HtmlInputHidden).Value
                    drr("ITN_PACK") = CType(Ctrl2.FindControl("hidfooteritnbox"), HtmlInputHidden).Value
                    drr("MCC_STOCKABLE") = CType(Ctrl2.FindControl("hidfooterstockable"), HtmlInputHidden).Value
                    drr("PDN_BARCODE") = CType(Ctrl2.FindControl("hidfooterbarcode"), HtmlInputHidden).Value
                    drr("TX_CODE") = CType(Ctrl2.FindControl("hidfootertxcode"), HtmlInputHidden).Value
                    drr("ITN_QOH") = CType(Ctrl2.FindControl("hidfooterPQoh"), HtmlInputHidden).Value
                    drr("TXN_SALPER") = CType(Ctrl2.FindControl("hidfootsalper"), HtmlInputHidden).Value
                    Dim mcc_batchval As String
                    mcc_batchval = CType(Ctrl2.FindControl("hidfooterbatchrqd"), HtmlInputHidden).Value.Trim
                    If mcc_batchval = "Y" Then
                        drr("MCC_BATCHRQD") = "Y"
                    Else
                        drr("MCC_BATCHRQD") = "N"
                    End If
                    ' The same key lookup decides whether to append. A new row is not yet in the
                    ' table and had no match, so it is added. An edited row already belongs to the
                    ' table and matches itself, so it is not added a second time.
                    If dt.Select(("ITC_DOCTYPE='" & CType(Ctrl2.FindControl("hidfooterdoctype"), HtmlInputHidden).Value & "' AND [ITC_DOCNO]='" & CType(Ctrl2.FindControl("hidfooterdocno"), HtmlInputHidden).Value & "' AND [ITC_SLNO]='" & CType(Ctrl2.FindControl("hidfooteritcslno"), HtmlInputHidden).Value & "' AND [IT_CODE]='" & CType(Ctrl2.FindControl("hidFooterItemCode"), HtmlInputHidden).Value & "' ")).Count = 0 Then
                        dt.Rows.Add(drr)
                    End If
                    Ctrl2 = Nothing
                    ' Rebinding recreates the items from the table and builds a fresh footer from
                    ' its template.
                    dt.AcceptChanges()
                    RptStoreReturn.DataSource = dt
                    RptStoreReturn.DataBind()

                    If dt.Rows.Count > 0 Then
                        _GenFun.RunScript(Me, "disableReqFromList();", True)
                        _GenFun.RunScript(Me, "clickfirstrow();", True)
                    End If
                    Dim Total As Double = 0

                    ' The amount is the sum of quantity times rate over rows not marked removed,
                    ' and ITN_TOTAMNT is not used. For example, rows 2 × 12.50 and 1 × 8 give 33,
                    ' shown as 33.00 when ADecimal is 2.
                    For Each dritm As DataRow In dt.Select("[REMOVED]<>1")
                        Total += dritm("ITN_QTY") * dritm("ITN_RATE")

                    Next

                    txtAmount.Value = FormatNumber(Total, ADecimal, , , True)
                    ' Focus goes to the item field of the footer that the rebind just created.
                    RptStoreReturn.Controls(RptStoreReturn.Controls.Count - 1).Controls(0).FindControl("txtFooterItemDesc").Focus()
                ' Loads the row whose hidItemSlno equals the command argument into the footer and
                ' sets edit mode. The row stays in the list and the repeater is not rebound. The
                ' change to that row happens only when AddRow later runs with the mode still "E".
                Case "EditRow"
                    hdnMode.Value = "E"
                    With RptStoreReturn
                        dt.Clear()
                        For Count As Integer = 0 To RptStoreReturn.Items.Count - 1
                            If e.CommandArgument = (CType(.Items(Count).FindControl("hidItemSlno"), HtmlInputHidden)).Value Then
                                With RptStoreReturn.Controls(RptStoreReturn.Controls.Count - 1).Controls(0)

                                    CType(.FindControl("hidFoooterCategoryCode"), HtmlInputHidden).Value = (CType(RptStoreReturn.Items(Count).FindControl("hidItemmccode"), HtmlInputHidden)).Value
                                    CType(.FindControl("txtFooterCategoryName"), HtmlInputText).Value = (CType(RptStoreReturn.Items(Count).FindControl("hidItemmcalias"), HtmlInputHidden)).Value
                                    CType(.FindControl("hidFooterItemCode"), HtmlInputHidden).Value = (CType(RptStoreReturn.Items(Count).FindControl("hiditemitcode"), HtmlInputHidden)).Value
                                    CType(.FindControl("txtFooterItemDesc"), HtmlInputText).Value = (CType(RptStoreReturn.Items(Count).FindControl("hiditemitcdesc"), HtmlInputHidden)).Value
                                    CType(.FindControl("txtFooterIssno"), HtmlInputText).Value = (CType(RptStoreReturn.Items(Count).FindControl("hiditemsino"), HtmlInputHidden)).Value
                                    CType(.FindControl("txtFooterIssueDt"), HtmlInputText).Value = (CType(RptStoreReturn.Items(Count).FindControl("hiditemsidate"), HtmlInputHidden)).Value
                                    ' Both the footer's batch name and its batch code receive the
                                    ' row's hiditembatchno value.
                                    CType(.FindControl("txtFooterBatchName"), HtmlInputText).Value = (CType(RptStoreReturn.Items(Count).FindControl("hiditembatchno"), HtmlInputHidden)).Value
                                    CType(.FindControl("hidFooterBatchCode"), HtmlInputHidden).Value = (CType(RptStoreReturn.Items(Count).FindControl("hiditembatchno"), HtmlInputHidden)).Value
                                    CType(.FindControl("hid_batch"), HtmlInputHidden).Value = (CType(RptStoreReturn.Items(Count).FindControl("hidbatch"), HtmlInputHidden)).Value
                                    CType(.FindControl("txtFooterExpDate"), HtmlInputText).Value = (CType(RptStoreReturn.Items(Count).FindControl("hiditemexpdt"), HtmlInputHidden)).Value
                                    CType(.FindControl("hidFooterExpDate"), HtmlInputHidden).Value = (CType(RptStoreReturn.Items(Count).FindControl("hiditemexpdt"), HtmlInputHidden)).Value
                                    CType(.FindControl("txtFooterQty"), HtmlInputText).Value = (CType(RptStoreReturn.Items(Count).FindControl("hiditemqty"), HtmlInputHidden)).Value
                                    CType(.FindControl("txtFooterRate"), HtmlInputText).Value = (CType(RptStoreReturn.Items(Count).FindControl("hiditemrate"), HtmlInputHidden)).Value
                                    CType(.FindControl("txtFooterAmt"), HtmlInputText).Value = (CType(RptStoreReturn.Items(Count).FindControl("hiditemtotamt"), HtmlInputHidden)).Value
                                    CType(.FindControl("hidfootersucode"), HtmlInputHidden).Value = (CType(RptStoreReturn.Items(Count).FindControl("hiditemsucode"), HtmlInputHidden)).Value
                                    CType(.FindControl("hidfooterbatchqty"), HtmlInputHidden).Value = (CType(RptStoreReturn.Items(Count).FindControl("hiditembatchqty"), HtmlInputHidden)).Value
                                    CType(.FindControl("hidfooterdoctype"), HtmlInputHidden).Value = (CType(RptStoreReturn.Items(Count).FindControl("hiditemdoctype"), HtmlInputHidden)).Value
                                    CType(.FindControl("hidfooterdocno"), HtmlInputHidden).Value = (CType(RptStoreReturn.Items(Count).FindControl("hiditemdocno"), HtmlInputHidden)).Value
                                    CType(.FindControl("hidfooterdocdt"), HtmlInputHidden).Value = (CType(RptStoreReturn.Items(Count).FindControl("hiditemdocdt"), HtmlInputHidden)).Value
                                    CType(.FindControl("hidfooteritcslno"), HtmlInputHidden).Value = (CType(RptStoreReturn.Items(Count).FindControl("hiditemitcslno"), HtmlInputHidden)).Value
                                    CType(.FindControl("hidfooterprate"), HtmlInputHidden).Value = (CType(RptStoreReturn.Items(Count).FindControl("hiditemprate"), HtmlInputHidden)).Value
                                    CType(.FindControl("hidfooterpurtype"), HtmlInputHidden).Value = (CType(RptStoreReturn.Items(Count).FindControl("hiditempurtype"), HtmlInputHidden)).Value
                                    CType(.FindControl("hidfootermrptype"), HtmlInputHidden).Value = (CType(RptStoreReturn.Items(Count).FindControl("hiditemmrptype"), HtmlInputHidden)).Value
                                    CType(.FindControl("hidfootermrprate"), HtmlInputHidden).Value = (CType(RptStoreReturn.Items(Count).FindControl("hiditemmrprate"), HtmlInputHidden)).Value
                                    CType(.FindControl("hidfooteritnstrip"), HtmlInputHidden).Value = (CType(RptStoreReturn.Items(Count).FindControl("hiditemitnstrip"), HtmlInputHidden)).Value
                                    CType(.FindControl("hidfooteritnbox"), HtmlInputHidden).Value = (CType(RptStoreReturn.Items(Count).FindControl("hiditemitnbox"), HtmlInputHidden)).Value
                                    CType(.FindControl("hidfooterbatchrqd"), HtmlInputHidden).Value = (CType(RptStoreReturn.Items(Count).FindControl("hiditembatchrqd"), HtmlInputHidden)).Value
                                    CType(.FindControl("hidfooterstockable"), HtmlInputHidden).Value = (CType(RptStoreReturn.Items(Count).FindControl("hiditemstockable"), HtmlInputHidden)).Value
                                    CType(.FindControl("hidfooterbarcode"), HtmlInputHidden).Value = (CType(RptStoreReturn.Items(Count).FindControl("hiditembarcode"), HtmlInputHidden)).Value
                                    CType(.FindControl("hidfootertxcode"), HtmlInputHidden).Value = (CType(RptStoreReturn.Items(Count).FindControl("hiditemtxcode"), HtmlInputHidden)).Value
                                    CType(.FindControl("hidfooterPQoh"), HtmlInputHidden).Value = (CType(RptStoreReturn.Items(Count).FindControl("hiditemPQoh"), HtmlInputHidden)).Value
                                    CType(.FindControl("hidfootitemslno"), HtmlInputHidden).Value = (CType(RptStoreReturn.Items(Count).FindControl("hidItemSlno"), HtmlInputHidden)).Value
                                    CType(.FindControl("hidfootsalper"), HtmlInputHidden).Value = (CType(RptStoreReturn.Items(Count).FindControl("hidTxnsalper"), HtmlInputHidden)).Value

                                End With


                            End If
                        Next
                    End With
                    _GenFun.RunScript(Me, "disableReqFromList();", True)
                    _GenFun.RunScript(Me, "clickfirstrow();", True)
                ' Rebuilds the table from the rendered rows and rebinds. The target row is left
                ' out when it is unsaved. Rows whose hidSaved is 1 are kept and flagged removed,
                ' so they still post back and reach SaveStoreReturn with Removed set.
                Case "DeleteRow"
                    With RptStoreReturn
                        dt.Clear()
                        For Count As Integer = 0 To RptStoreReturn.Items.Count - 1
                            If e.CommandArgument <> (CType(.Items(Count).FindControl("hidItemSlno"), HtmlInputHidden)).Value Or CType(.Items(Count).FindControl("hidSaved"), HtmlInputHidden).Value = 1 Then
                                Dim dr As DataRow = dt.NewRow()
                                dr("MC_CODE") = (CType(.Items(Count).FindControl("hidItemmccode"), HtmlInputHidden)).Value
                                dr("MCC_ALIAS") = (CType(.Items(Count).FindControl("hidItemmcalias"), HtmlInputHidden)).Value
                                dr("IT_CODE") = (CType(.Items(Count).FindControl("hiditemitcode"), HtmlInputHidden)).Value
                                dr("ITC_DESC") = (CType(.Items(Count).FindControl("hiditemitcdesc"), HtmlInputHidden)).Value
                                dr("SI_NO") = (CType(.Items(Count).FindControl("hiditemsino"), HtmlInputHidden)).Value
                                dr("SI_DATE") = (CType(.Items(Count).FindControl("hiditemsidate"), HtmlInputHidden)).Value
                                dr("ITC_BATCH") = (CType(.Items(Count).FindControl("hiditembatchno"), HtmlInputHidden)).Value
                                dr("IT_BATCH") = (CType(.Items(Count).FindControl("hidbatch"), HtmlInputHidden)).Value
                                dr("ITD_EXPDT") = (CType(.Items(Count).FindControl("hiditemexpdt"), HtmlInputHidden)).Value
                                dr("ITN_QTY") = (CType(.Items(Count).FindControl("hiditemqty"), HtmlInputHidden)).Value
                                dr("ITN_RATE") = (CType(.Items(Count).FindControl("hiditemrate"), HtmlInputHidden)).Value
                                dr("ITN_TOTAMNT") = (CType(.Items(Count).FindControl("hiditemtotamt"), HtmlInputHidden)).Value
                                dr("SU_CODE") = (CType(.Items(Count).FindControl("hiditemsucode"), HtmlInputHidden)).Value
                                dr("ITNBATCH_QTY") = (CType(.Items(Count).FindControl("hiditembatchqty"), HtmlInputHidden)).Value
                                dr("ITC_DOCTYPE") = (CType(.Items(Count).FindControl("hiditemdoctype"), HtmlInputHidden)).Value
                                dr("ITC_DOCNO") = (CType(.Items(Count).FindControl("hiditemdocno"), HtmlInputHidden)).Value
                                dr("ITD_DOCDATE") = (CType(.Items(Count).FindControl("hiditemdocdt"), HtmlInputHidden)).Value
                                dr("ITC_SLNO") = (CType(.Items(Count).FindControl("hiditemitcslno"), HtmlInputHidden)).Value
                                dr("ITN_PRATE") = (CType(.Items(Count).FindControl("hiditemprate"), HtmlInputHidden)).Value
                                dr("ITN_PURTYPE") = (CType(.Items(Count).FindControl("hiditempurtype"), HtmlInputHidden)).Value
                                dr("ITN_MRPTYPE") = (CType(.Items(Count).FindControl("hiditemmrptype"), HtmlInputHidden)).Value
                                dr("ITN_MRPRATE") = (CType(.Items(Count).FindControl("hiditemmrprate"), HtmlInputHidden)).Value
                                dr("ITN_STRIP") = (CType(.Items(Count).FindControl("hiditemitnstrip"), HtmlInputHidden)).Value
                                dr("ITN_PACK") = (CType(.Items(Count).FindControl("hiditemitnbox"), HtmlInputHidden)).Value
                                dr("MCC_STOCKABLE") = (CType(.Items(Count).FindControl("hiditemstockable"), HtmlInputHidden)).Value
                                dr("PDN_BARCODE") = (CType(.Items(Count).FindControl("hiditembarcode"), HtmlInputHidden)).Value
                                dr("TX_CODE") = (CType(.Items(Count).FindControl("hiditemtxcode"), HtmlInputHidden)).Value
                                dr("ITN_QOH") = (CType(.Items(Count).FindControl("hiditemPQoh"), HtmlInputHidden)).Value


                                Dim mcc_batchval1 As String
                                ' Here the batch-required flag comes from the row's
                                ' hiditembatchrqd value rather than from the lblSlno label that
                                ' AddRow uses.
                                mcc_batchval1 = CType(.Items(Count).FindControl("hiditembatchrqd"), HtmlInputHidden).Value.Trim
                                If mcc_batchval1 = "Y" Then
                                    dr("MCC_BATCHRQD") = "Y"
                                Else
                                    dr("MCC_BATCHRQD") = "N"
                                End If
                                dr("SAVED") = (CType(.Items(Count).FindControl("hidSaved"), HtmlInputHidden)).Value
                                If e.CommandArgument = (CType(.Items(Count).FindControl("hidItemSlno"), HtmlInputHidden)).Value Or CType(.Items(Count).FindControl("hidSaved"), HtmlInputHidden).Value = 1 Then
                                    dr("REMOVED") = 1
                                Else
                                    dr("REMOVED") = (CType(.Items(Count).FindControl("hidRemoved"), HtmlInputHidden)).Value
                                End If
                                dr("ItemSlno") = (CType(.Items(Count).FindControl("hidItemSlno"), HtmlInputHidden)).Value
                                dr("TXN_SALPER") = (CType(.Items(Count).FindControl("hidTxnsalper"), HtmlInputHidden)).Value

                                dt.Rows.Add(dr)
                            End If

                        Next
                    End With


                    dt.AcceptChanges()
                    RptStoreReturn.DataSource = dt
                    RptStoreReturn.DataBind()


                    If dt.Rows.Count > 0 Then
                        _GenFun.RunScript(Me, "disableReqFromList();", True)
                        _GenFun.RunScript(Me, "clickfirstrow();", True)
                    End If

                    ' Recomputed the same way as after AddRow, so a deleted row drops out of the
                    ' amount. For example, removing the 1 × 8 row from 33.00 leaves 25.00.
                    Dim Total As Double = 0

                    For Each dritm As DataRow In dt.Select("[REMOVED]<>1")
                        Total += dritm("ITN_QTY") * dritm("ITN_RATE")
                    Next

                    txtAmount.Value = FormatNumber(Total, ADecimal, , , True)

                ' Empties the footer fields without rebinding, leaving the existing rows and
                ' hdnMode as they were.
                Case "ClearTxt"
                    With RptStoreReturn.Controls(RptStoreReturn.Controls.Count - 1).Controls(0)
                        CType(.FindControl("hidFoooterCategoryCode"), HtmlInputHidden).Value = String.Empty

                        CType(.FindControl("txtFooterCategoryName"), HtmlInputText).Value = String.Empty
                        CType(.FindControl("hidFooterItemCode"), HtmlInputHidden).Value = String.Empty
                        CType(.FindControl("txtFooterItemDesc"), HtmlInputText).Value = String.Empty
                        CType(.FindControl("txtFooterIssno"), HtmlInputText).Value = String.Empty
                        CType(.FindControl("txtFooterIssueDt"), HtmlInputText).Value = String.Empty
                        CType(.FindControl("txtFooterBatchName"), HtmlInputText).Value = String.Empty
                        CType(.FindControl("hidFooterBatchCode"), HtmlInputHidden).Value = String.Empty
                        CType(.FindControl("txtFooterExpDate"), HtmlInputText).Value = String.Empty
                        CType(.FindControl("hidFooterExpDate"), HtmlInputHidden).Value = String.Empty
                        CType(.FindControl("txtFooterQty"), HtmlInputText).Value = String.Empty
                        CType(.FindControl("txtFooterRate"), HtmlInputText).Value = String.Empty
                        CType(.FindControl("txtFooterAmt"), HtmlInputText).Value = String.Empty
                        CType(.FindControl("hidfootersucode"), HtmlInputHidden).Value = String.Empty
                        CType(.FindControl("hidfooterbatchqty"), HtmlInputHidden).Value = String.Empty
                        CType(.FindControl("hidfooterdoctype"), HtmlInputHidden).Value = String.Empty
                        CType(.FindControl("hidfooterdocno"), HtmlInputHidden).Value = String.Empty
                        CType(.FindControl("hidfooterdocdt"), HtmlInputHidden).Value = String.Empty
                        CType(.FindControl("hidfooteritcslno"), HtmlInputHidden).Value = String.Empty
                        CType(.FindControl("hidfooterprate"), HtmlInputHidden).Value = String.Empty
                        CType(.FindControl("hidfooterpurtype"), HtmlInputHidden).Value = String.Empty
                        CType(.FindControl("hidfootermrptype"), HtmlInputHidden).Value = String.Empty
                        CType(.FindControl("hidfootermrprate"), HtmlInputHidden).Value = String.Empty
                        CType(.FindControl("hidfooteritnstrip"), HtmlInputHidden).Value = String.Empty
                        CType(.FindControl("hidfooteritnbox"), HtmlInputHidden).Value = String.Empty
                        CType(.FindControl("hidfooterbatchrqd"), HtmlInputHidden).Value = String.Empty
                        CType(.FindControl("hidfooterstockable"), HtmlInputHidden).Value = String.Empty
                        CType(.FindControl("hidfooterbarcode"), HtmlInputHidden).Value = String.Empty
                        CType(.FindControl("hidfootertxcode"), HtmlInputHidden).Value = String.Empty
                        CType(.FindControl("hidfooterPQoh"), HtmlInputHidden).Value = String.Empty
                        CType(.FindControl("hidfootitemslno"), HtmlInputHidden).Value = String.Empty
                        CType(.FindControl("hidfootsalper"), HtmlInputHidden).Value = String.Empty
                    End With

            End Select


        Catch ex As Exception
            ' Every command shares this handler, so any failure logs the method name and request
            ' URL and shows one generic error message.
            _GenFun.AddToLogFile("Method : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
            _GenFun.RunScript(Me, "ShowError('Error','Error on Processing');", False)
        End Try
    End Sub
    ''' <summary>
    ''' Rows flagged removed are bound but hidden. They keep posting their hidden values back and
    ''' are still sent to SaveStoreReturn with Removed set. Only data items are checked, never the
    ''' header or footer.
    ''' </summary>
    Protected Sub RptStoreReturn_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.RepeaterItemEventArgs) Handles RptStoreReturn.ItemDataBound
        If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Then
            If (CType(e.Item.FindControl("hidRemoved"), HtmlInputHidden)).Value = 1 Then
                e.Item.Visible = False
            End If
        End If
    End Sub
    ''' <summary>
    ''' Validates the header and builds a StoreReturnMasterDTO with one StoreReturnDetlDTO per
    ''' repeater item, including removed ones. It then saves through SaveStoreReturn. The save is
    ''' refused when every row is removed or none exists.
    ''' </summary>
    Protected Sub btSave_ServerClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles btSave.ServerClick
        Try
            _GenFun.RunScript(Page, "$('#btnPrint').hide();", True)

            If ValidatePage() Then
                Dim _RetMasDTO As New StoreReturnMasterDTO
                With _RetMasDTO
                    .OuCode = hidOutlet.Value
                    .OucType = hdnStockable.Value
                    ' Single quotes are doubled in the free-text names and remarks before they go
                    ' to the business layer.
                    .RecBy = txtReceivedBy.Value.Trim.Replace("'", "''")
                    .RetBy = txtReturnedBy.Value.Trim.Replace("'", "''")
                    ' SmcMark is "Y" when the chosen clinic is the session's own hospital and "N"
                    ' for any other clinic.
                    If hidClinic.Value.Trim = Session("HoCode") Then
                        .SmcMark = "Y"
                    Else
                        .SmcMark = "N"
                    End If
                    .SmcType = "S"
                    .UserCode = Session("UserCode")
                    .MultiHospitalCode = hidClinic.Value.Trim
                    ' The total in txtAmount, already formatted with grouping, is parsed back with
                    ' CDec under the current culture.
                    .Amount = CDec(txtAmount.Value)
                    ' The financial year is derived from today's date, not from the text in
                    ' txtReturnDate.
                    .SmcFinYr = New SettingsBLL().GetFinancialYear(Date.Now.Date)
                    .SmNo = txtReturnNo.Value
                    .DoCode = DBNull.Value.ToString
                    .StCode = Session("StoreCounter")
                    .sEntryRemarks = txtRemarks.Value.Trim.Replace("'", "''")
                    Dim _ReturnDTList As New List(Of StoreReturnDetlDTO)
                    Dim _ReturnDT As StoreReturnDetlDTO
                    ' Each detail value comes from the item's hidden inputs. Val gives 0 for empty
                    ' text and reads only the leading number: Val("12.5") is 12.5 and Val("") is
                    ' 0.
                    For Count As Integer = 0 To RptStoreReturn.Items.Count - 1
                        With RptStoreReturn
                            _ReturnDT = New StoreReturnDetlDTO
                            _ReturnDT.ItCode = (CType(.Items(Count).FindControl("hiditemitcode"), HtmlInputHidden)).Value
                            _ReturnDT.ItName = (CType(.Items(Count).FindControl("hiditemitcdesc"), HtmlInputHidden)).Value
                            _ReturnDT.Batchno = (CType(.Items(Count).FindControl("hidbatch"), HtmlInputHidden)).Value.Trim
                            _ReturnDT.Qty = Val((CType(.Items(Count).FindControl("hiditemqty"), HtmlInputHidden)).Value)
                            _ReturnDT.PRate = Val((CType(.Items(Count).FindControl("hiditemrate"), HtmlInputHidden)).Value)
                            _ReturnDT.Amount = Val((CType(.Items(Count).FindControl("hiditemtotamt"), HtmlInputHidden)).Value)
                            _ReturnDT.SuCode = (CType(.Items(Count).FindControl("hiditemsucode"), HtmlInputHidden)).Value
                            _ReturnDT.DocType = (CType(.Items(Count).FindControl("hiditemdoctype"), HtmlInputHidden)).Value
                            _ReturnDT.DocNo = (CType(.Items(Count).FindControl("hiditemdocno"), HtmlInputHidden)).Value
                            _ReturnDT.ItcSlno = (CType(.Items(Count).FindControl("hiditemitcslno"), HtmlInputHidden)).Value
                            _ReturnDT.PurType = (CType(.Items(Count).FindControl("hiditempurtype"), HtmlInputHidden)).Value
                            _ReturnDT.MrpType = (CType(.Items(Count).FindControl("hiditemmrptype"), HtmlInputHidden)).Value
                            ' The MRP rate fills both Mrp and ActMarp.
                            _ReturnDT.Mrp = CDec(Val((CType(.Items(Count).FindControl("hiditemmrprate"), HtmlInputHidden)).Value))
                            _ReturnDT.ActMarp = CDec(Val((CType(.Items(Count).FindControl("hiditemmrprate"), HtmlInputHidden)).Value))
                            _ReturnDT.StripQty = CInt(Val((CType(.Items(Count).FindControl("hiditemitnstrip"), HtmlInputHidden)).Value))
                            _ReturnDT.PackQty = CType(Val((CType(.Items(Count).FindControl("hiditemitnbox"), HtmlInputHidden)).Value), String)
                            _ReturnDT.TaxCode = (CType(.Items(Count).FindControl("hiditemtxcode"), HtmlInputHidden)).Value
                            _ReturnDT.Barcode = (CType(.Items(Count).FindControl("hiditembarcode"), HtmlInputHidden)).Value
                            _ReturnDT.Qoh = CDec((CType(.Items(Count).FindControl("hiditemPQoh"), HtmlInputHidden)).Value)
                            _ReturnDT.Stockable = (CType(.Items(Count).FindControl("hiditemstockable"), HtmlInputHidden)).Value
                            _ReturnDT.BatchRqd = (CType(.Items(Count).FindControl("hiditembatchrqd"), HtmlInputHidden)).Value
                            ' A flag is True only when its hidden value equals 1; any other
                            ' numeric value gives False.
                            _ReturnDT.Saved = If((CType(.Items(Count).FindControl("hidSaved"), HtmlInputHidden)).Value = 1, True, False)
                            _ReturnDT.Removed = If((CType(.Items(Count).FindControl("hidRemoved"), HtmlInputHidden)).Value = 1, True, False)
                            _ReturnDT.TaxSalPer = (CType(.Items(Count).FindControl("hidTxnsalper"), HtmlInputHidden)).Value
                            _ReturnDT.OuCode = hidOutlet.Value
                            _ReturnDT.OucStock = hdnStockable.Value
                            _ReturnDT.SicSlno = (CType(.Items(Count).FindControl("hiditemsino"), HtmlInputHidden)).Value

                            ' Detail rows carry the session's HoCode while the master carries
                            ' hidClinic. In a single-hospital setup, Page_Load makes the two
                            ' equal.
                            _ReturnDT.MultiHospitalCode = CStr(Session("HoCode"))

                            ' Expiry and document dates are passed to ConvertToDate as dd/MM/yyyy
                            ' text, with the DTO's date properties as targets.
                            _GenFun.ConvertToDate((CType(.Items(Count).FindControl("hiditemexpdt"), HtmlInputHidden)).Value, _ReturnDT.ExpDate, "dd/MM/yyyy")
                            _GenFun.ConvertToDate((CType(.Items(Count).FindControl("hiditemdocdt"), HtmlInputHidden)).Value, _ReturnDT.DocDate, "dd/MM/yyyy")
                            _ReturnDTList.Add(_ReturnDT)
                        End With
                    Next

                    ' At least one row not marked removed is required. A list made only of removed
                    ' rows, or no rows at all, stops here with a warning, and nothing is saved.
                    If _ReturnDTList.FindAll(Function(Item) Item.Removed = False).Count = 0 Then
                        _GenFun.RunScript(Page, "ShowError('Warning','No Item Found');", False)
                        Exit Sub
                    End If
                    .StoreRetDetl = _ReturnDTList
                End With
                Dim ResultSave As Object
                ' SaveStoreReturn returns either a Boolean or another value. True means success
                ' and False gives a generic error. Any other value is shown as the error text
                ' after JavaScript string encoding, so quotes in it cannot end the script literal
                ' early.
                ResultSave = _PSBLL.SaveStoreReturn(_RetMasDTO, "S")
                If TypeOf ResultSave Is Boolean Then
                    If CBool(ResultSave) Then
                        _GenFun.RunScript(Page, "ShowError('Info','Data Saved Successfully');", True)
                        ' On success the remarks are cleared, and the script tells the parent
                        ' window's CallingPageDiv to destroy its dialog.
                        _GenFun.RunScript(Me.Page, "window.parent.$('#CallingPageDiv').delay(3000).dialog('destroy');", True)
                        txtRemarks.Value = ""
                    Else
                        _GenFun.RunScript(Page, "ShowError('Error','Error on Saving');", False)
                    End If
                Else
                    _GenFun.RunScript(Page, "ShowError('Error','" & HttpUtility.JavaScriptStringEncode(ResultSave) & "');", True)
                End If

            End If
        Catch ex As Exception
            _GenFun.AddToLogFile("Method : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
            _GenFun.RunScript(Page, "ShowError('Error','Error on Saving');", False)
        End Try
    End Sub
    ''' <summary>
    ''' Checks the header in order and stops at the first gap, showing a warning and focusing the
    ''' field. The order is: clinic name only when hidMultiStatus is "Y", then the outlet code,
    ''' received by, and returned by.
    ''' </summary>
    Private Function ValidatePage() As Boolean
        If hidMultiStatus.Value = "Y" Then
            If txtClinic.Value.Trim.Length = 0 Then
                _GenFun.RunScript(Me, "ShowError('Warning','Please Select the Clinic');", False)
                txtClinic.Focus()
                Return False
            End If
        End If


        If hidOutlet.Value.Trim.Length = 0 Then
            _GenFun.RunScript(Me, "ShowError('Warning','Please Select an Outlet');", False)
            txtOutlet.Focus()
            Return False
        End If
        If txtReceivedBy.Value.Trim.Length = 0 Then
            _GenFun.RunScript(Me, "ShowError('Warning','Please Enter Received By');", False)
            txtReceivedBy.Focus()
            Return False
        End If
        If txtReturnedBy.Value.Trim.Length = 0 Then
            _GenFun.RunScript(Me, "ShowError('Warning','Please  Enter Returned By');", False)
            txtReturnedBy.Focus()
            Return False
        End If
        ' An empty repeater only raises a warning here, and the function still returns True. The
        ' removed-row check in btSave_ServerClick is what blocks a save with no rows.
        If RptStoreReturn.Items.Count = 0 Then

            _GenFun.RunScript(Me, "ShowError('Warning','No item found for save');", True)
        End If

        Return True
    End Function
    ''' <summary>
    ''' Returns a fixed HTML table with a numeric period box preset to 6, plus Year, Month and Day
    ''' radio buttons valued Y, M and D that share the name MainRad, with Year checked. It reads no
    ''' input and no session.
    ''' </summary>
    <WebMethod()> _
    Public Shared Function BindFillItem() As String
        Dim strHTM As String = ""
        strHTM = "<table id='tblIssItem' class='mdl_rigt_cntnt_table CommonTable' style='width:100%;height:100%;colour:black; border:none;'>"
        strHTM += "<tr><td align='right'>Check Period</td><td align='center'>:</td>"
        strHTM += "<td><input type='text' value='6' id='txtValue' onkeypress='return NumOnly(event)' maxlength='4' /></td>"
        strHTM += "<td><input type='radio'  ID='radYear' Name='MainRad' checked='true' value='Y'/><label for='radYear'> Year</label>" & _
                  "<input type='radio'  ID='radMon' Name='MainRad' value='M' /> <label for='radMon'>Month</label>" & _
                  "<input type='radio'  ID='radDay' Name='MainRad' value='D' /> <label for='radDay'>Day</label>"
        strHTM += "</tr>"
        strHTM += "</table>"
        Return strHTM
    End Function

    ''' <summary>
    ''' Lists the issued batches that getItemIssue returns for the outlet, item and period
    ''' arguments, as an HTML table whose rows call getItemDetails when clicked. Each row carries
    ''' batch, document and rate details in data- attributes and shows them in eight columns. An
    ''' empty result yields a not-found message, and an exception is logged and returns Nothing.
    ''' </summary>
    <WebMethod()> _
    Public Shared Function BindItem(ByVal Oucode As String, ByVal itemCode As String, ByVal dType As String, ByVal dayVal As Integer) As String
        Dim _GenFun As New GenFunction
        Dim _ISBLL As New PharmacyStoreBLL
        Dim dtItem As New DataTable
        Try
            ' As a shared web method it has no page instance, so it checks the session and reads
            ' the decimal settings itself.
            _GenFun.CheckSession()
            Dim dtai As DataTable = _ISBLL.GetInventorySettingsForHospital()
            Dim ADec As Integer = dtai.Rows(0)("HON_DECIMAL")
            Dim InvDec As Integer = dtai.Rows(0)("HON_INVENTORYDECIMAL")
            dtItem = _ISBLL.getItemIssue(Oucode, itemCode, dType, dayVal)
            If Not IsNothing(dtItem) AndAlso dtItem.Rows.Count > 0 Then
                Dim strData As String = ""
                Dim intSrate As Integer
                Dim ItemMRPRate As Double
                strData = "<table id='tblIssItem' class='CommonTable'>"
                strData += "<tr class='header'  > <th  > "
                strData += "<span>Sl#</span>"
                strData += "</th>"
                strData += "<th  >"
                strData += "<span>Issue#</span>"
                strData += "</th>"
                strData += "<th >"
                strData += "<span>Issue Date</span>"
                strData += "</th>"
                strData += "<th  >"
                strData += "<span>Item</span>"
                strData += "</th>"
                strData += "<th  >"
                strData += "<span>Batch</span>"
                strData += "</th>"
                strData += "<th >"
                strData += "<span>Expiry Date</span>"
                strData += "</th>"
                strData += "<th  >"
                strData += "<span>Qty</span>"
                strData += "</th>"
                strData += "<th  >"
                strData += "<span>Selling Rate</span>"
                strData += "</th></tr>"
                For i As Integer = 0 To dtItem.Rows.Count - 1
                    ' CSSD is written as 0 when it is DBNull, and every date attribute is
                    ' formatted as dd/MM/yyyy.
                    strData += "<tr title='Click on  the row to select Batch' onclick='getItemDetails(this);' data-CSSD='" & IIf(IsDBNull(dtItem.Rows(i)("CSSD")), 0, dtItem.Rows(i)("CSSD")) & "'    data-issue='" & _
                    dtItem.Rows(i)("SI_NO") & "'  data-issudate='" & _
                    _GenFun.GetDateString(CDate(dtItem.Rows(i)("SID_DATE")), "dd/MM/yyyy") & "'  data-issuqty='" & _
                    dtItem.Rows(i)("SIN_QTY") & "'  data-Exdate='" & _
                    _GenFun.GetDateString(CDate(dtItem.Rows(i)("ITD_EXPDATE")), "dd/MM/yyyy") & "'         data-sRate='" & _
                    dtItem.Rows(i)("Itn_MRP") & "'      data-batchrqd='" & _
                    dtItem.Rows(i)("mcc_batchrqd") & "' data-batchno='" & _
                    dtItem.Rows(i)("ITC_BATCHNO") & "'      data-doctype='" & _
                    dtItem.Rows(i)("ITC_DOCTYPE") & "'   data-docno='" & _
                    dtItem.Rows(i)("ITC_DOCNO") & "' data-itcslno='" & _
                    dtItem.Rows(i)("ITC_SLNO") & "' data-sucode='" & _
                    dtItem.Rows(i)("SU_CODE") & "' data-docdate='" & _
                    _GenFun.GetDateString(CDate(dtItem.Rows(i)("ITD_DOCDT")), "dd/MM/yyyy") & "' data-prate='" & _
                    dtItem.Rows(i)("ITN_PRATE") & "' data-purtype='" & _
                    dtItem.Rows(i)("ITC_PURTYPE") & "' data-mrptype='" & _
                    dtItem.Rows(i)("ITC_MRPTYPE") & "' data-itnstrip='" & _
                    dtItem.Rows(i)("ITN_STRIP") & "'  data-itnbox='" & _
                    dtItem.Rows(i)("ITN_PACK") & "' data-txcode='" & _
                    dtItem.Rows(i)("TX_CODE") & "' data-barcode='" & _
                    dtItem.Rows(i)("PDN_BARCODE") & "'  >"
                    strData += "<td>" & dtItem.Rows(i)("LBLSLNO")
                    strData += "<input type='hidden' id='hiditemitcode' value='" & dtItem.Rows(i)("IT_CODE") & "'/>"
                    intSrate = IIf(IsDBNull(dtItem.Rows(i)("ITN_PRATE")), FormatNumber(0, ADec, , , False), FormatNumber(CDbl(dtItem.Rows(i)("ITN_PRATE")), ADec, , , False))
                    ' The MRP is rounded to ADec digits by FormatNumber and converted back to
                    ' Double for ItemMRPRate, which also fills the hidden hiditemmrprate input.
                    ItemMRPRate = IIf(IsDBNull(dtItem.Rows(i)("ITN_MRP")), FormatNumber(0, ADec, , , False), FormatNumber(CDbl(dtItem.Rows(i)("ITN_MRP")), ADec, , , False))
                    strData += "<input type='hidden' id='hiditemmrprate' value='" & ItemMRPRate & "'/>"
                    strData += "</td>"
                    If Not IsDBNull(dtItem.Rows(i)("SI_NO")) Then
                        strData += "<td>" & dtItem.Rows(i)("SI_NO") & " </td>"
                    Else
                        strData += "<td></td>"
                    End If
                    If Not IsDBNull(dtItem.Rows(i)("SID_DATE")) Then
                        strData += "<td>" & _GenFun.GetDateString(CDate(dtItem.Rows(i)("SID_DATE")), "dd/MM/yyyy") & " </td>"
                    Else
                        strData += "<td></td>"
                    End If
                    If Not IsDBNull(dtItem.Rows(i)("MedDesc")) Then
                        strData += "<td>" & dtItem.Rows(i)("MedDesc") & " </td>"
                    Else
                        strData += "<td></td>"
                    End If
                    If Not IsDBNull(dtItem.Rows(i)("ITC_BATCHNO")) Then
                        strData += "<td>"
                        ' A positive CSSD puts the recalled-batch image before the batch text.
                        ' Items whose mcc_batchrqd is "N" show "No Batch" instead of a batch
                        ' number.
                        If Not IsDBNull(dtItem.Rows(i)("CSSD")) AndAlso dtItem.Rows(i)("CSSD") > 0 Then
                            strData += "<img src='../Indent/Img/recall.jpg' alt='Print' title='Recalled Batch' class='imgCSS' >"
                        End If
                        If dtItem.Rows(i)("mcc_batchrqd") = "N" Then
                            strData += "No Batch </td>"
                        Else
                            strData += dtItem.Rows(i)("ITC_BATCHNO") & " </td>"
                        End If

                    Else
                        strData += "<td></td>"
                    End If


                    If Not IsDBNull(dtItem.Rows(i)("ITD_EXPDATE")) Then
                        strData += "<td>" & _GenFun.GetDateString(CDate(dtItem.Rows(i)("ITD_EXPDATE")), "dd/MM/yyyy") & " </td>"
                    Else
                        strData += "<td></td>"
                    End If
                    If Not IsDBNull(dtItem.Rows(i)("SIN_QTY")) Then
                        strData += "<td style='text-align:right'>" & dtItem.Rows(i)("SIN_QTY") & " </td>"
                    Else
                        strData += "<td></td>"

                    End If
                    ' The rate cell shows the already rounded MRP with InvDec digits and grouping.
                    ' For example, 12.345 with ADec 2 and InvDec 3 becomes 12.35 and is then shown
                    ' as 12.350.
                    If Not IsDBNull(dtItem.Rows(i)("Itn_MRP")) Then
                        strData += "<td style='text-align:right'>" & FormatNumber(ItemMRPRate, InvDec, , , True) & " </td>"
                    Else
                        strData += "<td></td>"

                    End If
                    strData += "</tr>"
                Next
                strData += "</table>"
                Return strData
            Else
                ' No matching issue rows gives a message block instead of a table, and the client
                ' receives it the same way as a table.
                Return "<div style='margin-top:10px' class='cssNoContent'>Item Details Not Found.</div>"
            End If

        Catch ex As Exception
            _GenFun.AddToLogFile("Method : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
            Return Nothing
        End Try
    End Function
End Class

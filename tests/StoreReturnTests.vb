Imports System.Text.RegularExpressions
Imports Cylaza.Mediware.CAS.Core
Imports Cylaza.Mediware.CAS.Domain

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>The jobs of the direct store return page, through the running site, and the rules that they rest on.</summary>
Public Class StoreReturnTests
    ''' <summary>
    ''' Builds the script call the page emits for a message: Message("Warning", "No Item Found")
    ''' gives ShowError('Warning','No Item Found').
    ''' </summary>
    Private Shared Function Message(ByVal Type As String, ByVal Text As String) As String
        Return "ShowError('" & Type & "','" & Text & "')"
    End Function

    Private Shared Function Rows(ByVal Site As SiteSession) As Integer
        Return Regex.Matches(Site.Html, "<tr class=""item"">").Count
    End Function

    ''' <summary>Signs in at clinic MH1 and adds the rows of issues SI101 (qty 3 x 2.00) and SI102 (qty 2 x 5.25).</summary>
    Private Shared Function TwoRows() As SiteSession
        ' The two rows total 3 x 2.00 + 2 x 5.25 = 6.00 + 10.50 = 16.50, the amount several tests
        ' expect.
        Dim Site As SiteSession = SiteSession.SignIn("MH1", "City Clinic")
        ' Index 0 picks the first postback target whose name ends in lnkAdd.
        Site.PostBack("lnkAdd", 0, Site.FooterFromIssue("SI101", "3"))
        Site.PostBack("lnkAdd", 0, Site.FooterFromIssue("SI102", "2"))
        Return Site
    End Function

    <Fact>
    Public Sub OpensANewReturn()
        Dim Site As SiteSession = SiteSession.SignIn("MH1", "City Clinic")
        ' A new return's number is "SR" followed by six digits, the form GetStoreRetNumber builds.
        Assert.Matches("^SR\d{6}$", Site.Field("txtReturnNo"))
        Assert.Equal(Date.Today.ToString("dd\/MM\/yyyy"), Site.Field("txtReturnDate"))
        Assert.Equal("CITY CLINIC", Site.Field("txtClinic"))
        Assert.DoesNotContain("display:none", Regex.Match(Site.Html, "<td id=""tdClinic""[^>]*>").Value)

        ' Without a HoName the clinic's name still appears, and the clinic cell is hidden for MH2
        ' though it was shown for MH1.
        Site = SiteSession.SignIn("MH2")
        Assert.Equal("Lake Clinic", Site.Field("txtClinic"))
        Assert.Contains("display:none", Regex.Match(Site.Html, "<td id=""tdClinic""[^>]*>").Value)
    End Sub

    <Fact>
    Public Sub WithoutSignInEndsAtTheSignIn()
        ' A fresh SiteSession has no session cookie, so the page sends it to the sign-in handler.
        ' With no UserCode, that handler answers with its form, and Url is the last request's
        ' address after the redirects.
        Dim Site As New SiteSession
        Site.Open("StoreReturnDirect.aspx")
        Assert.EndsWith("/SignIn.axd", Site.Url.AbsolutePath)
        Assert.Contains("Sign in", Site.Html)
    End Sub

    <Fact>
    Public Sub FindsTheItemsIssuedToTheOutlet()
        Dim Site As SiteSession = SiteSession.SignIn("MH1", "City Clinic")
        Assert.Contains("id='txtValue'", Site.PageMethod("BindFillItem", "{}"))
        ' dType Y with dayVal 2 asks for issues of the last two years. SI104 is older and left
        ' out, as ItemIssuesKeepToThePeriodAndTheItem shows with ten years.
        Dim List As String = Site.PageMethod("BindItem", "{""Oucode"":""OU1"",""itemCode"":"""",""dType"":""Y"",""dayVal"":2}")
        Assert.Equal({"SI101", "SI102", "SI103"}, Regex.Matches(List, "data-issue='(\w+)'").Cast(Of Match)().Select(Function(M) M.Groups(1).Value))
        Assert.Contains("No Batch", List)
        Assert.Single(Regex.Matches(List, "recall.jpg"))
        ' OU3 has no issues in ten years, so the page answers with its not-found text.
        Assert.Contains("Item Details Not Found.", Site.PageMethod("BindItem", "{""Oucode"":""OU3"",""itemCode"":"""",""dType"":""Y"",""dayVal"":10}"))
    End Sub

    <Fact>
    Public Sub ItemIssuesKeepToThePeriodAndTheItem()
        ' Rows come newest first, so each expected list is in order of descending issue date.
        Dim Issues = Function(Item As String, Unit As String, Period As Integer) New PharmacyStoreBLL().getItemIssue("OU1", Item, Unit, Period).AsEnumerable().Select(Function(R) CStr(R("si_no")))
        ' Widening the window adds older issues: 30 days give SI101, six months add SI102, and ten
        ' years add SI103 and SI104. Item IT1 keeps only its two.
        Assert.Equal({"SI101"}, Issues("", "D", 30))
        Assert.Equal({"SI101", "SI102"}, Issues("", "M", 6))
        Assert.Equal({"SI101", "SI102", "SI103", "SI104"}, Issues("", "Y", 10))
        Assert.Equal({"SI101", "SI104"}, Issues("IT1", "Y", 10))
    End Sub

    <Fact>
    Public Sub AddsRowsAndTotalsThem()
        Dim Site As SiteSession = TwoRows()
        Assert.Equal(2, Rows(Site))
        Assert.Equal("16.50", Site.Field("txtAmount"))
        ' SI101's batch is already in the grid, so the add is refused and the rows and the total
        ' stay as they were.
        Site.PostBack("lnkAdd", 0, Site.FooterFromIssue("SI101", "1"))
        Assert.Contains(Message("Warning", "Batch Already added"), Site.Html)
        Assert.Equal(2, Rows(Site))
    End Sub

    <Theory>
    <InlineData("txtFooterItemDesc", "", "Item Name Cannot be Empty")>
    <InlineData("txtFooterBatchName", "", "Batch Name Cannot be Empty")>
    <InlineData("txtFooterQty", "", "Quantity Cannot be Empty")>
    <InlineData("txtFooterQty", "0", "Quantity Must be greater than 0")>
    <InlineData("txtFooterRate", "", "Rate Cannot be Empty")>
    Public Sub RefusesAnIncompleteRow(ByVal Name As String, ByVal Value As String, ByVal Text As String)
        Dim Site As SiteSession = SiteSession.SignIn("MH1", "City Clinic")
        ' PostBack applies the appended pair after the footer's pairs, so it overwrites that one
        ' field and leaves the rest of a valid row.
        Site.PostBack("lnkAdd", 0, Site.FooterFromIssue("SI101", "3").Concat({Name, Value}).ToArray())
        Assert.Contains(Message("Warning", Text), Site.Html)
        Assert.Equal(0, Rows(Site))
    End Sub

    <Fact>
    Public Sub EditsARow()
        Dim Site As SiteSession = TwoRows()
        ' Index 1 is the second row, SI102's AMX07 batch with quantity 2.
        Site.PostBack("lnkEdit", 1)
        Assert.Equal("E", Site.Field("hdnMode"))
        Assert.Equal({"AMOXICILLIN 250MG CAP", "2", "AMX07"}, {Site.Field("txtFooterItemDesc"), Site.Field("txtFooterQty"), Site.Field("txtFooterBatchName")})
        ' A quantity of 4 at 5.25 makes the row's amount 21, so the total becomes 6.00 + 21.00 =
        ' 27.00 while the row count stays the same.
        Site.PostBack("lnkAdd", 0, "txtFooterQty", "4", "txtFooterAmt", "21")
        Assert.Equal(2, Rows(Site))
        Assert.Equal("27.00", Site.Field("txtAmount"))
    End Sub

    <Fact>
    Public Sub DeletesARow()
        Dim Site As SiteSession = TwoRows()
        ' Removing the first row (PCM01, 3 x 2.00) leaves AMX07 alone and a total of 16.50 - 6.00
        ' = 10.50.
        Site.PostBack("lnkDelete", 0)
        Assert.Equal(1, Rows(Site))
        Assert.Equal("AMX07", Site.Field("hidbatch"))
        Assert.Equal("10.50", Site.Field("txtAmount"))
    End Sub

    <Fact>
    Public Sub ClearsTheFooter()
        Dim Site As SiteSession = SiteSession.SignIn("MH1", "City Clinic")
        Site.PostBack("lnkClear", 0, Site.FooterFromIssue("SI101", "3"))
        Assert.All({"hidFooterItemCode", "txtFooterItemDesc", "txtFooterIssno", "txtFooterBatchName", "hidFooterBatchCode", "hidfooterdocno", "txtFooterQty", "txtFooterRate", "txtFooterAmt"}, Sub(F) Assert.Equal("", Site.Field(F)))
    End Sub

    <Fact>
    Public Sub SavesTheReturn()
        Dim Site As SiteSession = TwoRows()
        ' Neither txtOutlet nor hidOutlet is set here, so the save is refused.
        Site.PostBack("btSave", 0, "txtReceivedBy", "Store Keeper")
        Assert.Contains(Message("Warning", "Please Select an Outlet"), Site.Html)

        ' Reads the stock of the two G001 batches in serial order, to compare it before and after
        ' the save.
        Dim Stock = Function() DataAccess.GetDataTable("SELECT itn_qoh FROM item_batch WHERE itc_docno = 'G001' ORDER BY itc_slno").AsEnumerable().Select(Function(R) CDec(R(0))).ToArray()
        Dim Before As Decimal() = Stock()
        Dim Number As String = Site.Field("txtReturnNo")
        ' Editing the second row and adding it back unchanged must leave the two rows as they were
        ' before saving.
        Site.PostBack("lnkEdit", 1)
        Site.PostBack("lnkAdd", 0)
        Site.PostBack("btSave", 0, "txtOutlet", "OU1", "hidOutlet", "OU1", "txtReceivedBy", "Store Keeper", "txtReturnedBy", "Ward Nurse", "txtRemarks", "expired soon")
        Assert.Contains(Message("Info", "Data Saved Successfully"), Site.Html)

        Dim Saved As DataTable = DataAccess.GetDataTable("SELECT m.sm_no, m.smn_amount, m.smc_recvdby, m.smc_finyr, d.itc_batchno, d.srn_qty FROM store_return_master m JOIN store_return_detl d USING (smc_slno) WHERE m.sm_no = @p0 ORDER BY d.itc_batchno", Number)
        Assert.Equal({"AMX07", "PCM01"}, Saved.AsEnumerable().Select(Function(R) CStr(R("itc_batchno"))))
        Assert.Equal({2D, 3D}, Saved.AsEnumerable().Select(Function(R) CDec(R("srn_qty"))))
        Assert.Equal({16.5D, "Store Keeper", New SettingsBLL().GetFinancialYear(Date.Today)}, {Saved.Rows(0)("smn_amount"), Saved.Rows(0)("smc_recvdby"), Saved.Rows(0)("smc_finyr")})
        ' SaveStoreReturn's stock update adds 3 to the first batch and 2 to the second.
        Assert.Equal({Before(0) + 3, Before(1) + 2}, Stock())
        ' The saved master raises the count, so the next new return gets the next number.
        Assert.NotEqual(Number, SiteSession.SignIn("MH1", "City Clinic").Field("txtReturnNo"))
    End Sub

    <Fact>
    Public Sub SaveFailsWholeAndGivesTheError()
        ' ItCode NOITEM makes the detail insert fail after the master insert has run, so the test
        ' shows the rollback removing the master row too.
        Dim Master As New StoreReturnMasterDTO With {.SmNo = "SRFAIL", .StCode = "ST1", .OuCode = "OU1", .MultiHospitalCode = "MH1", .Amount = 2,
            .StoreRetDetl = New List(Of StoreReturnDetlDTO) From {New StoreReturnDetlDTO With {.ItCode = "NOITEM", .Batchno = "X", .DocType = "GRN", .DocNo = "G001", .ItcSlno = "1", .Qty = 1}}}
        Dim Result As Object = New PharmacyStoreBLL().SaveStoreReturn(Master, "S")
        Assert.IsType(Of String)(Result)
        Assert.Contains("store_return_detl", CStr(Result))
        Assert.Equal(0, DataAccess.GetDataTable("SELECT 1 FROM store_return_master WHERE sm_no = 'SRFAIL'").Rows.Count)
    End Sub

    <Fact>
    Public Sub ShowsASavedReturn()
        Dim Site As SiteSession = TwoRows()
        Dim Number As String = Site.Field("txtReturnNo")
        ' The apostrophe in D'Souza must come back as typed when the return is shown.
        Site.PostBack("btSave", 0, "hidOutlet", "OU1", "txtReceivedBy", "Store Keeper", "txtReturnedBy", "D'Souza")
        Dim SlNo As Object = DataAccess.GetDataTable("SELECT smc_slno FROM store_return_master WHERE sm_no = @p0", Number).Rows(0)(0)

        ' Opening the page with SlNo shows the saved return read-only instead of a new one.
        Site = SiteSession.SignIn("MH1", "City Clinic", "?SlNo=" & SlNo)
        Assert.Equal({Number, "Ward A", "D'Souza", "Store Keeper", "16.50", "City Clinic"}, {"txtReturnNo", "txtOutlet", "txtReturnedBy", "txtReceivedBy", "txtAmount", "txtClinic"}.Select(Function(F) Site.Field(F)))
        Assert.Matches("id=""txtOutlet""[^>]*disabled", Site.Html)
        Assert.Contains("PARACETAMOL 500MG TAB", Site.Html)
        Assert.Contains("AMX07", Site.Html)
        Assert.DoesNotContain("btSave", Site.Html)
        Assert.Contains("$('#btnPrint').show();", Site.Html)

        ' An SlNo with no saved return gives a warning instead of the return's data.
        Assert.Contains(Message("Warning", "No Item Found"), SiteSession.SignIn("MH1", "City Clinic", "?SlNo=999999").Html)
    End Sub
End Class

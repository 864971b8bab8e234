' txn_SFA: transaction numbers, stock level, AR payments and stock allocation
Public Class TxnTests

    <Fact>
    Public Sub GetLastestTxnNo_ListsTheRepsTypesOnly()
        Dim strRep As String = NewDeviceUser()
        ' Two rows belong to the rep and one to a second fresh rep, whose CO row must not appear
        ' in the reply.
        Sql("INSERT INTO TBL_ADM_TXN_NO (salesrep_code, txn_type, txn_no) VALUES (@p0, 'SO', '2002'), (@p0, 'DN', '1001'), (@p1, 'CO', '3003')", strRep, NewCode("R"))

        ' Each entry is the type, then the number, then a colon, and DN comes before SO, the
        ' reverse of the insert order.
        Assert.Equal("DN1001:SO2002:", CallService("GetLastestTxnNo", "strSalesrepCode", strRep, "strUserMobileCode", "M1", "strUserPassword", "ws_pass"))
    End Sub

    <Fact>
    Public Sub DownloadStockByWebService_GivesTheStockAtThePlantAndLocation()
        Dim strPrd As String = NewCode("P")
        Sql("INSERT INTO TBL_MST_STOCK (plant_code, strloc_code, prd_code, uom_code, avai_stock) VALUES ('PL1', 'L1', @p0, 'PC', 12.5), ('PL1', 'L2', @p0, 'PC', 99)", strPrd)

        ' The same product at location L2 holds 99, so a reply of 12.5 shows that the location
        ' filter is applied. Empty group codes, together with a from and to range of one code,
        ' narrow the result to this product.
        Assert.Equal("12.5", CallService("DownloadStockByWebService", "strSalesrepCode", NewDeviceUser(), "strUserMobileCode", "M1", "strUserPassword", "ws_pass",
                                         "strPlantCode", "PL1", "strStrLocCode", "L1", "strPrdGrpCode", "", "strPrdGrp4Code", "", "strPrdCodeFrom", strPrd, "strPrdCodeTo", strPrd))
    End Sub

    <Fact>
    Public Sub DownloadARPaymentDtls_GiveThePaidAndTheInProcessPayment()
        Dim strInv As String = NewCode("I")
        Sql("INSERT INTO TBL_TXN_AR_PAYMENT_DTL (inv_no, status, pay_no, pay_date, pay_amt) VALUES (@p0, 'C', 'PAY1', '2026-12-01', 100.50), (@p0, 'P', 'PAY2', '2026-12-02', 20)", strInv)
        Dim strRep As String = NewDeviceUser()

        ' Status C is the paid row and P the one in process. Each call returns only its own row as
        ' invoice, pay number, date and amount joined by bars with a trailing colon, and 100.50
        ' keeps both decimals.
        Assert.Equal(strInv & "|PAY1|2026-12-01|100.50:", CallService("DownloadARPaymentDtl", "strSalesrepCode", strRep, "strUserMobileCode", "M1", "strUserPassword", "ws_pass", "strInvoiceNo", strInv))
        Assert.Equal(strInv & "|PAY2|2026-12-02|20:", CallService("DownloadARProcessingPaymentDtl", "strSalesrepCode", strRep, "strUserMobileCode", "M1", "strUserPassword", "ws_pass", "strInvoiceNo", strInv))
    End Sub

    <Fact>
    Public Sub UpdateStkAllc_InsertsOnceThenAnswersDuplicate()
        Dim strRep As String = NewDeviceUser()
        ' The connection string comes from Pass, so the first call runs with the rep's own
        ' setting.
        Dim strConn As String = CallService("Pass", "strSalesRepCode", strRep, "strMobileCode", "M1", "strPwd", "ws_pass")
        Dim args() As Object = {"strSalesRepCode", strRep, "strConn", strConn, "strPrdCode", "P1", "strUOM", "PC", "strStartDate", "2026-12-01", "dblUsedQty", 3.5}

        Assert.Equal("True", CallService("UpdateStkAllc", args))
        ' The first call inserts the row, and the stored used_qty equals the 3.5 that was sent.
        Assert.Equal(3.5D, Sql("SELECT used_qty FROM SNW_STOCK_ALLOCATION WHERE salesrep_code = @p0 AND prd_code = 'P1'", strRep).Rows.Cast(Of DataRow).Single()("used_qty"))
        ' a connection string the caller names is not used: the row stays in the service's database
        args(3) = AppConnectionString.Replace("ws_authentication", "postgres")
        ' The second call finds the row from the first one and answers with the text Duplicate
        ' Record instead of False.
        Assert.Equal("Duplicate Record", CallService("UpdateStkAllc", args))
    End Sub

End Class

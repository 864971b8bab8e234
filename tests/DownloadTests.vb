Imports System.Text.Json

' clsCommSvr: downloads of contracts, stock, POs, tables, customer contacts and TO data
Public Class DownloadTests

    <Fact>
    Public Sub DownloadContracts_GiveTheContractsRowsOfTheRep()
        Dim strContract As String = NewCode("K")
        ' Three rows share the contract number; only R2's is left out, and the two R1 duplicates
        ' must both come back from each method name.
        Sql("INSERT INTO TBL_TXN_CONTRACT (contract_no, salesrep_code) VALUES (@p0, 'R1'), (@p0, 'R1'), (@p0, 'R2')", strContract)

        For Each strMethod In {"DownloadContract", "DownloadContractByWebService"}
            Dim dt As DataTable = ReadRows(CallForBytes(strMethod, "strContractNo", strContract, "strSalesrepCode", "R1"))
            Assert.Equal({"R1", "R1"}, dt.Rows.Cast(Of DataRow).Select(Function(dr) dr("salesrep_code")))
        Next
    End Sub

    <Fact>
    Public Sub DownloadStock_GivesThePlantsStockInTheRangeAndGroups()
        Dim strPlant As String = NewCode("PL")
        ' P9 lies outside P1 to P5 and the L2 row is another location, so only P1 and P2 qualify;
        ' their order is not fixed, hence the OrderBy below.
        Sql("INSERT INTO TBL_MST_STOCK (plant_code, strloc_code, prd_code, prd_grp_code, avai_stock) VALUES (@p0, 'L1', 'P1', 'G1', 1), (@p0, 'L1', 'P2', 'G2', 2), (@p0, 'L1', 'P9', 'G1', 9), (@p0, 'L2', 'P1', 'G1', 5)", strPlant)
        ' NewDeviceUser creates a user whose password is ws_pass, which is what this call passes.
        Dim args() As Object = {"strSalesrepCode", NewDeviceUser(), "strUserMobileCode", "M1", "strUserPassword", "ws_pass", "strPlantCode", strPlant, "strStrLocCode", "L1",
                                "strPrdGrpCode", "", "strPrdGrp4Code", "", "strPrdCodeFrom", "P1", "strPrdCodeTo", "P5"}

        Assert.Equal({"P1", "P2"}, ReadRows(CallForBytes("DownloadStock", args)).Rows.Cast(Of DataRow).Select(Function(dr) dr("prd_code")).OrderBy(Function(str) str))
        ' args(11) is the value of strPrdGrpCode; G2 adds the group filter and leaves only P2.
        args(11) = "G2"
        Assert.Equal({"P2"}, ReadRows(CallForBytes("DownloadStock", args)).Rows.Cast(Of DataRow).Select(Function(dr) dr("prd_code")))
    End Sub

    <Fact>
    Public Sub DownloadPO_GivesThatPOsRowsOnly()
        Dim strPO As String = NewCode("PO")
        ' The second PO number is fresh, so its row must not come back.
        Sql("INSERT INTO TBL_TXN_PO (po_no) VALUES (@p0), (@p0), (@p1)", strPO, NewCode("PO"))

        Assert.Equal({strPO, strPO}, ReadRows(CallForBytes("DownloadPO", "strPONO", strPO)).Rows.Cast(Of DataRow).Select(Function(dr) dr("po_no")))
    End Sub

    <Fact>
    Public Sub TableDownloads_GiveTheRepsRowsInTheirOwnForm()
        Dim strRep As String = NewDeviceUser()
        Dim strOtherRep As String = NewCode("R")
        Sql("INSERT INTO TBL_ADM_TXN_NO (salesrep_code, txn_type, txn_no) VALUES (@p0, 'DN', '1001'), (@p0, 'SO', '2002'), (@p1, 'CO', '3003')", strRep, strOtherRep)
        ' args(5) is the password and args(11) the custom SQL; an empty strSQL makes the service
        ' select the view's rows for strRep.
        Dim args() As Object = {"strSalesrepCode", strRep, "strUserMobileCode", "M1", "strUserPassword", "ws_pass", "strTable", "", "strView", "TBL_ADM_TXN_NO", "strSQL", ""}

        Dim bytWithSchema() As Byte = CallForBytes("Download", args)
        ' Download embeds the schema, yet ReadRows still finds only strRep's two rows, not the
        ' other rep's 3003.
        Assert.Contains("<xs:schema", Encoding.UTF8.GetString(bytWithSchema))
        Assert.Equal({"1001", "2002"}, ReadRows(bytWithSchema).Rows.Cast(Of DataRow).Select(Function(dr) dr("txn_no")))

        Dim bytSchema() As Byte = CallForBytes("DownloadTableStructure", args)
        Dim strSchema As String = Encoding.UTF8.GetString(bytSchema)
        Assert.Contains("name=""TBL_ADM_TXN_NO""", strSchema)
        Assert.Contains("name=""txn_no""", strSchema)
        ' The schema download must carry no row values.
        Assert.DoesNotContain("1001", strSchema)
        ' The zipped form must unpack to the very same bytes as the unzipped one.
        Assert.Equal(bytSchema, Unzip(CallForBytes("DownloadTableStructureWithZip", args)))

        Dim bytData() As Byte = CallForBytes("DownloadData", args)
        Assert.Equal({"1001", "2002"}, ReadRows(bytData).Rows.Cast(Of DataRow).Select(Function(dr) dr("txn_no")))
        Assert.Equal(bytData, Unzip(CallForBytes("DownloadDataWithZip", args)))

        Dim objJson As JsonElement = JsonDocument.Parse(CallForBytes("DownloadDataJson", args)).RootElement
        Assert.Equal({"1001", "2002"}, objJson.EnumerateArray().Select(Function(row) row.GetProperty("txn_no").GetString()))

        ' Splitting on both CR and LF and dropping empty entries handles either line ending.
        Assert.Equal({"salesrep_code|txn_type|txn_no", strRep & "|DN|1001", strRep & "|SO|2002"},
                     Encoding.UTF8.GetString(CallForBytes("DownloadDataTextFile", args)).Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries))

        ' The custom query runs as given and ignores strSalesrepCode, so it returns the other
        ' rep's number.
        args(11) = "SELECT txn_no FROM TBL_ADM_TXN_NO WHERE salesrep_code = '" & strOtherRep & "'"
        Assert.Equal({"3003"}, ReadRows(CallForBytes("DownloadData", args)).Rows.Cast(Of DataRow).Select(Function(dr) dr("txn_no")))

        ' nothing without the device user's password
        args(5) = "wrong"
        ' Null means the answer had no Result element at all; an empty element would give an empty
        ' string instead.
        Assert.Null(CallService("Download", args))
        Assert.Null(CallService("DownloadData", args))
    End Sub

    ' the one entry of a zip
    Private Function Unzip(ByVal bytZip() As Byte) As Byte()
        Dim objStream As New MemoryStream
        ' The entry name follows the service's strView & ".xml" naming, fixed here to the view
        ' these tests use.
        Call New ZipArchive(New MemoryStream(bytZip)).GetEntry("TBL_ADM_TXN_NO.xml").Open().CopyTo(objStream)
        Return objStream.ToArray()
    End Function

    <Fact>
    Public Sub DownloadTable_GivesTheStructureOfEveryTable()
        Dim strSchema As String = Encoding.UTF8.GetString(CallForBytes("DownloadTable"))

        ' Names are lower case because they come from information_schema, not from the upper-case
        ' names the code uses.
        Assert.Contains("name=""tbl_adm_pda_user""", strSchema)
        Assert.Contains("name=""tbl_txn_to_ord_otc_addr""", strSchema)
    End Sub

    <Fact>
    Public Sub DownloadCustCont_GivesTheTablesStructureAndTheContactsRows()
        Dim strCust As String = NewCode("CU")
        Sql("INSERT INTO TBL_MST_CUST_CONT (cust_code, cont_code) VALUES (@p0, 'C1'), (@p0, 'C2')", strCust)
        Dim args() As Object = {"strSalesrepCode", NewDeviceUser(), "strUserMobileCode", "M1", "strUserPassword", "ws_pass"}

        Assert.Contains("name=""cont_code""", Encoding.UTF8.GetString(CallForBytes("DownloadCustContTableStructure", args.Concat({"strTable", "TBL_MST_CUST_CONT"}).ToArray())))
        Dim dt As DataTable = ReadRows(CallForBytes("DownloadCustContData", args.Concat({"strCustCode", strCust, "strContCode", "C2", "strTable", "TBL_MST_CUST_CONT"}).ToArray()))
        ' The single C2 row must equal the two inserted values, which holds only while the table
        ' has just these two columns.
        Assert.Equal({strCust, "C2"}, dt.Rows.Cast(Of DataRow).Single().ItemArray)
    End Sub

    <Theory>
    <InlineData("GetTODetail", "strToNo", "TBL_TXN_TO_DTL", "to_no")>
    <InlineData("GetTOCustDetail", "strCustCode", "TBL_MST_CUST", "cust_code")>
    <InlineData("GetTOCustShipToAddr", "strCustCode", "TBL_MST_CUST_SHIPTO", "cust_code")>
    <InlineData("GetTOCustContAcct", "strCustCode", "TBL_MST_CUST_CONT", "cust_code")>
    <InlineData("GetTOOrdHdr", "strOrdRefNo", "TBL_TXN_TO_ORD_HDR", "ord_ref_no")>
    <InlineData("GetTOOrdDetail", "strOrdRefNo", "TBL_TXN_TO_ORD_DTL", "ord_ref_no")>
    <InlineData("GetTOOrdImages", "strOrdRefNo", "TBL_TXN_TO_ORD_IMG", "ord_ref_no")>
    <InlineData("GetTOOrdOTCAddr", "strOrdRefNo", "TBL_TXN_TO_ORD_OTC_ADDR", "ord_ref_no")>
    Public Sub GetTO_GivesTheRowsOfTheKey(ByVal strMethod As String, ByVal strArg As String, ByVal strTable As String, ByVal strColumn As String)
        Dim strKey As String = NewCode("K")
        ' The second row has another fresh key, so Single fails if the filter lets it through.
        Sql("INSERT INTO " & strTable & " (" & strColumn & ") VALUES (@p0), (@p1)", strKey, NewCode("K"))

        Dim dt As DataTable = ReadRows(CallForBytes(strMethod, "strSalesrepCode", "R1", strArg, strKey))
        ' The name stays upper case because RetrieveByKey names the DataTable as passed, and
        ' ReadRows takes it from the row elements.
        Assert.Equal(strTable, dt.TableName)
        Assert.Equal(strKey, CStr(dt.Rows.Cast(Of DataRow).Single()(strColumn)))
    End Sub

End Class

Imports cor_DB

Namespace Global.txn_SFA

    ''' <summary>
    ''' This class reads transaction numbers, stock levels and invoice payments; ConnectionString
    ''' must be set before any call, since each query opens a clsDB on it.
    ''' </summary>
    Public Class clsTXNNO

        Public Property ConnectionString As String
        Public clsProperties As New clsTXNNOProperties

        Public Class clsTXNNOProperties
            Public salesrep_code As String
        End Class

        Public Function Get_Txn_No() As DataTable
            ' The result has one row per transaction type of the rep, ordered by txn_type, e.g.
            ' CO, then DN, then SO.
            Return Retrieve("SELECT txn_type, txn_no FROM TBL_ADM_TXN_NO WHERE salesrep_code = @p0 ORDER BY txn_type", clsProperties.salesrep_code)
        End Function

        Public Function Get_Stk_Level(ByVal strPrdCode As String, ByVal strPlantCode As String, ByVal strStrLocCode As String) As DataTable
            ' All three keys must match; a product with no stock row at that plant and location
            ' gives an empty table.
            Return Retrieve("SELECT prd_code, uom_code, avai_stock FROM TBL_MST_STOCK WHERE prd_code = @p0 AND plant_code = @p1 AND strloc_code = @p2",
                            strPrdCode, strPlantCode, strStrLocCode)
        End Function

        ' payments of the invoice: paid ('C')
        Public Function Get_AR_PAYMENT_DTL(ByVal strInvNo As String) As DataTable
            Return Retrieve("SELECT inv_no, status, pay_no, pay_date, pay_amt FROM TBL_TXN_AR_PAYMENT_DTL WHERE inv_no = @p0 AND status = 'C'", strInvNo)
        End Function

        ' payments of the invoice: in process ('P')
        Public Function Get_AR_PROCESSING_PAYMENT_DTL(ByVal strInvNo As String) As DataTable
            Return Retrieve("SELECT inv_no, status, pay_no, pay_date, pay_amt FROM TBL_TXN_AR_PAYMENT_DTL WHERE inv_no = @p0 AND status = 'P'", strInvNo)
        End Function

        ''' <summary>
        ''' Each query gets a new clsDB on this object's ConnectionString and closes its connection
        ''' when done.
        ''' </summary>
        Private Function Retrieve(ByVal strSQL As String, ByVal ParamArray values() As Object) As DataTable

            Dim objDB As New clsDB

            Try
                objDB.ConnectionString = ConnectionString
                Return objDB.Retrieve(strSQL, values)
            Finally
                objDB = Nothing
            End Try

        End Function

    End Class

    ' Stock allocation of a sales rep's product in SNW_STOCK_ALLOCATION
    Public Class clsSTKALLC

        Public Property ConnectionString As String
        ''' <summary>
        ''' Fill clsProperties and ConnectionString before calling Create.
        ''' </summary>
        Public clsProperties As New clsSTKALLCProperties

        Public Class clsSTKALLCProperties
            Public salesrep_code As String
            Public prd_code As String
            Public uom_code As String
            Public start_date As String
            ''' <summary>
            ''' used_qty and idoc reach GetCommand as Double and Integer and keep those types, while
            ''' the string fields, start_date included, go untyped for PostgreSQL to convert.
            ''' </summary>
            Public used_qty As Double
            Public idoc As Integer
            Public doc As String
        End Class

        ' 0 when inserted, 1 when the allocation is there already
        Public Function Create() As Integer

            Dim objDB As New clsDB

            Try
                With clsProperties
                    objDB.ConnectionString = ConnectionString
                    ' Only the four key fields decide whether an allocation exists; used_qty, idoc
                    ' and doc are not compared, and an existing row is left unchanged.
                    If objDB.Retrieve("SELECT 1 FROM SNW_STOCK_ALLOCATION WHERE salesrep_code = @p0 AND prd_code = @p1 AND uom_code = @p2 AND start_date = @p3",
                                      .salesrep_code, .prd_code, .uom_code, .start_date).Rows.Count > 0 Then
                        Return 1
                    End If
                    ' The check and the insert run one after another, each on its own connection.
                    objDB.Execute("INSERT INTO SNW_STOCK_ALLOCATION (salesrep_code, prd_code, uom_code, start_date, used_qty, idoc, doc) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6)",
                                  .salesrep_code, .prd_code, .uom_code, .start_date, .used_qty, .idoc, .doc)
                    Return 0
                End With
            Finally
                objDB = Nothing
            End Try

        End Function

    End Class

End Namespace

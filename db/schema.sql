-- ws_Authentication: the tables and columns that the service reads and writes (PostgreSQL)

-- SQL Server's isNULL, as the service's SQL calls it
CREATE FUNCTION isnull(anyelement, anyelement) RETURNS anyelement AS 'SELECT COALESCE($1, $2)' LANGUAGE sql;

CREATE TABLE TBL_ADM_PDA_USER (salesrep_code text, mobile_code text, pwd text, comm_svr_setting_code text);
CREATE TABLE TBL_ADM_COMM_SVR_SETTING (comm_svr_setting_code text, server_ip text, server_name text, db_ip text, db_port text,
    db_name text, link_server_name text, db_user_id text, db_user_pwd text, url text, proxy text, sync_status text,
    sync_operation text, img_path text);
CREATE TABLE TBL_ADM_USER (user_id text, pwd text);
CREATE TABLE TBL_ADM_TXN_NO (salesrep_code text, txn_type text, txn_no text);
CREATE TABLE TBL_ADM_SYNC_ANDROID (salesrep_code text, start_date text, end_date text, action text, table_name text, version text);
CREATE TABLE TBL_ADM_USER_DEVICE (salesrep_code text, team_code text, device_token text, device_name text, device_version text,
    device_id text, device_type text);

CREATE TABLE TBL_MST_STOCK (plant_code text, strloc_code text, prd_code text, prd_grp_code text, prd_grp4_code text, uom_code text,
    avai_stock numeric);
CREATE TABLE TBL_MST_CUST (cust_code text, latitude numeric, longitude numeric, gps_date text);
CREATE TABLE TBL_MST_CUST_SHIPTO (cust_code text);
CREATE TABLE TBL_MST_CUST_CONT (cust_code text, cont_code text);

CREATE TABLE SNW_STOCK_ALLOCATION (salesrep_code text, prd_code text, uom_code text, start_date text, used_qty numeric, idoc integer,
    doc text);
CREATE TABLE TBL_TXN_AR_PAYMENT_DTL (inv_no text, status text, pay_no text, pay_date text, pay_amt numeric);
CREATE TABLE TBL_TXN_CONTRACT (contract_no text, salesrep_code text);
CREATE TABLE TBL_TXN_PO (po_no text);
CREATE TABLE TBL_TXN_DN (dn_no text, salesrep_code text);
CREATE TABLE TBL_TXN_IMG (txn_no text, cat_code text, sub_cat_code text, img_name text);
CREATE TABLE TBL_TXN_MSS_IMG (txn_no text, salesrep_code text, title_code text, ques_code text, sub_ques_code text,
    sub_ques_code_position text, visit_date text, cust_code text, cust_name text, img_name text);
CREATE TABLE TBL_TXN_PUSH_NOTIFICATION (push_id integer, salesrep_code text, title text, message text, status text);
CREATE TABLE TBL_TXN_TO_DTL (to_no text);
CREATE TABLE TBL_TXN_TO_ORD_HDR (ord_ref_no text);
CREATE TABLE TBL_TXN_TO_ORD_DTL (ord_ref_no text);
CREATE TABLE TBL_TXN_TO_ORD_IMG (ord_ref_no text);
CREATE TABLE TBL_TXN_TO_ORD_OTC_ADDR (ord_ref_no text);

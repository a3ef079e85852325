-- Schema and sample data of the pharmacy store; loading it again starts afresh.
DROP TABLE IF EXISTS store_return_detl, store_return_master, store_issue, item_batch, item, item_category, outlet, store, multi_hospital, hospital_settings, financial_year;

CREATE TABLE hospital_settings (hon_decimal int NOT NULL, hon_inventorydecimal int NOT NULL);
CREATE TABLE financial_year (fy_code varchar(10) PRIMARY KEY, fy_start date NOT NULL, fy_end date NOT NULL);
-- mh_multi: Y when the clinic works with several clinics, and the user chooses one
CREATE TABLE multi_hospital (mh_code varchar(10) PRIMARY KEY, mh_name varchar(100) NOT NULL, mh_multi char(1) NOT NULL);
CREATE TABLE store (st_code varchar(10) PRIMARY KEY, st_name varchar(100) NOT NULL, psn_grnqtydecimal int NOT NULL);
CREATE TABLE outlet (ou_code varchar(10) PRIMARY KEY, ouc_desc varchar(100) NOT NULL, ouc_stock char(1) NOT NULL);
CREATE TABLE item_category (mc_code varchar(10) PRIMARY KEY, mcc_alias varchar(50) NOT NULL, mcc_batchrqd char(1) NOT NULL, mcc_stockable char(1) NOT NULL);
CREATE TABLE item (it_code varchar(10) PRIMARY KEY, itc_desc varchar(100) NOT NULL, mc_code varchar(10) NOT NULL REFERENCES item_category);
-- a batch in a store's stock, known by the document that brought it in; cssd > 0: the batch is recalled
CREATE TABLE item_batch (st_code varchar(10) NOT NULL REFERENCES store, itc_doctype varchar(5) NOT NULL, itc_docno varchar(20) NOT NULL, itc_slno int NOT NULL,
  it_code varchar(10) NOT NULL REFERENCES item, itc_batchno varchar(30) NOT NULL, itd_expdate date NOT NULL, itd_docdt date NOT NULL, su_code varchar(10),
  itn_prate numeric(12,2) NOT NULL, itn_mrp numeric(12,2) NOT NULL, itc_purtype varchar(5), itc_mrptype varchar(5), itn_strip int, itn_pack int,
  tx_code varchar(10), pdn_barcode varchar(30), cssd int NOT NULL DEFAULT 0, itn_qoh numeric(12,3) NOT NULL,
  PRIMARY KEY (st_code, itc_doctype, itc_docno, itc_slno));
CREATE TABLE store_issue (si_no varchar(20) NOT NULL, sid_date date NOT NULL, ou_code varchar(10) NOT NULL REFERENCES outlet, st_code varchar(10) NOT NULL,
  itc_doctype varchar(5) NOT NULL, itc_docno varchar(20) NOT NULL, itc_slno int NOT NULL, sin_qty numeric(12,3) NOT NULL,
  FOREIGN KEY (st_code, itc_doctype, itc_docno, itc_slno) REFERENCES item_batch);
CREATE TABLE store_return_master (smc_slno serial PRIMARY KEY, sm_no varchar(20) NOT NULL, smd_date date NOT NULL DEFAULT CURRENT_DATE,
  st_code varchar(10) NOT NULL REFERENCES store, ou_code varchar(10) NOT NULL REFERENCES outlet, smc_mhcode varchar(10) NOT NULL REFERENCES multi_hospital,
  smc_ouctype char(1), smc_returby varchar(100), smc_recvdby varchar(100), smn_amount numeric(14,2) NOT NULL, smc_entremarks varchar(500),
  smc_type char(1), smc_mark char(1), smc_user varchar(20), smc_finyr varchar(10));
CREATE TABLE store_return_detl (smc_slno int NOT NULL REFERENCES store_return_master, it_code varchar(10) NOT NULL REFERENCES item, itc_batchno varchar(30) NOT NULL,
  itc_doctype varchar(5) NOT NULL, itc_docno varchar(20) NOT NULL, itc_slno int NOT NULL, si_no varchar(20), itd_expdate date,
  srn_qty numeric(12,3) NOT NULL, srn_rate numeric(12,2) NOT NULL, srn_amount numeric(14,2) NOT NULL);

INSERT INTO hospital_settings VALUES (2, 2);
INSERT INTO financial_year SELECT y || '-' || (y + 1), make_date(y, 4, 1), make_date(y + 1, 3, 31) FROM generate_series(2015, 2045) y;
INSERT INTO multi_hospital VALUES ('MH1', 'City Clinic', 'Y'), ('MH2', 'Lake Clinic', 'N');
INSERT INTO store VALUES ('ST1', 'Main Pharmacy Store', 0);
INSERT INTO outlet VALUES ('OU1', 'Ward A', 'Y'), ('OU2', 'Casualty Counter', 'N'), ('OU3', 'Clinic Counter', 'N');
INSERT INTO item_category VALUES ('DRG', 'Drugs', 'Y', 'Y'), ('CON', 'Consumables', 'N', 'Y');
INSERT INTO item VALUES ('IT1', 'PARACETAMOL 500MG TAB', 'DRG'), ('IT2', 'AMOXICILLIN 250MG CAP', 'DRG'), ('IT3', 'COTTON ROLL 500G', 'CON');
INSERT INTO item_batch VALUES
  ('ST1', 'GRN', 'G001', 1, 'IT1', 'PCM01', CURRENT_DATE + 400, CURRENT_DATE - 3200, 'SU1', 1.50, 2.00, 'P', 'M', 10, 100, 'TX5', '8901001', 0, 500),
  ('ST1', 'GRN', 'G001', 2, 'IT2', 'AMX07', CURRENT_DATE + 300, CURRENT_DATE - 3200, 'SU1', 4.00, 5.25, 'P', 'M', 10, 50, 'TX5', '8901002', 1, 200),
  ('ST1', 'GRN', 'G002', 1, 'IT3', '', CURRENT_DATE + 900, CURRENT_DATE - 3200, 'SU2', 30.00, 40.00, 'P', 'M', 1, 1, 'TX0', '8901003', 0, 80);
-- issues to Ward A 10 days, 100 days, 500 days and 3000 days ago; none to the Clinic Counter
INSERT INTO store_issue VALUES
  ('SI101', CURRENT_DATE - 10, 'OU1', 'ST1', 'GRN', 'G001', 1, 20),
  ('SI102', CURRENT_DATE - 100, 'OU1', 'ST1', 'GRN', 'G001', 2, 30),
  ('SI103', CURRENT_DATE - 500, 'OU1', 'ST1', 'GRN', 'G002', 1, 5),
  ('SI104', CURRENT_DATE - 3000, 'OU1', 'ST1', 'GRN', 'G001', 1, 40),
  ('SI105', CURRENT_DATE - 20, 'OU2', 'ST1', 'GRN', 'G001', 1, 15);

-- Tables that the store dashboard reads and writes, and the dashboard settings that ship with it.
CREATE TABLE users (usc_code text PRIMARY KEY, usc_name text NOT NULL);
CREATE TABLE user_groups (usc_code text REFERENCES users, hoc_code text, grp_key text NOT NULL, PRIMARY KEY (usc_code, hoc_code));
CREATE TABLE dashboard_settings (db_code text PRIMARY KEY, grp_key text NOT NULL, dbc_module text NOT NULL, dbn_order int NOT NULL,
  dbc_uniqueid text NOT NULL, dbc_displayname text NOT NULL, dbc_dashboardnote text, graphtype text, graphdimension text);
CREATE TABLE store_counters (stc_code text PRIMARY KEY, stc_name text NOT NULL, hoc_code text NOT NULL);
CREATE TABLE suppliers (suc_code text PRIMARY KEY, suc_name text NOT NULL);
CREATE TABLE items (itc_code text PRIMARY KEY, itc_desc text NOT NULL, itn_minqty numeric NOT NULL, itn_maxqty numeric NOT NULL);
CREATE TABLE purchase_orders (po_no text PRIMARY KEY, pod_date date NOT NULL, stc_code text REFERENCES store_counters,
  suc_code text REFERENCES suppliers, usc_code text REFERENCES users, poc_status char(1) NOT NULL); -- P pending, C completed
CREATE TABLE po_lines (po_no text REFERENCES purchase_orders, itc_code text REFERENCES items, pon_amount numeric NOT NULL);
CREATE TABLE stock (stc_code text REFERENCES store_counters, itc_code text REFERENCES items, itc_batchno text NOT NULL,
  itd_expdate date, itn_qoh numeric NOT NULL);
CREATE TABLE issues (stc_code text REFERENCES store_counters, isd_date date NOT NULL, isn_amount numeric NOT NULL);
CREATE TABLE pending_requests (prn_slno serial PRIMARY KEY, stc_code text REFERENCES store_counters, prc_status char(1) NOT NULL DEFAULT 'P',
  prc_cancelby text, prd_canceldate timestamp, prc_remarks text); -- P pending, X cancelled

INSERT INTO dashboard_settings VALUES
 ('PS1', 'DEFAULT', 'PS', 1, 'PURCHASEORDERS', 'Purchase Orders', 'Purchase orders of the counter', NULL, NULL),
 ('PS2', 'DEFAULT', 'PS', 2, 'ALERTMESSAGES', 'Alert Messages', 'Expiry and stock alerts', NULL, NULL),
 ('PS3', 'DEFAULT', 'PS', 3, 'PURCHASEANDISSUE', 'Purchase and Issue', 'Amounts purchased and issued', 'MSColumn', '3D'),
 ('PS4', 'DEFAULT', 'PS', 4, 'TOP10SUPPLIERS', 'Top 10 Items / Suppliers', 'By count or cost of purchase orders', 'Column', '3D');

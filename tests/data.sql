-- Test data, dates relative to today; loaded again before each test run.
TRUNCATE users, user_groups, store_counters, suppliers, items, purchase_orders, po_lines, stock, issues, pending_requests RESTART IDENTITY CASCADE;
DELETE FROM dashboard_settings WHERE grp_key <> 'DEFAULT';
INSERT INTO users VALUES ('U1', 'asha nair'), ('U2', 'ravi kumar'), ('U3', 'no group');
INSERT INTO user_groups VALUES ('U1', 'HO1', 'DEFAULT'), ('U2', 'HO1', 'SEVEN');
INSERT INTO dashboard_settings SELECT 'S' || n, 'SEVEN', 'PS', n, 'TILE' || n, 'Tile ' || n, '', '', '' FROM generate_series(1, 7) n;
INSERT INTO store_counters VALUES ('C1', 'Main Store', 'HO1'), ('C2', 'OP Pharmacy', 'HO1'), ('C9', 'Elsewhere', 'HO9');
INSERT INTO suppliers VALUES ('S1', 'Alpha Pharma'), ('S2', 'Beta Meds');
INSERT INTO items VALUES ('I1', 'paracetamol 500', 100, 1000), ('I2', 'amoxicillin 250', 50, 200), ('I3', 'cetirizine 10', 10, 100);
INSERT INTO purchase_orders VALUES
 ('PO-101', current_date - 2, 'C1', 'S1', 'U1', 'P'), ('PO-102', current_date - 5, 'C1', 'S2', 'U1', 'C'),
 ('PO-103', current_date - 15, 'C1', 'S1', 'U2', 'C'), ('PO-104', current_date - 400, 'C1', 'S1', 'U1', 'C'),
 ('PO-201', current_date - 1, 'C2', 'S2', 'U1', 'P');
INSERT INTO po_lines VALUES ('PO-101', 'I1', 100), ('PO-102', 'I2', 500), ('PO-102', 'I1', 50), ('PO-103', 'I3', 20),
 ('PO-104', 'I1', 30), ('PO-201', 'I3', 70);
INSERT INTO stock VALUES
 ('C1', 'I1', 'B-EXP1', current_date + 10, 20), ('C1', 'I1', 'B-OK', current_date + 300, 30),
 ('C1', 'I2', 'B-OLD', current_date - 40, 300), ('C1', 'I3', 'B-EXP2', current_date - 10, 50),
 ('C1', 'I3', 'B-ZERO', current_date + 5, 0), ('C2', 'I1', 'B-C2', current_date + 3, 5);
INSERT INTO issues VALUES ('C1', current_date - 3, 200), ('C1', current_date - 400, 40);
INSERT INTO pending_requests (stc_code) VALUES ('C1'), ('C1'), ('C1');

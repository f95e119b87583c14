-- Demo data: one depot, one consignment with an extra charge, and the GL matrix rows it posts to.
DO $$ BEGIN EXECUTE (SELECT 'TRUNCATE ' || string_agg(quote_ident(tablename), ', ') FROM pg_tables WHERE schemaname = 'public'); END $$;
INSERT INTO Param (ID, Param, Code, Description, NumField1) VALUES
  (1, 'YES_NO', 'YES', 'Yes', 0), (2, 'YES_NO', 'NO', 'No', 0),
  (10, 'GL_MATRIX_NAME', 'SALES_ACC', 'Sales', 0), (11, 'GL_MATRIX_NAME', 'SALES_LOC', 'Sales location', 20),
  (12, 'GL_MATRIX_NAME', 'TAX', 'Tax', 0), (13, 'GL_MATRIX_NAME', 'TRADE_DEBTORS', 'Trade debtors', 0),
  (20, 'MATRIX_TABLE', 'DEPOT', 'Depot', 0), (30, 'INVOICE_RECORD_TYPE', 'INV', 'Invoice', 1);
INSERT INTO GL_Matrix (GL_MatrixCodeID, GLMatrixTableTypeID_1, GL_MatrixTableID_1, AccountID, LocationID) VALUES
  (10, 0, 0, 4000, 0), (11, 20, 1, 0, 7), (12, 0, 0, 2200, 7), (13, 0, 0, 1100, 7);
INSERT INTO TMS_Depot (ID, Code, Description) VALUES (1, 'SYD', 'Sydney');
INSERT INTO Debtor (ID, Code, Name) VALUES (1, 'ACME', 'Acme Freight');
INSERT INTO TMS_Consignment (ID, Consignment_Number, PickupDepotID, SubTotal, ExtraCharges, Tax) VALUES (1, 'CN-1', 1, 200, 15, 21.50);
INSERT INTO TMS_ConsignmentExtraCharge (ConsignmentID, ChargeID, GLAccountID, Total) VALUES (1, 5, 4100, 15);

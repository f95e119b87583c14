-- Test seed: emptied tables, then the parameter rows that every test shares (see Seed in HostDb.vb).
DO $$ BEGIN EXECUTE (SELECT 'TRUNCATE ' || string_agg(quote_ident(tablename), ', ') FROM pg_tables WHERE schemaname = 'public'); END $$;
INSERT INTO Param (ID, Param, Code, Description) VALUES (11, 'YES_NO', 'YES', 'Yes'), (12, 'YES_NO', 'NO', 'No'),
  (1, 'SALES_DIST_METHOD', 'DEFAULT_GL', 'Default GL account'), (2, 'SALES_DIST_METHOD', 'CUST_GROUP', 'Customer group');
INSERT INTO Param (ID, Param, Code, Description) VALUES
  (101, 'GL_MATRIX_NAME', 'SALES_ACC', 'Sales'), (102, 'GL_MATRIX_NAME', 'SALES_ACC_BY_ROUTE_TYPE', 'Sales by route type'),
  (103, 'GL_MATRIX_NAME', 'SALES_ACC_BY_FREIGHT_TYPE', 'Sales by freight type'),
  (104, 'GL_MATRIX_NAME', 'SALES_ACC_FOR_CONSOL_CONS', 'Sales for consolidated consignments'),
  (105, 'GL_MATRIX_NAME', 'SALES_LOC', 'Sales location'), (106, 'GL_MATRIX_NAME', 'SALES_LOC_DEFAULT', 'Default sales location'),
  (107, 'GL_MATRIX_NAME', 'TAX', 'Tax'), (108, 'GL_MATRIX_NAME', 'SERVICETAX', 'Service tax'),
  (109, 'GL_MATRIX_NAME', 'TRADE_DEBTORS', 'Trade debtors'), (110, 'GL_MATRIX_NAME', 'TRADE_DEBTORS_BY_CUSTGROUP', 'Trade debtors by group'),
  (111, 'GL_MATRIX_NAME', 'FOREIGN_CURRENCY_ROUNDING', 'Rounding'), (112, 'GL_MATRIX_NAME', 'FOREIGN_TRADE_DEBTOR', 'Foreign debtors'),
  (113, 'GL_MATRIX_NAME', 'FOREIGN_TRADE_CREDITOR', 'Foreign creditors'),
  (114, 'GL_MATRIX_NAME', 'FOREIGN_CURRENCY_REALISED_LOSS', 'Realised loss'),
  (115, 'GL_MATRIX_NAME', 'WAREHOUSE_LOCATION', 'Warehouse location'), (116, 'GL_MATRIX_NAME', 'STOCK_SALES', 'Stock sales'),
  (117, 'GL_MATRIX_NAME', 'SALES_PRODUCT_TYPE', 'Sales by product type'), (118, 'GL_MATRIX_NAME', 'CUST_GROUP_SALES', 'Group sales'),
  (119, 'GL_MATRIX_NAME', 'CUST_GROUP_DISCOUNT', 'Group discount'), (120, 'GL_MATRIX_NAME', 'CASHRECEIPT_WTAX', 'Receipt withholding tax'),
  (121, 'GL_MATRIX_NAME', 'CASHRECEIPT_ADJUSTMENTS', 'Receipt adjustments'), (122, 'GL_MATRIX_NAME', 'SALES_DISCOUNT', 'Sales discount'),
  (123, 'GL_MATRIX_NAME', 'SALES_EC_DISCOUNT', 'Charge discount'), (124, 'GL_MATRIX_NAME', 'HEAD_OFFICE_COST_CENTRE', 'Head office'),
  (125, 'GL_MATRIX_NAME', 'DEPOT_COST_CENTRE', 'Depot cost centre'), (126, 'GL_MATRIX_NAME', 'COGS_SALES_FREIGHT_ACCT', 'COGS freight'),
  (127, 'GL_MATRIX_NAME', 'SALES_FREIGHT_PROVISION_ACCT', 'Freight provision'), (128, 'GL_MATRIX_NAME', 'SALES_COGS', 'COGS'),
  (129, 'GL_MATRIX_NAME', 'SALES_RAW_STOCK', 'Raw stock'), (130, 'GL_MATRIX_NAME', 'SALES_LABOUR', 'Labour'),
  (131, 'GL_MATRIX_NAME', 'SALES_LABOUR_VARIANCE', 'Labour variance'), (132, 'GL_MATRIX_NAME', 'TAX_PURCHASE', 'Purchase tax'),
  (133, 'GL_MATRIX_NAME', 'SERVICETAX_PURCHASE', 'Purchase service tax'), (134, 'GL_MATRIX_NAME', 'TRADE_CREDITOR', 'Trade creditors'),
  (135, 'GL_MATRIX_NAME', 'TRADE_CREDITORS_BY_CREDGROUP', 'Creditors by group'), (136, 'GL_MATRIX_NAME', 'DISCOUNT_PURCHASE', 'Purchase discount'),
  (137, 'GL_MATRIX_NAME', 'CREDPAYMENT_WTAX', 'Payment withholding tax'), (138, 'GL_MATRIX_NAME', 'CREDPAYMENT_ADJUSTMENTS', 'Payment adjustments'),
  (139, 'GL_MATRIX_NAME', 'WARRANTY_CLAIM', 'Warranty claims'), (140, 'GL_MATRIX_NAME', 'SETT_DISCOUNT', 'Settlement discount'),
  (141, 'GL_MATRIX_NAME', 'ASSET_DEPR_DEFAULT', 'Accumulated depreciation'), (142, 'GL_MATRIX_NAME', 'ASSET_DEPR_CATEG', 'Depreciation by category'),
  (143, 'GL_MATRIX_NAME', 'SUSPENSE', 'Suspense'), (144, 'GL_MATRIX_NAME', 'MIC', 'MANIFEST_INV_COST'),
  (145, 'GL_MATRIX_NAME', 'MIAF', 'MANIFEST_INV_ADMIN_FEE');
INSERT INTO Param (ID, Param, Code, Description) VALUES
  (201, 'MATRIX_TABLE', 'DEPOT', 'Depot'), (202, 'MATRIX_TABLE', 'WAREHOUSE', 'Warehouse'), (203, 'MATRIX_TABLE', 'PROD_TYPE', 'Product type'),
  (204, 'MATRIX_TABLE', 'SALES_ORDER_TYPE', 'Sales order type'), (205, 'MATRIX_TABLE', 'CUST_GROUP', 'Customer group'),
  (206, 'MATRIX_TABLE', 'ASSET_CATEG', 'Asset category'), (207, 'MATRIX_TABLE', 'ROUTE_TYPE', 'Route type'),
  (208, 'MATRIX_TABLE', 'FREIGHT_TYPE', 'Freight type'), (209, 'MATRIX_TABLE', 'CREDITOR_GROUP', 'Creditor group'),
  (210, 'MATRIX_TABLE', 'CURRENCY', 'Currency'),
  (301, 'ROUTE_TYPE', '0', 'Local'), (302, 'ROUTE_TYPE', '1', 'Shipping');
INSERT INTO Param (ID, Param, Code, Description, NumField1) VALUES
  (311, 'INVOICE_RECORD_TYPE', 'INV', 'Invoice', 1), (312, 'INVOICE_RECORD_TYPE', 'CRN', 'Credit note', 2),
  (314, 'INVOICE_RECORD_TYPE', 'SINV', 'Service invoice', 4), (315, 'INVOICE_RECORD_TYPE', 'SCRN', 'Service credit note', 5);

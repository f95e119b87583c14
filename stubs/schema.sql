-- Stand-in for the host's SQL Server database: the tables that src's SQL and the stand-in loaders
-- read. Money columns are numeric, ids bigint, flags integer.
SET client_min_messages = warning;
DROP SCHEMA IF EXISTS public CASCADE;
CREATE SCHEMA public;

CREATE TABLE Param (ID bigint PRIMARY KEY, Param text NOT NULL, Code text NOT NULL DEFAULT '',
  Description text NOT NULL DEFAULT '', NumField1 numeric NOT NULL DEFAULT 0, NumField2 numeric NOT NULL DEFAULT 0,
  NumField3 numeric NOT NULL DEFAULT 0, NumField4 numeric NOT NULL DEFAULT 0, NumField5 numeric NOT NULL DEFAULT 0,
  FlagField1 integer NOT NULL DEFAULT 0, FlagField2 integer NOT NULL DEFAULT 0, Active integer NOT NULL DEFAULT 1);
CREATE TABLE DefaultValue (GroupName text NOT NULL, Name text NOT NULL, Value text NOT NULL, PRIMARY KEY (GroupName, Name));
CREATE TABLE GL_Matrix (ID bigserial PRIMARY KEY, GL_MatrixCodeID bigint NOT NULL,
  GLMatrixTableTypeID_1 bigint NOT NULL DEFAULT 0, GL_MatrixTableID_1 bigint NOT NULL DEFAULT 0,
  GLMatrixTableTypeID_2 bigint NOT NULL DEFAULT 0, GL_MatrixTableID_2 bigint NOT NULL DEFAULT 0,
  GLMatrixTableTypeID_3 bigint NOT NULL DEFAULT 0, GL_MatrixTableID_3 bigint NOT NULL DEFAULT 0,
  GLMatrixTableTypeID_4 bigint NOT NULL DEFAULT 0, GL_MatrixTableID_4 bigint NOT NULL DEFAULT 0,
  GLMatrixTableTypeID_5 bigint NOT NULL DEFAULT 0, GL_MatrixTableID_5 bigint NOT NULL DEFAULT 0,
  AccountID bigint NOT NULL DEFAULT 0, LocationID bigint NOT NULL DEFAULT 0, CostCentreID bigint NOT NULL DEFAULT 0);

CREATE TABLE FMS_Account (ID bigint PRIMARY KEY, AccountNo text NOT NULL DEFAULT '', Description text NOT NULL DEFAULT '');
CREATE TABLE FMS_GL_CostCentre (ID bigint PRIMARY KEY, Code text NOT NULL DEFAULT '', Description text NOT NULL DEFAULT '');
CREATE TABLE FMS_GL_Account (ID bigint PRIMARY KEY, AccountID bigint NOT NULL DEFAULT 0, CostCentreID bigint NOT NULL DEFAULT 0,
  GL_AccountNo text NOT NULL DEFAULT '');
CREATE TABLE FMS_BankAccount (ID bigint PRIMARY KEY, GL_AccountID bigint NOT NULL DEFAULT 0, GL_LocationID bigint NOT NULL DEFAULT 0,
  CurrencyID bigint NOT NULL DEFAULT 0);
CREATE TABLE CompanyInfo (ID bigint PRIMARY KEY, OperCurrencyID bigint NOT NULL DEFAULT 0);
CREATE TABLE ModulesInstalled (ModuleID bigint PRIMARY KEY);

CREATE TABLE Debtor (ID bigint PRIMARY KEY, Code text NOT NULL DEFAULT '', Name text NOT NULL DEFAULT '',
  CostCentreID bigint NOT NULL DEFAULT 0, CustomGroupID bigint NOT NULL DEFAULT 0);
CREATE TABLE Creditor (ID bigint PRIMARY KEY, CreditorGroupID bigint NOT NULL DEFAULT 0);

CREATE TABLE TMS_Depot (ID bigint PRIMARY KEY, Code text NOT NULL DEFAULT '', Description text NOT NULL DEFAULT '');
CREATE TABLE TMS_Area (ID bigint PRIMARY KEY, DepotID bigint NOT NULL DEFAULT 0);
CREATE TABLE TMS_Consignment (ID bigint PRIMARY KEY, Consignment_Number text NOT NULL DEFAULT '',
  PickupDepotID bigint NOT NULL DEFAULT 0, DeliveryDepotID bigint NOT NULL DEFAULT 0, SenderAreaID bigint NOT NULL DEFAULT 0,
  ReceiverAreaID bigint NOT NULL DEFAULT 0, FreightTypeID bigint NOT NULL DEFAULT 0, RouteTypeID bigint NOT NULL DEFAULT 0,
  Consolidate integer NOT NULL DEFAULT 0, SubTotal numeric NOT NULL DEFAULT 0, ExtraCharges numeric NOT NULL DEFAULT 0,
  Tax numeric NOT NULL DEFAULT 0);
CREATE TABLE TMS_ExtraCharge (ID bigint PRIMARY KEY, Code text NOT NULL DEFAULT '', GLAccountID bigint NOT NULL DEFAULT 0,
  PricingCodePID bigint NOT NULL DEFAULT 0);
CREATE TABLE TMS_ConsignmentExtraCharge (ID bigserial PRIMARY KEY, ConsignmentID bigint NOT NULL, ChargeID bigint NOT NULL,
  GLAccountID bigint NOT NULL DEFAULT 0, Total numeric NOT NULL DEFAULT 0, _UseCostCentreFlag integer NOT NULL DEFAULT 0);
CREATE TABLE TMS_CNCredit (ID bigint PRIMARY KEY, SubTotal numeric NOT NULL DEFAULT 0, Tax numeric NOT NULL DEFAULT 0);
CREATE TABLE TMS_CNCreditLine (ID bigserial PRIMARY KEY, CNCreditID bigint NOT NULL, ConsignmentID bigint NOT NULL DEFAULT 0,
  DepotID bigint NOT NULL DEFAULT 0, _GLAccountID bigint NOT NULL DEFAULT 0, LineTotal numeric NOT NULL DEFAULT 0);
CREATE TABLE TMS_Manifest (ID bigint PRIMARY KEY, TruckID bigint NOT NULL DEFAULT 0, RouteCodeID bigint NOT NULL DEFAULT 0);
CREATE TABLE TMS_ManifestLine (ID bigserial PRIMARY KEY, ManifestID bigint NOT NULL, ConsignmentID bigint NOT NULL);
CREATE TABLE TMS_ManifestFleet (ID bigserial PRIMARY KEY, ManifestID bigint NOT NULL, FleetID bigint NOT NULL);
CREATE TABLE Fleet (ID bigint PRIMARY KEY, FleetNo text NOT NULL DEFAULT '', RegistrationNo text NOT NULL DEFAULT '',
  GL_CostCentreID bigint NOT NULL DEFAULT 0);
CREATE TABLE RouteHeader (ID bigint PRIMARY KEY, TotalKm numeric NOT NULL DEFAULT 0);

CREATE TABLE WMS_Warehouse (ID bigint PRIMARY KEY, Description text NOT NULL DEFAULT '');
CREATE TABLE CustomerOrderLine (ID bigserial PRIMARY KEY, CustomerOrderID bigint NOT NULL, ChargingMethodID bigint NOT NULL,
  LineTotal numeric NOT NULL DEFAULT 0);
CREATE TABLE CustomerOrderExtraCharges (ID bigserial PRIMARY KEY, CustomerOrderID bigint NOT NULL, ChargeID bigint NOT NULL,
  ChargeTotal numeric NOT NULL DEFAULT 0);
CREATE TABLE StockOrderLine (ID bigserial PRIMARY KEY, StockOrderID bigint NOT NULL, ServiceID bigint NOT NULL,
  LineTotal numeric NOT NULL DEFAULT 0);
CREATE TABLE StockOrderExtraCharges (ID bigserial PRIMARY KEY, StockOrderID bigint NOT NULL, ChargeID bigint NOT NULL,
  ChargeTotal numeric NOT NULL DEFAULT 0);
CREATE TABLE WMS_ServiceChargeLine (ID bigserial PRIMARY KEY, ServiceChargeID bigint NOT NULL, ChargeTypeID bigint NOT NULL,
  LineTotal numeric NOT NULL DEFAULT 0);
CREATE TABLE WMS_ServiceCreditLine (ID bigserial PRIMARY KEY, ServiceCreditID bigint NOT NULL, ChargeTypeID bigint NOT NULL,
  LineTotal numeric NOT NULL DEFAULT 0);

CREATE TABLE SalesOrder (ID bigint PRIMARY KEY, OrderTypeID bigint NOT NULL DEFAULT 0, CurrencyID bigint NOT NULL DEFAULT 0,
  ExchangeRate numeric NOT NULL DEFAULT 1);
CREATE TABLE SalesOrderExtraCharge (ID bigserial PRIMARY KEY, SalesOrderID bigint NOT NULL, ChargeID bigint NOT NULL,
  ChargeTotal numeric NOT NULL DEFAULT 0, LocalChargeTotal numeric NOT NULL DEFAULT 0, DiscAmount numeric NOT NULL DEFAULT 0,
  OnCostTotal numeric NOT NULL DEFAULT 0);
CREATE TABLE Product (ID bigint PRIMARY KEY, ProductTypeID bigint NOT NULL DEFAULT 0, MakeItem integer NOT NULL DEFAULT 0,
  SundryItem integer NOT NULL DEFAULT 0);
CREATE TABLE ProductCost (ID bigserial PRIMARY KEY, ProductID bigint NOT NULL, EffectiveDate date NOT NULL,
  CostPrice numeric NOT NULL DEFAULT 0, LabourCost numeric NOT NULL DEFAULT 0);
CREATE TABLE SalesOrderLine (ID bigserial PRIMARY KEY, SalesOrderID bigint NOT NULL, ProductID bigint NOT NULL,
  LineExtension numeric NOT NULL DEFAULT 0, DiscountAmount numeric NOT NULL DEFAULT 0, LocalLineExtension numeric NOT NULL DEFAULT 0,
  SOHQtyShipped numeric NOT NULL DEFAULT 0, UnitPrice numeric NOT NULL DEFAULT 0, UnitCost numeric NOT NULL DEFAULT 0,
  ManualCost integer NOT NULL DEFAULT 0);

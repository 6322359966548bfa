-- The FENDEVO database: every table and column that the library's SQL uses, with SQL Server types.
-- Run once on a new database by the installer (the model database G7Path\ModelDB\FendeVo.mdb).

CREATE TABLE Ixnorel (VersionNumber NVARCHAR(20));
INSERT INTO Ixnorel (VersionNumber) VALUES ('1.0');

CREATE TABLE Config (
  CompanyCode NVARCHAR(10) NOT NULL PRIMARY KEY,
  B2CPaymentTypeCompanyCode NVARCHAR(10), B2CPaymentTypeCode NVARCHAR(10),
  B2CPaymentMICompanyCode NVARCHAR(10), B2CPaymentMICode NVARCHAR(10),
  SaleTimeLimit DATETIME, ACType INT,
  OrderPaymentTypeCompanyCode NVARCHAR(10), OrderPaymentTypeCode NVARCHAR(10),
  PublishWarning INT, PITCash NVARCHAR(64), PITCreditCard NVARCHAR(64),
  AddPayment1 NVARCHAR(64), AddPayment2 NVARCHAR(64), AddPay1Attribute NVARCHAR(64), AddPay2Attribute NVARCHAR(64));
CREATE TABLE [370Config] (CompanyCode NVARCHAR(10) NOT NULL PRIMARY KEY, Url NVARCHAR(256));
CREATE TABLE HS2Config (
  CompanyCode NVARCHAR(10) NOT NULL PRIMARY KEY, HostName NVARCHAR(64), PortNumber INT,
  IssuerId INT, ReceiverId INT, DayChange DATETIME);
CREATE TABLE [370WebCashDesk] (
  CompanyCode NVARCHAR(10) NOT NULL, ContractorId INT NOT NULL, CashDeskId INT NOT NULL,
  ClientID NVARCHAR(64), UserName NVARCHAR(64), Password NVARCHAR(64), TicketSellerId NVARCHAR(50),
  TicketSellerName NVARCHAR(64), PointOfSaleName NVARCHAR(64),
  PRIMARY KEY (CompanyCode, ContractorId, CashDeskId));
CREATE TABLE ConfigOCC (
  Partner_CompanyCode NVARCHAR(10) NOT NULL, Partner_Code NVARCHAR(10) NOT NULL, Url NVARCHAR(256),
  ClientName NVARCHAR(64), UserName NVARCHAR(64), Password NVARCHAR(64),
  PRIMARY KEY (Partner_CompanyCode, Partner_Code));
CREATE TABLE SupportedLanguage (
  CompanyCode NVARCHAR(10) NOT NULL, LanguageCode INT NOT NULL, PRIMARY KEY (CompanyCode, LanguageCode));
CREATE TABLE SupportedManufacturer (
  CompanyCode NVARCHAR(10) NOT NULL, ManufacturerCode NVARCHAR(10) NOT NULL, ManufacturerLabel NVARCHAR(64),
  PRIMARY KEY (CompanyCode, ManufacturerCode));
CREATE TABLE SupportedChipType (
  CompanyCode NVARCHAR(10) NOT NULL, ChipTypeCode INT NOT NULL, ChipTypeLabel NVARCHAR(64),
  PRIMARY KEY (CompanyCode, ChipTypeCode));

CREATE TABLE Partner (
  CompanyCode NVARCHAR(10) NOT NULL, Code NVARCHAR(10) NOT NULL, Label NVARCHAR(64),
  UserCompanyCode NVARCHAR(10), UserCode NVARCHAR(10), CashDeskCompanyCode NVARCHAR(10), CashDeskCode NVARCHAR(10),
  Anonymous_CompanyCode NVARCHAR(10), Anonymous_ContactID NVARCHAR(20), Type INT,
  PRIMARY KEY (CompanyCode, Code));
CREATE TABLE PartnerB2B (
  Partner_CompanyCode NVARCHAR(10) NOT NULL, Partner_Code NVARCHAR(10) NOT NULL,
  ContractCustomer_CompanyCode NVARCHAR(10) NOT NULL, ContractCustomer_Code NVARCHAR(10) NOT NULL,
  TicketSellerID NVARCHAR(50),
  PRIMARY KEY (Partner_CompanyCode, Partner_Code, ContractCustomer_CompanyCode, ContractCustomer_Code));
CREATE TABLE Contract (
  CompanyCode NVARCHAR(10) NOT NULL, Code NVARCHAR(10) NOT NULL, Label NVARCHAR(64),
  CashDeskModelCompanyCode NVARCHAR(10), CashDeskModelCode NVARCHAR(10), PRIMARY KEY (CompanyCode, Code));
CREATE TABLE PartnerContract (
  Partner_CompanyCode NVARCHAR(10) NOT NULL, Partner_Code NVARCHAR(10) NOT NULL,
  Contract_CompanyCode NVARCHAR(10) NOT NULL, Contract_Code NVARCHAR(10) NOT NULL,
  ClientID NVARCHAR(64), Login NVARCHAR(64), Password NVARCHAR(64), LastPublishDate DATETIME,
  LastPublishState INT, PublishType INT, DepotAllowed BIT, FavouriteDomain INT,
  PRIMARY KEY (Partner_CompanyCode, Partner_Code, Contract_CompanyCode, Contract_Code));
CREATE TABLE PartnerContractLock (
  Partner_CompanyCode NVARCHAR(10) NOT NULL, Partner_Code NVARCHAR(10) NOT NULL,
  Contract_CompanyCode NVARCHAR(10) NOT NULL, Contract_Code NVARCHAR(10) NOT NULL, PublicationRunning BIT,
  PRIMARY KEY (Partner_CompanyCode, Partner_Code, Contract_CompanyCode, Contract_Code));
CREATE TABLE TicketCatalogue (
  Partner_CompanyCode NVARCHAR(10) NOT NULL, Partner_Code NVARCHAR(10) NOT NULL,
  Contract_CompanyCode NVARCHAR(10) NOT NULL, Contract_Code NVARCHAR(10) NOT NULL,
  InsertDate DATETIME, Catalogue NTEXT,
  PRIMARY KEY (Partner_CompanyCode, Partner_Code, Contract_CompanyCode, Contract_Code));
CREATE TABLE Contractor (
  Partner_CompanyCode NVARCHAR(10) NOT NULL, Partner_Code NVARCHAR(10) NOT NULL,
  Contract_CompanyCode NVARCHAR(10) NOT NULL, Contract_Code NVARCHAR(10) NOT NULL,
  InsertDate DATETIME, Contractor NTEXT,
  PRIMARY KEY (Partner_CompanyCode, Partner_Code, Contract_CompanyCode, Contract_Code));
CREATE TABLE PublishedTicket (
  InternalRef NVARCHAR(36) NOT NULL, CompanyCode NVARCHAR(10) NOT NULL,
  Partner_CompanyCode NVARCHAR(10), Partner_Code NVARCHAR(10), Contract_CompanyCode NVARCHAR(10), Contract_Code NVARCHAR(10),
  PriceGroupCompanyCode NVARCHAR(10), PriceGroupCode NVARCHAR(10), TicketCompanyCode NVARCHAR(10), TicketCode NVARCHAR(10),
  TicketMinUnit SMALLINT, TicketUsage SMALLINT, PriceCategoryID NVARCHAR(20), ProductID NVARCHAR(20),
  ConsumerCategoryID NVARCHAR(20), ProductCategoryID NVARCHAR(20), ValidityCategoryID NVARCHAR(20),
  InsertDate DATETIME, IsControlled BIT,
  PRIMARY KEY (CompanyCode, InternalRef));
CREATE TABLE PublishedProperty (
  PublishedTicket_CompanyCode NVARCHAR(10) NOT NULL, PublishedTicket_InternalRef NVARCHAR(36) NOT NULL,
  PKey NVARCHAR(64) NOT NULL, PValue NVARCHAR(1024),
  PRIMARY KEY (PublishedTicket_CompanyCode, PublishedTicket_InternalRef, PKey));

CREATE TABLE Contact (
  CompanyCode NVARCHAR(10) NOT NULL, ContactID NVARCHAR(20) NOT NULL, Abbreviation NVARCHAR(32),
  Salutation NVARCHAR(32), Phone NVARCHAR(64), MobilePhone NVARCHAR(64), Fax NVARCHAR(64), EMail NVARCHAR(64),
  Website NVARCHAR(64), UpdateNeeded BIT, DTAContactID NVARCHAR(36), ContactType INT,
  PRIMARY KEY (CompanyCode, ContactID));
CREATE TABLE B2C_Contact (
  CompanyCode NVARCHAR(10) NOT NULL, ContactID NVARCHAR(20) NOT NULL, Title NVARCHAR(32), FirstName NVARCHAR(64),
  MiddleName NVARCHAR(64), LastName NVARCHAR(256), AdditionalFirstName NVARCHAR(64), AdditionalLastName NVARCHAR(64),
  Gender INT, BirthDate DATETIME, Nationality NVARCHAR(64), AcceptsMailing BIT, ClientCode NVARCHAR(64), Photo IMAGE,
  PRIMARY KEY (CompanyCode, ContactID));
CREATE TABLE B2B_Contact (
  CompanyCode NVARCHAR(10) NOT NULL, ContactID NVARCHAR(20) NOT NULL, Name NVARCHAR(64), Description NVARCHAR(256),
  AdditionalName NVARCHAR(64), Iban NVARCHAR(64), Unique_Id NVARCHAR(64),
  ContractCustomer_CompanyCode NVARCHAR(10), ContractCustomer_Code NVARCHAR(10),
  PRIMARY KEY (CompanyCode, ContactID));
CREATE TABLE Group_Contact (
  CompanyCode NVARCHAR(10) NOT NULL, ContactID NVARCHAR(20) NOT NULL, Name NVARCHAR(64), Description NVARCHAR(256),
  PRIMARY KEY (CompanyCode, ContactID));
CREATE TABLE Address (
  Contact_CompanyCode NVARCHAR(10) NOT NULL, Contact_ContactID NVARCHAR(20) NOT NULL, InternalRef NVARCHAR(36) NOT NULL,
  Position INT, FirstAddress NVARCHAR(64), SecondAddress NVARCHAR(64), ThirdAddress NVARCHAR(64), FourthAddress NVARCHAR(64),
  City NVARCHAR(64), Region NVARCHAR(64), Country NVARCHAR(50), PostalCode NVARCHAR(16),
  PRIMARY KEY (Contact_CompanyCode, Contact_ContactID, InternalRef));
CREATE TABLE ContactAttribute (
  Contact_CompanyCode NVARCHAR(10) NOT NULL, Contact_ContactID NVARCHAR(20) NOT NULL, AKey NVARCHAR(32) NOT NULL,
  StringValue NVARCHAR(128), PRIMARY KEY (Contact_CompanyCode, Contact_ContactID, AKey));

CREATE TABLE [Order] (
  InternalRef NVARCHAR(64) NOT NULL PRIMARY KEY, OrderID NVARCHAR(32),
  Partner_CompanyCode NVARCHAR(10), Partner_Code NVARCHAR(10), Contract_CompanyCode NVARCHAR(10), Contract_Code NVARCHAR(10),
  CanceledOrderId NVARCHAR(32), Contact_CompanyCode NVARCHAR(10), Contact_ContactID NVARCHAR(20),
  TicketSellerID NVARCHAR(50), TicketSellerName NVARCHAR(64), OrderDate DATETIME, AccountingDate DATETIME,
  InsertDate DATETIME, PaymentTransactionCode NVARCHAR(64), VoucherNumber NVARCHAR(64),
  ConfirmationNumber NVARCHAR(32), DeliveryMode INT);
CREATE TABLE OrderItem (
  Order_InternalRef NVARCHAR(64) NOT NULL, OrderItemID NVARCHAR(36) NOT NULL, MainOrderItemID NVARCHAR(36),
  Contact_ContactID NVARCHAR(20), Contact_Companycode NVARCHAR(10), ProductID NVARCHAR(20),
  ConsumerCategoryID NVARCHAR(20), PriceCategoryID NVARCHAR(20), ValidityStartDate DATETIME,
  TicketPrice DECIMAL(18,4), Quantity INT, CurrencyCode NVARCHAR(5), IsDepotTicket BIT, OrderType INT,
  OperationType INT, CanceledQuantity INT, OrderItemType INT, ErrorCode INT, ErrorMessage NVARCHAR(64),
  IntegrationStatus INT, ReservationNumber NVARCHAR(20),
  PRIMARY KEY (Order_InternalRef, OrderItemID));
CREATE TABLE TicketItem (
  Order_InternalRef NVARCHAR(64) NOT NULL, OrderItemID NVARCHAR(36) NOT NULL, TicketItemID NVARCHAR(36) NOT NULL,
  Contact_ContactID NVARCHAR(20), Contact_Companycode NVARCHAR(10), IsCanceled BIT, TicketNumber INT,
  Identification NVARCHAR(50), IdentificationType INT, ReservationNumber NVARCHAR(20), ACReservationNumber NVARCHAR(64),
  IntegrationStatus INT, ErrorCode INT, ErrorMessage NVARCHAR(64), PermissionSerialNumber NVARCHAR(32),
  ACPermissionSerialNumber NVARCHAR(32),
  PRIMARY KEY (Order_InternalRef, OrderItemID, TicketItemID));
CREATE TABLE OrderAttribute (
  Order_InternalRef NVARCHAR(64) NOT NULL, AKey NVARCHAR(128) NOT NULL, Type INT, StringValue NVARCHAR(1024),
  ImageValue IMAGE, PRIMARY KEY (Order_InternalRef, AKey));
CREATE TABLE OrderItemAttribute (
  Order_InternalRef NVARCHAR(64) NOT NULL, OrderItemID NVARCHAR(36) NOT NULL, AKey NVARCHAR(128) NOT NULL,
  Type INT, StringValue NVARCHAR(1024), ImageValue IMAGE, PRIMARY KEY (Order_InternalRef, OrderItemID, AKey));
CREATE TABLE TicketItemAttribute (
  Order_InternalRef NVARCHAR(64) NOT NULL, OrderItemID NVARCHAR(36) NOT NULL, TicketItemID NVARCHAR(36) NOT NULL,
  AKey NVARCHAR(128) NOT NULL, Type INT, StringValue NVARCHAR(1024), ImageValue IMAGE,
  PRIMARY KEY (Order_InternalRef, OrderItemID, TicketItemID, AKey));

CREATE TABLE Counter (CKey NVARCHAR(64) NOT NULL PRIMARY KEY, CValue INT);
CREATE TABLE AuditLog (
  Partner_CompanyCode NVARCHAR(10), Partner_Code NVARCHAR(10), Contract_CompanyCode NVARCHAR(10), Contract_Code NVARCHAR(10),
  LogType INT, Service INT, State NTEXT, InsertDate DATETIME);

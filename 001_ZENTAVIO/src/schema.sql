-- The configuration database: the tables and columns that the program's SQL names. Under Mono the
-- configuration file is an SQLite database made from this file (see README.md). tblParams has no
-- ID, since AppParamsMDB.SaveValue inserts group, name and value without a column list.
CREATE TABLE tblParams (ParamGroup text(50), ParamName text(50), ParamValue text);
CREATE TABLE tblLog (ID integer PRIMARY KEY AUTOINCREMENT, LogDateTime datetime DEFAULT (datetime('now', 'localtime')), LogText text);
CREATE TABLE tblAccLookup (ID integer PRIMARY KEY AUTOINCREMENT, PubEan text(50), PubName text(255), AccountRef text(50),
    InvoiceNLCode text(50), CreditNLCode text(50), DeptNo text(10), InvTaxCodeZ text(10), InvTaxCodeNZ text(10));
CREATE TABLE zttblStatementTrans (ID integer PRIMARY KEY AUTOINCREMENT, BsSan text(50), BsEan text(50), BsName text(255),
    PubSan text(50), PubEan text(50), PubName text(255), DeliverySan text(50), DeliveryEan text(50), Transactiondate text(20),
    TransactionNo text(50), DueDate text(20), TransType text(10), OriginalValue double, VatElement double, OsValue double,
    OsVatElement double, CurrentStatus text(10), InvoiceNo text(50), CurrencyCode text(10));
CREATE TABLE zttblPaymentTrans (ID integer PRIMARY KEY AUTOINCREMENT, BsSan text(50), PubSan text(50), PubEan text(50),
    PubName text(255), Transactiondate text(20), TransactionNo text(50), DueDate text(20), TransType text(10),
    OriginalValue double, VatElement double, OsValue double, OsVatElement double, PaidAmount double, PayDate text(20),
    CurrentStatus text(10), CurrencyCode text(10), DeliverySan text(50));

USE [{CompanyName}]

CREATE TABLE SettingsTable (
    ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    DatabaseVersion int NULL,
    CashSalesInclVAT bit NULL,
    CashWelcomeMessage nvarchar(100) NULL,
    CashReceiptAdvertisingTextOnTop nvarchar(max) NULL,
    CashReceiptAdvertisingTextOnBottom nvarchar(max) NULL,
    CustomerOrderOurReference nvarchar(100) NULL,
    CashAccountNumber int NULL,
    CardAccountNumber int NULL,
    GiftCertificateAccountNumber int NULL,
    AbstractionAccountNumber int NULL,
    RoundOffAccountNumber int NULL,
    Vat1AccountNumber int NULL,
    Vat2AccountNumber int NULL,
    Vat3AccountNumber int NULL,
    ReceiptLogoFontSize int NULL
)

INSERT INTO SettingsTable (DatabaseVersion) VALUES (1)

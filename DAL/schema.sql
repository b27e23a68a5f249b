-- The database of the practice: the tables and columns the parts use, then the rows the parts need.
CREATE TABLE Patients (
  [PatientID] UNIQUEIDENTIFIER NOT NULL PRIMARY KEY,
  [ParentID] UNIQUEIDENTIFIER NULL,
  [DateCreated] DATETIME NOT NULL DEFAULT GETDATE(),
  [FirstName] NVARCHAR(255) NULL,
  [LastName] NVARCHAR(255) NULL,
  [KnownAs] NVARCHAR(255) NULL,
  [DOB] DATETIME NULL,
  [MedicareNumber] NVARCHAR(255) NULL,
  [MedicareOrdinal] NVARCHAR(255) NULL,
  [MedicareExpiry] DATETIME NULL,
  [Title] NVARCHAR(255) NULL,
  [WorkPhone] NVARCHAR(255) NULL,
  [MobilePhone] NVARCHAR(50) NULL,
  [Fax] NVARCHAR(255) NULL,
  [Email] NVARCHAR(255) NULL,
  [Inactive] BIT NULL,
  [Deceased] BIT NULL,
  [ReminderCall] BIT NULL,
  [AdjustOnParent] BIT NULL,
  [PreferredDoctorID] UNIQUEIDENTIFIER NULL,
  [PreferredTableID] UNIQUEIDENTIFIER NULL,
  [Notes] NVARCHAR(MAX) NULL,
  [ProgramID] UNIQUEIDENTIFIER NULL,
  [StartDate] DATETIME NULL,
  [EndDate] DATETIME NULL,
  [Occupation] NVARCHAR(255) NULL,
  [Hobbies] NVARCHAR(255) NULL,
  [Warning] NVARCHAR(MAX) NULL,
  [BabyDue] BIT NULL,
  [BabyDueDate] DATETIME NULL,
  [Employer] NVARCHAR(255) NULL,
  [CaseNotes] NVARCHAR(MAX) NULL,
  [Adjustment] NVARCHAR(MAX) NULL,
  [RecommendedProgramID] UNIQUEIDENTIFIER NULL,
  [Fingerprint] VARBINARY(MAX) NULL,
  [OldSystemID] NVARCHAR(255) NULL,
  [NeedReview] BIT NULL,
  [NeedReviewDate] DATETIME NULL,
  [EndOfProgramProcessComplete] BIT NULL,
  [Barcode] NVARCHAR(255) NULL,
  [SuppressEducationalDocuments] BIT NULL,
  [PercentDiscount] REAL NOT NULL DEFAULT 0,
  [Cancelled] BIT NULL,
  [CancellationReason] NVARCHAR(255) NULL,
  [CancellationDate] DATETIME NULL,
  [ReferredByPatientID] UNIQUEIDENTIFIER NULL,
  [ReferredByPromotionID] UNIQUEIDENTIFIER NULL,
  [KeepWithPreferredDC] BIT NOT NULL DEFAULT 0,
  [Adjustment2] NVARCHAR(MAX) NULL,
  [AllowNoFurtherAppointments] BIT NOT NULL DEFAULT 0,
  [ProviderID] INT NULL,
  [ProviderAccount] NVARCHAR(255) NULL,
  [ProviderBalance] DECIMAL(18,2) NULL,
  [ProviderVisits] INT NULL,
  [ProviderMaxVisits] INT NULL,
  [ProviderMaxBalance] DECIMAL(18,2) NULL,
  [ProviderCaseNotes] NVARCHAR(MAX) NULL,
  [ProviderDiscount] DECIMAL(18,2) NULL,
  [ProviderStartDate] DATETIME NULL,
  [ProviderEndDate] DATETIME NULL,
  [OffProgramOneTimePay] BIT NULL,
  [OffProgramSchedulePay] BIT NULL,
  [OffProgramRetail] BIT NULL,
  [OffProgramScholarship] BIT NULL,
  [OffProgramPrecentDiscount] REAL NULL,
  [OffProgramPaymentClassID] UNIQUEIDENTIFIER NULL,
  [OffProgramPaymentType] NVARCHAR(255) NULL,
  [OffProgramCreditCardName] NVARCHAR(255) NULL,
  [OffProgramCreditCardNumber] NVARCHAR(255) NULL,
  [OffProgramCreditCardCVN] NVARCHAR(255) NULL,
  [OffProgramCreditCardExpiryMonth] NVARCHAR(255) NULL,
  [OffProgramCreditCardExpiryYear] INT NULL,
  [OffProgramCreditCardType] UNIQUEIDENTIFIER NULL,
  [ZTPaymentAccount] UNIQUEIDENTIFIER NULL,
  [OffProgramSchedulePayDeposit] DECIMAL(18,2) NULL,
  [OffProgramSchedulePayInstallments] DECIMAL(18,2) NULL,
  [OffProgramSchedulePayNoOfInstallments] TINYINT NULL,
  [OffProgramSchedulePayFrequency] NVARCHAR(255) NULL,
  [OffProgramSchedulePayStartDate] DATETIME NULL,
  [ReadablePatientID] NVARCHAR(255) NULL,
  [StopOnArrivalIfMoneyOwed] BIT NOT NULL DEFAULT 0,
  [OverrideLastnamefirstFirstnamelast] BIT NOT NULL DEFAULT 0,
  [Language] NVARCHAR(255) NULL,
  [ReminderCallForAppointment] BIT NOT NULL DEFAULT 0,
  [ReminderCallForAppointmentDate] DATETIME NOT NULL DEFAULT GETDATE(),
  [ReminderCallForAppointmentNote] NVARCHAR(255) NULL,
  [CardPatientID] NVARCHAR(255) NULL,
  [BypassHicaps] BIT NOT NULL DEFAULT 0,
  [OHWStatus] INT NULL,
  [OHWStatusDate] DATETIME NULL,
  [OHWStatusLog] NVARCHAR(MAX) NULL,
  [PIN] NVARCHAR(255) NULL,
  [MembershipFee] DECIMAL(18,2) NULL,
  [MembershipFrequency] NVARCHAR(255) NULL,
  [MembershipNextPayDate] DATETIME NULL,
  [PatientHook] NVARCHAR(255) NULL,
  [HarvestedEmail] NVARCHAR(255) NULL,
  [eWayToken] NVARCHAR(255) NULL
)
GO
CREATE TABLE Parents (
  [ParentID] UNIQUEIDENTIFIER NOT NULL PRIMARY KEY,
  [FamilyName] NVARCHAR(255) NULL,
  [Address1] NVARCHAR(255) NULL,
  [Address2] NVARCHAR(255) NULL,
  [Suburb] NVARCHAR(255) NULL,
  [State] NVARCHAR(255) NULL,
  [Postcode] NVARCHAR(255) NULL,
  [Country] NVARCHAR(255) NULL,
  [HomeEmail] NVARCHAR(255) NULL,
  [HomePhone] NVARCHAR(255) NULL,
  [HomeFax] NVARCHAR(255) NULL,
  [ReferredByPromotion] BIT NULL,
  [PromotionID] UNIQUEIDENTIFIER NULL,
  [ReferredByPatient] BIT NULL,
  [ReferredByPatientID] UNIQUEIDENTIFIER NULL,
  [StatementsByEmail] BIT NULL,
  [StatementEmail] NVARCHAR(255) NULL,
  [ChequeDrawer] NVARCHAR(255) NULL,
  [BankAndBranch] NVARCHAR(255) NULL,
  [CreditCardName] NVARCHAR(255) NULL,
  [CreditCardNumber] NVARCHAR(255) NULL,
  [CreditCardExpiry] DATETIME NULL,
  [CreditCardCVN] NVARCHAR(255) NULL,
  [CreditCardExpiryMonth] NVARCHAR(255) NULL,
  [CreditCardExpiryYear] INT NULL,
  [CreditCardType] UNIQUEIDENTIFIER NULL,
  [DeliverStatements] BIT NULL,
  [PaymentAndSaleLastSaveSelection] NVARCHAR(255) NULL,
  [MultiPaymentButtonLastSelection] NVARCHAR(255) NULL,
  [LastClickedPaymentButton] NVARCHAR(255) NULL,
  [IsHICAPSClickedForLastPayment] BIT NOT NULL DEFAULT 0,
  [HICAPSClick_Counter] INT NOT NULL DEFAULT 0,
  [HarvestedEmail] NVARCHAR(255) NULL
)
GO
CREATE TABLE BankAccounts (
  [BankAccountID] UNIQUEIDENTIFIER NOT NULL PRIMARY KEY,
  [AccountName] NVARCHAR(255) NULL,
  [AccountType] NVARCHAR(255) NULL,
  [ZTEmail] NVARCHAR(255) NULL,
  [PPReceiverEmail] NVARCHAR(255) NULL,
  [StripeApikey] NVARCHAR(255) NULL
)
GO
CREATE TABLE Ledgers (
  [LedgerID] UNIQUEIDENTIFIER NOT NULL PRIMARY KEY,
  [PatientID] UNIQUEIDENTIFIER NULL,
  [PatientsCareProgramID] UNIQUEIDENTIFIER NULL,
  [ParentID] UNIQUEIDENTIFIER NULL,
  [ProductID] UNIQUEIDENTIFIER NULL,
  [DoctorID] UNIQUEIDENTIFIER NULL,
  [UserID] UNIQUEIDENTIFIER NULL,
  [NeedsToPayID] UNIQUEIDENTIFIER NULL,
  [LedgerDate] DATETIME NULL,
  [Fee] DECIMAL(18,2) NOT NULL DEFAULT 0,
  [Billed] DECIMAL(18,2) NOT NULL DEFAULT 0,
  [Total] DECIMAL(18,2) NOT NULL DEFAULT 0,
  [PaidAmount] DECIMAL(18,2) NOT NULL DEFAULT 0,
  [Paid] BIT NOT NULL DEFAULT 0
)
GO
CREATE TABLE PatientsCarePrograms (
  [PatientsCareProgramID] UNIQUEIDENTIFIER NOT NULL PRIMARY KEY,
  [CreditCardName] NVARCHAR(255) NULL,
  [CreditCardNumber] NVARCHAR(255) NULL,
  [CreditCardExpiryMonth] NVARCHAR(255) NULL,
  [CreditCardExpiryYear] INT NULL
)
GO
CREATE TABLE LedgerPaymentJunction (
  [LedgerPaymentJunctionID] UNIQUEIDENTIFIER NOT NULL PRIMARY KEY,
  [LedgerID] UNIQUEIDENTIFIER NULL,
  [PaymentID] UNIQUEIDENTIFIER NULL,
  [PaymentNo] NVARCHAR(20) NULL,
  [PaidAmount] DECIMAL(18,2) NOT NULL DEFAULT 0
)
GO
CREATE TABLE Payments (
  [PaymentID] UNIQUEIDENTIFIER NOT NULL PRIMARY KEY,
  [ParentID] UNIQUEIDENTIFIER NULL,
  [Date] DATETIME NULL,
  [Amount] DECIMAL(18,2) NOT NULL DEFAULT 0,
  [PaymentMethodID] UNIQUEIDENTIFIER NULL,
  [ChequeBankAndBranch] NVARCHAR(255) NULL,
  [ChequeDrawer] NVARCHAR(255) NULL,
  [Notes] NVARCHAR(255) NULL,
  [BankAccountID] UNIQUEIDENTIFIER NULL,
  [ZTMachineName] NVARCHAR(255) NULL,
  [ReceiptNumber] NVARCHAR(255) NULL,
  [NeedsToPayID] UNIQUEIDENTIFIER NULL,
  [CreditCardName] NVARCHAR(50) NULL,
  [CreditCardExpiry] DATETIME NULL,
  [CreditCardNumber] NVARCHAR(255) NULL
)
GO
CREATE TABLE PaymentMethods (
  [PaymentMethodID] UNIQUEIDENTIFIER NOT NULL PRIMARY KEY,
  [Method] NVARCHAR(50) NOT NULL
)
GO
-- SystemProduct names the DAL.Models.Product.SystemProducts value a system product stands for.
CREATE TABLE Products (
  [ProductID] UNIQUEIDENTIFIER NOT NULL PRIMARY KEY,
  [ProductType] NVARCHAR(20) NULL,
  [SalePrice] DECIMAL(18,2) NOT NULL DEFAULT 0,
  [GST] BIT NOT NULL DEFAULT 0,
  [StateTaxApplies] BIT NOT NULL DEFAULT 0,
  [InsuranceCode] NVARCHAR(50) NULL,
  [InsuranceItem] BIT NOT NULL DEFAULT 0,
  [SystemProduct] NVARCHAR(50) NULL
)
GO
-- GST and StateTaxRate are fractions (0.1 is 10%).
CREATE TABLE SystemSettings (
  [SystemSettingsID] UNIQUEIDENTIFIER NOT NULL PRIMARY KEY,
  [CurrencyDecimalPlaces] INT NOT NULL DEFAULT 2,
  [GST] DECIMAL(18,4) NOT NULL DEFAULT 0,
  [StateTaxRate] DECIMAL(18,4) NOT NULL DEFAULT 0,
  [PracticeName] NVARCHAR(255) NULL,
  [SLModule] NVARCHAR(MAX) NULL,
  [SmtpServerTransID] UNIQUEIDENTIFIER NULL,
  [CCEmailandSMS] BIT NOT NULL DEFAULT 0,
  [PracticeEmail] NVARCHAR(255) NULL,
  -- The SmtpServer.EmailTypes name SMS go through, and the domain of the email-to-SMS provider.
  [SmsSmtpServer] VARCHAR(50) NOT NULL DEFAULT 'Marketing',
  [SmsProviderDomain] NVARCHAR(255) NULL,
  -- The marketing email server; PracticeTelephone .. PracticeFax: the practice's details in emails.
  [SmtpServerID] UNIQUEIDENTIFIER NULL,
  [PracticeAddress] NVARCHAR(255) NULL,
  [PracticeWebAddress] NVARCHAR(255) NULL,
  [PracticeTelephone] NVARCHAR(50) NULL,
  [PracticeFax] NVARCHAR(50) NULL,
  -- ZeroTouch: tries per payment, minutes between tries, minutes between passes, days of card expiry notice.
  [ZTMaximumAttempts] INT NOT NULL DEFAULT 3,
  [ZTRetryInverval] INT NOT NULL DEFAULT 1440,
  [ZTTransFrequency] INT NOT NULL DEFAULT 15,
  [ZTCCExpiryNotification] INT NOT NULL DEFAULT 30
)
GO
CREATE TABLE SmtpServers (
  [SmtpServerID] UNIQUEIDENTIFIER NOT NULL PRIMARY KEY,
  [Description] NVARCHAR(255) NULL,
  [ServerName] NVARCHAR(255) NULL,
  [Username] NVARCHAR(255) NULL,
  [Password] NVARCHAR(255) NULL,
  [IsSystem] BIT NOT NULL DEFAULT 0,
  [Port] INT NOT NULL DEFAULT 25
)
GO
-- Each email and SMS sent, and its states (as the ZeroTouch service's ApplyDbUpdates creates them).
CREATE TABLE EmailSmsItems (
  [EmailSmsItemID] UNIQUEIDENTIFIER NOT NULL PRIMARY KEY,
  [From] VARCHAR(500) NOT NULL,
  [To] VARCHAR(500) NOT NULL,
  [Body] VARCHAR(500) NULL,
  [Subject] VARCHAR(500) NULL,
  [Attachments] VARCHAR(500) NULL,
  [GeneratedBy] VARCHAR(100) NULL,
  [DateCreated] DATETIME NOT NULL,
  [MessageType] VARCHAR(50) NOT NULL,
  [MessageCategory] VARCHAR(50) NOT NULL,
  [Status] VARCHAR(50) NOT NULL,
  [StatusDate] DATETIME NOT NULL,
  [MessageId] VARCHAR(200) NULL,
  [UserID] UNIQUEIDENTIFIER NULL,
  [PatientID] UNIQUEIDENTIFIER NULL,
  [PatientDocumentID] UNIQUEIDENTIFIER NULL,
  [BatchID] UNIQUEIDENTIFIER NOT NULL DEFAULT '00000000-0000-0000-0000-000000000000'
)
GO
CREATE TABLE EmailSmsItemStates (
  [EmailSmsItemStateID] UNIQUEIDENTIFIER NOT NULL PRIMARY KEY,
  [EmailSmsItemID] UNIQUEIDENTIFIER NOT NULL,
  [Status] VARCHAR(50) NOT NULL,
  [StatusDate] DATETIME NOT NULL,
  [Details] VARCHAR(500) NULL,
  [UserID] UNIQUEIDENTIFIER NULL
)
GO
-- The last payment number handed out for each DAL.Models.SystemSettings.PaymentPrefixes value.
CREATE TABLE PaymentNumbers (
  [Prefix] NVARCHAR(20) NOT NULL PRIMARY KEY,
  [PrefixText] NVARCHAR(10) NOT NULL,
  [LastNumber] INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE Arrivals ([ArrivalID] UNIQUEIDENTIFIER NOT NULL PRIMARY KEY, [PatientID] UNIQUEIDENTIFIER NULL, [ParentID] UNIQUEIDENTIFIER NULL)
GO
-- Scheduled card payments of the ZeroTouch service (DAL.Models.NeedsToPay).
CREATE TABLE NeedsToPay ([NeedsToPayID] UNIQUEIDENTIFIER NOT NULL PRIMARY KEY, [PatientID] UNIQUEIDENTIFIER NULL, [ParentID] UNIQUEIDENTIFIER NULL,
  [ZTPaymentAccount] UNIQUEIDENTIFIER NULL, [Amount] DECIMAL(18,2) NOT NULL DEFAULT 0, [PaymentDate] DATETIME NULL,
  [CCHolderName] NVARCHAR(255) NULL, [CCNumber] NVARCHAR(255) NULL, [CCExpiryMonth] NVARCHAR(4) NULL, [CCExpiryYear] NVARCHAR(4) NULL,
  [PatientEmail] NVARCHAR(255) NULL, [PatientMobilePhone] NVARCHAR(50) NULL, [Status] NVARCHAR(20) NULL, [DetailedStatus] NVARCHAR(255) NULL,
  [NoOfAttempts] INT NOT NULL DEFAULT 0, [LastAttemptOn] DATETIME NULL, [ReceiptNumber] NVARCHAR(50) NULL,
  [TransactionDate] DATETIME NULL, [SettlementDate] DATETIME NULL, [ExpiryWarningSent] BIT NOT NULL DEFAULT 0)
GO
CREATE TABLE PatientsWorkshops ([PatientsWorkshopID] UNIQUEIDENTIFIER NOT NULL PRIMARY KEY, [PatientID] UNIQUEIDENTIFIER NULL, [ParentID] UNIQUEIDENTIFIER NULL)
GO
CREATE TABLE PatientsAppointments ([PatientsAppointmentID] UNIQUEIDENTIFIER NOT NULL PRIMARY KEY, [PatientID] UNIQUEIDENTIFIER NULL, [ParentID] UNIQUEIDENTIFIER NULL)
GO
CREATE TABLE ScheduledPayZeroTouch ([ScheduledPayZeroTouchID] UNIQUEIDENTIFIER NOT NULL PRIMARY KEY, [PatientID] UNIQUEIDENTIFIER NULL, [ParentID] UNIQUEIDENTIFIER NULL)
GO
CREATE TABLE ZeroTouchFailedPayments ([ZeroTouchFailedPaymentID] UNIQUEIDENTIFIER NOT NULL PRIMARY KEY, [PatientID] UNIQUEIDENTIFIER NULL, [ParentID] UNIQUEIDENTIFIER NULL)
GO
-- The card each patient keeps with a bank account's Stripe account (StripeSl.PatientStripeConfig).
CREATE TABLE PatientStripeCards ([PatientStripeCardID] UNIQUEIDENTIFIER NOT NULL PRIMARY KEY, [PatientID] UNIQUEIDENTIFIER NOT NULL,
  [BankAccountID] UNIQUEIDENTIFIER NOT NULL, [PaymentMethodId] NVARCHAR(255) NULL, [CustomerId] NVARCHAR(255) NULL,
  [Brand] NVARCHAR(50) NULL, [Last4] NVARCHAR(4) NULL, [CardExpiry] DATETIME NULL, [UpdatedOn] DATETIME NULL)
GO
INSERT INTO SystemSettings ([SystemSettingsID], [CurrencyDecimalPlaces], [GST], [StateTaxRate], [PracticeName], [SmtpServerTransID], [SmtpServerID], [CCEmailandSMS], [PracticeEmail], [SmsProviderDomain])
VALUES ('5E7A1C3B-0001-4000-8000-000000000001', 2, 0.1, 0, 'Demo Practice', '5E7A1C3B-0009-4000-8000-000000000001', '5E7A1C3B-0009-4000-8000-000000000001', 0, 'reception@demo-practice.example', 'sms.example')
GO
-- The practice's one mail server, also the system one: the SMTP sink stand-in (stubs/SmtpSink).
INSERT INTO SmtpServers ([SmtpServerID], [Description], [ServerName], [Username], [Password], [IsSystem], [Port])
VALUES ('5E7A1C3B-0009-4000-8000-000000000001', 'SMTP sink stand-in', '127.0.0.1', '', '', 1, 2525)
GO
INSERT INTO PaymentMethods ([PaymentMethodID], [Method]) VALUES
('5E7A1C3B-0002-4000-8000-000000000001', 'Pre-Paid Credit'),
('5E7A1C3B-0002-4000-8000-000000000002', 'Write Off'),
('5E7A1C3B-0002-4000-8000-000000000003', 'Transfer'),
('5E7A1C3B-0002-4000-8000-000000000004', 'Credit Card')
GO
INSERT INTO Products ([ProductID], [ProductType], [SalePrice], [SystemProduct]) VALUES
('5E7A1C3B-0003-4000-8000-000000000001', 'Payment', 0, 'WriteOff'),
('FD0D5D86-2CFB-416A-AE5D-24DDEFC75C1F', 'Payment', 0, 'PatientDirectDebit')
GO
INSERT INTO PaymentNumbers ([Prefix], [PrefixText], [LastNumber]) VALUES
('Payment', 'P', 0), ('WriteOff', 'WO', 0), ('Checkout', 'CO', 0), ('WebPayments', 'WEB', 0)
GO

#pragma warning disable 1591

namespace VelvoTix.CommonClasses {
    
    
    /// <summary>
    ///Represents a strongly typed in-memory cache of data.
    ///</summary>
    [global::System.Serializable()]
    [global::System.ComponentModel.DesignerCategoryAttribute("code")]
    [global::System.ComponentModel.ToolboxItem(true)]
    [global::System.Xml.Serialization.XmlSchemaProviderAttribute("GetTypedDataSetSchema")]
    [global::System.Xml.Serialization.XmlRootAttribute("CommonTables")]
    [global::System.ComponentModel.Design.HelpKeywordAttribute("vs.data.DataSet")]
    public partial class CommonTables : global::System.Data.DataSet {
        /// <summary>
        ///Represents the strongly named DataTable class.
        ///</summary>
        [global::System.Serializable()]
        [global::System.Xml.Serialization.XmlSchemaProviderAttribute("GetTypedTableSchema")]
        public partial class BillPaymentPreferencesDataTable : global::System.Data.TypedTableBase<BillPaymentPreferencesRow> {
            
            [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")]
            public event BillPaymentPreferencesRowChangeEventHandler BillPaymentPreferencesRowDeleted {
                add {
                    this.BillPaymentPreferencesRowDeletedEvent = ((BillPaymentPreferencesRowChangeEventHandler)(global::System.Delegate.Combine(this.BillPaymentPreferencesRowDeletedEvent, value)));
                }
                remove {
                    this.BillPaymentPreferencesRowDeletedEvent = ((BillPaymentPreferencesRowChangeEventHandler)(global::System.Delegate.Remove(this.BillPaymentPreferencesRowDeletedEvent, value)));
                }
            }
            
            [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
            [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")]
            public void AddBillPaymentPreferencesRow(BillPaymentPreferencesRow row) {
                this.Rows.Add(row);
            }
            
            [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
            [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")]
            public BillPaymentPreferencesRow AddBillPaymentPreferencesRow(string Name, string QBAccount, string BankName, string AccountNumber, string RoutingNumber, string ExportFormat, string QBVersion, string CompanyFile, string LastExportDate, string ReturnAddr1, string ReturnName2, string ReturnAddr2, string ReturnAddr3, string ReturnAddr4, string City, string State, string PostalCode, string ACHCompanyID, string CheckStyle, string Country, string BillerID, string StartDate, string SourceType, string FilePrefix, string FileTypeName, string FileTypeFileName, string EnhancedRemittance, string ACHPlus, string UseExpenseLines, string AccountType, string ContactName, string ContactEmail, string CCRDivision, string ContactPhone, string UseVendors, string UseOtherNames, string UseEmployees, string UseCustomers, string PaymentTypes, string OvernightCarrier, string CheckNumber, string InvMgrBusinessUnit, string GetBillDetails, string UploadDirectory, string SummarySendEnabled, string SummaryToEmail, string MailServer, string MailUserID, string MailPassword, string MailUseSSL, string VendorEmailHeader, string VendorEmailFooter, string VendorSendEnabled, string VendorFromEmail, string VendorEmailSubject, string MailServerPort, string VendorEmailSendCopy, string VendorEmailCopyEmail, string CompanyName, string ZelleChecks, string VendorWarn, string HasInternationalWires, string VendorChangeEmailEnabled, string VendorChangeEmail, string EmailType, string CCRCompanyId, string QBCCAccount, string UseChecks, string UseBillPaymentChecks, string UseTransfers, string UsePayrollChecks, string ImmediateOrigin, string ImmediateOriginName, string ImmediateDestination, string ImmediateDestinationName, string BillRemittanceComponents, string GenerateVendorId, string VendorIdFormat, string EmailPaymentTypes, string Custom0, string Custom1, string Custom2, string Custom3, string Custom4, string UseDataFileOnly, string DoNotUseQBFile, string BankStreetName, string BankCity, string BankState, string BankPostalCode, string BankCountry, string Custom5, string Custom6, string Custom7, string Custom8, string Custom9, string OfficeClientId, string OfficeTenantId, string OfficeToken, string OfficeClientSecret, string GmailClientId, string GmailClientSecret, string EmailSendType, string AccountCurrency) {
                BillPaymentPreferencesRow rowBillPaymentPreferencesRow = ((BillPaymentPreferencesRow)(this.NewRow()));
                object[] columnValuesArray = new object[] {
                        null,
                        Name,
                        QBAccount,
                        BankName,
                        AccountNumber,
                        RoutingNumber,
                        ExportFormat,
                        QBVersion,
                        CompanyFile,
                        LastExportDate,
                        ReturnAddr1,
                        ReturnName2,
                        ReturnAddr2,
                        ReturnAddr3,
                        ReturnAddr4,
                        City,
                        State,
                        PostalCode,
                        ACHCompanyID,
                        CheckStyle,
                        Country,
                        BillerID,
                        StartDate,
                        SourceType,
                        FilePrefix,
                        FileTypeName,
                        FileTypeFileName,
                        EnhancedRemittance,
                        ACHPlus,
                        UseExpenseLines,
                        AccountType,
                        ContactName,
                        ContactEmail,
                        CCRDivision,
                        ContactPhone,
                        UseVendors,
                        UseOtherNames,
                        UseEmployees,
                        UseCustomers,
                        PaymentTypes,
                        OvernightCarrier,
                        CheckNumber,
                        InvMgrBusinessUnit,
                        GetBillDetails,
                        UploadDirectory,
                        SummarySendEnabled,
                        SummaryToEmail,
                        MailServer,
                        MailUserID,
                        MailPassword,
                        MailUseSSL,
                        VendorEmailHeader,
                        VendorEmailFooter,
                        VendorSendEnabled,
                        VendorFromEmail,
                        VendorEmailSubject,
                        MailServerPort,
                        VendorEmailSendCopy,
                        VendorEmailCopyEmail,
                        CompanyName,
                        ZelleChecks,
                        VendorWarn,
                        HasInternationalWires,
                        VendorChangeEmailEnabled,
                        VendorChangeEmail,
                        EmailType,
                        CCRCompanyId,
                        QBCCAccount,
                        UseChecks,
                        UseBillPaymentChecks,
                        UseTransfers,
                        UsePayrollChecks,
                        ImmediateOrigin,
                        ImmediateOriginName,
                        ImmediateDestination,
                        ImmediateDestinationName,
                        BillRemittanceComponents,
                        GenerateVendorId,
                        VendorIdFormat,
                        EmailPaymentTypes,
                        Custom0,
                        Custom1,
                        Custom2,
                        Custom3,
                        Custom4,
                        UseDataFileOnly,
                        DoNotUseQBFile,
                        BankStreetName,
                        BankCity,
                        BankState,
                        BankPostalCode,
                        BankCountry,
                        Custom5,
                        Custom6,
                        Custom7,
                        Custom8,
                        Custom9,
                        OfficeClientId,
                        OfficeTenantId,
                        OfficeToken,
                        OfficeClientSecret,
                        GmailClientId,
                        GmailClientSecret,
                        EmailSendType,
                        AccountCurrency};
                rowBillPaymentPreferencesRow.ItemArray = columnValuesArray;
                this.Rows.Add(rowBillPaymentPreferencesRow);
                return rowBillPaymentPreferencesRow;
            }
            
            [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
            [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")]
            public override global::System.Data.DataTable Clone() {
                BillPaymentPreferencesDataTable cln = ((BillPaymentPreferencesDataTable)(base.Clone()));
                cln.InitVars();
                return cln;
            }
            
            [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
            [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")]
            protected override global::System.Data.DataTable CreateInstance() {
                return new BillPaymentPreferencesDataTable();
            }
            
            [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
            [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")]
            internal void InitVars() {
                this.columnID = base.Columns["ID"];
                this.columnName = base.Columns["Name"];
                this.columnQBAccount = base.Columns["QBAccount"];
                this.columnBankName = base.Columns["BankName"];
                this.columnAccountNumber = base.Columns["AccountNumber"];
                this.columnRoutingNumber = base.Columns["RoutingNumber"];
                this.columnExportFormat = base.Columns["ExportFormat"];
                this.columnQBVersion = base.Columns["QBVersion"];
                this.columnCompanyFile = base.Columns["CompanyFile"];
                this.columnLastExportDate = base.Columns["LastExportDate"];
                this.columnReturnAddr1 = base.Columns["ReturnAddr1"];
                this.columnReturnName2 = base.Columns["ReturnName2"];
                this.columnReturnAddr2 = base.Columns["ReturnAddr2"];
                this.columnReturnAddr3 = base.Columns["ReturnAddr3"];
                this.columnReturnAddr4 = base.Columns["ReturnAddr4"];
                this.columnCity = base.Columns["City"];
                this.columnState = base.Columns["State"];
                this.columnPostalCode = base.Columns["PostalCode"];
                this.columnACHCompanyID = base.Columns["ACHCompanyID"];
                this.columnCheckStyle = base.Columns["CheckStyle"];
                this.columnCountry = base.Columns["Country"];
                this.columnBillerID = base.Columns["BillerID"];
                this.columnStartDate = base.Columns["StartDate"];
                this.columnSourceType = base.Columns["SourceType"];
                this.columnFilePrefix = base.Columns["FilePrefix"];
                this.columnFileTypeName = base.Columns["FileTypeName"];
                this.columnFileTypeFileName = base.Columns["FileTypeFileName"];
                this.columnEnhancedRemittance = base.Columns["EnhancedRemittance"];
                this.columnACHPlus = base.Columns["ACHPlus"];
                this.columnUseExpenseLines = base.Columns["UseExpenseLines"];
                this.columnAccountType = base.Columns["AccountType"];
                this.columnContactName = base.Columns["ContactName"];
                this.columnContactEmail = base.Columns["ContactEmail"];
                this.columnCCRDivision = base.Columns["CCRDivision"];
                this.columnContactPhone = base.Columns["ContactPhone"];
                this.columnUseVendors = base.Columns["UseVendors"];
                this.columnUseOtherNames = base.Columns["UseOtherNames"];
                this.columnUseEmployees = base.Columns["UseEmployees"];
                this.columnUseCustomers = base.Columns["UseCustomers"];
                this.columnPaymentTypes = base.Columns["PaymentTypes"];
                this.columnOvernightCarrier = base.Columns["OvernightCarrier"];
                this.columnCheckNumber = base.Columns["CheckNumber"];
                this.columnInvMgrBusinessUnit = base.Columns["InvMgrBusinessUnit"];
                this.columnGetBillDetails = base.Columns["GetBillDetails"];
                this.columnUploadDirectory = base.Columns["UploadDirectory"];
                this.columnSummarySendEnabled = base.Columns["SummarySendEnabled"];
                this.columnSummaryToEmail = base.Columns["SummaryToEmail"];
                this.columnMailServer = base.Columns["MailServer"];
                this.columnMailUserID = base.Columns["MailUserID"];
                this.columnMailPassword = base.Columns["MailPassword"];
                this.columnMailUseSSL = base.Columns["MailUseSSL"];
                this.columnVendorEmailHeader = base.Columns["VendorEmailHeader"];
                this.columnVendorEmailFooter = base.Columns["VendorEmailFooter"];
                this.columnVendorSendEnabled = base.Columns["VendorSendEnabled"];
                this.columnVendorFromEmail = base.Columns["VendorFromEmail"];
                this.columnVendorEmailSubject = base.Columns["VendorEmailSubject"];
                this.columnMailServerPort = base.Columns["MailServerPort"];
                this.columnVendorEmailSendCopy = base.Columns["VendorEmailSendCopy"];
                this.columnVendorEmailCopyEmail = base.Columns["VendorEmailCopyEmail"];
                this.columnCompanyName = base.Columns["CompanyName"];
                this.columnZelleChecks = base.Columns["ZelleChecks"];
                this.columnVendorWarn = base.Columns["VendorWarn"];
                this.columnHasInternationalWires = base.Columns["HasInternationalWires"];
                this.columnVendorChangeEmailEnabled = base.Columns["VendorChangeEmailEnabled"];
                this.columnVendorChangeEmail = base.Columns["VendorChangeEmail"];
                this.columnEmailType = base.Columns["EmailType"];
                this.columnCCRCompanyId = base.Columns["CCRCompanyId"];
                this.columnQBCCAccount = base.Columns["QBCCAccount"];
                this.columnUseChecks = base.Columns["UseChecks"];
                this.columnUseBillPaymentChecks = base.Columns["UseBillPaymentChecks"];
                this.columnUseTransfers = base.Columns["UseTransfers"];
                this.columnUsePayrollChecks = base.Columns["UsePayrollChecks"];
                this.columnImmediateOrigin = base.Columns["ImmediateOrigin"];
                this.columnImmediateOriginName = base.Columns["ImmediateOriginName"];
                this.columnImmediateDestination = base.Columns["ImmediateDestination"];
                this.columnImmediateDestinationName = base.Columns["ImmediateDestinationName"];
                this.columnBillRemittanceComponents = base.Columns["BillRemittanceComponents"];
                this.columnGenerateVendorId = base.Columns["GenerateVendorId"];
                this.columnVendorIdFormat = base.Columns["VendorIdFormat"];
                this.columnEmailPaymentTypes = base.Columns["EmailPaymentTypes"];
                this.columnCustom0 = base.Columns["Custom0"];
                this.columnCustom1 = base.Columns["Custom1"];
                this.columnCustom2 = base.Columns["Custom2"];
                this.columnCustom3 = base.Columns["Custom3"];
                this.columnCustom4 = base.Columns["Custom4"];
                this.columnUseDataFileOnly = base.Columns["UseDataFileOnly"];
                this.columnDoNotUseQBFile = base.Columns["DoNotUseQBFile"];
                this.columnBankStreetName = base.Columns["BankStreetName"];
                this.columnBankCity = base.Columns["BankCity"];
                this.columnBankState = base.Columns["BankState"];
                this.columnBankPostalCode = base.Columns["BankPostalCode"];
                this.columnBankCountry = base.Columns["BankCountry"];
                this.columnCustom5 = base.Columns["Custom5"];
                this.columnCustom6 = base.Columns["Custom6"];
                this.columnCustom7 = base.Columns["Custom7"];
                this.columnCustom8 = base.Columns["Custom8"];
                this.columnCustom9 = base.Columns["Custom9"];
                this.columnOfficeClientId = base.Columns["OfficeClientId"];
                this.columnOfficeTenantId = base.Columns["OfficeTenantId"];
                this.columnOfficeToken = base.Columns["OfficeToken"];
                this.columnOfficeClientSecret = base.Columns["OfficeClientSecret"];
                this.columnGmailClientId = base.Columns["GmailClientId"];
                this.columnGmailClientSecret = base.Columns["GmailClientSecret"];
                this.columnEmailSendType = base.Columns["EmailSendType"];
                this.columnAccountCurrency = base.Columns["AccountCurrency"];
            }
        }
    }
}

#pragma warning restore 1591

/*
 * Builds the typed BillPaymentPreferences table and its row class. The table's constructor runs
 * InitClass. InitClass adds an auto-numbered integer ID as column 0 and makes it the primary key,
 * then adds one string column for each StringColumns entry in list order, and calls InitVars last.
 * Rows are created only through NewRowFromBuilder, so every row in the table is a
 * BillPaymentPreferencesRow, and OnRowDeleted and the row constructor can cast without checking.
 * Each row keeps its typed table so its IsXxxNull checks can pass column objects to
 * DataRow.IsNull. A deletion raises the ordinary RowDeleted event first and then the typed
 * handler.
 */
using System;
using System.Data;

namespace VelvoTix.CommonClasses
{
    // The rest of the BillPaymentPreferences table and row that CommonTables.cs and CommonTables.Designer.cs begin.
    public partial class CommonTables
    {
        /// <summary>
        /// Signature of the handler that OnRowDeleted calls after a row is deleted; sender is the
        /// table itself.
        /// </summary>
        public delegate void BillPaymentPreferencesRowChangeEventHandler(object sender, BillPaymentPreferencesRowChangeEvent e);

        /// <summary>
        /// Carries the deleted row, already cast to the typed row, and the DataRowAction taken from
        /// DataRowChangeEventArgs; both are set once in the constructor and are read-only.
        /// </summary>
        public class BillPaymentPreferencesRowChangeEvent : EventArgs
        {
            public BillPaymentPreferencesRowChangeEvent(BillPaymentPreferencesRow row, DataRowAction action) { Row = row; Action = action; }
            public BillPaymentPreferencesRow Row { get; }
            public DataRowAction Action { get; }
        }

        public partial class BillPaymentPreferencesDataTable
        {
            /// <summary>
            /// Called by OnRowDeleted through a null-conditional call, so a deletion with no
            /// handler assigned raises only the ordinary RowDeleted event.
            /// </summary>
            private BillPaymentPreferencesRowChangeEventHandler BillPaymentPreferencesRowDeletedEvent;
            /// <summary>
            /// Backing fields for the ...Column properties. InitClass adds its columns through
            /// Columns by name and does not write these fields itself, so each property returns
            /// whatever its field holds.
            /// </summary>
            private DataColumn columnID, columnName, columnQBAccount, columnBankName, columnAccountNumber,
                columnRoutingNumber, columnExportFormat, columnQBVersion, columnCompanyFile, columnLastExportDate,
                columnReturnAddr1, columnReturnName2, columnReturnAddr2, columnReturnAddr3, columnReturnAddr4,
                columnCity, columnState, columnPostalCode, columnACHCompanyID, columnCheckStyle, columnCountry,
                columnBillerID, columnStartDate, columnSourceType, columnFilePrefix, columnFileTypeName,
                columnFileTypeFileName, columnEnhancedRemittance, columnACHPlus, columnUseExpenseLines,
                columnAccountType, columnContactName, columnContactEmail, columnCCRDivision, columnContactPhone,
                columnUseVendors, columnUseOtherNames, columnUseEmployees, columnUseCustomers, columnPaymentTypes,
                columnOvernightCarrier, columnCheckNumber, columnInvMgrBusinessUnit, columnGetBillDetails,
                columnUploadDirectory, columnSummarySendEnabled, columnSummaryToEmail, columnMailServer,
                columnMailUserID, columnMailPassword, columnMailUseSSL, columnVendorEmailHeader,
                columnVendorEmailFooter, columnVendorSendEnabled, columnVendorFromEmail, columnVendorEmailSubject,
                columnMailServerPort, columnVendorEmailSendCopy, columnVendorEmailCopyEmail, columnCompanyName,
                columnZelleChecks, columnVendorWarn, columnHasInternationalWires, columnVendorChangeEmailEnabled,
                columnVendorChangeEmail, columnEmailType, columnCCRCompanyId, columnQBCCAccount, columnUseChecks,
                columnUseBillPaymentChecks, columnUseTransfers, columnUsePayrollChecks, columnImmediateOrigin,
                columnImmediateOriginName, columnImmediateDestination, columnImmediateDestinationName,
                columnBillRemittanceComponents, columnGenerateVendorId, columnVendorIdFormat,
                columnEmailPaymentTypes, columnCustom0, columnCustom1, columnCustom2, columnCustom3, columnCustom4,
                columnUseDataFileOnly, columnDoNotUseQBFile, columnBankStreetName, columnBankCity, columnBankState,
                columnBankPostalCode, columnBankCountry, columnCustom5, columnCustom6, columnCustom7, columnCustom8,
                columnCustom9, columnOfficeClientId, columnOfficeTenantId, columnOfficeToken,
                columnOfficeClientSecret, columnGmailClientId, columnGmailClientSecret, columnEmailSendType,
                columnAccountCurrency;

            // Every column but the auto-numbered ID holds a string.
            private static readonly string[] StringColumns = { "Name", "QBAccount", "BankName", "AccountNumber",
                "RoutingNumber", "ExportFormat", "QBVersion", "CompanyFile", "LastExportDate", "ReturnAddr1",
                "ReturnName2", "ReturnAddr2", "ReturnAddr3", "ReturnAddr4", "City", "State", "PostalCode",
                "ACHCompanyID", "CheckStyle", "Country", "BillerID", "StartDate", "SourceType", "FilePrefix",
                "FileTypeName", "FileTypeFileName", "EnhancedRemittance", "ACHPlus", "UseExpenseLines",
                "AccountType", "ContactName", "ContactEmail", "CCRDivision", "ContactPhone", "UseVendors",
                "UseOtherNames", "UseEmployees", "UseCustomers", "PaymentTypes", "OvernightCarrier", "CheckNumber",
                "InvMgrBusinessUnit", "GetBillDetails", "UploadDirectory", "SummarySendEnabled", "SummaryToEmail",
                "MailServer", "MailUserID", "MailPassword", "MailUseSSL", "VendorEmailHeader", "VendorEmailFooter",
                "VendorSendEnabled", "VendorFromEmail", "VendorEmailSubject", "MailServerPort",
                "VendorEmailSendCopy", "VendorEmailCopyEmail", "CompanyName", "ZelleChecks", "VendorWarn",
                "HasInternationalWires", "VendorChangeEmailEnabled", "VendorChangeEmail", "EmailType",
                "CCRCompanyId", "QBCCAccount", "UseChecks", "UseBillPaymentChecks", "UseTransfers",
                "UsePayrollChecks", "ImmediateOrigin", "ImmediateOriginName", "ImmediateDestination",
                "ImmediateDestinationName", "BillRemittanceComponents", "GenerateVendorId", "VendorIdFormat",
                "EmailPaymentTypes", "Custom0", "Custom1", "Custom2", "Custom3", "Custom4", "UseDataFileOnly",
                "DoNotUseQBFile", "BankStreetName", "BankCity", "BankState", "BankPostalCode", "BankCountry",
                "Custom5", "Custom6", "Custom7", "Custom8", "Custom9", "OfficeClientId", "OfficeTenantId",
                "OfficeToken", "OfficeClientSecret", "GmailClientId", "GmailClientSecret", "EmailSendType",
                "AccountCurrency" };

            /// <summary>
            /// TableName is also the element name each row gets in WriteXml, and ReadXml matches
            /// rows by it. InitClass runs between BeginInit and EndInit so that the columns and the
            /// primary key are set up as one initialization.
            /// </summary>
            public BillPaymentPreferencesDataTable()
            {
                TableName = "BillPaymentPreferences";
                BeginInit();
                InitClass();
                EndInit();
            }

            /// <summary>
            /// Only some columns have a property: those from ID to EnhancedRemittance and those
            /// from Custom4 to AccountCurrency. Any other column, such as ACHPlus or MailServer,
            /// has to be reached by name through Columns.
            /// </summary>
            public DataColumn IDColumn => columnID;
            public DataColumn NameColumn => columnName;
            public DataColumn QBAccountColumn => columnQBAccount;
            public DataColumn BankNameColumn => columnBankName;
            public DataColumn AccountNumberColumn => columnAccountNumber;
            public DataColumn RoutingNumberColumn => columnRoutingNumber;
            public DataColumn ExportFormatColumn => columnExportFormat;
            public DataColumn QBVersionColumn => columnQBVersion;
            public DataColumn CompanyFileColumn => columnCompanyFile;
            public DataColumn LastExportDateColumn => columnLastExportDate;
            public DataColumn ReturnAddr1Column => columnReturnAddr1;
            public DataColumn ReturnName2Column => columnReturnName2;
            public DataColumn ReturnAddr2Column => columnReturnAddr2;
            public DataColumn ReturnAddr3Column => columnReturnAddr3;
            public DataColumn ReturnAddr4Column => columnReturnAddr4;
            public DataColumn CityColumn => columnCity;
            public DataColumn StateColumn => columnState;
            public DataColumn PostalCodeColumn => columnPostalCode;
            public DataColumn ACHCompanyIDColumn => columnACHCompanyID;
            public DataColumn CheckStyleColumn => columnCheckStyle;
            public DataColumn CountryColumn => columnCountry;
            public DataColumn BillerIDColumn => columnBillerID;
            public DataColumn StartDateColumn => columnStartDate;
            public DataColumn SourceTypeColumn => columnSourceType;
            public DataColumn FilePrefixColumn => columnFilePrefix;
            public DataColumn FileTypeNameColumn => columnFileTypeName;
            public DataColumn FileTypeFileNameColumn => columnFileTypeFileName;
            public DataColumn EnhancedRemittanceColumn => columnEnhancedRemittance;
            public DataColumn Custom4Column => columnCustom4;
            public DataColumn UseDataFileOnlyColumn => columnUseDataFileOnly;
            public DataColumn DoNotUseQBFileColumn => columnDoNotUseQBFile;
            public DataColumn BankStreetNameColumn => columnBankStreetName;
            public DataColumn BankCityColumn => columnBankCity;
            public DataColumn BankStateColumn => columnBankState;
            public DataColumn BankPostalCodeColumn => columnBankPostalCode;
            public DataColumn BankCountryColumn => columnBankCountry;
            public DataColumn Custom5Column => columnCustom5;
            public DataColumn Custom6Column => columnCustom6;
            public DataColumn Custom7Column => columnCustom7;
            public DataColumn Custom8Column => columnCustom8;
            public DataColumn Custom9Column => columnCustom9;
            public DataColumn OfficeClientIdColumn => columnOfficeClientId;
            public DataColumn OfficeTenantIdColumn => columnOfficeTenantId;
            public DataColumn OfficeTokenColumn => columnOfficeToken;
            public DataColumn OfficeClientSecretColumn => columnOfficeClientSecret;
            public DataColumn GmailClientIdColumn => columnGmailClientId;
            public DataColumn GmailClientSecretColumn => columnGmailClientSecret;
            public DataColumn EmailSendTypeColumn => columnEmailSendType;
            public DataColumn AccountCurrencyColumn => columnAccountCurrency;

            /// <summary>
            /// ID is added first, so it sits at ordinal 0, and each string column's ordinal is its
            /// index in StringColumns plus one. For example Name, the first entry, is column 1.
            /// Reordering or inserting entries shifts these ordinals for any code that reads
            /// columns by position.
            /// </summary>
            private void InitClass()
            {
                // Seed 1 with the default step of 1 numbers rows 1, 2, 3 in the order they are
                // created. ReadOnly stops the value from being changed once the row is in the
                // table, and AllowDBNull false with Unique rejects a missing or repeated ID.
                Columns.Add(new DataColumn("ID", typeof(int)) { AutoIncrement = true, AutoIncrementSeed = 1, AllowDBNull = false, ReadOnly = true, Unique = true });
                // No string column gets a DefaultValue, so in a fresh row each one is DBNull until
                // it is set, and every IsXxxNull check on that row returns true.
                foreach (string name in StringColumns)
                    Columns.Add(name, typeof(string));
                // The key lets Rows.Find look a row up by ID, and adding a row whose ID is already
                // present throws ConstraintException.
                PrimaryKey = new[] { Columns["ID"] };
                // Called only after the key and every string column are already in Columns.
                InitVars();
            }

            /// <summary>
            /// Every row this table creates is a BillPaymentPreferencesRow, which is what makes the
            /// casts in OnRowDeleted and in the row constructor hold.
            /// </summary>
            protected override DataRow NewRowFromBuilder(DataRowBuilder builder) => new BillPaymentPreferencesRow(builder);

            /// <summary>
            /// Must name the same class that NewRowFromBuilder creates, because DataTable treats
            /// this as the type of its rows.
            /// </summary>
            protected override Type GetRowType() => typeof(BillPaymentPreferencesRow);

            /// <summary>
            /// base.OnRowDeleted runs first, so handlers on the ordinary RowDeleted event see the
            /// deletion before the typed handler does.
            /// </summary>
            protected override void OnRowDeleted(DataRowChangeEventArgs e)
            {
                base.OnRowDeleted(e);
                BillPaymentPreferencesRowDeletedEvent?.Invoke(this, new BillPaymentPreferencesRowChangeEvent((BillPaymentPreferencesRow)e.Row, e.Action));
            }
        }

        public partial class BillPaymentPreferencesRow
        {
            /// <summary>
            /// Set once in the constructor, so each IsXxxNull call reaches the typed column
            /// properties without casting Table again.
            /// </summary>
            private readonly BillPaymentPreferencesDataTable tableBillPaymentPreferences;

            /// <summary>
            /// The constructor is internal, so rows arrive through the table's NewRowFromBuilder.
            /// The cast assumes the builder belongs to a BillPaymentPreferencesDataTable and would
            /// throw InvalidCastException otherwise.
            /// </summary>
            internal BillPaymentPreferencesRow(DataRowBuilder rb) : base(rb)
            {
                tableBillPaymentPreferences = (BillPaymentPreferencesDataTable)Table;
            }

            /// <summary>
            /// Each check is true while its column holds DBNull. That is the case on a fresh row,
            /// after DBNull.Value is assigned, or after ReadXml loads a row whose XML lacks that
            /// element, since these columns have no default.
            /// </summary>
            public bool IsCustom4Null() => IsNull(tableBillPaymentPreferences.Custom4Column);
            public bool IsUseDataFileOnlyNull() => IsNull(tableBillPaymentPreferences.UseDataFileOnlyColumn);
            public bool IsDoNotUseQBFileNull() => IsNull(tableBillPaymentPreferences.DoNotUseQBFileColumn);
            public bool IsBankStreetNameNull() => IsNull(tableBillPaymentPreferences.BankStreetNameColumn);
            public bool IsBankCityNull() => IsNull(tableBillPaymentPreferences.BankCityColumn);
            public bool IsBankStateNull() => IsNull(tableBillPaymentPreferences.BankStateColumn);
            public bool IsBankPostalCodeNull() => IsNull(tableBillPaymentPreferences.BankPostalCodeColumn);
            public bool IsBankCountryNull() => IsNull(tableBillPaymentPreferences.BankCountryColumn);
            public bool IsCustom5Null() => IsNull(tableBillPaymentPreferences.Custom5Column);
            public bool IsCustom6Null() => IsNull(tableBillPaymentPreferences.Custom6Column);
            public bool IsCustom7Null() => IsNull(tableBillPaymentPreferences.Custom7Column);
            public bool IsCustom8Null() => IsNull(tableBillPaymentPreferences.Custom8Column);
            public bool IsCustom9Null() => IsNull(tableBillPaymentPreferences.Custom9Column);
            public bool IsOfficeClientIdNull() => IsNull(tableBillPaymentPreferences.OfficeClientIdColumn);
            public bool IsOfficeTenantIdNull() => IsNull(tableBillPaymentPreferences.OfficeTenantIdColumn);
            public bool IsOfficeTokenNull() => IsNull(tableBillPaymentPreferences.OfficeTokenColumn);
            public bool IsOfficeClientSecretNull() => IsNull(tableBillPaymentPreferences.OfficeClientSecretColumn);
            public bool IsGmailClientIdNull() => IsNull(tableBillPaymentPreferences.GmailClientIdColumn);
            public bool IsGmailClientSecretNull() => IsNull(tableBillPaymentPreferences.GmailClientSecretColumn);
            public bool IsEmailSendTypeNull() => IsNull(tableBillPaymentPreferences.EmailSendTypeColumn);
            /// <summary>
            /// AccountCurrency is the last StringColumns entry, so it is also the table's last
            /// column.
            /// </summary>
            public bool IsAccountCurrencyNull() => IsNull(tableBillPaymentPreferences.AccountCurrencyColumn);
        }
    }
}

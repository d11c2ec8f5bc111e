/*
 * Defines the CommonTables DataSet and a set of typed tables and rows built on two shared base
 * classes. The DataSet's constructor creates seven tables (BillPaymentPreferences,
 * BankTransactions, Accounts, ComboDisplay, Classes, Customers, PositivePayPreferences) and adds
 * them to Tables. The Bills, Employees, Vendors, JournalLine, CompanyFiles and ImportSettings
 * classes are not added here. Each table names itself through CommonTable's constructor and then
 * declares its columns with AddKey, AddColumns and AddColumn. Typed rows read strings through
 * CommonRow.Text, which turns DBNull into "", and read numbers and dates through Value<T>, which
 * turns DBNull into StrongTypingException.
 */
using System;
using System.Data;
using Microsoft.VisualBasic.CompilerServices;

namespace VelvoTix.CommonClasses
{
    // The DataSet's own body and the tables the parts use besides BillPaymentPreferences, with the
    // columns and typed members their callers use.
    public partial class CommonTables
    {
        /// <summary>
        /// InitClass runs between BeginInit and EndInit, so the DataSet finishes initializing once,
        /// after all seven tables are added.
        /// </summary>
        public CommonTables()
        {
            BeginInit();
            InitClass();
            EndInit();
        }

        /// <summary>
        /// The setters are private and only InitClass assigns them, so each property returns the
        /// same instance that sits in Tables.
        /// </summary>
        public BillPaymentPreferencesDataTable BillPaymentPreferences { get; private set; }
        public BankTransactionsDataTable BankTransactions { get; private set; }
        public AccountsDataTable Accounts { get; private set; }
        public ComboDisplayDataTable ComboDisplay { get; private set; }
        public ClassesDataTable Classes { get; private set; }
        public CustomersDataTable Customers { get; private set; }
        public PositivePayPreferencesDataTable PositivePayPreferences { get; private set; }

        /// <summary>
        /// Each table's constructor sets its own TableName, and names must be unique within a
        /// DataSet. Adding another table with one of these names to Tables therefore throws
        /// DuplicateNameException.
        /// </summary>
        private void InitClass()
        {
            DataSetName = "CommonTables";
            // The assignments inside the array run before AddRange, so each property already
            // points at the instance being added.
            Tables.AddRange(new DataTable[] {
                BillPaymentPreferences = new BillPaymentPreferencesDataTable(), BankTransactions = new BankTransactionsDataTable(),
                Accounts = new AccountsDataTable(), ComboDisplay = new ComboDisplayDataTable(), Classes = new ClassesDataTable(),
                Customers = new CustomersDataTable(), PositivePayPreferences = new PositivePayPreferencesDataTable() });
        }

        /// <summary>Base of the tables below: named columns, a row count and a typed indexer.</summary>
        public abstract class CommonTable<TRow> : TypedTableBase<TRow> where TRow : DataRow
        {
            /// <summary>
            /// Runs before the derived constructor's body, so the name is in place before any
            /// column is added.
            /// </summary>
            protected CommonTable(string name) { TableName = name; }

            /// <summary>
            /// Rows.Count includes rows marked Deleted until AcceptChanges removes them, so Count
            /// and the indexer can both reach deleted rows.
            /// </summary>
            public int Count => Rows.Count;
            /// <summary>
            /// An index outside 0 to Count-1 throws IndexOutOfRangeException. The cast holds
            /// because each table creates only TRow rows: a derived NewRowFromBuilder makes them,
            /// or plain DataRow when TRow is DataRow.
            /// </summary>
            public TRow this[int index] => (TRow)Rows[index];

            /// <summary>
            /// Columns added here get no DefaultValue, so every fresh row holds DBNull in them. A
            /// name already in the table throws DuplicateNameException.
            /// </summary>
            protected void AddColumns(Type type, params string[] names)
            {
                foreach (string name in names)
                    Columns.Add(name, type);
            }

            /// <summary>
            /// A fresh row starts with defaultValue in this column. For example, a new
            /// BankTransactions row reads Amount as 0 and each flag as false before anything is
            /// set.
            /// </summary>
            protected void AddColumn(string name, Type type, object defaultValue) =>
                Columns.Add(new DataColumn(name, type) { DefaultValue = defaultValue });

            /// <summary>
            /// Unlike the BillPaymentPreferences ID, this key is not ReadOnly, so a row's key can
            /// be changed later as long as it stays unique and non-null. Rows are numbered 1, 2, 3
            /// as they are created, and PrimaryKey enables Rows.Find on this column.
            /// </summary>
            protected void AddKey(string name)
            {
                var key = new DataColumn(name, typeof(int)) { AutoIncrement = true, AutoIncrementSeed = 1, AllowDBNull = false, Unique = true };
                Columns.Add(key);
                PrimaryKey = new[] { key };
            }

            /// <summary>
            /// Tables whose TRow is DataRow do not override NewRowFromBuilder and get plain DataRow
            /// objects, which matches this type.
            /// </summary>
            protected override Type GetRowType() => typeof(TRow);
        }

        /// <summary>Base of the typed rows below.</summary>
        public abstract class CommonRow : DataRow
        {
            protected CommonRow(DataRowBuilder rb) : base(rb) { }

            // A null string column reads as "", like the part's generated rows.
            protected string Text(string column) => IsNull(column) ? string.Empty : Conversions.ToString(this[column]);

            /// <summary>
            /// An unboxing cast, so the stored value must be exactly a T, and DBNull fails the
            /// cast. For example, Value&lt;decimal&gt;("Amount") on a new BankTransactions row
            /// returns 0 from the column default, while Value&lt;DateTime&gt;("TranDate") throws
            /// StrongTypingException because TranDate has no default.
            /// </summary>
            protected T Value<T>(string column)
            {
                try { return (T)this[column]; }
                catch (InvalidCastException e)
                {
                    // The original InvalidCastException is kept as the inner exception.
                    throw new StrongTypingException($"The value for column '{column}' in table '{Table.TableName}' is DBNull.", e);
                }
            }
        }

        /// <summary>
        /// Keyed by an auto-numbered ID. Only some columns have typed properties; the bool flags,
        /// Quantity, AccountId and the address fields are reached by name.
        /// </summary>
        public class BankTransactionsDataTable : CommonTable<BankTransactionsRow>
        {
            public BankTransactionsDataTable() : base("BankTransactions")
            {
                AddKey("ID");
                // Each flag defaults to false, so a new row holds false in these columns rather
                // than DBNull.
                foreach (string flag in new[] { "Import", "Export", "Billable", "AutoApply", "ToBePrinted", "Delete" })
                    AddColumn(flag, typeof(bool), false);
                AddColumns(typeof(string), "Status", "RefNo", "Payee", "Account", "TranClass", "Memo", "TranType", "TxnID",
                    "Name", "BankAcct", "AcctSoftID", "Message", "AcctSoftMatchID", "CustomerJob", "ParentID", "ClearStatus",
                    "TranItems", "RoutingNumber", "AccountNumber", "Country", "Postal", "State", "City", "Addr1", "Addr2",
                    "EditSequence", "Currency", "ItemRef", "PayeeAcctNbr", "Location", "BankAcctId");
                // TranDate, Quantity and AccountId have no default, so they stay DBNull until set.
                AddColumns(typeof(DateTime), "TranDate");
                AddColumn("Amount", typeof(decimal), 0m);
                AddColumns(typeof(decimal), "Quantity");
                AddColumns(typeof(int), "AccountId");
            }

            /// <summary>
            /// NewRow builds the row through NewRowFromBuilder, so the cast holds. The row stays
            /// outside Rows until AddBankTransactionsRow adds it.
            /// </summary>
            public BankTransactionsRow NewBankTransactionsRow() => (BankTransactionsRow)NewRow();
            /// <summary>
            /// Rows.Add throws ArgumentException for a row that belongs to another table or is
            /// already in this one, and ConstraintException for a duplicate ID.
            /// </summary>
            public void AddBankTransactionsRow(BankTransactionsRow row) => Rows.Add(row);
            protected override DataRow NewRowFromBuilder(DataRowBuilder builder) => new BankTransactionsRow(builder);
        }

        public class BankTransactionsRow : CommonRow
        {
            internal BankTransactionsRow(DataRowBuilder rb) : base(rb) { }

            public decimal Amount { get => Value<decimal>("Amount"); set => this["Amount"] = value; }
            public DateTime TranDate { get => Value<DateTime>("TranDate"); set => this["TranDate"] = value; }
            /// <summary>
            /// The string properties read "" for DBNull, so an unset TranType and one set to ""
            /// look the same to callers.
            /// </summary>
            public string TranType { get => Text("TranType"); set => this["TranType"] = value; }
            public string BankAcct { get => Text("BankAcct"); set => this["BankAcct"] = value; }
            public string Account { get => Text("Account"); set => this["Account"] = value; }
            public string TxnID { get => Text("TxnID"); set => this["TxnID"] = value; }
            public string AcctSoftID { get => Text("AcctSoftID"); set => this["AcctSoftID"] = value; }
            public string Payee { get => Text("Payee"); set => this["Payee"] = value; }
            public string Memo { get => Text("Memo"); set => this["Memo"] = value; }
            public string RefNo { get => Text("RefNo"); set => this["RefNo"] = value; }
            public string Status { get => Text("Status"); set => this["Status"] = value; }
            public string TranItems { get => Text("TranItems"); set => this["TranItems"] = value; }
            public string Message { get => Text("Message"); set => this["Message"] = value; }
        }

        /// <summary>
        /// Has no key, so duplicate TxnID values are allowed. DateAdd is kept as a string, not a
        /// DateTime.
        /// </summary>
        public class BillsDataTable : CommonTable<BillsRow>
        {
            public BillsDataTable() : base("Bills")
            {
                AddColumns(typeof(string), "TxnID", "DateAdd", "RefNo", "Memo", "Description", "Vendor", "APAccount", "ExpAccount", "BillClass");
                AddColumn("Amount", typeof(decimal), 0m);
            }

            /// <summary>
            /// No add method is defined here, so a new row joins the table through Rows.Add.
            /// </summary>
            public BillsRow NewBillsRow() => (BillsRow)NewRow();
            protected override DataRow NewRowFromBuilder(DataRowBuilder builder) => new BillsRow(builder);
        }

        public class BillsRow : CommonRow
        {
            internal BillsRow(DataRowBuilder rb) : base(rb) { }

            public decimal Amount { get => Value<decimal>("Amount"); set => this["Amount"] = value; }
            public string TxnID { get => Text("TxnID"); set => this["TxnID"] = value; }
            public string DateAdd { get => Text("DateAdd"); set => this["DateAdd"] = value; }
            public string RefNo { get => Text("RefNo"); set => this["RefNo"] = value; }
            public string Memo { get => Text("Memo"); set => this["Memo"] = value; }
            public string Vendor { get => Text("Vendor"); set => this["Vendor"] = value; }
            public string APAccount { get => Text("APAccount"); set => this["APAccount"] = value; }
        }

        public class AccountsDataTable : CommonTable<AccountsRow>
        {
            /// <summary>
            /// ID here is an ordinary string column, not an auto-numbered key. The table has no
            /// primary key, so Rows.Find throws MissingPrimaryKeyException on it.
            /// </summary>
            public AccountsDataTable() : base("Accounts")
            {
                AddColumns(typeof(string), "ID", "AccountNumber", "Name", "FullName", "DisplayName", "AcctType");
                // SubLevel has no typed property; read it by name, and expect DBNull until it is
                // set.
                AddColumns(typeof(int), "SubLevel");
            }

            protected override DataRow NewRowFromBuilder(DataRowBuilder builder) => new AccountsRow(builder);
        }

        public class AccountsRow : CommonRow
        {
            internal AccountsRow(DataRowBuilder rb) : base(rb) { }

            public string FullName { get => Text("FullName"); set => this["FullName"] = value; }
            public string DisplayName { get => Text("DisplayName"); set => this["DisplayName"] = value; }
        }

        public class ComboDisplayDataTable : CommonTable<ComboDisplayRow>
        {
            /// <summary>
            /// SortOrder comes first and SubLevel last; Price is stored as a string, not a number.
            /// </summary>
            public ComboDisplayDataTable() : base("ComboDisplay")
            {
                AddColumns(typeof(int), "SortOrder");
                AddColumns(typeof(string), "ListID", "FullName", "Name", "DisplayName", "DataType", "Desc", "Price");
                AddColumns(typeof(int), "SubLevel");
            }

            protected override DataRow NewRowFromBuilder(DataRowBuilder builder) => new ComboDisplayRow(builder);
        }

        public class ComboDisplayRow : CommonRow
        {
            internal ComboDisplayRow(DataRowBuilder rb) : base(rb) { }

            public string FullName { get => Text("FullName"); set => this["FullName"] = value; }
            public string DisplayName { get => Text("DisplayName"); set => this["DisplayName"] = value; }
        }

        /// <summary>
        /// TRow is DataRow, so rows are plain DataRow objects and every column is read by name.
        /// Unset values are DBNull, since no column here has a default.
        /// </summary>
        public class ClassesDataTable : CommonTable<DataRow>
        {
            public ClassesDataTable() : base("Classes")
            {
                AddColumns(typeof(string), "ID", "FullName", "Name", "DisplayName");
                AddColumns(typeof(int), "SubLevel");
            }
        }

        /// <summary>
        /// Like Classes, rows are plain DataRow objects with no key, and AccountNumber and the
        /// address fields are free text.
        /// </summary>
        public class CustomersDataTable : CommonTable<DataRow>
        {
            public CustomersDataTable() : base("Customers")
            {
                AddColumns(typeof(string), "ID", "ListID", "Name", "FullName", "DisplayName", "NameOnCheck", "FirstName", "LastName",
                    "Company", "Phone", "Email", "BillAddr1", "BillAddr2", "BillCity", "BillState", "BillPostalCode", "Country",
                    "AccountNumber", "EditSequence");
                AddColumns(typeof(int), "SubLevel");
            }
        }

        public class EmployeesDataTable : CommonTable<DataRow>
        {
            /// <summary>
            /// The base constructor has already set the table name when AddColumns runs; the table
            /// has no key.
            /// </summary>
            public EmployeesDataTable() : base("Employees") =>
                AddColumns(typeof(string), "ListID", "FullName", "Name", "DisplayName", "FirstName", "LastName", "EditSequence",
                    "Email", "Phone", "Addr1", "Addr2", "Addr3", "City", "State", "PostalCode");
        }

        public class VendorsDataTable : CommonTable<DataRow>
        {
            /// <summary>
            /// Only text columns and no key, so a repeated ListID is accepted.
            /// </summary>
            public VendorsDataTable() : base("Vendors") =>
                AddColumns(typeof(string), "ListID", "FullName", "DisplayName", "Name", "AccountNumber", "EditSequence");
        }

        /// <summary>
        /// Both amount columns default to 0, so DebitAmount and CreditAmount do not throw on a new
        /// row, while the text properties read "" until they are set.
        /// </summary>
        public class JournalLineDataTable : CommonTable<JournalLineRow>
        {
            public JournalLineDataTable() : base("JournalLine")
            {
                AddColumn("DebitAmount", typeof(decimal), 0m);
                AddColumn("CreditAmount", typeof(decimal), 0m);
                AddColumns(typeof(string), "AccountRef", "ClassRef", "Memo");
            }

            protected override DataRow NewRowFromBuilder(DataRowBuilder builder) => new JournalLineRow(builder);
        }

        public class JournalLineRow : CommonRow
        {
            internal JournalLineRow(DataRowBuilder rb) : base(rb) { }

            public decimal DebitAmount { get => Value<decimal>("DebitAmount"); set => this["DebitAmount"] = value; }
            public decimal CreditAmount { get => Value<decimal>("CreditAmount"); set => this["CreditAmount"] = value; }
            public string AccountRef { get => Text("AccountRef"); set => this["AccountRef"] = value; }
            public string ClassRef { get => Text("ClassRef"); set => this["ClassRef"] = value; }
            public string Memo { get => Text("Memo"); set => this["Memo"] = value; }
        }

        public class PositivePayPreferencesDataTable : CommonTable<PositivePayPreferencesRow>
        {
            /// <summary>
            /// The key is named Id. Rows are numbered 1, 2, 3 as they are created, and the typed Id
            /// property reads it through Value&lt;int&gt;.
            /// </summary>
            public PositivePayPreferencesDataTable() : base("PositivePayPreferences")
            {
                AddKey("Id");
                // UseExportDateForVoid is a string column, not a bool, so its property returns the
                // stored text, or "" when unset.
                AddColumns(typeof(string), "Name", "AccountNumber", "RoutingNumber", "CompanyName", "ExportFormat", "FilePrefix",
                    "FileExtension", "EndPoint", "UseExportDateForVoid",
                    // What the program needs to read the account's checks (named as in BillPaymentPreferences):
                    // the account's name in the accounting software, the company file (a CompanyFiles FileName)
                    // and the first check date (yyyy-MM-dd).
                    "QBAccount", "CompanyFile", "StartDate");
            }

            protected override DataRow NewRowFromBuilder(DataRowBuilder builder) => new PositivePayPreferencesRow(builder);
        }

        public class PositivePayPreferencesRow : CommonRow
        {
            internal PositivePayPreferencesRow(DataRowBuilder rb) : base(rb) { }

            /// <summary>
            /// The setter writes the key directly. Once the row is in the table, a value another
            /// row already uses throws ConstraintException.
            /// </summary>
            public int Id { get => Value<int>("Id"); set => this["Id"] = value; }
            public string Name { get => Text("Name"); set => this["Name"] = value; }
            public string AccountNumber { get => Text("AccountNumber"); set => this["AccountNumber"] = value; }
            public string RoutingNumber { get => Text("RoutingNumber"); set => this["RoutingNumber"] = value; }
            public string CompanyName { get => Text("CompanyName"); set => this["CompanyName"] = value; }
            public string ExportFormat { get => Text("ExportFormat"); set => this["ExportFormat"] = value; }
            public string FilePrefix { get => Text("FilePrefix"); set => this["FilePrefix"] = value; }
            public string FileExtension { get => Text("FileExtension"); set => this["FileExtension"] = value; }
            public string EndPoint { get => Text("EndPoint"); set => this["EndPoint"] = value; }
            public string UseExportDateForVoid { get => Text("UseExportDateForVoid"); set => this["UseExportDateForVoid"] = value; }
        }

        /// <summary>
        /// The accounting company files the program reads, as the program's fmAddModQBFile edits them:
        /// FileName (a desktop company file, or a name for the online edition), the company's name, a
        /// description, and the edition (Version), Year and Country of the accounting software.
        /// </summary>
        public class CompanyFilesDataTable : CommonTable<DataRow>
        {
            /// <summary>
            /// The auto-numbered Id key comes first, then six text columns, all DBNull on a new row
            /// since none has a default.
            /// </summary>
            public CompanyFilesDataTable() : base("CompanyFiles")
            {
                AddKey("Id");
                AddColumns(typeof(string), "FileName", "CompanyName", "Description", "Version", "Year", "Country");
            }
        }

        // Only created (StartUp's globals); no file reads a column of this.
        public class ImportSettingsDataTable : CommonTable<DataRow>
        {
            /// <summary>
            /// No columns are added, so rows of this table hold no values.
            /// </summary>
            public ImportSettingsDataTable() : base("ImportSettings") { }
        }
    }
}

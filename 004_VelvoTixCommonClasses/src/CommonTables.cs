using System;
using System.Data;
using System.Runtime.CompilerServices;
using System.CodeDom.Compiler;
using System.Xml.Serialization;
using System.Diagnostics;
using Microsoft.VisualBasic.CompilerServices;

namespace VelvoTix.CommonClasses
{
    public partial class CommonTables : DataSet
    {
        public partial class BillPaymentPreferencesRow : DataRow
        {
            [DebuggerNonUserCode()]
            [GeneratedCode("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")]
            public string Custom4
            {
                get
                {
                    if (IsCustom4Null())
                        return string.Empty;
                    return Conversions.ToString(this[tableBillPaymentPreferences.Custom4Column]);
                }
                set
                {
                    this[tableBillPaymentPreferences.Custom4Column] = value;
                }
            }

            [DebuggerNonUserCode()]
            [GeneratedCode("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")]
            public string UseDataFileOnly
            {
                get
                {
                    if (IsUseDataFileOnlyNull())
                        return string.Empty;
                    return Conversions.ToString(this[tableBillPaymentPreferences.UseDataFileOnlyColumn]);
                }
                set
                {
                    this[tableBillPaymentPreferences.UseDataFileOnlyColumn] = value;
                }
            }

            [DebuggerNonUserCode()]
            [GeneratedCode("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")]
            public string DoNotUseQBFile
            {
                get
                {
                    if (IsDoNotUseQBFileNull())
                        return string.Empty;
                    return Conversions.ToString(this[tableBillPaymentPreferences.DoNotUseQBFileColumn]);
                }
                set
                {
                    this[tableBillPaymentPreferences.DoNotUseQBFileColumn] = value;
                }
            }

            [DebuggerNonUserCode()]
            [GeneratedCode("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")]
            public string BankStreetName
            {
                get
                {
                    if (IsBankStreetNameNull())
                        return string.Empty;
                    return Conversions.ToString(this[tableBillPaymentPreferences.BankStreetNameColumn]);
                }
                set
                {
                    this[tableBillPaymentPreferences.BankStreetNameColumn] = value;
                }
            }

            [DebuggerNonUserCode()]
            [GeneratedCode("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")]
            public string BankCity
            {
                get
                {
                    if (IsBankCityNull())
                        return string.Empty;
                    return Conversions.ToString(this[tableBillPaymentPreferences.BankCityColumn]);
                }
                set
                {
                    this[tableBillPaymentPreferences.BankCityColumn] = value;
                }
            }

            [DebuggerNonUserCode()]
            [GeneratedCode("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")]
            public string BankState
            {
                get
                {
                    if (IsBankStateNull())
                        return string.Empty;
                    return Conversions.ToString(this[tableBillPaymentPreferences.BankStateColumn]);
                }
                set
                {
                    this[tableBillPaymentPreferences.BankStateColumn] = value;
                }
            }

            [DebuggerNonUserCode()]
            [GeneratedCode("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")]
            public string BankPostalCode
            {
                get
                {
                    if (IsBankPostalCodeNull())
                        return string.Empty;
                    return Conversions.ToString(this[tableBillPaymentPreferences.BankPostalCodeColumn]);
                }
                set
                {
                    this[tableBillPaymentPreferences.BankPostalCodeColumn] = value;
                }
            }

            [DebuggerNonUserCode()]
            [GeneratedCode("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")]
            public string BankCountry
            {
                get
                {
                    if (IsBankCountryNull())
                        return string.Empty;
                    return Conversions.ToString(this[tableBillPaymentPreferences.BankCountryColumn]);
                }
                set
                {
                    this[tableBillPaymentPreferences.BankCountryColumn] = value;
                }
            }

            [DebuggerNonUserCode()]
            [GeneratedCode("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")]
            public string Custom5
            {
                get
                {
                    if (IsCustom5Null())
                        return string.Empty;
                    return Conversions.ToString(this[tableBillPaymentPreferences.Custom5Column]);
                }
                set
                {
                    this[tableBillPaymentPreferences.Custom5Column] = value;
                }
            }

            [DebuggerNonUserCode()]
            [GeneratedCode("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")]
            public string Custom6
            {
                get
                {
                    if (IsCustom6Null())
                        return string.Empty;
                    return Conversions.ToString(this[tableBillPaymentPreferences.Custom6Column]);
                }
                set
                {
                    this[tableBillPaymentPreferences.Custom6Column] = value;
                }
            }

            [DebuggerNonUserCode()]
            [GeneratedCode("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")]
            public string Custom7
            {
                get
                {
                    if (IsCustom7Null())
                        return string.Empty;
                    return Conversions.ToString(this[tableBillPaymentPreferences.Custom7Column]);
                }
                set
                {
                    this[tableBillPaymentPreferences.Custom7Column] = value;
                }
            }

            [DebuggerNonUserCode()]
            [GeneratedCode("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")]
            public string Custom8
            {
                get
                {
                    if (IsCustom8Null())
                        return string.Empty;
                    return Conversions.ToString(this[tableBillPaymentPreferences.Custom8Column]);
                }
                set
                {
                    this[tableBillPaymentPreferences.Custom8Column] = value;
                }
            }

            [DebuggerNonUserCode()]
            [GeneratedCode("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")]
            public string Custom9
            {
                get
                {
                    if (IsCustom9Null())
                        return string.Empty;
                    return Conversions.ToString(this[tableBillPaymentPreferences.Custom9Column]);
                }
                set
                {
                    this[tableBillPaymentPreferences.Custom9Column] = value;
                }
            }

            [DebuggerNonUserCode()]
            [GeneratedCode("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")]
            public string OfficeClientId
            {
                get
                {
                    if (IsOfficeClientIdNull())
                        return string.Empty;
                    return Conversions.ToString(this[tableBillPaymentPreferences.OfficeClientIdColumn]);
                }
                set
                {
                    this[tableBillPaymentPreferences.OfficeClientIdColumn] = value;
                }
            }

            [DebuggerNonUserCode()]
            [GeneratedCode("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")]
            public string OfficeTenantId
            {
                get
                {
                    if (IsOfficeTenantIdNull())
                        return string.Empty;
                    return Conversions.ToString(this[tableBillPaymentPreferences.OfficeTenantIdColumn]);
                }
                set
                {
                    this[tableBillPaymentPreferences.OfficeTenantIdColumn] = value;
                }
            }

            [DebuggerNonUserCode()]
            [GeneratedCode("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")]
            public string OfficeToken
            {
                get
                {
                    if (IsOfficeTokenNull())
                        return string.Empty;
                    return Conversions.ToString(this[tableBillPaymentPreferences.OfficeTokenColumn]);
                }
                set
                {
                    this[tableBillPaymentPreferences.OfficeTokenColumn] = value;
                }
            }

            [DebuggerNonUserCode()]
            [GeneratedCode("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")]
            public string OfficeClientSecret
            {
                get
                {
                    if (IsOfficeClientSecretNull())
                        return string.Empty;
                    return Conversions.ToString(this[tableBillPaymentPreferences.OfficeClientSecretColumn]);
                }
                set
                {
                    this[tableBillPaymentPreferences.OfficeClientSecretColumn] = value;
                }
            }

            [DebuggerNonUserCode()]
            [GeneratedCode("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")]
            public string GmailClientId
            {
                get
                {
                    if (IsGmailClientIdNull())
                        return string.Empty;
                    return Conversions.ToString(this[tableBillPaymentPreferences.GmailClientIdColumn]);
                }
                set
                {
                    this[tableBillPaymentPreferences.GmailClientIdColumn] = value;
                }
            }

            [DebuggerNonUserCode()]
            [GeneratedCode("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")]
            public string GmailClientSecret
            {
                get
                {
                    if (IsGmailClientSecretNull())
                        return string.Empty;
                    return Conversions.ToString(this[tableBillPaymentPreferences.GmailClientSecretColumn]);
                }
                set
                {
                    this[tableBillPaymentPreferences.GmailClientSecretColumn] = value;
                }
            }

            [DebuggerNonUserCode()]
            [GeneratedCode("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")]
            public string EmailSendType
            {
                get
                {
                    if (IsEmailSendTypeNull())
                        return string.Empty;
                    return Conversions.ToString(this[tableBillPaymentPreferences.EmailSendTypeColumn]);
                }
                set
                {
                    this[tableBillPaymentPreferences.EmailSendTypeColumn] = value;
                }
            }

            [DebuggerNonUserCode()]
            [GeneratedCode("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")]
            public string AccountCurrency
            {
                get
                {
                    if (IsAccountCurrencyNull())
                        return string.Empty;
                    return Conversions.ToString(this[tableBillPaymentPreferences.AccountCurrencyColumn]);
                }
                set
                {
                    this[tableBillPaymentPreferences.AccountCurrencyColumn] = value;
                }
            }

            [DebuggerNonUserCode()]
            [GeneratedCode("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")]
            public bool IsIDNull()
            {
                return this.IsNull(this.tableBillPaymentPreferences.IDColumn);
            }

            [DebuggerNonUserCode()]
            [GeneratedCode("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")]
            public void SetIDNull()
            {
                this[this.tableBillPaymentPreferences.IDColumn] = RuntimeHelpers.GetObjectValue(Convert.DBNull);
            }

            [DebuggerNonUserCode()]
            [GeneratedCode("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")]
            public bool IsNameNull()
            {
                return this.IsNull(this.tableBillPaymentPreferences.NameColumn);
            }

            [DebuggerNonUserCode()]
            [GeneratedCode("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")]
            public void SetNameNull()
            {
                this[this.tableBillPaymentPreferences.NameColumn] = RuntimeHelpers.GetObjectValue(Convert.DBNull);
            }

            [DebuggerNonUserCode()]
            [GeneratedCode("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")]
            public bool IsQBAccountNull()
            {
                return this.IsNull(this.tableBillPaymentPreferences.QBAccountColumn);
            }

            [DebuggerNonUserCode()]
            [GeneratedCode("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")]
            public void SetQBAccountNull()
            {
                this[this.tableBillPaymentPreferences.QBAccountColumn] = RuntimeHelpers.GetObjectValue(Convert.DBNull);
            }

            [DebuggerNonUserCode()]
            [GeneratedCode("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")]
            public bool IsBankNameNull()
            {
                return this.IsNull(this.tableBillPaymentPreferences.BankNameColumn);
            }

            [DebuggerNonUserCode()]
            [GeneratedCode("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")]
            public void SetBankNameNull()
            {
                this[this.tableBillPaymentPreferences.BankNameColumn] = RuntimeHelpers.GetObjectValue(Convert.DBNull);
            }

            [DebuggerNonUserCode()]
            [GeneratedCode("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")]
            public bool IsAccountNumberNull()
            {
                return this.IsNull(this.tableBillPaymentPreferences.AccountNumberColumn);
            }

            [DebuggerNonUserCode()]
            [GeneratedCode("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")]
            public void SetAccountNumberNull()
            {
                this[this.tableBillPaymentPreferences.AccountNumberColumn] = RuntimeHelpers.GetObjectValue(Convert.DBNull);
            }

            [DebuggerNonUserCode()]
            [GeneratedCode("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")]
            public bool IsRoutingNumberNull()
            {
                return this.IsNull(this.tableBillPaymentPreferences.RoutingNumberColumn);
            }

            [DebuggerNonUserCode()]
            [GeneratedCode("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")]
            public void SetRoutingNumberNull()
            {
                this[this.tableBillPaymentPreferences.RoutingNumberColumn] = RuntimeHelpers.GetObjectValue(Convert.DBNull);
            }

            [DebuggerNonUserCode()]
            [GeneratedCode("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")]
            public bool IsExportFormatNull()
            {
                return this.IsNull(this.tableBillPaymentPreferences.ExportFormatColumn);
            }

            [DebuggerNonUserCode()]
            [GeneratedCode("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")]
            public void SetExportFormatNull()
            {
                this[this.tableBillPaymentPreferences.ExportFormatColumn] = RuntimeHelpers.GetObjectValue(Convert.DBNull);
            }

            [DebuggerNonUserCode()]
            [GeneratedCode("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")]
            public bool IsQBVersionNull()
            {
                return this.IsNull(this.tableBillPaymentPreferences.QBVersionColumn);
            }

            [DebuggerNonUserCode()]
            [GeneratedCode("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")]
            public void SetQBVersionNull()
            {
                this[this.tableBillPaymentPreferences.QBVersionColumn] = RuntimeHelpers.GetObjectValue(Convert.DBNull);
            }

            [DebuggerNonUserCode()]
            [GeneratedCode("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")]
            public bool IsCompanyFileNull()
            {
                return this.IsNull(this.tableBillPaymentPreferences.CompanyFileColumn);
            }

            [DebuggerNonUserCode()]
            [GeneratedCode("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")]
            public void SetCompanyFileNull()
            {
                this[this.tableBillPaymentPreferences.CompanyFileColumn] = RuntimeHelpers.GetObjectValue(Convert.DBNull);
            }

            [DebuggerNonUserCode()]
            [GeneratedCode("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")]
            public bool IsLastExportDateNull()
            {
                return this.IsNull(this.tableBillPaymentPreferences.LastExportDateColumn);
            }

            [DebuggerNonUserCode()]
            [GeneratedCode("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")]
            public void SetLastExportDateNull()
            {
                this[this.tableBillPaymentPreferences.LastExportDateColumn] = RuntimeHelpers.GetObjectValue(Convert.DBNull);
            }

            [DebuggerNonUserCode()]
            [GeneratedCode("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")]
            public bool IsReturnAddr1Null()
            {
                return this.IsNull(this.tableBillPaymentPreferences.ReturnAddr1Column);
            }

            [DebuggerNonUserCode()]
            [GeneratedCode("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")]
            public void SetReturnAddr1Null()
            {
                this[this.tableBillPaymentPreferences.ReturnAddr1Column] = RuntimeHelpers.GetObjectValue(Convert.DBNull);
            }

            [DebuggerNonUserCode()]
            [GeneratedCode("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")]
            public bool IsReturnName2Null()
            {
                return this.IsNull(this.tableBillPaymentPreferences.ReturnName2Column);
            }

            [DebuggerNonUserCode()]
            [GeneratedCode("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")]
            public void SetReturnName2Null()
            {
                this[this.tableBillPaymentPreferences.ReturnName2Column] = RuntimeHelpers.GetObjectValue(Convert.DBNull);
            }

            [DebuggerNonUserCode()]
            [GeneratedCode("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")]
            public bool IsReturnAddr2Null()
            {
                return this.IsNull(this.tableBillPaymentPreferences.ReturnAddr2Column);
            }

            [DebuggerNonUserCode()]
            [GeneratedCode("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")]
            public void SetReturnAddr2Null()
            {
                this[this.tableBillPaymentPreferences.ReturnAddr2Column] = RuntimeHelpers.GetObjectValue(Convert.DBNull);
            }

            [DebuggerNonUserCode()]
            [GeneratedCode("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")]
            public bool IsReturnAddr3Null()
            {
                return this.IsNull(this.tableBillPaymentPreferences.ReturnAddr3Column);
            }

            [DebuggerNonUserCode()]
            [GeneratedCode("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")]
            public void SetReturnAddr3Null()
            {
                this[this.tableBillPaymentPreferences.ReturnAddr3Column] = RuntimeHelpers.GetObjectValue(Convert.DBNull);
            }

            [DebuggerNonUserCode()]
            [GeneratedCode("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")]
            public bool IsReturnAddr4Null()
            {
                return this.IsNull(this.tableBillPaymentPreferences.ReturnAddr4Column);
            }

            [DebuggerNonUserCode()]
            [GeneratedCode("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")]
            public void SetReturnAddr4Null()
            {
                this[this.tableBillPaymentPreferences.ReturnAddr4Column] = RuntimeHelpers.GetObjectValue(Convert.DBNull);
            }

            [DebuggerNonUserCode()]
            [GeneratedCode("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")]
            public bool IsCityNull()
            {
                return this.IsNull(this.tableBillPaymentPreferences.CityColumn);
            }

            [DebuggerNonUserCode()]
            [GeneratedCode("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")]
            public void SetCityNull()
            {
                this[this.tableBillPaymentPreferences.CityColumn] = RuntimeHelpers.GetObjectValue(Convert.DBNull);
            }

            [DebuggerNonUserCode()]
            [GeneratedCode("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")]
            public bool IsStateNull()
            {
                return this.IsNull(this.tableBillPaymentPreferences.StateColumn);
            }

            [DebuggerNonUserCode()]
            [GeneratedCode("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")]
            public void SetStateNull()
            {
                this[this.tableBillPaymentPreferences.StateColumn] = RuntimeHelpers.GetObjectValue(Convert.DBNull);
            }

            [DebuggerNonUserCode()]
            [GeneratedCode("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")]
            public bool IsPostalCodeNull()
            {
                return this.IsNull(this.tableBillPaymentPreferences.PostalCodeColumn);
            }

            [DebuggerNonUserCode()]
            [GeneratedCode("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")]
            public void SetPostalCodeNull()
            {
                this[this.tableBillPaymentPreferences.PostalCodeColumn] = RuntimeHelpers.GetObjectValue(Convert.DBNull);
            }

            [DebuggerNonUserCode()]
            [GeneratedCode("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")]
            public bool IsACHCompanyIDNull()
            {
                return this.IsNull(this.tableBillPaymentPreferences.ACHCompanyIDColumn);
            }

            [DebuggerNonUserCode()]
            [GeneratedCode("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")]
            public void SetACHCompanyIDNull()
            {
                this[this.tableBillPaymentPreferences.ACHCompanyIDColumn] = RuntimeHelpers.GetObjectValue(Convert.DBNull);
            }

            [DebuggerNonUserCode()]
            [GeneratedCode("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")]
            public bool IsCheckStyleNull()
            {
                return this.IsNull(this.tableBillPaymentPreferences.CheckStyleColumn);
            }

            [DebuggerNonUserCode()]
            [GeneratedCode("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")]
            public void SetCheckStyleNull()
            {
                this[this.tableBillPaymentPreferences.CheckStyleColumn] = RuntimeHelpers.GetObjectValue(Convert.DBNull);
            }

            [DebuggerNonUserCode()]
            [GeneratedCode("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")]
            public bool IsCountryNull()
            {
                return this.IsNull(this.tableBillPaymentPreferences.CountryColumn);
            }

            [DebuggerNonUserCode()]
            [GeneratedCode("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")]
            public void SetCountryNull()
            {
                this[this.tableBillPaymentPreferences.CountryColumn] = RuntimeHelpers.GetObjectValue(Convert.DBNull);
            }

            [DebuggerNonUserCode()]
            [GeneratedCode("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")]
            public bool IsBillerIDNull()
            {
                return this.IsNull(this.tableBillPaymentPreferences.BillerIDColumn);
            }

            [DebuggerNonUserCode()]
            [GeneratedCode("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")]
            public void SetBillerIDNull()
            {
                this[this.tableBillPaymentPreferences.BillerIDColumn] = RuntimeHelpers.GetObjectValue(Convert.DBNull);
            }

            [DebuggerNonUserCode()]
            [GeneratedCode("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")]
            public bool IsStartDateNull()
            {
                return this.IsNull(this.tableBillPaymentPreferences.StartDateColumn);
            }

            [DebuggerNonUserCode()]
            [GeneratedCode("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")]
            public void SetStartDateNull()
            {
                this[this.tableBillPaymentPreferences.StartDateColumn] = RuntimeHelpers.GetObjectValue(Convert.DBNull);
            }

            [DebuggerNonUserCode()]
            [GeneratedCode("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")]
            public bool IsSourceTypeNull()
            {
                return this.IsNull(this.tableBillPaymentPreferences.SourceTypeColumn);
            }

            [DebuggerNonUserCode()]
            [GeneratedCode("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")]
            public void SetSourceTypeNull()
            {
                this[this.tableBillPaymentPreferences.SourceTypeColumn] = RuntimeHelpers.GetObjectValue(Convert.DBNull);
            }

            [DebuggerNonUserCode()]
            [GeneratedCode("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")]
            public bool IsFilePrefixNull()
            {
                return this.IsNull(this.tableBillPaymentPreferences.FilePrefixColumn);
            }

            [DebuggerNonUserCode()]
            [GeneratedCode("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")]
            public void SetFilePrefixNull()
            {
                this[this.tableBillPaymentPreferences.FilePrefixColumn] = RuntimeHelpers.GetObjectValue(Convert.DBNull);
            }

            [DebuggerNonUserCode()]
            [GeneratedCode("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")]
            public bool IsFileTypeNameNull()
            {
                return this.IsNull(this.tableBillPaymentPreferences.FileTypeNameColumn);
            }

            [DebuggerNonUserCode()]
            [GeneratedCode("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")]
            public void SetFileTypeNameNull()
            {
                this[this.tableBillPaymentPreferences.FileTypeNameColumn] = RuntimeHelpers.GetObjectValue(Convert.DBNull);
            }

            [DebuggerNonUserCode()]
            [GeneratedCode("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")]
            public bool IsFileTypeFileNameNull()
            {
                return this.IsNull(this.tableBillPaymentPreferences.FileTypeFileNameColumn);
            }

            [DebuggerNonUserCode()]
            [GeneratedCode("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")]
            public void SetFileTypeFileNameNull()
            {
                this[this.tableBillPaymentPreferences.FileTypeFileNameColumn] = RuntimeHelpers.GetObjectValue(Convert.DBNull);
            }

            [DebuggerNonUserCode()]
            [GeneratedCode("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")]
            public bool IsEnhancedRemittanceNull()
            {
                return this.IsNull(this.tableBillPaymentPreferences.EnhancedRemittanceColumn);
            }
        }
    }
}

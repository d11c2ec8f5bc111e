/*
 * Plain value holders for registration details, one bank transaction id and a postal address; none
 * of them checks or converts what it is given.
 */
namespace VelvoTix.CommonClasses
{
    public static class CommonStructs
    {
        /// <summary>One bank transaction's id as the accounting program gives it.</summary>
        public struct BankTransaction
        {
            /// <summary>
            /// In a default BankTransaction this is null; only ClearBankTran turns it into "".
            /// </summary>
            public string TRNID;

            /// <summary>
            /// BankTransaction is a value type, so calling this on a copy, such as one returned by
            /// a method or a List indexer, leaves the original's TRNID unchanged.
            /// </summary>
            public void ClearBankTran()
            {
                TRNID = string.Empty;
            }
        }

        /// <summary>The business and contact details sent with a registration.</summary>
        public struct BusinessRegInfo
        {
            public string BusinessName;
            public string BusinessType;
            public string ContactFirstName;
            public string ContactLastName;
            public string ContactSuffix;
            public string ContactTitle;
            public string Email;
            public string PhoneNbr;
            public string PhoneExt;
            public string SoftwareVersion;
            public string SoftwareYear;
        }
    }

    /// <summary>A postal address.</summary>
    public class Address
    {
        /// <summary>
        /// Each property starts as "", but SetFullAddress stores its arguments exactly as given, so
        /// a null argument leaves that property null.
        /// </summary>
        public string Addr1 { get; set; } = string.Empty;
        public string Addr2 { get; set; } = string.Empty;
        public string City { get; set; } = string.Empty;
        public string State { get; set; } = string.Empty;
        public string Zip { get; set; } = string.Empty;
        public string Zip4 { get; set; } = string.Empty;

        public void SetFullAddress(string addr1, string addr2, string city, string state, string zip, string zip4)
        {
            Addr1 = addr1;
            Addr2 = addr2;
            City = city;
            State = state;
            Zip = zip;
            Zip4 = zip4;
        }
    }
}

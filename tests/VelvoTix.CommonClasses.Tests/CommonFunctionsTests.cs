/*
 * Tests for the CommonFunctions helpers. One test checks that FilterSafeString escapes text so a
 * DataView RowFilter treats it literally. The others check that WriteDataTableToFileAES and
 * ReadDataTableFromFileAES round-trip a table with the right key, and that reading throws with a
 * wrong key or a changed file. Transactions builds the input tables.
 */
using System.Data;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Text;
using Xunit;
using VelvoTix.CommonClasses.CommonFucntions;
using static VelvoTix.CommonClasses.CommonTables;

namespace VelvoTix.CommonClasses.Tests
{
    public class CommonFunctionsTests
    {
        /// <summary>
        /// Builds a typed table with one row per memo and sets only the Memo column, so each test
        /// chooses rows by their text alone.
        /// </summary>
        private static BankTransactionsDataTable Transactions(params string[] memos)
        {
            var table = new BankTransactionsDataTable();
            foreach (string memo in memos)
            {
                var row = table.NewBankTransactionsRow();
                row.Memo = memo;
                table.AddBankTransactionsRow(row);
            }
            return table;
        }

        [Fact]
        public void FilterSafeStringMakesQuotesWildcardsAndBracketsMatchThemselves()
        {
            // The first row is the exact search text. The second differs only where the escaped
            // characters sit, and the third lacks the apostrophe.
            var view = new DataView(Transactions("O'Neil 50% [A]*", "O'Neil 50 xA", "ONeil"));

            view.RowFilter = "Memo like '%" + CommonFunctions.FilterSafeString("O'Neil 50% [A]*") + "%'";
            // Single requires that exactly one row matches, so the quote, %, brackets and * were
            // all matched as literal characters.
            Assert.Equal("O'Neil 50% [A]*", Assert.Single(view.Cast<DataRowView>())["Memo"]);

            // As a prefix search, "O'Neil" matches the first two rows but not "ONeil", which gives
            // a count of 2.
            view.RowFilter = "Memo like '" + CommonFunctions.FilterSafeString("O'Neil") + "%'";
            Assert.Equal(2, view.Count);
        }

        [Fact]
        public void AesFileIsReadBackWithTheKeyAndHidesTheData()
        {
            string file = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
            var table = Transactions("Check 1001 to ACME");
            table[0].Amount = -12.34m;

            CommonFunctions.WriteDataTableToFileAES(table, file, "KEY-1234");

            // The plain memo text must not appear anywhere in the written bytes when they are read
            // as UTF-8.
            Assert.DoesNotContain("ACME", Encoding.UTF8.GetString(File.ReadAllBytes(file)));
            var back = new BankTransactionsDataTable();
            CommonFunctions.ReadDataTableFromFileAES(back, file, "KEY-1234");
            Assert.Equal("Check 1001 to ACME", back[0].Memo);
            // The decimal Amount must survive the round trip with its sign and both decimal
            // places.
            Assert.Equal(-12.34m, back[0].Amount);
        }

        [Fact]
        public void AesFileWithAWrongKeyOrAlteredBytesFails()
        {
            string file = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
            CommonFunctions.WriteDataTableToFileAES(Transactions("x"), file, "KEY-1234");

            // A key that differs only in letter case must be rejected.
            Assert.Throws<CryptographicException>(() => CommonFunctions.ReadDataTableFromFileAES(new BankTransactionsDataTable(), file, "key-1234"));
            byte[] bytes = File.ReadAllBytes(file);
            // Flips the lowest bit of the last byte. The read below must then throw rather than
            // return changed data, even though the key is correct.
            bytes[bytes.Length - 1] ^= 1;
            File.WriteAllBytes(file, bytes);
            Assert.Throws<CryptographicException>(() => CommonFunctions.ReadDataTableFromFileAES(new BankTransactionsDataTable(), file, "KEY-1234"));
        }
    }
}

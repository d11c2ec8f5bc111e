/*
 * Writes a CommonTables dataset to XML with its schema and reads it into a new instance. The test
 * checks that typed rows come back, and that string columns which were never set, or were passed
 * as null, read as "" through their typed properties.
 */
using System.Data;
using System.IO;
using Xunit;

namespace VelvoTix.CommonClasses.Tests
{
    public class CommonTablesTests
    {
        [Fact]
        public void DataSetSavedAsXmlIsReadBackWithItsTypedRows()
        {
            var data = new CommonTables();
            // NewRow returns a plain DataRow, so it is cast to the typed row to reach the named
            // properties.
            var prefs = data.PositivePayPreferences.NewRow() as CommonTables.PositivePayPreferencesRow;
            prefs.Name = "Operating";
            prefs.EndPoint = "Bank FTP";
            data.PositivePayPreferences.Rows.Add(prefs);
            // Name first, AccountCurrency last, the 102 columns between left empty.
            data.BillPaymentPreferences.AddBillPaymentPreferencesRow("Bills",
                null, null, null, null, null, null, null, null, null, null, null, null, null, null, null, null, null,
                null, null, null, null, null, null, null, null, null, null, null, null, null, null, null, null, null,
                null, null, null, null, null, null, null, null, null, null, null, null, null, null, null, null, null,
                null, null, null, null, null, null, null, null, null, null, null, null, null, null, null, null, null,
                null, null, null, null, null, null, null, null, null, null, null, null, null, null, null, null, null,
                null, null, null, null, null, null, null, null, null, null, null, null, null, null, null, null, null, "EUR");
            var xml = new StringWriter();
            // WriteSchema puts the schema into the XML alongside the data.
            data.WriteXml(xml, XmlWriteMode.WriteSchema);

            var back = new CommonTables();
            back.ReadXml(new StringReader(xml.ToString()));

            // Finds the saved row by the Id the original row received, through a RowFilter on the
            // ID column, instead of by position.
            var view = new DataView(back.PositivePayPreferences) { RowFilter = $"ID='{prefs.Id}'" };
            var row = (CommonTables.PositivePayPreferencesRow)view[0].Row;
            Assert.Equal("Bank FTP", row.EndPoint);
            // FileExtension was never set, yet its typed property must return "" rather than fail
            // on a null value.
            Assert.Equal("", row.FileExtension);
            var bill = back.BillPaymentPreferences.Rows[0] as CommonTables.BillPaymentPreferencesRow;
            Assert.Equal("EUR", bill.AccountCurrency);
            // Custom4 is one of the nulls passed above and must read back the same way as the
            // unset column.
            Assert.Equal("", bill.Custom4);
        }
    }
}

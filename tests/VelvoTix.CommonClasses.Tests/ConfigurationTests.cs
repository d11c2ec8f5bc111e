/*
 * Reads the configuration files that sit in the test's base directory and checks a few of their
 * values. A missing file must raise FileNotFoundException.
 */
using System;
using System.IO;
using Xunit;

namespace VelvoTix.CommonClasses.Tests
{
    public class ConfigurationTests
    {
        [Fact]
        public void ShippedConfigsAreReadFromTheProgramFolder()
        {
            // The callers pass the folder with or without a closing backslash.
            string folder = AppDomain.CurrentDomain.BaseDirectory.TrimEnd('/') + "\\";

            var branding = Configuration.ReadFIBrandingConfigFromFile(folder);
            // The branding read gets the folder with a closing backslash and this one gets the
            // base directory unchanged, so both forms are covered.
            var import = Configuration.ReadPPImportConfigFromFile(AppDomain.CurrentDomain.BaseDirectory);

            Assert.Equal("http://127.0.0.1:8089/appcore/", branding.AppCore_Url_Base);
            Assert.Equal(unchecked((int)0xFF1F3864), branding.FormLblBGColor);
            Assert.False(branding.IsUserDataStore);
            Assert.Equal("US", import.CountryCode);
            Assert.True(import.PurchaseButton);
        }

        [Fact]
        public void AMissingConfigFails()
        {
            // The temp folder is expected to hold no such file, so the read must throw instead of
            // returning defaults.
            Assert.Throws<FileNotFoundException>(() => Configuration.ReadPPImportConfigFromFile(Path.GetTempPath()));
        }
    }
}

using System.IO;
using System.Xml.Serialization;

namespace VelvoTix.CommonClasses
{
    /// <summary>
    /// The program's two config files, each a plain XML file (the elements are named as the members
    /// below) in the folder the caller gives: FIBranding.config and PPImport.config.
    /// </summary>
    public class Configuration
    {
        private const string FIBrandingFileName = "FIBranding.config";
        private const string PPImportFileName = "PPImport.config";

        /// <summary>Branding and the addresses of the vendor's sites.</summary>
        public class FIBrandingConfig
        {
            public int FSPID;
            /// <summary>Base address of the vendor's customer-service site (ends in "/").</summary>
            public string FI_CS_URL = string.Empty;
            /// <summary>Base address of the vendor's application site (ends in "/").</summary>
            public string AppCore_Url_Base = string.Empty;
            /// <summary>True: the software key is stored per user rather than for the machine.</summary>
            public bool IsUserDataStore;
            // Colours as Integer ARGB values (Color.FromArgb).
            public int FormLblBGColor;
            public int FormLblFontColor;
            public int SectionLblBGColor;
            public int SectionLblFontColor;
        }

        /// <summary>The positive-pay program's own settings.</summary>
        public class PositivePayImportConfig
        {
            public string ServiceName = string.Empty;
            public int FSPID;
            public bool PurchaseButton;
            public string CountryCode = string.Empty;
            public string ContactEmail = string.Empty;
            public string ContactText = string.Empty;
        }

        public static FIBrandingConfig ReadFIBrandingConfigFromFile(string folder) => Read<FIBrandingConfig>(folder, FIBrandingFileName);

        public static PositivePayImportConfig ReadPPImportConfigFromFile(string folder) => Read<PositivePayImportConfig>(folder, PPImportFileName);

        private static T Read<T>(string folder, string fileName)
        {
            // Callers may end the folder with "\"; a missing or malformed file throws.
            using (var stream = File.OpenRead(Path.Combine(folder.TrimEnd('\\', '/'), fileName)))
                return (T)new XmlSerializer(typeof(T)).Deserialize(stream);
        }
    }
}

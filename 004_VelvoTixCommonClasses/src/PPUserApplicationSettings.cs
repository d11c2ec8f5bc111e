using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Text;
using System.Xml.Linq;
using VelvoTix.CommonClasses.CommonFucntions;

namespace VelvoTix.CommonClasses
{
    /// <summary>
    /// The user's settings, kept as XML in PPUserSettings.xml in the program's folder under the
    /// user's application data. Once the program has set SoftwareKey, the FTP passwords of the
    /// endpoints are saved encrypted with it, and read back with it.
    /// </summary>
    public class PPUserApplicationSettings
    {
        private const string FileName = "PPUserSettings.xml";
        private const string Encrypted = "aes:";

        /// <summary>The software key; set by the program before it reads the settings again.</summary>
        public static string SoftwareKey { get; set; }

        public bool SetDebug { get; set; }
        public string SharedDataPath { get; set; } = string.Empty;
        public string DefaultFileLocation { get; set; } = string.Empty;
        public List<EndPointSetting> EndPoints { get; set; } = new List<EndPointSetting>();

        internal static string FilePath => Path.Combine(AppDataFolder.Path, FileName);

        /// <summary>Reads the settings file; with no file yet, gives the defaults.</summary>
        public static PPUserApplicationSettings ReadUserSettings()
        {
            var settings = new PPUserApplicationSettings();
            if (!File.Exists(FilePath))
                return settings;
            XElement root = XElement.Load(FilePath);
            settings.SetDebug = (bool?)root.Element("SetDebug") ?? false;
            settings.SharedDataPath = (string)root.Element("SharedDataPath") ?? string.Empty;
            settings.DefaultFileLocation = (string)root.Element("DefaultFileLocation") ?? string.Empty;
            foreach (XElement e in root.Elements("EndPoints").Elements("EndPoint"))
            {
                var endpoint = new EndPointSetting
                {
                    EndPointName = (string)e.Element("EndPointName") ?? string.Empty,
                    ExportType = (string)e.Element("ExportType") ?? string.Empty,
                    FtpUploadServer = (string)e.Element("FtpUploadServer") ?? string.Empty,
                    FtpUploadFolder = (string)e.Element("FtpUploadFolder") ?? string.Empty,
                    FtpId = (string)e.Element("FtpId") ?? string.Empty,
                    PgpEncryptionType = (string)e.Element("PgpEncryptionType") ?? string.Empty,
                    PgpPublicKeyFile = (string)e.Element("PgpPublicKeyFile") ?? string.Empty
                };
                string pwd = (string)e.Element("FtpPwd") ?? string.Empty;
                if (!pwd.StartsWith(Encrypted))
                    endpoint.FtpPwd = pwd;
                else
                {
                    try
                    {
                        endpoint.FtpPwd = Encoding.UTF8.GetString(CommonFunctions.Decrypt(Convert.FromBase64String(pwd.Substring(Encrypted.Length)), SoftwareKey));
                    }
                    catch (Exception ex) when (ex is ArgumentNullException || ex is CryptographicException)
                    {
                        // Without the key (the program's first read) or with another key, the
                        // password stays unread and is kept as stored, so that a Save keeps it.
                        Logger.log.Info($"FTP password of endpoint {endpoint.EndPointName} not read: {ex.Message}");
                        endpoint.StoredPwd = pwd;
                    }
                }
                settings.EndPoints.Add(endpoint);
            }
            return settings;
        }

        public void Save()
        {
            var root = new XElement("PPUserApplicationSettings",
                new XElement("SetDebug", SetDebug),
                new XElement("SharedDataPath", SharedDataPath ?? string.Empty),
                new XElement("DefaultFileLocation", DefaultFileLocation ?? string.Empty),
                new XElement("EndPoints", EndPoints.Select(p => new XElement("EndPoint",
                    new XElement("EndPointName", p.EndPointName ?? string.Empty),
                    new XElement("ExportType", p.ExportType ?? string.Empty),
                    new XElement("FtpUploadServer", p.FtpUploadServer ?? string.Empty),
                    new XElement("FtpUploadFolder", p.FtpUploadFolder ?? string.Empty),
                    new XElement("FtpId", p.FtpId ?? string.Empty),
                    new XElement("FtpPwd", StoredPassword(p)),
                    new XElement("PgpEncryptionType", p.PgpEncryptionType ?? string.Empty),
                    new XElement("PgpPublicKeyFile", p.PgpPublicKeyFile ?? string.Empty)))));
            root.Save(FilePath);
        }

        private static string StoredPassword(EndPointSetting p)
        {
            if (string.IsNullOrEmpty(p.FtpPwd))
                return p.StoredPwd ?? string.Empty;
            if (string.IsNullOrEmpty(SoftwareKey))
                return p.FtpPwd;
            return Encrypted + Convert.ToBase64String(CommonFunctions.Encrypt(Encoding.UTF8.GetBytes(p.FtpPwd), SoftwareKey));
        }
    }

    /// <summary>Where one account's export goes: a folder ("File") or an FTP, FTPS or SFTP server.</summary>
    public class EndPointSetting
    {
        public string EndPointName { get; set; } = string.Empty;
        public string ExportType { get; set; } = string.Empty;
        public string FtpUploadServer { get; set; } = string.Empty;
        public string FtpUploadFolder { get; set; } = string.Empty;
        public string FtpId { get; set; } = string.Empty;
        public string FtpPwd { get; set; } = string.Empty;
        public string PgpEncryptionType { get; set; } = string.Empty;
        /// <summary>The recipient's OpenPGP public key file (armoured or binary) for an encrypting endpoint.</summary>
        public string PgpPublicKeyFile { get; set; } = string.Empty;

        // The password as read from the file while it could not be decrypted.
        internal string StoredPwd { get; set; }
    }
}

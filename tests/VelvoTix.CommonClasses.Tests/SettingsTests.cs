/*
 * Tests settings persistence and logging. The constructor points AppDataFolder.Override at a new
 * empty folder and clears SoftwareKey, and Dispose resets both, so each test starts with no saved
 * settings. The tests cover a plain save and read, an endpoint password kept encrypted across a
 * save made without the key, and log output before and after the level is raised.
 */
using System;
using System.IO;
using Xunit;

namespace VelvoTix.CommonClasses.Tests
{
    // These change the shared application-data folder and software key, so they run one at a time.
    [Collection("AppData")]
    public class SettingsTests : IDisposable
    {
        /// <summary>
        /// xUnit creates a new instance for each test, so every test gets its own GUID-named
        /// folder.
        /// </summary>
        private readonly string folder = Path.Combine(Path.GetTempPath(), "CommonClassesTests", Guid.NewGuid().ToString("N"));

        public SettingsTests()
        {
            AppDataFolder.Override = folder;
            PPUserApplicationSettings.SoftwareKey = null;
        }

        public void Dispose()
        {
            AppDataFolder.Override = null;
            PPUserApplicationSettings.SoftwareKey = null;
        }

        /// <summary>
        /// Reads the current settings, which start empty in the new folder, and adds one SFTP
        /// endpoint with the given password. The caller decides when to Save.
        /// </summary>
        private static PPUserApplicationSettings WithEndpoint(string pwd)
        {
            var settings = PPUserApplicationSettings.ReadUserSettings();
            settings.SetDebug = true;
            settings.DefaultFileLocation = "/tmp/out";
            settings.EndPoints.Add(new EndPointSetting { EndPointName = "Bank FTP", ExportType = "SFTP", FtpUploadServer = "127.0.0.1", FtpId = "me", FtpPwd = pwd, PgpEncryptionType = "None" });
            return settings;
        }

        [Fact]
        public void SettingsAreSavedAndReadBack()
        {
            WithEndpoint("secret").Save();

            var back = PPUserApplicationSettings.ReadUserSettings();
            Assert.True(back.SetDebug);
            Assert.Equal("/tmp/out", back.DefaultFileLocation);
            var endpoint = back.EndPoints.Find(p => p.EndPointName == "Bank FTP");
            Assert.Equal(new[] { "SFTP", "127.0.0.1", "me", "secret", "None" },
                new[] { endpoint.ExportType, endpoint.FtpUploadServer, endpoint.FtpId, endpoint.FtpPwd, endpoint.PgpEncryptionType });
        }

        [Fact]
        public void WithTheKeySetThePasswordIsStoredEncryptedAndSurvivesASaveMadeWithoutTheKey()
        {
            PPUserApplicationSettings.SoftwareKey = "KEY-1234";
            WithEndpoint("secret").Save();
            // With the key set, the saved file must not contain the password as plain text.
            Assert.DoesNotContain("secret", File.ReadAllText(PPUserApplicationSettings.FilePath));

            // The program's first read and save happen before it sets the key.
            PPUserApplicationSettings.SoftwareKey = null;
            // Without the key, the encrypted password cannot be read and comes back as "".
            var first = PPUserApplicationSettings.ReadUserSettings();
            Assert.Equal("", first.EndPoints[0].FtpPwd);
            first.SharedDataPath = "/tmp/shared";
            first.Save();

            PPUserApplicationSettings.SoftwareKey = "KEY-1234";
            var second = PPUserApplicationSettings.ReadUserSettings();
            // The save made without the key must not have replaced the stored password with the
            // empty value it read. The setting changed in that save must also persist.
            Assert.Equal("secret", second.EndPoints[0].FtpPwd);
            Assert.Equal("/tmp/shared", second.SharedDataPath);
        }

        [Fact]
        public void SetloggerWritesInfoAndDebugOnlyOnceTheLevelIsRaised()
        {
            new Logger().Setlogger("test-Log");
            Logger.log.Info("info line");
            // At the default level, Debug is filtered out while Info is written.
            Logger.log.Debug("first debug line");
            var logger = (log4net.Repository.Hierarchy.Logger)Logger.log.Logger;
            logger.Level = log4net.Core.Level.Debug;
            Logger.log.Debug("second debug line");
            // Resets the level and removes the root appenders so later tests do not inherit this
            // logger's setup.
            logger.Level = null;
            ((log4net.Repository.Hierarchy.Hierarchy)logger.Repository).Root.RemoveAllAppenders();

            // The log file takes its name from the Setlogger argument and is written in the
            // overridden application-data folder.
            string text = File.ReadAllText(Path.Combine(folder, "test-Log.log"));
            Assert.Contains("info line", text);
            Assert.DoesNotContain("first debug line", text);
            Assert.Contains("second debug line", text);
        }
    }
}

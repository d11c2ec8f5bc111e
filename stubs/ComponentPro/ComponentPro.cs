// Stand-in for the commercial ComponentPro file-transfer library (no registry serves it): only what
// the program's export (ComponentPro.IO.IFileSystem: SetCurrentDirectory, UploadFile, Disconnect)
// and a login dialog need: Ftp (plain FTP, or FTPS with explicit or implicit TLS) over FluentFTP,
// with its TLS in FtpsStream.cs, and Sftp over SSH.NET. Connect takes the server, Authenticate logs
// in; port 0 takes the kind's usual port (21, 990 for implicit TLS, 22).
using System;
using System.IO;
using FluentFTP;
using Renci.SshNet;

namespace ComponentPro.IO
{
    /// <summary>A connected, logged-in file server session.</summary>
    public interface IFileSystem
    {
        void SetCurrentDirectory(string path);
        /// <summary>Writes the stream's content, from its position on, to the remote file (a plain STOR or SFTP write that replaces it); returns the bytes sent.</summary>
        long UploadFile(Stream source, string remotePath);
        void Disconnect();
    }
}

namespace ComponentPro.Net
{
    using ComponentPro.IO;

    /// <summary>How an FTP session is secured: None (plain FTP), Explicit (AUTH TLS on the FTP port), Implicit (TLS from the start).</summary>
    public enum SecurityMode { None, Explicit, Implicit }

    public class Ftp : IFileSystem
    {
        private string _host;
        private int _port;
        private SecurityMode _security;
        private FtpClient _client;

        public void Connect(string host, int port = 0, SecurityMode security = SecurityMode.None)
        {
            _host = host;
            _security = security;
            _port = port != 0 ? port : security == SecurityMode.Implicit ? 990 : 21;
        }

        public void Authenticate(string userName, string password)
        {
            if (_host == null) throw new InvalidOperationException("Connect must be called before Authenticate.");
            var client = new FtpClient(_host, userName, password, _port);
            client.Config.EncryptionMode = _security == SecurityMode.Explicit ? FtpEncryptionMode.Explicit
                : _security == SecurityMode.Implicit ? FtpEncryptionMode.Implicit : FtpEncryptionMode.None;
            client.Config.CustomStream = typeof(FtpsStream);
            try { client.Connect(); }
            catch { client.Dispose(); throw; }
            _client = client;
        }

        public void SetCurrentDirectory(string path) => Session.SetWorkingDirectory(path);

        public long UploadFile(Stream source, string remotePath)
        {
            long start = source.CanSeek ? source.Position : 0;
            if (Session.UploadStream(source, remotePath, FtpRemoteExists.NoCheck) != FtpStatus.Success)
                throw new IOException($"Upload of {remotePath} to {_host} failed.");
            return source.CanSeek ? source.Position - start : -1;
        }

        public void Disconnect()
        {
            if (_client == null) return;
            try { _client.Disconnect(); }
            finally { _client.Dispose(); _client = null; }
        }

        private FtpClient Session => _client ?? throw new InvalidOperationException("Not logged in: call Connect and Authenticate first.");
    }

    public class Sftp : IFileSystem
    {
        private string _host;
        private int _port;
        private SftpClient _client;

        public void Connect(string host, int port = 0)
        {
            _host = host;
            _port = port != 0 ? port : 22;
        }

        public void Authenticate(string userName, string password)
        {
            if (_host == null) throw new InvalidOperationException("Connect must be called before Authenticate.");
            var client = new SftpClient(_host, _port, userName, password);
            try { client.Connect(); }
            catch { client.Dispose(); throw; }
            _client = client;
        }

        public void SetCurrentDirectory(string path) => Session.ChangeDirectory(path);

        public long UploadFile(Stream source, string remotePath)
        {
            long start = source.CanSeek ? source.Position : 0;
            Session.UploadFile(source, remotePath, true);
            return source.CanSeek ? source.Position - start : -1;
        }

        public void Disconnect()
        {
            if (_client == null) return;
            try { _client.Disconnect(); }
            finally { _client.Dispose(); _client = null; }
        }

        private SftpClient Session => _client ?? throw new InvalidOperationException("Not logged in: call Connect and Authenticate first.");
    }
}

// Stand-in for the Tamir.SharpSsh library, which cannot be had here: an adapter with the members
// that 002_PrideVexNetwork (SFtpClient.cs) calls, handing the work on to the served SSH.NET
// (Renci.SshNet). It is not the original library's code.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Renci.SshNet;

namespace Tamir.SharpSsh
{
    /// <summary>An SFTP session to a host on the SSH port, signing in with a password.</summary>
    public class Sftp : IDisposable
    {
        private readonly SftpClient _client;

        public Sftp(string host, string user, string password)
        {
            _client = new SftpClient(host, user, password);
        }

        public void Connect()
        {
            _client.Connect();
        }

        /// <summary>Uploads a local file under its name into the remote working folder.</summary>
        public void Put(string localPath)
        {
            using (FileStream input = File.OpenRead(localPath))
            {
                _client.UploadFile(input, Path.GetFileName(localPath), true);
            }
        }

        public void Get(string remotePath, out byte[] data)
        {
            data = _client.ReadAllBytes(remotePath);
        }

        public void DeleteFile(string remotePath)
        {
            _client.DeleteFile(remotePath);
        }

        /// <summary>The entries of a remote folder, without "." and "..".</summary>
        public List<SftpFileEntry> GetFileList(string path)
        {
            return _client.ListDirectory(path)
                .Where(f => f.Name != "." && f.Name != "..")
                .Select(f => new SftpFileEntry(f.Name))
                .ToList();
        }

        public void Dispose()
        {
            _client.Dispose();
        }
    }

    public class SftpFileEntry
    {
        public SftpFileEntry(string filename)
        {
            Filename = filename;
        }

        public string Filename { get; }
    }
}

namespace Tamir.SharpSsh.jsch
{
    /// <summary>Namespace the callers import; the stand-in needs nothing in it.</summary>
    internal static class Namespace
    {
    }
}

/*
 * Wraps the SharpSsh Sftp class. Each operation opens a new connection with the stored host and
 * credentials, performs one action, and disposes the connection when done.
 */
using System;
using System.Linq;
using System.Text;
using Tamir.SharpSsh;
using Tamir.SharpSsh.jsch;

namespace PrideVex.Network
{
    public class SFtpClient
    {
        private readonly string _host;
        private readonly string _user;
        private readonly string _pass;

        // Needs SharpSsh lib
        public SFtpClient(string ftpUrl)
        {
            var uri = new Uri(ftpUrl);
            // User info without a colon leaves a single element, and reading the password then
            // throws.
            var userinfo = uri.UserInfo.Split(':');
            _user = userinfo[0];
            _pass = Uri.UnescapeDataString(userinfo[1]);
            _host = uri.Host;
        }

        public SFtpClient(string host, string user, string pass)
        {
            _user = user;
            _pass = pass;
            _host = host;
        }

        public void UploadFile(string filePath)
        {
            using (Sftp ftp = new Sftp(_host, _user, _pass))
            {
                ftp.Connect();
                ftp.Put(filePath);
            }
        }

        public string DownloadTextFile(string fileName)
        {
            using (Sftp ftp = new Sftp(_host, _user, _pass))
            {
                ftp.Connect();
                ftp.Get(fileName, out byte[] fileBytes);
                // The bytes are decoded with Encoding.Default, the system's default encoding, not
                // as UTF-8.
                return Encoding.Default.GetString(fileBytes);
            }
        }

        public void DeleteFile(string fileName)
        {
            using (Sftp ftp = new Sftp(_host, _user, _pass))
            {
                ftp.Connect();
                ftp.DeleteFile(fileName);
            }
        }

        public string[] GetDirectoryContents()
        {
            using (Sftp ftp = new Sftp(_host, _user, _pass))
            {
                ftp.Connect();
                // Lists the connection's current directory and returns bare file names, or null
                // when no list comes back.
                return ftp.GetFileList(".")?.Select(f => f.Filename).ToArray();
            }
        }

    }
} 

using System;
using System.IO;
using System.Net;
using System.Linq;

namespace PrideVex.Network
{
    public class FtpClient
    {
        private readonly Uri _ftpUri;
        private readonly bool _usePassive;

        public FtpClient(string ftpUrl)
        {
            _ftpUri = new Uri(ftpUrl);
        }
        public FtpClient(string ftpUrl, bool usePassive)
        {
            _ftpUri = new Uri(ftpUrl);
            _usePassive = usePassive;
        }
        public FtpClient(Uri ftpUri)
        {
            _ftpUri = ftpUri;
        }

        public string UploadFile(string filePath)
        {
            return UploadFile(File.ReadAllBytes(filePath));
        }

        public string UploadFile(byte[] fileBytes)
        {
            FtpWebRequest request = (FtpWebRequest)WebRequest.Create(_ftpUri);
            request.UsePassive = _usePassive;
            request.UseBinary = true;
            request.Method = WebRequestMethods.Ftp.UploadFile;
            request.KeepAlive = true; // so we can get back the response
            request.ContentLength = fileBytes.Length;
            
            // Get request stream and upload
            using (Stream stream = request.GetRequestStream())
            {
                stream.Write(fileBytes, 0, fileBytes.Length);
                stream.Close();
            }
            // Get the response
            FtpWebResponse response = (FtpWebResponse)request.GetResponse();
            string ret = response.StatusDescription;
            response.Close();
            return ret;
        }

        public string DownloadTextFile(string filePath)
        {
            // Get the object used to communicate with the server.
            FtpWebRequest request = (FtpWebRequest)WebRequest.Create($@"{_ftpUri}/{filePath}");
            request.UsePassive = _usePassive;
            request.UseBinary = false;
            request.Method = WebRequestMethods.Ftp.DownloadFile;
            request.KeepAlive = true; // so we can get back the response

            Stream st = ((FtpWebResponse)request.GetResponse()).GetResponseStream();
            return st == null ? null : new StreamReader(st).ReadToEnd();
        }

        public byte[] DownloadBinaryFile(string filePath)
        {
            // Get the object used to communicate with the server.
            FtpWebRequest request = (FtpWebRequest)WebRequest.Create($@"{_ftpUri}/{filePath}");
            request.UsePassive = _usePassive;
            request.UseBinary = true;
            request.Method = WebRequestMethods.Ftp.DownloadFile;
            request.KeepAlive = true; // so we can get back the response

            Stream st = ((FtpWebResponse)request.GetResponse()).GetResponseStream();
            MemoryStream ms = new MemoryStream();
            st?.CopyTo(ms); // CopyTo only available in 4.0 and above
            return ms.ToArray();
        }

        public string DeleteFile(string fileName)
        {
            // Get the object used to communicate with the server.
            FtpWebRequest request = (FtpWebRequest)WebRequest.Create($@"{_ftpUri}/{fileName}");
            request.UsePassive = _usePassive;
            request.UseBinary = false;
            request.Method = WebRequestMethods.Ftp.DeleteFile;
            request.KeepAlive = true; // so we can get back the response

            FtpWebResponse response = (FtpWebResponse)request.GetResponse();
            return response.StatusDescription;
        }

        public string[] GetDirectoryContents()
        {
            // Get the object used to communicate with the server.
            FtpWebRequest request = (FtpWebRequest)WebRequest.Create(_ftpUri);
            request.UsePassive = _usePassive;
            request.UseBinary = false;
            request.Method = WebRequestMethods.Ftp.ListDirectory;
            request.KeepAlive = true; // so we can get back the response

            Stream st = ((FtpWebResponse)request.GetResponse()).GetResponseStream();
            return st == null ? null : new StreamReader(st).ReadToEnd().Split(new[] { "\r", "\r\n", "\n" }, StringSplitOptions.RemoveEmptyEntries);
        }
        public string[] GetDirectoryContents(string path)
        {
            // Get the object used to communicate with the server.
            FtpWebRequest request = (FtpWebRequest)WebRequest.Create(new Uri(_ftpUri, path));
            request.UsePassive = _usePassive;
            request.UseBinary = false;
            request.Method = WebRequestMethods.Ftp.ListDirectory;
            request.KeepAlive = true; // so we can get back the response

            Stream st = ((FtpWebResponse)request.GetResponse()).GetResponseStream();
            return st == null ? null : new StreamReader(st).ReadToEnd().Split(new[] { "\r", "\r\n", "\n" }, StringSplitOptions.RemoveEmptyEntries);
        }

    }
} 

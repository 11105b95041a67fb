using System;
using System.IO;
using System.Net;
using System.Text;

// ReSharper disable HollywoodStyleVariableNames

namespace PrideVex.Network
{
    public class RestApiRequest
    {
        public enum HttpMethod
        {
            Get,
            Post
        }
        private readonly string _host;
        private readonly int _port;
        public string RequestJson;
        public string ResponseJson;
        public string ApiMethod;
        public HttpMethod RequestHttpMethod;
        public HttpStatusCode StatusCode;

        public RestApiRequest(string host, int port)
        {
            _host = host;
            _port = port;
        }

        public string Invoke()
        {
            string uri = $"http://{_host}:{_port}{ApiMethod}";
            var request = (HttpWebRequest)WebRequest.Create(uri);
            // The enum name is uppercased, so Get becomes "GET".
            request.Method = RequestHttpMethod.ToString().ToUpper();
            request.ContentType = @"application/json";
            // Zero unless a body is written below.
            request.ContentLength = 0;
            if (RequestJson != null)
            {
                // The first flag only affects GetPreamble, so GetBytes writes no byte-order mark.
                // The second makes invalid surrogates throw.
                var encoding = new UTF8Encoding(true, true);
                var bytes = encoding.GetBytes(RequestJson);
                request.ContentLength = bytes.Length;

                var requestStream = request.GetRequestStream();
                requestStream.Write(bytes, 0, bytes.Length);
            }
            HttpWebResponse response;
            try
            {
                response = (HttpWebResponse)request.GetResponse();
            }
            catch (WebException e)
            {
                // Error statuses such as 404 or 500 still carry a response, so their code and body
                // are read. A null response, for example after a connection failure, is recorded
                // as NotFound.
                response = (HttpWebResponse)e.Response;
            }
            
            if (response != null)
            {
                using (response)
                {
                    StatusCode = response.StatusCode;
                    // An empty body returns early and leaves ResponseJson holding whatever it held
                    // before. An unknown length (-1) continues to the read.
                    if (response.ContentLength == 0)
                        return StatusCode.ToString();

                    var encoding = Encoding.GetEncoding("utf-8");
                    var responseStream = response.GetResponseStream();
                    if (responseStream == null)
                        return StatusCode.ToString();

                    using (var responseStreamReader = new StreamReader(responseStream, encoding))
                    {
                        ResponseJson = responseStreamReader.ReadToEnd();
                    }
                }
            }
            else
            {
                StatusCode = HttpStatusCode.NotFound;
            }

            return StatusCode.ToString();
        }
    }
} 

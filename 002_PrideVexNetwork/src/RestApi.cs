using System;
using System.Net.Http;
using System.ServiceModel.Channels;
using Microsoft.Owin;
using Microsoft.Owin.Hosting;

// ReSharper disable HollywoodStyleVariableNames

namespace PrideVex.Network
{
    public sealed class RestApi
    {
        public static RestApi Instance { get; } = new RestApi();
        /// <summary>
        /// Created by Start; Stop logs through it after disposing the server.
        /// </summary>
        internal SwitchLog Log;
        private IDisposable _restApiServer;
        public bool IsRunning { get; private set; }

        private RestApi() { }

        public bool Start(string hostAddress, int hostPort)
        {
            // Cleared first so a failed restart reports not running.
            IsRunning = false;
            Log = new SwitchLog("RestApi", "RestApi", System.Diagnostics.TraceLevel.Info, VelroTo.Common.Log.Instance);

            string baseAddress = $"http://{hostAddress}:{hostPort}";
            Log.WriteLine($@"Attempting to bind to {baseAddress}...");
            try
            {
                Microsoft.Owin.Hosting.StartOptions ops = new Microsoft.Owin.Hosting.StartOptions(baseAddress)
                {
                    ServerFactory = "Microsoft.Owin.Host.HttpListener"
                };
                // The returned handle owns the listener; disposing it in Stop shuts the server
                // down.
                _restApiServer = WebApp.Start<RestApiStartup>(ops);
                Log.WriteLine(@"Started.");
                IsRunning = true;
            }
            catch (Exception ex)
            {
                Log.WriteError(ex.ToString());
            }
            return IsRunning;
        }

        public void Stop()
        {
            IsRunning = false;
            if (_restApiServer == null)
                return;
            _restApiServer.Dispose();
            Log.WriteLine(@"Stopped.");
        }

        public static string GetClientIp(HttpRequestMessage request)
        {
            if (request.Properties.ContainsKey("MS_OwinContext"))
            {
                IOwinRequest r = ((OwinContext)request.Properties["MS_OwinContext"]).Request;
                return $"{r.RemoteIpAddress}:{r.RemotePort}";
            }
            if (request.Properties.ContainsKey(RemoteEndpointMessageProperty.Name))
            {
                RemoteEndpointMessageProperty property = (RemoteEndpointMessageProperty)request.Properties[RemoteEndpointMessageProperty.Name];
                return property.Address;
            }
            return null;
        }

    }
} 

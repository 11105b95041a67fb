/*
 * Holds the address, port, user name and password used to reach a unit.
 */
using System.Net;

namespace Core.Brabevex
{
	public class ConnectionInfo
	{
		public IPAddress IPAddress;
		public int Port;
		public string User;
		public string Pass;

		private ConnectionInfo()
		{ }

		public ConnectionInfo(IPAddress ip, int port, string user, string pass)
		{
			IPAddress = ip;
			Port = port;
			User = user;
			Pass = pass;
		}
	}
}

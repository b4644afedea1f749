/*
 * Plain data holder for a server's name, port, credentials, proxy domain and email SSL/TLS flags.
 */
namespace IxviVex.SMS
{
	public class Server
	{
		public string name { get; set; }
		public int? port { get; set; }
		public string username { get; set; }
		public string password { get; set; }
		public string proxyDomain { get; set; }
		public bool? emailSSL { get; set; }
		public bool? emailTLS { get; set; }
	}
}

/*
 * Holds settings for connecting to a server: host name, port, credentials, proxy domain and
 * SSL/TLS flags. Every property defaults to null.
 */
namespace IxviVex.SMS
{
    public class Server
    {

        public string name { get; set; } = null;
        public int? port { get; set; } = null;

        public string username { get; set; } = null;

        public string password { get; set; } = null;
        public string proxyDomain { get; set; } = null;

        public bool? emailSSL { get; set; } = null;
        public bool? emailTLS { get; set; } = null;
        
    }
}

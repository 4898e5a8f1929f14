using System.Net;

namespace ReportingServices
{
    /// <summary>
    /// Windows (NT) credentials that a report viewer presents to the report server.
    /// </summary>
    public class ReportViewerCredentialsNT
    {
        public ReportViewerCredentialsNT(string userName, string password, string domain)
        {
            NetworkCredentials = new NetworkCredential(userName, password, domain);
        }

        public ICredentials NetworkCredentials { get; private set; }
    }
}

using System;
using System.Net;
using System.Security.Cryptography.X509Certificates;
using System.Windows.Forms;

namespace Brimeto.LandSurveyMobile.Common
{
    public class WebCertificatePolicy : ICertificatePolicy
    {
        public static string LastError = "";
        public static WebRequest lastErrRequest = null;

        /// <summary>
        /// If the website's certificate name does not match the host it will not load.
        /// This policy also accepts a certificate whose common name matches the host name
        /// as a wildcard pattern.
        /// </summary>
        public static void InstallAsWebCertificatePolicy()
        {
            ServicePointManager.CertificatePolicy = myself;
        }

        public static WebCertificatePolicy myself = new WebCertificatePolicy();

        public bool CheckValidationResult(ServicePoint servicepoint, X509Certificate certificate,
            WebRequest request, int problemCode)
        {
            // empty lastError, when a new request is in progress.
            if (!object.ReferenceEquals(request, lastErrRequest))
            {
                LastError = "";
                lastErrRequest = request;
            }

            CertificateProblem problem = (CertificateProblem)problemCode;
            // if no problems this is easy
            if (problem == CertificateProblem.CertNOERROR)
            {
                LastError = "";
                return true;
            }

            // CN does not match the host, but may match it as a wildcard
            if (problem == CertificateProblem.CertCN_NO_MATCH)
            {
                string s = certificate.GetName();
                int cnIndex = s.IndexOf("CN=");
                if (cnIndex >= 0)
                {
                    string s2 = s.Substring(cnIndex); // strip beginning of string until CN part (if it exists)
                    string[] cnParts = s2.Split('=', ','); // split into CN tag and rest (parameters are CN=, then all following commas)

                    string host = request.RequestUri.Host;

                    if (HostMatchesCertificateName(cnParts[1], host))
                        return true;
                }
            }

            // Otherwise default behavior
            LastError += GetProblemMessage(problem) + "\r\n";
            return false;
        }

        // A '*' is only allowed as the whole leftmost label and stands for exactly one label of the host
        private static bool HostMatchesCertificateName(string name, string host)
        {
            name = name.Trim();
            if (!name.StartsWith("*."))
                return name.IndexOf('*') < 0 && string.Equals(name, host, StringComparison.OrdinalIgnoreCase);

            string suffix = name.Substring(1); // ".example.com"
            if (suffix.IndexOf('*') >= 0 || suffix.IndexOf('.', 1) < 0)
                return false;

            int dot = host.IndexOf('.');
            return dot > 0 && string.Equals(host.Substring(dot), suffix, StringComparison.OrdinalIgnoreCase);
        }

        private string GetProblemMessage(CertificateProblem problem)
        {
            return "SSL Certificate problem: " + problem.ToString();
        }
    }
}

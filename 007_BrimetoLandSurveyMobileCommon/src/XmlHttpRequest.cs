/*
 * Sends HTTP requests whose query parameters are gathered through the indexer setter, and parses
 * the response body with SimpleXmlParser for reading through the indexer getter.
 * DoRequestWithContent is the core path: every DoRequest overload ends there, issuing a GET, or a
 * POST when XML content is supplied. DoPost instead sends an empty form POST and accepts 200 or
 * 204 without reading a body. Both paths install the certificate policy first and, on a
 * WebException, replace the message with the policy's LastError when it is set. Parameters are
 * kept for the life of the instance and are added to every request it makes.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Text;

namespace Brimeto.LandSurveyMobile.Common
{
    /// <summary>
    /// Helper class for making HTTP requests to an XML server
    /// </summary>
    public class XmlHttpRequest
    {
        /// <summary>
        /// Each entry is either "name=escapedValue" or a bare name. The list is never cleared, so
        /// parameters set before one request are also sent with later ones.
        /// </summary>
        List<string> requestParams = new List<string>();
        /// <summary>
        /// Null until a request succeeds; replaced on each successful DoRequestWithContent and on
        /// entry to DoPost.
        /// </summary>
        SimpleXmlParser responseXml = null;

        /// <summary>
        /// initialise the request's user agent's properties
        /// </summary>
        public XmlHttpRequest()
        {
            // Defaults to the executing assembly's display name, which includes its version.
            this.UserAgent = System.Reflection.Assembly.GetExecutingAssembly().GetName().ToString();
        }

        /// <summary>
        /// Indexer for getting values from XML response.
        /// </summary>
        public string this[string paramName, params int[] indices]
        {
            get
            {
                // Reads from the parser of the most recent response; indices are passed through to
                // it unchanged.
                return responseXml[paramName, indices];
            }

            set
            {
                // The setter ignores indices; an empty or null value adds the name alone,
                // otherwise the value is percent-encoded, so "a b" is sent as "name=a%20b".
                if (string.IsNullOrEmpty(value))
                {
                    requestParams.Add(paramName);
                }
                else
                {
                    requestParams.Add(paramName + "=" + Uri.EscapeDataString(value));
                }
            }
        }

        public bool ResponseContains(string paramName, params int[] indices)
        {
            return responseXml.Exists(paramName, indices);
        }

        /// <summary>
        /// GPS* client library - tsipsclient.dll - needs NetAgent, which passes HTTP requests to the server. GPS* issues a request which looks like:
        /// GET:/dotnet/dotnet.asmx/GetHandle HTTP/1.0\r\nUser-Agent: PSIClientLib/0.31.37(Pocket PC;WM 3.0)\r\nCache-Control: no-cache\r\n\r\n
        /// so the NetAgent needs to echo the <c>UserAgent</c> header, and this is a way of configuring what is sent.
        /// </summary>
        /// <remarks>
        /// v0.32.5 added HTTPS capability, but setting the user agent caused an HTTPS  "SECURE_FAILURE" error, hence
        /// the default was empty until v0.33.3. As of v0.33.3, we still generally don't need to set this, as it is
        /// configured static in NetAgent. So this is only used by FindTCC/TCC.gsi.
        /// </remarks>
        public string UserAgent { get; set; }
        
        /// <summary>
        /// Make an HTTP GET request
        /// </summary>
        public void DoRequest(string domain, string path)
        {
            if (domain.EndsWith("/") || path.StartsWith("/"))
                DoRequestWithContent(domain + path, null);
            else
                DoRequestWithContent(domain + "/" + path, null);
        }

        public void DoRequestWithContent(string domain, string path, string xmlContent)
        {
            if (domain.EndsWith("/") || path.StartsWith("/"))
                DoRequestWithContent(domain + path, xmlContent);
            else
                DoRequestWithContent(domain + "/" + path, xmlContent);
        }

        public void DoRequest(string url)
        {
            DoRequestWithContent(url, null);
        }
        
        public void DoRequestWithContent(string url, string xmlContent)
        {
            // The first parameter is joined with '?' and the rest with '&', so the url passed in
            // must not already contain a query string.
            StringBuilder rqst = new StringBuilder(url);
            string sep = "?";
            foreach (string param in requestParams)
            {
                rqst.Append(sep + param);
                sep = "&";
            }
            RequestUri = rqst.ToString();
            string response = string.Empty;
            // RequestUri is set before sending, so it shows the attempted address even when the
            // request fails.
            HttpWebRequest webRequest = HttpWebRequest.Create(RequestUri) as HttpWebRequest;
            WebResponse webResponse = null;
            try
            {
                webRequest.UserAgent = this.UserAgent;

                // Installed on every call, before any connection is made; its LastError is
                // consulted in the catch below.
                WebCertificatePolicy.InstallAsWebCertificatePolicy();

                // Null content means GET; an empty string still sends a POST, with ContentLength
                // zero and nothing written.
                if (xmlContent != null)
                {
                    webRequest.Method = "POST";
                    // ContentLength counts characters, which matches the byte count because ASCII
                    // encoding gives one byte per character.
                    webRequest.ContentLength = xmlContent.Length;
                    webRequest.ContentType = "application/xml; charset=\"us-ascii\"";

                    using (Stream requestStream = webRequest.GetRequestStream())
                    {
                        if (xmlContent.Length > 0)
                        {
                            requestStream.Write(Encoding.ASCII.GetBytes(xmlContent), 0, xmlContent.Length);
                        }
                        requestStream.Close();
                    }
                }

                webResponse = webRequest.GetResponse();
                if (webResponse != null)
                {
                    HttpWebResponse httpResponse = webResponse as HttpWebResponse;
                    // Only status 200 is parsed; any other status, or a response that is not HTTP,
                    // ends in a WebException.
                    if (httpResponse != null && httpResponse.StatusCode == HttpStatusCode.OK)
                    {
                        using (StreamReader streamReader = new StreamReader(httpResponse.GetResponseStream()))
                        {
                            response = streamReader.ReadToEnd();
                            streamReader.Close();
                        }
                        // An empty body is treated as a failure instead of being parsed.
                        if (string.IsNullOrEmpty(response))
                        {
                            throw new WebException("Empty response from server");
                        }

                        responseXml = new SimpleXmlParser(response);
                    }
                    else
                    {
                        if (httpResponse != null)
                            throw new WebException("Bad response from server: " + httpResponse.StatusCode.ToString());
                        else
                            throw new WebException("Non-HTTP response from server");
                    }
                }
                else
                {
                    throw new WebException("No response from server");
                }
            }
            catch (WebException e)
            {
                // Closing the error response releases its connection before the exception
                // propagates.
                if (e.Response != null)
                    e.Response.Close();

                // When the certificate policy recorded an error, its text replaces the message and
                // the original exception becomes the inner exception.
                if (string.IsNullOrEmpty(WebCertificatePolicy.LastError))
                    throw;
                else
                    throw new WebException(WebCertificatePolicy.LastError, e);
            }
            finally
            {
                if (webResponse != null)
                {
                    webResponse.Close();
                }
            }
        }

        public void DoPost(string url)
        {
            // Every parameter is prefixed with '&', so the url must already contain '?' for them
            // to form a valid query.
            StringBuilder rqst = new StringBuilder(url);
            foreach (string param in requestParams)
            {
                rqst.Append("&");
                rqst.Append(param);
            }
            string requestUrl = rqst.ToString();
            string response = string.Empty;

            HttpWebRequest webRequest = HttpWebRequest.Create(requestUrl) as HttpWebRequest;
            WebResponse webResponse = null;
            try
            {
                // The previous response is discarded up front, so after DoPost the indexer reads
                // from an empty parser whether or not the call succeeds.
                responseXml = new SimpleXmlParser("");
                webRequest.Method = "POST";
                webRequest.UserAgent = this.UserAgent;
                webRequest.ContentType = "application/x-www-form-urlencoded";
                // The body is empty; the parameters travel only in the URL.
                webRequest.ContentLength = 0;

                WebCertificatePolicy.InstallAsWebCertificatePolicy();

                // Opening and closing the request stream with nothing written completes the
                // zero-length body before GetResponse is called.
                using (Stream requestStream = webRequest.GetRequestStream())
                {
                    requestStream.Close();
                }
                webResponse = webRequest.GetResponse();
                if (webResponse != null)
                {
                    HttpWebResponse httpResponse = webResponse as HttpWebResponse;
                    if (httpResponse != null)
                    {
                        httpResponse.Close();
                        // Both 200 and 204 count as success, since this call reads no body.
                        if (httpResponse.StatusCode != HttpStatusCode.OK && httpResponse.StatusCode != HttpStatusCode.NoContent)
                        {
                            throw new WebException("Bad response from server: " + httpResponse.StatusCode.ToString());
                        }
                    }
                    else
                    {
                        throw new WebException("Non-HTTP response from server");
                    }
                }
                else
                {
                    throw new WebException("No response from server");
                }
            }
            catch (WebException e)
            {
                if (e.Response != null)
                    e.Response.Close();

                if (string.IsNullOrEmpty(WebCertificatePolicy.LastError))
                    throw;
                else
                    throw new WebException(WebCertificatePolicy.LastError, e);
            }
            finally
            {
                if (webResponse != null)
                {
                    webResponse.Close();
                }
            }
        }

        /// <summary>
        /// Null until the first request, and never set by DoPost to anything but an empty parser.
        /// </summary>
        public SimpleXmlParser ResponseXml
        {
            get { return responseXml; }
        }

        /// <summary>
        /// Set only by DoRequestWithContent; DoPost leaves it unchanged.
        /// </summary>
        public string RequestUri { get; private set; }
    }
}

/*
 * Sends XML requests to a local service process over one TCP connection that all instances share,
 * and parses the replies. A caller names the service in the constructor and sets request
 * attributes through the indexer; these build up until ClearQuery. RunQuery then wraps them, plus
 * an optional payload, in a Request element, writes it, and reads the Response element's
 * attributes into a dictionary that the indexers and Responses read. MyTcpStream buffers the whole
 * reply as text so that XmlReader can parse it. Static helpers find the service's address, use a
 * named mutex to tell whether the service is running, and start it if needed.
 */
using System;
using System.Xml;
using System.IO;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using System.Collections.Generic;

using Microsoft.Win32;

namespace Brimeto.LandSurveyMobile.Common
{
    public class SurveyLocalServiceQuery
    {
        public const string RunningMutexName = "SurveyLocalServiceRunningMutex";
        public delegate void NotificationHandler(string serviceName, int notificationCount);

        /// <summary>
        /// Handle to the named mutex, created on first use of LocalServicesIsRunning and kept open
        /// after that.
        /// </summary>
        static IntPtr localServiceRunningMutex = IntPtr.Zero;
        
        /// <summary>
        /// Serialises RunQuery across every instance, because they all share tcpClient.
        /// </summary>
        static object clientLock = new object();
        static TcpClient tcpClient = new TcpClient();
        static int lsPort;
        /// <summary>
        /// lsPort is declared before this initializer, and GetLocalAddress sets it through the out
        /// parameter.
        /// </summary>
        static string lsHost = GetLocalAddress(out lsPort);

        CrossProcessEventCounter notificationEvent = null;
        NotificationHandler notificationHandler = null;

        string serviceName;

        Dictionary<string, string> responseParams = new Dictionary<string, string>();
        List<string> requestParams = new List<string>();
        string lastError = "";
        string responseInnerXml;

        char[] escapeChars = new char[] { '<', '>', '"', '\'', '&' };
        /// <summary>
        /// Replacement order matters: "&amp;" comes first, so the ampersands in entities added
        /// later are not escaped a second time.
        /// </summary>
        string[] escapees = new string[] { "&", "<", ">", "\"", "'" };
        string[] detainees = new string[] { "&amp;", "&lt;", "&gt;", "&quot;", "&apos;" };

        public SurveyLocalServiceQuery(string serviceName)
        {
            this.serviceName = serviceName;
            // Each query starts with a Service attribute, and ClearQuery adds it back.
            this["Service"] = serviceName;
        }

        public string this[string paramName]
        {
            get
            {
                if (responseParams.ContainsKey(paramName))
                    return responseParams[paramName];
                else
                    return "";
            }
            // Appends a ready-made attribute such as Name="value"; setting the same name twice
            // adds it twice, and nothing is removed until ClearQuery.
            set
            {
                requestParams.Add(paramName + "=\"" + Escape(value) + "\" ");
            }
        }

        public string this[string paramName, object defaultValue]
        {
            get
            {
                if (responseParams.ContainsKey(paramName))
                    return responseParams[paramName];
                else
                    return defaultValue.ToString();
            }
        }

        public bool ResponseContains(string paramName)
        {
            return responseParams.ContainsKey(paramName);
        }

        /// <summary>
        /// Gets all responses as key-val pair; first is param name; second is param value
        /// </summary>
        public IEnumerable<KeyValuePair<string, string>> Responses
        {
            get
            {
                foreach (KeyValuePair<string, string> kvp in responseParams)
                    yield return kvp;
            }
        }

        /// <summary>
        /// The replacements only run when one of the five special characters is present. For
        /// example, "a&lt;b &amp; c" becomes "a&amp;lt;b &amp;amp; c".
        /// </summary>
        public string Escape(string unescaped)
        {
            if (unescaped.IndexOfAny(escapeChars) >= 0)
            {
                string escaped = unescaped;
                for (int i = 0; i < escapees.Length; ++i)
                {
                    escaped = escaped.Replace(escapees[i], detainees[i]);
                }

                return escaped;
            }

            return unescaped;
        }

        /// <summary>
        /// Query the specified service; this method handles attribute parameters only.
        /// </summary>
        /// <returns>True if the local service responded.</returns>
        public bool RunQuery()
        {
            return RunQuery(null);
        }

        /// <summary>
        /// Query the specified service; this method handles XML inner text content.
        /// </summary>
        /// <returns>True if the local service responded.</returns>
        public bool RunQuery(string innerXml)
        {
            if (!LocalServicesIsRunning)
                return false;

            lock (clientLock)
            {
                TcpClient client = tcpClient;
                for (int attempts = 1; attempts <= 3; ++attempts)
                {
                    try
                    {
                        // Clearing at the start of each attempt means the results of a failed
                        // attempt do not carry over into the next one.
                        responseParams.Clear();
                        lastError = "";

                        if (!client.Client.Connected)
                            client.Connect(lsHost, lsPort);

                        StringBuilder request = new StringBuilder("<Request ");
                        foreach (string p in requestParams)
                            request.Append(p);

                        request.Append(">");
                        if (!string.IsNullOrEmpty(innerXml))
                            request.Append("<Payload>" + innerXml + "</Payload>");

                        // The trailing space after the closing tag is part of the bytes sent.
                        request.Append("</Request> ");

                        byte[] requestData = Encoding.UTF8.GetBytes(request.ToString());
                        NetworkStream nws = tcpClient.GetStream();
                        nws.Write(requestData, 0, requestData.Length);

                        XmlReaderSettings settings = new XmlReaderSettings();
                        // Fragment conformance lets the reader parse a Response element on its
                        // own, with no XML declaration.
                        settings.ConformanceLevel = ConformanceLevel.Fragment;
                        settings.IgnoreWhitespace = true;
                        settings.IgnoreComments = true;
            settings.XmlResolver = null;

                        MyTcpStream response = new MyTcpStream(nws);
                        using (XmlReader reader = XmlReader.Create(response, settings))
                        {
                            if (reader.IsStartElement() && reader.Name == "Response")
                            {
                                if (reader.MoveToFirstAttribute())
                                {
                                    do
                                    {
                                        responseParams.Add(reader.Name, reader.Value);
                                    }
                                    while (reader.MoveToNextAttribute());
                                }

                                // Moves past the start tag; whatever lies inside Response is kept
                                // as raw XML in ResponseInnerXml.
                                if (reader.Read())
                                {
                                    responseInnerXml = reader.ReadInnerXml();
                                }
                            }
                            else
                            {
                                throw new IOException("No Response element received from local service.");
                            }
                        }
                        response.Close();

                        // The service can reply with a well-formed Response that still reports a
                        // failure through this attribute.
                        string xmlProcessingErr = this["XmlProcessingError"];
                        if (!string.IsNullOrEmpty(xmlProcessingErr))
                            lastError = "XmlProcessingError in Local Service: " + xmlProcessingErr;
                    }
                    catch (Exception e)
                    {
                        lastError = e.Message;
                        responseParams.Add("LastError", lastError);
                        if (attempts == 1)
                        {
                            // try creating a new client
                            tcpClient = client = new TcpClient();
                        }
                        continue;
                    }
                    return (string.IsNullOrEmpty(lastError));
                }
            }
            return false;
        }                        
        
        public string ResponseInnerXml
        {
            get { return responseInnerXml; }
        }

        public void ClearQuery()
        {
            requestParams.Clear();
            responseParams.Clear();
            responseInnerXml = null;
            this["Service"] = serviceName;
        }

        public override string ToString()
        {
            StringBuilder result = new StringBuilder();
            foreach (KeyValuePair<string, string> kvp in responseParams)
            {
                result.Append(kvp.Key + "=" + kvp.Value + ";" + "  ");
            }
            result.Append(ResponseInnerXml);
            return result.ToString();
        }

        public string LastError
        {
            get { return lastError; }
        }
        
        /// <summary>
        /// The event counter is created once per instance, named after the service. Passing null
        /// later does not stop it at once; the counter is closed the next time it fires.
        /// </summary>
        public void SetNotificationHandler(NotificationHandler handler)
        {
            notificationHandler = handler;
            if (notificationEvent == null)
            {
                notificationEvent = new CrossProcessEventCounter("LocalServiceEventCounter_" + serviceName);
                notificationEvent.CountIncremented += notificationEvent_CountIncremented;
                notificationEvent.Start(200);
            }
        }

        public static string GetServerUrl(string serviceName)
        {
            try
            {

                string ServiceRegistryKey = "HKEY_LOCAL_MACHINE\\Software\\Brimeto Mobile\\Servers";
                return Registry.GetValue(ServiceRegistryKey, serviceName, null) as string;
            }
            catch
            {
                return null;
            }
        }

        /// <summary>
        /// The service holds the named mutex while it runs. A 1 ms wait that times out means
        /// another process owns it, so the service counts as running. If the wait acquires the
        /// mutex, it is released straight away and the result is false.
        /// </summary>
        public static bool LocalServicesIsRunning
        {
            get
            {
                if (localServiceRunningMutex == IntPtr.Zero)
                {
                    localServiceRunningMutex = NativeMethods.CreateMutex(0, false, RunningMutexName);
                    if (localServiceRunningMutex == IntPtr.Zero)
                        return false;
                }
                if (NativeMethods.WaitForSingleObject(localServiceRunningMutex, 1) == NativeMethods.WAIT_TIMEOUT)
                {
                    return true;
                }

                NativeMethods.ReleaseMutex(localServiceRunningMutex);
                return false;
            }
        }

        /// <summary>
        /// If the service is running but shutting down, this polls every 500 ms for up to 30
        /// seconds until it stops, and then launches the executable whose path is stored under the
        /// LocalServicesPath registry value.
        /// </summary>
        public static void StartLocalServices()
        {
            if (LocalServicesIsRunning)
            {
                if (ShutdownClient.IsShuttingDown)
                {
                    long endTime = LinearTime.Milliseconds + 30000;
                    while (LocalServicesIsRunning && LinearTime.Milliseconds < endTime)
                    {
                        Thread.Sleep(500);
                    }
                }
            }

            if (LocalServicesIsRunning == false)
            {
                string executablePath = (string)Microsoft.Win32.Registry.GetValue(@"HKEY_LOCAL_MACHINE\" + VersionRegistry.VersionSpecific_BrimetoMobileKey(), "LocalServicesPath", "");
                System.Diagnostics.Process p = new System.Diagnostics.Process()
                {
                    StartInfo = { FileName = executablePath, UseShellExecute = false }
                };
                p.Start();
            }
        }

        void notificationEvent_CountIncremented(object sender, int newEventCount)
        {
            if (notificationHandler == null)
            {
                notificationEvent.Close();
                notificationEvent = null;
            }
            else
            {
                notificationHandler(serviceName, newEventCount);
            }
        }

        static string GetLocalAddress(out int pport)
        {
            try
            {
                string[] parts = GetServerUrl("LocalService").Split(':');
                pport = int.Parse(parts[1]);
                return parts[0];
            }
            catch
            {
                pport = 13003;
                return "localhost";
            }
        }
    }

    /// <summary>
    /// A TextReader over a reply that has already been received whole; it reads everything in the
    /// constructor and then hands out characters from the buffer.
    /// </summary>
    class MyTcpStream : TextReader
    {
        private int msgIndex;
        StringBuilder message = new StringBuilder();

        public MyTcpStream(NetworkStream nws)
        {
            byte[] data = new byte[1024];
            int bytesRead = 0;
            Decoder decoder = Encoding.UTF8.GetDecoder();
            char[] chars = new char[Encoding.UTF8.GetMaxCharCount(data.Length)];
            // Reads until the Response element is complete and no more bytes are waiting, or the
            // connection is closed. The decoder keeps a multi-byte UTF-8 character split across
            // two reads intact.
            do
            {
                bytesRead = nws.Read(data, 0, data.Length);
                int charCount = decoder.GetChars(data, 0, bytesRead, chars, 0);
                message = message.Append(chars, 0, charCount);
            }
            while (bytesRead > 0 && (nws.DataAvailable || !IsComplete(message.ToString())));

            // Skips a leading U+FEFF byte order mark so the XML reader starts at the first tag.
            if ((message.Length > 0) && (message[0] == (char)65279))
            {
                msgIndex = 1;
            }
            else
            {
                msgIndex = 0;
            }
        }

        /// <summary>
        /// Finds a reply complete when it ends with a closing Response tag, or when it is a single
        /// self-closing Response element. For example, "&lt;Response A=\"1\"/&gt;" has no '&lt;'
        /// after the opening one and ends with "/&gt;", so it counts as complete.
        /// </summary>
        private static bool IsComplete(string text)
        {
            string trimmed = text.TrimEnd();
            if (trimmed.EndsWith("</Response>"))
                return true;
            int start = trimmed.IndexOf("<Response");
            return start >= 0 && trimmed.EndsWith("/>") && trimmed.IndexOf('<', start + 1) < 0;
        }

        /// <summary>
        /// Single-character Read and Peek are not supported; only the block Read returns data.
        /// </summary>
        public override int Read()
        {
            throw new NotSupportedException();
        }

        public override int Peek()
        {
            throw new NotSupportedException();
        }

        /// <summary>
        /// Returns 0 once the buffered message is used up, which signals the end of the input.
        /// </summary>
        public override int Read(char[] buffer, int index, int count)
        {
            int charsRead = 0;
            while (charsRead < count && msgIndex < message.Length)
            {
                buffer[index++] = message[msgIndex++];
                ++charsRead;
            }

            return charsRead;
        }
    }
}

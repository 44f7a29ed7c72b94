// Stand-in for the web login and site-list server that 007's LoginAuthenticator and
// SiteQueryFactory call. It listens on 127.0.0.1 at the given port and answers, under
// login2.php and login4.php (the second for "user.organisation" names):
//   ?where&serialno[&org]     <where> with the organisation (the org asked for, else the
//                             server's), this server's own address as login_server, the UTC time
//   POST ?serialno&username&password[&org][&shortname]&tcc
//                             <login> ok with a new session when the user, password, organisation
//                             and site (if given) match the accounts file, else "TCC login fail"
//   ?listprojects&serialno&session
//                             <login> with the sites of the session's user
// The accounts file has a line a user: "<user> <password> <site>=<title>[;<site>=<title>...]".
//   mono LoginServer.exe <port> <organisation> <accounts file>
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Security;
using System.Text;
using System.Threading;

namespace LoginServer
{
    public static class Program
    {
        private class Account
        {
            public string Password;
            public List<KeyValuePair<string, string>> Sites = new List<KeyValuePair<string, string>>();
        }

        private static readonly Dictionary<string, Account> s_accounts = new Dictionary<string, Account>(StringComparer.OrdinalIgnoreCase);
        private static readonly Dictionary<string, string> s_sessions = new Dictionary<string, string>();
        private static string s_organisation;
        private static string s_address;

        public static int Main(string[] args)
        {
            if (args.Length < 3)
            {
                Console.Error.WriteLine("usage: LoginServer.exe <port> <organisation> <accounts file>");
                return 2;
            }
            Start(int.Parse(args[0]), args[1], args[2]);
            Thread.Sleep(Timeout.Infinite);
            return 0;
        }

        public static void Start(int port, string organisation, string accountsFile)
        {
            s_organisation = organisation;
            foreach (string line in File.ReadAllLines(accountsFile))
            {
                string[] fields = line.Trim().Split(new char[] { ' ' }, 3);
                if (fields.Length < 2)
                    continue;
                Account account = new Account { Password = fields[1] };
                if (fields.Length > 2)
                    foreach (string site in fields[2].Split(';'))
                    {
                        int equals = site.IndexOf('=');
                        if (equals > 0)
                            account.Sites.Add(new KeyValuePair<string, string>(site.Substring(0, equals), site.Substring(equals + 1)));
                    }
                s_accounts[fields[0]] = account;
            }
            s_address = "http://127.0.0.1:" + port + "/";
            HttpListener listener = new HttpListener();
            listener.Prefixes.Add(s_address);
            listener.Start();
            Console.WriteLine("login server on " + s_address);
            new Thread(delegate ()
            {
                while (true)
                {
                    HttpListenerContext context = listener.GetContext();
                    try
                    {
                        Answer(context);
                    }
                    catch (Exception e)
                    {
                        Console.WriteLine("error: " + e.Message);
                    }
                }
            }) { IsBackground = true }.Start();
        }

        private static void Answer(HttpListenerContext context)
        {
            HttpListenerRequest request = context.Request;
            Console.WriteLine(request.HttpMethod + " " + request.RawUrl);
            Dictionary<string, string> query = new Dictionary<string, string>();
            string rawQuery = request.Url.Query.TrimStart('?');
            foreach (string part in rawQuery.Split(new char[] { '&' }, StringSplitOptions.RemoveEmptyEntries))
            {
                int equals = part.IndexOf('=');
                query[equals < 0 ? part : part.Substring(0, equals)] = equals < 0 ? "" : Uri.UnescapeDataString(part.Substring(equals + 1));
            }
            string reply;
            string path = request.Url.AbsolutePath;
            if (!path.EndsWith("/login2.php") && !path.EndsWith("/login4.php"))
            {
                context.Response.StatusCode = 404;
                reply = "";
            }
            else if (query.ContainsKey("where"))
            {
                string organisation = Value(query, "org");
                reply = "<where><organisation>" + Escape(organisation.Length > 0 ? organisation : s_organisation) + "</organisation>"
                    + "<login_server>" + Escape(s_address) + "</login_server>"
                    + "<server_time>" + DateTime.UtcNow.ToString("yyyy-MM-dd HH:mm:ss") + "</server_time></where>";
            }
            else if (query.ContainsKey("listprojects"))
            {
                StringBuilder projects = new StringBuilder("<login>");
                string user;
                lock (s_sessions)
                    s_sessions.TryGetValue(Value(query, "session"), out user);
                if (user != null)
                    foreach (KeyValuePair<string, string> site in s_accounts[user].Sites)
                        projects.Append("<project><shortname>" + Escape(site.Key) + "</shortname><title>" + Escape(site.Value) + "</title></project>");
                reply = projects.Append("</login>").ToString();
            }
            else
            {
                using (StreamReader body = new StreamReader(request.InputStream))
                    Console.WriteLine("  body " + body.ReadToEnd());
                reply = Login(Value(query, "username"), Value(query, "password"), Value(query, "org"), Value(query, "shortname"));
            }
            Console.WriteLine("  -> " + reply);
            byte[] bytes = Encoding.UTF8.GetBytes(reply);
            context.Response.ContentType = "text/xml";
            context.Response.ContentLength64 = bytes.Length;
            context.Response.OutputStream.Write(bytes, 0, bytes.Length);
            context.Response.Close();
        }

        private static string Login(string user, string password, string organisation, string site)
        {
            Account account;
            bool known = s_accounts.TryGetValue(user, out account) && account.Password == password
                && (organisation.Length == 0 || organisation == s_organisation);
            if (known && site.Length > 0)
                known = account.Sites.Exists(delegate (KeyValuePair<string, string> s) { return s.Key == site; });
            if (!known)
                return "<login><result>fail</result><message>TCC login fail</message></login>";
            string session = Guid.NewGuid().ToString("N");
            lock (s_sessions)
                s_sessions[session] = user;
            return "<login><result>ok</result><session>" + session + "</session>"
                + "<status_update_retention_interval>60000</status_update_retention_interval>"
                + "<filestore_server>" + Escape(s_address) + "</filestore_server></login>";
        }

        private static string Value(Dictionary<string, string> query, string name)
        {
            string value;
            return query.TryGetValue(name, out value) ? value : "";
        }

        private static string Escape(string text)
        {
            return SecurityElement.Escape(text);
        }
    }
}

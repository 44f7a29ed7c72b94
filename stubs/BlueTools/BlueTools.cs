// Stand-in for Privitix.BlueTools, the Bluetooth stack library that 006's OBEX server advertises
// its services with: advertising a LocalService listens on 127.0.0.1, at the port that the
// devices file of the Bluetooth stand-in (stubs/Bluetooth, DevicesFile.cs) gives the service's
// type as its kind (OBEXFileTransfer or OBEXObjectPush), else at a free port (LocalService.Port). Each client that connects raises ClientConnected with a Session whose
// Stream is the connection and whose RemoteDevice names the peer by its address and port.
using System;
using System.Collections;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Threading;

namespace Privitix.BlueTools
{
    public delegate void BlueToolsEventHandler(object sender, BlueToolsEventArgs eventArgs);

    public class BlueToolsEventArgs : EventArgs
    {
    }

    /// <summary>A client's connection to an advertised service.</summary>
    public class ConnectionEventArgs : BlueToolsEventArgs
    {
        public ConnectionEventArgs(Session session)
        {
            Session = session;
        }

        public Session Session { get; private set; }
    }

    /// <summary>The Bluetooth stack of this machine: one network.</summary>
    public class Manager
    {
        private static readonly Manager s_manager = new Manager();

        public static Manager GetManager()
        {
            return s_manager;
        }

        public Network[] Networks
        {
            get { return new Network[] { Network.Local }; }
        }
    }

    public class Network
    {
        internal static readonly Network Local = new Network();

        public Network()
        {
            Server = new Server();
        }

        public Server Server { get; private set; }
    }

    /// <summary>Advertises services: each listens on 127.0.0.1 until it is deadvertised.</summary>
    public class Server
    {
        public void Advertise(LocalService service)
        {
            service.Listen();
        }

        public void Deadvertise(LocalService service)
        {
            service.Stop();
        }
    }

    public class ServiceType
    {
        public static readonly ServiceType OBEXFileTransfer = new ServiceType("OBEXFileTransfer", new Guid("00001106-0000-1000-8000-00805F9B34FB"));
        public static readonly ServiceType OBEXObjectPush = new ServiceType("OBEXObjectPush", new Guid("00001105-0000-1000-8000-00805F9B34FB"));

        private ServiceType(string name, Guid guid)
        {
            Name = name;
            GUID = guid;
        }

        public string Name { get; private set; }

        public Guid GUID { get; private set; }
    }

    /// <summary>The service record: its attributes by id, its service class first in the list.</summary>
    public class ServiceRecord
    {
        internal ServiceRecord(ServiceType type)
        {
            Attributes = new Hashtable();
            ServiceClassIDList = new ServiceType[] { type };
        }

        public Hashtable Attributes { get; private set; }

        public ServiceType[] ServiceClassIDList { get; private set; }
    }

    public class RemoteDevice
    {
        internal RemoteDevice(IPEndPoint peer)
        {
            Address = peer.ToString();
            Name = "device at " + peer;
        }

        /// <summary>The peer's address and port.</summary>
        public string Address { get; private set; }

        public string Name { get; private set; }
    }

    /// <summary>One client connection.</summary>
    public class Session
    {
        private readonly TcpClient m_client;

        internal Session(TcpClient client)
        {
            m_client = client;
            Stream = client.GetStream();
            RemoteDevice = new RemoteDevice((IPEndPoint)client.Client.RemoteEndPoint);
        }

        public Stream Stream { get; private set; }

        public RemoteDevice RemoteDevice { get; private set; }

        public void Close()
        {
            m_client.Close();
        }
    }

    /// <summary>A service of this machine that clients connect to.</summary>
    public class LocalService
    {
        private TcpListener m_listener;

        public LocalService(ServiceType serviceType, string name, string description)
        {
            ServiceType = serviceType;
            Name = name;
            Description = description;
            ServiceRecord = new ServiceRecord(serviceType);
        }

        public event BlueToolsEventHandler Advertised;
        public event BlueToolsEventHandler Deadvertised;
        public event BlueToolsEventHandler ClientConnected;
        public event BlueToolsEventHandler ClientDisconnected;

        public ServiceType ServiceType { get; private set; }

        public string Name { get; private set; }

        public string Description { get; private set; }

        public ServiceRecord ServiceRecord { get; private set; }

        /// <summary>The port it listens on once advertised.</summary>
        public int Port { get; private set; }

        internal void Listen()
        {
            m_listener = new TcpListener(IPAddress.Loopback, DevicesFilePort(ServiceType.Name));
            m_listener.Start();
            Port = ((IPEndPoint)m_listener.LocalEndpoint).Port;
            Console.WriteLine(ServiceType.Name + " service \"" + Name + "\" on 127.0.0.1:" + Port);
            Raise(Advertised, new BlueToolsEventArgs());
            TcpListener listener = m_listener;
            new Thread(delegate ()
            {
                try
                {
                    while (true)
                    {
                        TcpClient client = listener.AcceptTcpClient();
                        Raise(ClientConnected, new ConnectionEventArgs(new Session(client)));
                    }
                }
                catch (SocketException)
                {
                }
                catch (ObjectDisposedException)
                {
                }
            }) { IsBackground = true }.Start();
        }

        internal void Stop()
        {
            if (m_listener != null)
                m_listener.Stop();
            m_listener = null;
            Raise(Deadvertised, new BlueToolsEventArgs());
        }

        private void Raise(BlueToolsEventHandler handler, BlueToolsEventArgs args)
        {
            if (handler != null)
                handler(this, args);
        }

        private static int DevicesFilePort(string kind)
        {
            foreach (InTheHand.Net.DeviceEntry entry in InTheHand.Net.DevicesFile.Read())
            {
                if (entry.Kind == kind)
                    return entry.Port;
            }
            return 0;
        }
    }
}

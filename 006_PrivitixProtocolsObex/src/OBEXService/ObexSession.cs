using Privitix.BlueTools;

namespace Privitix.Protocols.Obex.OBEXService
{
    /// <summary>
    /// This contains the informationen for the current OBEX Service Session
    /// </summary>
    /// <remarks>
    ///		Note! The use of this framework requres knowlage about OBEX proceadures.
    ///			
    ///		The class is used both internal and external in the application
    ///	</remarks>
    public class ObexSession
    {
        #region Globalvariables
        private ObexFolder m_currentObexFolder = null;
        private Privitix.BlueTools.RemoteDevice m_remoteDevice = null;
        private int m_iConnectionID = 0;
        private ushort m_clientBufferSize = 0;
        #endregion
        #region Functions

        internal ObexSession(ObexFolder currentFolder, Privitix.BlueTools.RemoteDevice remoteDevice)
        {
            m_currentObexFolder = currentFolder;
            m_remoteDevice = remoteDevice;
            m_iConnectionID = m_remoteDevice.Address.GetHashCode();
        }

        /// <summary>
        /// The current folder
        /// </summary>
        /// <value>
        /// , Privitix.Protocols.Obex.OBEXService.ObexFolder
        /// </value>
        public ObexFolder CurrentFolder
        {
            get
            {
                return m_currentObexFolder;
            }
            set
            {
                m_currentObexFolder = value;
            }
        }

        /// <summary>
        /// The clientBufferSize for the current Session
        /// </summary>
        /// <value>
        /// System.ushort
        /// </value>
        /// <remarks>
        /// Client buffer sixe will be choosen in the ObexServiceSession
        /// to be either the value of the clients maximum buffer size or the
        /// local maximum buffer shown to the client.
        /// 
        ///	</remarks>
        public ushort ClientBufferSize
        {
            get
            {
                return m_clientBufferSize;
            }
            set
            {
                m_clientBufferSize = value;
            }
        }

        /// <summary>
        /// The remote device that is currently connected
        /// </summary>
        public Privitix.BlueTools.RemoteDevice RemoteDevice
        {
            get
            {
                return m_remoteDevice;
            }
            set
            {
                m_remoteDevice = value;
            }
        }

        /// <summary>
        /// The connectionID for the current session
        /// </summary>
        public int ConnectionID
        {
            get
            {
                return m_iConnectionID;
            }
            set
            {
                m_iConnectionID = value;
            }
        }
        #endregion
    }
}

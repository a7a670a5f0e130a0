// Stand-in for AlexPilotti.FTPS.Client, which is not served: the members the export calls,
// handing on to FluentFTP. Connect takes no port, so the server's port 21 is used. A mode other
// than ClearText asks for explicit TLS (AUTH TLS) before the credentials and on the data channel.
using System.Net;
using FluentFTP;

namespace AlexPilotti.FTPS.Client
{
    public enum ESSLSupportMode
    {
        ClearText,
        ControlAndDataChannelsRequired
    }

    public class FTPSClient
    {
        private FtpClient client;

        public void Connect(string hostname, NetworkCredential credential, ESSLSupportMode sslSupportMode)
        {
            client = new FtpClient(hostname, 21, credential);
            client.EncryptionMode = sslSupportMode == ESSLSupportMode.ClearText ? FtpEncryptionMode.None : FtpEncryptionMode.Explicit;
            client.Connect();
        }

        public void PutFile(string localFileName, string remoteFileName)
        {
            if (client.UploadFile(localFileName, remoteFileName) != FtpStatus.Success)
                throw new WebException("Upload of " + localFileName + " as " + remoteFileName + " failed.");
        }

        public void RenameFile(string fromRemoteFileName, string toRemoteFileName)
        {
            client.Rename(fromRemoteFileName, toRemoteFileName);
        }

        public void Close()
        {
            client.Disconnect();
            client.Dispose();
        }
    }
}

// Stand-in for the SharpSsh SFTP library, which is not served as a package. Only the members the parts call
// (005, 020-026 and 029-031 hold an Sftp; 026 transfers files with it), handing on to SSH.NET's SftpClient:
// a password login to host:port, listing a remote folder, downloading remote files into a local folder and
// uploading local files into a remote folder (a file keeps its name; remote paths are taken from the login's
// home folder, as a plain "in" or "out/name").
using System.Collections;
using System.IO;
using Renci.SshNet;
using Renci.SshNet.Sftp;

namespace SharpSsh
{
    public class Sftp
    {
        private readonly string host;
        private readonly string user;
        private readonly string password;
        private SftpClient client;

        public Sftp(string host, string user, string password)
        {
            this.host = host;
            this.user = user;
            this.password = password;
        }

        public bool Connected
        {
            get { return client != null && client.IsConnected; }
        }

        public void Connect(int port)
        {
            if (client != null) client.Dispose();
            client = new SftpClient(host, port, user, password);
            client.Connect();
        }

        public void Close()
        {
            if (client == null) return;
            client.Disconnect();
            client.Dispose();
            client = null;
        }

        /// <summary>
        /// Names of the entries of a remote folder (as "ls" gives them, with "." and "..").
        /// </summary>
        public ArrayList GetFileList(string remoteDir)
        {
            ArrayList names = new ArrayList();
            foreach (ISftpFile file in client.ListDirectory(remoteDir))
                names.Add(file.Name);
            return names;
        }

        public void Get(string remoteFile, string localDir)
        {
            using (FileStream local = File.Create(Path.Combine(localDir, Path.GetFileName(remoteFile))))
                client.DownloadFile(remoteFile, local);
        }

        public void Get(string[] remoteFiles, string localDir)
        {
            foreach (string remoteFile in remoteFiles)
                Get(remoteFile, localDir);
        }

        public void Put(string localFile, string remoteDir)
        {
            using (FileStream local = File.OpenRead(localFile))
                client.UploadFile(local, remoteDir.TrimEnd('/') + "/" + Path.GetFileName(localFile), true);
        }

        public void Put(string[] localFiles, string remoteDir)
        {
            foreach (string localFile in localFiles)
                Put(localFile, remoteDir);
        }

        public void Mkdir(string remoteDir)
        {
            client.CreateDirectory(remoteDir);
        }
    }
}

namespace Ssh
{
    /// <summary>
    /// 026 and 029 import the namespace Ssh but use none of its members; this type only makes the namespace exist.
    /// </summary>
    public static class SshNamespace
    {
    }
}

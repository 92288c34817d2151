using System;
using System.Collections.Generic;
using System.IO;
using System.Net;

namespace JalreTia.Managers
{
    /// <summary>
    /// Plain FTP session over the framework's FtpWebRequest: a login to host (or "host:port"), a current remote
    /// folder taken from the login's home folder, listing, download, upload and delete of files in that folder.
    /// </summary>
    public class FtpClient
    {
        private readonly string host;
        private readonly NetworkCredential credential;
        private readonly string group = Guid.NewGuid().ToString("N");
        private string remoteDir = "";

        public FtpClient(string host, string user, string password)
        {
            this.host = host;
            credential = new NetworkCredential(user, password);
        }

        private Uri RemoteUri(string name)
        {
            string path = remoteDir.Length > 0 ? remoteDir + "/" : "";
            return new Uri("ftp://" + host + "/" + path + (name ?? ""));
        }

        private FtpWebResponse Request(Uri uri, string method, Stream content)
        {
            FtpWebRequest request = (FtpWebRequest)WebRequest.Create(uri);
            request.Method = method;
            request.Credentials = credential;
            request.UsePassive = true;
            request.UseBinary = true;
            request.ConnectionGroupName = group;
            if (content != null)
            {
                using (Stream upload = request.GetRequestStream())
                {
                    content.CopyTo(upload);
                }
            }
            return (FtpWebResponse)request.GetResponse();
        }

        /// <summary>
        /// Logs in: the server must take the user and password (throws WebException when it refuses).
        /// </summary>
        public void Login()
        {
            using (Request(RemoteUri(""), WebRequestMethods.Ftp.PrintWorkingDirectory, null))
            {
            }
        }

        /// <summary>
        /// Makes dir (relative to the current folder, or from the home folder when it starts with '/') the
        /// current remote folder; throws when it is not there.
        /// </summary>
        public void ChangeDir(string dir)
        {
            string previous = remoteDir;
            dir = (dir ?? "").Replace('\\', '/');
            remoteDir = dir.StartsWith("/") ? dir.Trim('/') : (remoteDir.Length > 0 ? remoteDir + "/" : "") + dir.Trim('/');
            try
            {
                GetFileList();
            }
            catch
            {
                remoteDir = previous;
                throw;
            }
        }

        /// <summary>
        /// Names of the entries of the current remote folder.
        /// </summary>
        public string[] GetFileList()
        {
            List<string> names = new List<string>();
            using (FtpWebResponse response = Request(RemoteUri(""), WebRequestMethods.Ftp.ListDirectory, null))
            using (StreamReader reader = new StreamReader(response.GetResponseStream()))
            {
                string line;
                while ((line = reader.ReadLine()) != null)
                {
                    if (line.Trim().Length > 0) names.Add(Path.GetFileName(line.Trim().TrimEnd('/')));
                }
            }
            return names.ToArray();
        }

        /// <summary>
        /// Copies the remote file of the current folder to localPath.
        /// </summary>
        public void Download(string remoteName, string localPath)
        {
            using (FtpWebResponse response = Request(RemoteUri(remoteName), WebRequestMethods.Ftp.DownloadFile, null))
            using (Stream remote = response.GetResponseStream())
            using (FileStream local = File.Create(localPath))
            {
                remote.CopyTo(local);
            }
        }

        /// <summary>
        /// Copies the local file into the current remote folder under its own name.
        /// </summary>
        public void Upload(string localPath)
        {
            using (FileStream local = File.OpenRead(localPath))
            using (Request(RemoteUri(Path.GetFileName(localPath)), WebRequestMethods.Ftp.UploadFile, local))
            {
            }
        }

        public void DeleteFile(string remoteName)
        {
            using (Request(RemoteUri(remoteName), WebRequestMethods.Ftp.DeleteFile, null))
            {
            }
        }

        /// <summary>
        /// Ends the session: closes the connections kept open for it.
        /// </summary>
        public void Close()
        {
            ServicePoint point = ServicePointManager.FindServicePoint(RemoteUri(""));
            point.CloseConnectionGroup(group);
        }
    }
}

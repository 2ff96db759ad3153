/*
 * Client for an HTTP file service at srvN.files.example/fileservice.php. HostHelper resolves each
 * Servers name through DNS when it is constructed, and FindMatchingHost returns the server whose
 * first IP address equals the first address of a given host; the example and tests pass that
 * result to Initialize. WebFileManager is one shared instance whose base URL is set by Initialize,
 * which must run before any transfer, because until then the URL still holds the literal "{0}".
 * Each operation packs a '|'-separated command into the Base64, URL-encoded data query parameter
 * and reads the service's text reply; uploads post a multipart body, and downloads stream the
 * reply into a local file.
 */
using System;
using System.Net;
using System.Web;
using System.Text;
using System.IO;
using System.Collections.Generic;

namespace BRIVABEX.FtpWebProxy
{

    public class HostHelper
    {
        private Dictionary<string, WebFileManager.Servers> hosts;

        public HostHelper()
        {
            hosts = new Dictionary<string, WebFileManager.Servers>();
            // Enum.GetValues yields SRV1 to SRV10 in declaration order, and the host queried is
            // the upper-case enum name plus ".files.example"; DNS matching is case-insensitive.
            foreach (WebFileManager.Servers srv in Enum.GetValues(typeof (WebFileManager.Servers)))
            {
                // A server whose name fails to resolve is skipped by the empty catch, so
                // FindMatchingHost can never return it.
                try
                {
                    IPAddress[] ips = Dns.GetHostAddresses(srv + ".files.example");
                    if (ips != null && ips.Length > 0)
                    {
                        if (!hosts.ContainsKey(ips[0].ToString())) hosts[ips[0].ToString()] = srv;
                    }
                }
                catch
                {

                }
            }
        }

        /// <summary>
        /// Any host name resolving first to a server's first address matches that server; the tests
        /// expect software.example to give SRV1. A host with several addresses matches only through
        /// whichever address DNS lists first.
        /// </summary>
        public WebFileManager.Servers FindMatchingHost(string clientHostName) 
        {
            try
            {
                IPAddress[] ips = Dns.GetHostAddresses(clientHostName);
                if (ips != null && ips.Length > 0)
                {
                    if (hosts.ContainsKey(ips[0].ToString()))
                    {
                        return hosts[ips[0].ToString()];
                    }
                }
            }
            catch (Exception ex)
            {
                // A DNS failure becomes a plain Exception that keeps only the message, behind an
                // "Error: " prefix, so callers cannot catch the original exception type.
                throw new Exception("Error: " + ex.Message);
            }

            // Reached when the name resolves to no address, or its first address belongs to no
            // known server.
            throw new Exception("Error: No matches with "  + clientHostName + " were fond!");
        }

    }
    
    public class WebFileManager
    {
        /// <summary>
        /// Initialize lower-cases these names to form the host part of the URL.
        /// </summary>
        public enum Servers { SRV1, SRV2, SRV3, SRV4, SRV5, SRV6, SRV7, SRV8, SRV9, SRV10};
        /// <summary>
        /// Created on first GetInstance and then shared by every caller, so an Initialize call made
        /// anywhere changes the target server for all users.
        /// </summary>
        private static WebFileManager instance = null;
        /// <summary>
        /// Keeps the "{0}" placeholder until Initialize formats it with a server name.
        /// </summary>
        private string webServiceScriptBaseUrl = "http://{0}.files.example/fileservice.php";
        /// <summary>
        /// Prefix of every command string; nothing in this code assigns it, so commands begin with
        /// '|', as in "|list|docs|*".
        /// </summary>
        private string clientBaseData = ""; 

        private WebFileManager() { }

        public static WebFileManager GetInstance()
        {
            if (instance == null)
            {
                instance = new WebFileManager();
            }

            return instance;
        }

        /// <summary>
        /// "|filesize|a.txt" becomes UTF-8 bytes, then Base64; UrlEncode then escapes '+', '/' and
        /// '=' so they survive in the query string.
        /// </summary>
        private string EncodeData(string input)
        {
            return HttpUtility.UrlEncode(Convert.ToBase64String(Encoding.UTF8.GetBytes(input)));
        }
        
        public void Initialize(Servers srv)
        {     
            webServiceScriptBaseUrl = "http://{0}.files.example/fileservice.php";
            webServiceScriptBaseUrl = String.Format(webServiceScriptBaseUrl, srv.ToString().ToLower());
        }


        /// <summary>
        /// Builds the whole multipart body in memory before sending, so ContentLength is known. The
        /// overwrite flag is sent as "True" or "False" inside the command, and the service decides
        /// what to do when the remote file exists.
        /// </summary>
        private void TransferUploadFile(string localPath, string remotePath, bool overwrite)
        {
            // The boundary is the current tick count in hex, which makes it unlikely to appear
            // inside the file bytes.
            String boundary = "----------------------------" + DateTime.Now.Ticks.ToString("x");

            HttpWebRequest httpRequest = (HttpWebRequest)WebRequest.Create(webServiceScriptBaseUrl + "?data=" + EncodeData(clientBaseData + "|upload|" + remotePath + "|" + overwrite));
            httpRequest.ContentType = "multipart/form-data; boundary=" + boundary;
            httpRequest.Method = "POST";
            httpRequest.KeepAlive = true;
            httpRequest.Credentials = System.Net.CredentialCache.DefaultCredentials;

            Stream memStream = new System.IO.MemoryStream();

            // A CRLF comes before each boundary line. The same bytes are written before the part
            // header and after the file content, so the body reads CRLF--boundary CRLF, header,
            // file bytes, CRLF--boundary CRLF.
            byte[] boundarybytes = System.Text.Encoding.ASCII.GetBytes("\r\n--" + boundary + "\r\n");

            string formdataTemplate = "Content-Disposition: form-data; name=\"{0}\"; filename=\"{1}\"\r\nContent-Type: application/octet-stream\r\n\r\n";
            
            // Takes the text after the last '/' if the path has any '/', otherwise after the last
            // '\': "dir\a.txt" gives "a.txt". Only this name goes in Content-Disposition;
            // remotePath in the command decides where the file lands.
            String fileName = "";
            if (localPath.IndexOf("/") != -1)
            {
                fileName = localPath.Substring(localPath.LastIndexOf('/') + 1);
            }
            else if (localPath.IndexOf("\\") != -1)
            {
                fileName = localPath.Substring(localPath.LastIndexOf('\\') + 1);
            }
            else
            {
                fileName = localPath;
            }

            string formItem = String.Format(formdataTemplate, "uploaded_file", fileName);
            byte[] formItemBytes = System.Text.Encoding.UTF8.GetBytes(formItem);
            memStream.Write(boundarybytes, 0, boundarybytes.Length);
            memStream.Write(formItemBytes, 0, formItemBytes.Length);

            FileStream fileStream = new FileStream(localPath, FileMode.Open, FileAccess.Read);

            // Copies the file in 1024-byte chunks; the file ends up held in memory twice
            // (memStream, then tempBuffer), so memory use grows with file size.
            byte[] buffer = new byte[1024];
            int bytesRead = 0;
            while ((bytesRead = fileStream.Read(buffer, 0, buffer.Length)) != 0)
            {
                memStream.Write(buffer, 0, bytesRead);
            }

            memStream.Write(boundarybytes, 0, boundarybytes.Length);

            fileStream.Close();

            // ContentLength has to be set before GetRequestStream opens the body.
            httpRequest.ContentLength = memStream.Length;

            Stream requestStream = httpRequest.GetRequestStream();

            // Rewinds the stream so the copy starts at the first byte written.
            memStream.Position = 0;
            byte[] tempBuffer = new byte[memStream.Length];
            memStream.Read(tempBuffer, 0, tempBuffer.Length);
            memStream.Close();
            requestStream.Write(tempBuffer, 0, tempBuffer.Length);

            requestStream.Close();

            WebResponse webResponse = httpRequest.GetResponse();

            Stream stream = webResponse.GetResponseStream();

            StreamReader reader = new StreamReader(stream);

            var response = reader.ReadToEnd();
            webResponse.Close();
            httpRequest = null;
            webResponse = null;

            // Any reply containing "Error" (case-sensitive) becomes an exception carrying the
            // reply text; an empty or any other reply counts as success.
            if (response.IndexOf("Error") != -1)
            {
                throw new Exception(response);
            }
        }

        /// <summary>
        /// overwrite is checked only against the local file and is not sent to the service.
        /// </summary>
        private void TransferDownloadFile(string localPath, string remotePath, bool overwrite)
        {
            if (!overwrite)
            {
                if (File.Exists(localPath))
                {
                    // Thrown before any request is made.
                    throw new Exception("Error: overwrite parameter is set to False, file " + localPath + " already exists");
                }
            }
            HttpWebRequest httpRequest = (HttpWebRequest)WebRequest.Create(webServiceScriptBaseUrl + "?data=" + EncodeData(clientBaseData + "|download|" + remotePath));
            httpRequest.Method = "GET";
            httpRequest.KeepAlive = true;
            httpRequest.Credentials = System.Net.CredentialCache.DefaultCredentials;

            WebResponse webResponse = null;

            try
            {
                webResponse = httpRequest.GetResponse();

                Stream stream = webResponse.GetResponseStream();

                // Created only after GetResponse succeeds, so a failed request leaves no local
                // file behind; FileMode.Create truncates an existing file.
                FileStream downloadFileStream = new FileStream(localPath, FileMode.Create, FileAccess.Write);

                Byte[] buffer = new Byte[1024];
                int bytesRead;
                // Reads until Read returns 0 and closes both streams at that point.
                while (true)
                {
                    bytesRead = stream.Read(buffer, 0, buffer.Length);

                    if (bytesRead > 0)
                    {
                        downloadFileStream.Write(buffer, 0, bytesRead);
                    }
                    else
                    {
                        downloadFileStream.Close();
                        stream.Close();

                        break;
                    }
                }
            }
            catch (System.Net.WebException ex)
            {
                // A 500 reply carries the service's error text, which is rethrown as a plain
                // Exception; any other WebException, or one without a response, propagates
                // unchanged.
                if (ex.Response != null && ((HttpWebResponse)ex.Response).StatusCode == HttpStatusCode.InternalServerError)
                {
                    StreamReader r = new StreamReader(ex.Response.GetResponseStream());
                    String response = r.ReadToEnd();
                    r.Close();

                    throw new Exception(response);
                }
                throw;
            }
           
        }

        /// <summary>
        /// Defaults to a download that overwrites the local file.
        /// </summary>
        public void TransferFile(string localPath, string remotePath)
        {
            TransferFile(localPath, remotePath, false, true);
        }

        /// <summary>
        /// Overwrite defaults to true in either direction.
        /// </summary>
        public void TransferFile(string localPath, string remotePath, bool uploadFile)
        {
            TransferFile(localPath, remotePath, uploadFile, true);
        }

        public void TransferFile(string localPath, string remotePath, bool uploadFile, bool overwrite)
        {
            if (uploadFile)
            {
                TransferUploadFile(localPath, remotePath, overwrite);
            }
            else
            {
                TransferDownloadFile(localPath, remotePath, overwrite);
            }
        }

        /// <summary>
        /// The reply holds one name per line and mask is passed through unchanged ("*", "*.txt").
        /// Splitting on "\n" with empty entries removed gives an empty array for an empty reply.
        /// </summary>
        public String[] GetRemoteFileList(string remotePath, string mask)
        {
            HttpWebRequest httpRequest = (HttpWebRequest)WebRequest.Create(webServiceScriptBaseUrl + "?data=" + EncodeData(clientBaseData + "|list|" + remotePath + "|" + mask));
            httpRequest.Method = "GET";
            httpRequest.KeepAlive = true;
            httpRequest.Credentials = System.Net.CredentialCache.DefaultCredentials;

            WebResponse webResponse = httpRequest.GetResponse();

            Stream stream = webResponse.GetResponseStream();

            StreamReader reader = new StreamReader(stream);

            var response = reader.ReadToEnd();
            webResponse.Close();

            return response.Split(new String[] { "\n" }, StringSplitOptions.RemoveEmptyEntries);
        }

        /// <summary>
        /// Returns true only for an empty reply; any text gives false. The tests expect true when
        /// the folder already exists.
        /// </summary>
        public bool CreateDirectory(string remotePath)
        {
            HttpWebRequest httpRequest = (HttpWebRequest)WebRequest.Create(webServiceScriptBaseUrl + "?data=" + EncodeData(clientBaseData + "|create|" + remotePath));
            httpRequest.Method = "GET";
            httpRequest.KeepAlive = true;
            httpRequest.Credentials = System.Net.CredentialCache.DefaultCredentials;

            WebResponse webResponse = httpRequest.GetResponse();

            Stream stream = webResponse.GetResponseStream();

            StreamReader reader = new StreamReader(stream);

            var response = reader.ReadToEnd();
            webResponse.Close();
            if (!String.IsNullOrEmpty(response))
            {
                return false;
            }

            return true;
        }

      
        /// <summary>
        /// The reply must be a bare number: "5" gives 5, and any other text makes long.Parse throw
        /// FormatException.
        /// </summary>
        public long GetRemoteFileSize(string fileName)
        {
            HttpWebRequest httpRequest = (HttpWebRequest)WebRequest.Create(webServiceScriptBaseUrl + "?data=" + EncodeData(clientBaseData + "|filesize|" + fileName));
            httpRequest.Method = "GET";
            httpRequest.KeepAlive = true;
            httpRequest.Credentials = System.Net.CredentialCache.DefaultCredentials;

            WebResponse webResponse = httpRequest.GetResponse();

            Stream stream = webResponse.GetResponseStream();

            StreamReader reader = new StreamReader(stream);

            var response = reader.ReadToEnd();           
            webResponse.Close();

            return long.Parse(response);
        }

        
        

        /// <summary>
        /// The reply must be "true" or "false" (bool.Parse ignores case); the tests expect false
        /// for a file that is not there, and any other text throws FormatException.
        /// </summary>
        public bool DeleteRemoteFile(string fileName)
        {
            HttpWebRequest httpRequest = (HttpWebRequest)WebRequest.Create(webServiceScriptBaseUrl + "?data=" + EncodeData(clientBaseData + "|delete|" + fileName));
            httpRequest.Method = "GET";
            httpRequest.KeepAlive = true;
            httpRequest.Credentials = System.Net.CredentialCache.DefaultCredentials;

            WebResponse webResponse = httpRequest.GetResponse();

            Stream stream = webResponse.GetResponseStream();

            StreamReader reader = new StreamReader(stream);

            var response = reader.ReadToEnd();
            webResponse.Close();

            return bool.Parse(response);
        }
    }
}

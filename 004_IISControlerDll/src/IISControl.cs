using System;
using System.Collections.Generic;

using System.DirectoryServices;
using System.Management;

namespace IISControlerDll
{
    public class IISControl
    {
        public IISControl()
        {            
        }

        /// <summary>
        /// getDirectoryEntry and invokeSite use the caller's own identity when m_username is empty;
        /// the other methods pass these credential fields to DirectoryEntry as they are.
        /// </summary>
        private string m_websiteaddress = "";
        private string m_username = "";
        private string m_password = "";
        /// <summary>
        /// Site ID set only by GetSite; setSiteStatus and invokeSite read it, so GetSite must run
        /// before them.
        /// </summary>
        private string m_site = "";
        private string m_WebSiteName = "";
        private string m_WebSitePath = "";
        private string m_portnumber = "80";
        private string m_hostheader = "";
        private string m_ipaddress = "";
        /// <summary>
        /// Raw text of the last binding read by GetWebSite.
        /// </summary>
        private string m_basestring = "";

        public string GetBaseString
        {
            get
            {
                return m_basestring;
            }
        }

        public string SetIPaddress
        { set { m_ipaddress = value; } }

        public string GetIPaddress
        {
            get
            {
                return m_ipaddress;
            }
        }

        public string SetHostHeader
        { set { m_hostheader = value; } }

        public string GetHostHeader
        {
            get
            {
                return m_hostheader;
            }
        }

        public string SetPortNumber
        { set { m_portnumber = value; } }

        public string GetPortNumber
        {
            get
            {
                return m_portnumber;
            }
        }

        public string SetWebSiteName
        { set { m_WebSiteName = value; } }

        public string SetWebSitePath
        { set { m_WebSitePath = value; } }

        public string GetWebSitePath
        {
            get
            {
                return m_WebSitePath;
            }
        }

        public string SetUsername
        { set { m_username = value; } }

        public string SetPassword
        { set { m_password = value; } }

        public string SetWebServerAddress
        {
            set
            {
                m_websiteaddress = value;
            }
        }

        /// <summary>
        /// Collects the ServerComment of each IIsWebServer child of W3SVC and skips children of
        /// other schema classes; each child entry is disposed after it is checked.
        /// </summary>
        public  string[] WebSites
        {
            get
            {
                List<string> websitenamelist = new List<string>();
                try
                {
                    using (DirectoryEntry d = getDirectoryEntry("IIS://" + m_websiteaddress + "/W3SVC"))
                        foreach (DirectoryEntry de in d.Children)
                            using (de)
                                if (de.SchemaClassName == "IIsWebServer")
                                    websitenamelist.Add(de.Properties["ServerComment"].Value.ToString());
                }
                catch (Exception ee)
                {
                    // On any failure, the exception's message is raised to the caller, never
                    // returned as if it were a site name.
                    throw new Exception(ee.Message, ee);
                }
                return websitenamelist.ToArray();
            }
        }

        /// <summary>
        /// Returns each ServerBindings value as stored, without splitting it into ip, port and host
        /// header.
        /// </summary>
        public  string[] GetAllHostHeaders(string SiteID)
        {
            List<string> hostheaderlist = new List<string>();

            if (SiteID.Length == 0)
                throw new Exception("Please enter site ID");

            String entryPath = "IIS://" + m_websiteaddress + "/w3svc/" + SiteID;
            using (DirectoryEntry iis = new DirectoryEntry(entryPath, m_username, m_password))
            {
                PropertyValueCollection bindings = iis.Properties["ServerBindings"];

                foreach (object Obj in bindings)
                {
                    hostheaderlist.Add(Obj.ToString());
                }
            }

            return hostheaderlist.ToArray();
        }

        /// <summary>
        /// Leaves m_site null and throws when no site has the given ServerComment.
        /// </summary>
        public void GetSite(string SiteName)
        {
            m_site = getSiteIdByName(SiteName);
            if (m_site == null) throw new Exception("Web Site Not Found:" + SiteName);
        }

        public string SiteID()
        {
            return m_site;
        }

        /// <summary>
        /// Only reads ServerState for m_site and changes nothing. Codes 2, 4 and 6 match eStates:
        /// state 4 gives "Stopped (4)", an unlisted code such as 1 gives "1 (1)", and a missing
        /// value gives "unknown ()".
        /// </summary>
        public string setSiteStatus()
        {
            string status = "unknown";
            using (DirectoryEntry entry = getDirectoryEntry("IIS://" + m_websiteaddress + "/W3SVC/" + m_site))
            {
                PropertyValueCollection pvc = entry.Properties["ServerState"];
                if (pvc.Value != null)
                {
                    status = (pvc.Value.Equals(2) ? "Running" : pvc.Value.Equals(4) ? "Stopped" : pvc.Value.Equals(6) ? "Paused" : pvc.Value.ToString());
                }

                return status + " (" + pvc.Value + ")";
            }
        }

        /// <summary>
        /// Start, stop and pause look up the site again by name on each call before invoking the
        /// WMI method.
        /// </summary>
        public void StopWebSite(string SiteName)
        {
            GetSite(SiteName);
            invokeSite(eStates.Stop);

        }

        public void StartWebSite(string SiteName)
        {
            GetSite(SiteName);
            invokeSite(eStates.Start);
        }

        public void PauseWebSite(string SiteName)
        {
            GetSite(SiteName);
            invokeSite(eStates.Pause);
        }

        /// <summary>
        /// The port is not checked, so any string ends up in the binding.
        /// </summary>
        public void CreateWebSite()
        {
            if (m_WebSiteName.Length == 0)
                throw new Exception("Please enter the web site name");
            if (m_WebSitePath.Length == 0)
                throw new Exception("Please enter the web site folder");
            if (m_websiteaddress.Length == 0)
                throw new Exception("Please enter the web server address or name");
            if (m_hostheader.Length == 0)
                throw new Exception("Please enter the host header");

            string portnumber = m_portnumber.ToString();
            string hostbinding = "";

            // With no IP, port "8080" and host header "example.test", this gives
            // ":8080:example.test".
            if (m_ipaddress.Length != 0)
                hostbinding = m_ipaddress + ":" + portnumber + ":" + m_hostheader;
            else
                hostbinding = ":" + portnumber + ":" + m_hostheader;

            DirectoryEntry d = new DirectoryEntry("IIS://" + m_websiteaddress + "/w3svc", m_username, m_password);
            // CreateNewSite takes the site name, an array of bindings and the root folder path, in
            // that order.
            object[] om = new object[] { m_WebSiteName, new object[] { hostbinding }, m_WebSitePath };
            d.Invoke("CreateNewSite", om);
        }

        /// <summary>
        /// Appends one binding built from the current fields to the site's existing list; it does
        /// not check for duplicates.
        /// </summary>
        public void AddHostHeader(string SiteID)
        {
            if (SiteID.Length == 0)
                throw new Exception("Please enter site name");
            if (m_hostheader.Length == 0)
                throw new Exception("Please enter the host header");

            String entryPath = "IIS://" + m_websiteaddress + "/w3svc/" + SiteID;
            DirectoryEntry iis = new DirectoryEntry(entryPath, m_username, m_password);
            PropertyValueCollection sbc = iis.Properties["ServerBindings"];

            string portnumber = m_portnumber.ToString();
            string hostbinding = "";

            if (m_ipaddress.Length != 0)
                hostbinding = m_ipaddress + ":" + portnumber + ":" + m_hostheader;
            else
                hostbinding = ":" + portnumber + ":" + m_hostheader;

            sbc.Add(hostbinding);

            // The whole list, old entries plus the new one, is copied out and assigned back before
            // CommitChanges, so the server receives the full set.
            object[] objs = new object[sbc.Count];
            sbc.CopyTo(objs, 0);

            iis.Properties["ServerBindings"].Value = objs;
            iis.CommitChanges();

        }

        /// <summary>
        /// The binding to remove is rebuilt from the current IP, port and host header fields, so it
        /// must match an existing entry character for character. The host header is not checked, so
        /// an empty one builds a string such as ":80:".
        /// </summary>
        public void RemoveHostHeader(string SiteID)
        {
            if (SiteID.Length == 0)
                throw new Exception("Please enter site name");

            String entryPath = "IIS://" + m_websiteaddress + "/w3svc/" + SiteID;

            string portnumber = m_portnumber.ToString();
            string hostbinding = "";

            if (m_ipaddress.Length != 0)
                hostbinding = m_ipaddress + ":" + portnumber + ":" + m_hostheader;
            else
                hostbinding = ":" + portnumber + ":" + m_hostheader;

            DirectoryEntry iisdir = new DirectoryEntry(entryPath, m_username, m_password);
            iisdir.Properties["ServerBindings"].Remove(hostbinding);
            iisdir.CommitChanges();
        }

        /// <summary>
        /// Every binding overwrites the same fields, so after the loop they hold the site's last
        /// binding only.
        /// </summary>
        public void GetWebSite(string SiteID)
        {
            if (SiteID.Length == 0)
                throw new Exception("Please enter site ID");

            String entryPath = "IIS://" + m_websiteaddress + "/w3svc/" + SiteID;
            DirectoryEntry iis = new DirectoryEntry(entryPath, m_username, m_password);
            DirectoryEntry vdir = new DirectoryEntry(entryPath + "/Root", m_username, m_password);
            PropertyValueCollection bindings = iis.Properties["ServerBindings"];
            PropertyCollection properties = vdir.Properties;
            string[] bindingval;
            foreach (object Obj in bindings)
            {
                string val = Obj.ToString();
                // ":8080:example.test" splits into "", "8080" and "example.test"; a value with
                // fewer than two colons makes the index below throw.
                bindingval = val.Split(':');
                m_basestring = val;
                m_ipaddress = bindingval[0];
                m_portnumber = bindingval[1];
                m_hostheader = bindingval[2];
            }
            // The folder comes from the site's Root virtual directory, not from the site entry
            // itself.
            m_WebSitePath = properties["path"].Value.ToString();
        }

        /// <summary>
        /// Writes m_WebSitePath to the Root virtual directory's path; an empty path is not checked.
        /// </summary>
        public void UpdateWebSitePath(string SiteID)
        {
            if (SiteID.Length == 0)
                throw new Exception("Please enter site ID");

            String entryPath = "IIS://" + m_websiteaddress + "/w3svc/" + SiteID;
            DirectoryEntry vdir = new DirectoryEntry(entryPath + "/Root", m_username, m_password);
            PropertyCollection properties = vdir.Properties;
            properties["path"].Value = m_WebSitePath;
            vdir.CommitChanges();
        }

        /// <summary>
        /// Reads the same Root path as GetWebSite but leaves all fields unchanged.
        /// </summary>
        public string GetWebSiteFolder(string SiteID)
        {
            if (SiteID.Length == 0)
                throw new Exception("Please enter site ID");

            String entryPath = "IIS://" + m_websiteaddress + "/w3svc/" + SiteID;
            DirectoryEntry vdir = new DirectoryEntry(entryPath + "/Root", m_username, m_password);
            PropertyCollection properties = vdir.Properties;
            return properties["path"].Value.ToString();
        }

        public void DeleteWebSite(string SiteID)
        {
            if (SiteID.Length == 0)
                throw new Exception("Please enter site name");

            String entryPath = "IIS://" + m_websiteaddress + "/w3svc/" + SiteID;

            DirectoryEntry iisdir = new DirectoryEntry(entryPath, m_username, m_password);
            // The site is removed through its parent W3SVC entry, and the parent is the one
            // committed.
            iisdir.Parent.Children.Remove(iisdir);
            iisdir.Parent.CommitChanges();
        }

        /// <summary>
        /// The values equal the ServerState codes that setSiteStatus decodes. The member names are
        /// sent as WMI method names, so renaming one changes the method invoked.
        /// </summary>
        private enum eStates
        {
            Start = 2,
            Stop = 4,
            Pause = 6,
        }

        private void invokeSite(eStates state)
        {
            try
            {
                ConnectionOptions op = new ConnectionOptions();

                // Explicit credentials are sent when a username is set; otherwise the call
                // impersonates the current identity.
                if (m_username.Length>0 )
                {
                    op.Username = m_username;
                    op.Password = m_password;
                }
                else op.Impersonation = ImpersonationLevel.Impersonate;    
                                       
                ManagementScope oMs = new ManagementScope(@"\\" + m_websiteaddress + "\\root\\microsoftiisv2", op);

                oMs.Connect();
                if (!oMs.IsConnected)
                {
                    throw new Exception("Could not connect to WMI namespace ");
                }

                // WMI names the site by its metabase path, such as 'W3SVC/1'. If m_site is null,
                // the query text ends in 'W3SVC/'.
                SelectQuery oQuery = new SelectQuery(@"Select * From IIsWebServer Where Name = 'W3SVC/" + m_site + "'");

                using (ManagementObjectSearcher oSearcher =
                            new ManagementObjectSearcher(oMs, oQuery))
                {
                    // The method is invoked on each returned object; if none match, nothing
                    // happens and no error is raised.
                    foreach (ManagementObject oManagementObject in oSearcher.Get())
                    {
                        oManagementObject.InvokeMethod(state.ToString(), new object[] { });
                    }
                }
            }
            catch (Exception ee)
            {
                // The original exception is dropped, and the caller sees one of these two
                // messages.
                if (ee.ToString().Contains("Invalid namespace"))
                {
                    throw new Exception("Invalid Namespace Exception");
                }
                else
                { throw new Exception("Can't Change web site status website"); }
            }

        }

        /// <summary>
        /// Shared by WebSites, setSiteStatus and getSiteIdByName so that an empty username falls
        /// back to the current identity.
        /// </summary>
        private DirectoryEntry getDirectoryEntry(string path)
        {
            if (m_username.Length > 0)
                return new DirectoryEntry(path, m_username, m_password);
            else
                return new DirectoryEntry(path);
        }

        private  string getSiteIdByName(string siteName)
        {
            using (DirectoryEntry iisEntry = getDirectoryEntry("IIS://" + m_websiteaddress + "/W3SVC"))
                foreach (DirectoryEntry siteEntry in iisEntry.Children)
                    using (siteEntry)
                    {
                        // Matches ServerComment without regard to case and returns the Name of the
                        // first match, which is the site ID. The Name is read before the using
                        // block disposes the entry.
                        if (siteEntry.SchemaClassName == "IIsWebServer" &&
                            siteEntry.Properties["ServerComment"].Value.ToString().Equals(siteName, StringComparison.OrdinalIgnoreCase))
                            return siteEntry.Name;
                    }
            // Reached when no site matches; GetSite turns this null into an exception.
            return null;
        }

    }

}

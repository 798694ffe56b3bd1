/*
 * Drives one IISControl object through a site's life on the local IIS and prints after each step.
 * The Set properties are filled before CreateWebSite, which reads them, and GetSite then looks the
 * new site up by name so that SiteID() returns its id. Start, pause and stop take the site name,
 * while the binding, folder and delete calls take that id, and setSiteStatus() reports the state
 * after each change.
 */
using System;

namespace IISControlerDll.Example
{
    // Creates a web site on this machine's IIS, runs it through its states, changes its bindings
    // and folder, and deletes it, printing what comes back at each step.
    class Program
    {
        static void Main()
        {
            IISControl iis = new IISControl();
            iis.SetWebServerAddress = "localhost";
            iis.SetWebSiteName = "Example Site";
            iis.SetWebSitePath = @"C:\inetpub\example";
            iis.SetHostHeader = "example.test";
            iis.SetPortNumber = "8080";
            iis.CreateWebSite();
            Console.WriteLine("Sites: " + string.Join(", ", iis.WebSites));

            iis.GetSite("Example Site");
            string id = iis.SiteID();
            Console.WriteLine("Site id: " + id + ", status: " + iis.setSiteStatus());
            iis.StartWebSite("Example Site");
            Console.WriteLine("Started: " + iis.setSiteStatus());
            iis.PauseWebSite("Example Site");
            Console.WriteLine("Paused: " + iis.setSiteStatus());
            iis.StopWebSite("Example Site");
            Console.WriteLine("Stopped: " + iis.setSiteStatus());

            // AddHostHeader builds the new binding from the host header and port currently set on
            // the object, so the header is changed first; the port is still 8080 from before.
            iis.SetHostHeader = "www.example.test";
            iis.AddHostHeader(id);
            Console.WriteLine("Bindings after adding: " + string.Join(", ", iis.GetAllHostHeaders(id)));
            iis.RemoveHostHeader(id);
            Console.WriteLine("Bindings after removing: " + string.Join(", ", iis.GetAllHostHeaders(id)));

            iis.GetWebSite(id);
            Console.WriteLine("Binding " + iis.GetBaseString + ": address '" + iis.GetIPaddress + "', port " + iis.GetPortNumber + ", host " + iis.GetHostHeader + ", folder " + iis.GetWebSitePath);
            iis.SetWebSitePath = @"C:\inetpub\example2";
            iis.UpdateWebSitePath(id);
            Console.WriteLine("Folder: " + iis.GetWebSiteFolder(id));

            iis.DeleteWebSite(id);
            Console.WriteLine("Sites after deleting: " + string.Join(", ", iis.WebSites));
        }
    }
}

/*
 * Runs IISControl against this machine's IIS through xUnit. Most tests start from NewSite, which
 * fills the Set properties, creates the site, then calls GetSite and SiteID() to get the id that
 * later calls need; they then check the site list, status text, bindings and folder that come
 * back. The rest use a bare IISControl and check the exact messages thrown for an empty id, name
 * or host header, for missing creation settings, for an unknown site and for an unreachable
 * server.
 */
using System;
using System.Linq;
using Xunit;

namespace IISControlerDll.Tests
{
    public class IISControlTests
    {
        // Each test makes its own site, named after the test, on this machine's IIS.
        private static IISControl NewSite(string name, out string id)
        {
            IISControl iis = new IISControl();
            iis.SetWebServerAddress = "localhost";
            iis.SetWebSiteName = name;
            iis.SetWebSitePath = @"C:\sites\" + name;
            // No address or port is set, so the site's binding comes out as ':80:' followed by the
            // host header, as in ':80:read.test' below.
            iis.SetHostHeader = name + ".test";
            iis.CreateWebSite();
            iis.GetSite(name);
            id = iis.SiteID();
            return iis;
        }

        [Fact]
        public void WebSitesListsTheSiteNames()
        {
            string id;
            Assert.Contains("listed", NewSite("listed", out id).WebSites);
        }

        [Fact]
        public void CreateWebSiteAddsAStoppedSiteWithItsBindingAndFolder()
        {
            string id;
            IISControl iis = NewSite("created", out id);
            // These settings give the second site its one binding, address:port:host; the folder
            // is left as NewSite set it.
            iis.SetIPaddress = "10.0.0.5";
            iis.SetPortNumber = "8080";
            iis.SetHostHeader = "second.test";
            iis.SetWebSiteName = "second";
            iis.CreateWebSite();
            iis.GetSite("second");
            Assert.Equal(new[] { "10.0.0.5:8080:second.test" }, iis.GetAllHostHeaders(iis.SiteID()));
            // A new site is expected to start out stopped; the status text is the state's name
            // with its number.
            Assert.Equal("Stopped (4)", iis.setSiteStatus());
            // The first site, looked up by its own id, still has the folder it was created with.
            Assert.Equal(@"C:\sites\created", iis.GetWebSiteFolder(id));
        }

        [Fact]
        public void GetSiteFindsTheIdByNameIgnoringCase()
        {
            string id;
            IISControl iis = NewSite("found", out id);
            iis.GetSite("FOUND");
            Assert.Equal(id, iis.SiteID());
        }

        [Fact]
        public void StartPauseAndStopChangeTheStatus()
        {
            string id;
            IISControl iis = NewSite("states", out id);
            iis.StartWebSite("states");
            // Running is 2, paused 6 and stopped 4; each call is checked right after it.
            Assert.Equal("Running (2)", iis.setSiteStatus());
            iis.PauseWebSite("states");
            Assert.Equal("Paused (6)", iis.setSiteStatus());
            iis.StopWebSite("states");
            Assert.Equal("Stopped (4)", iis.setSiteStatus());
        }

        [Fact]
        public void AddAndRemoveHostHeaderChangeTheBindings()
        {
            string id;
            IISControl iis = NewSite("bound", out id);
            iis.SetHostHeader = "www.bound.test";
            iis.SetPortNumber = "81";
            // The new binding is appended after the one made at creation, built from the port and
            // host header set just above.
            iis.AddHostHeader(id);
            Assert.Equal(new[] { ":80:bound.test", ":81:www.bound.test" }, iis.GetAllHostHeaders(id));
            // After RemoveHostHeader only the binding made at creation is left.
            iis.RemoveHostHeader(id);
            Assert.Equal(new[] { ":80:bound.test" }, iis.GetAllHostHeaders(id));
        }

        [Fact]
        public void GetWebSiteReadsTheBindingAndFolder()
        {
            string id;
            IISControl iis = NewSite("read", out id);
            // GetWebSite does not report these values: every Get value below comes from the stored
            // binding ':80:read.test', so the address is empty and the port is 80.
            iis.SetIPaddress = "10.0.0.9";
            iis.SetPortNumber = "8081";
            iis.GetWebSite(id);
            Assert.Equal(":80:read.test", iis.GetBaseString);
            Assert.Equal("", iis.GetIPaddress);
            Assert.Equal("80", iis.GetPortNumber);
            Assert.Equal("read.test", iis.GetHostHeader);
            Assert.Equal(@"C:\sites\read", iis.GetWebSitePath);
        }

        [Fact]
        public void UpdateWebSitePathChangesTheFolder()
        {
            string id;
            IISControl iis = NewSite("moved", out id);
            iis.SetWebSitePath = @"D:\moved";
            iis.UpdateWebSitePath(id);
            Assert.Equal(@"D:\moved", iis.GetWebSiteFolder(id));
        }

        [Fact]
        public void DeleteWebSiteRemovesTheSite()
        {
            string id;
            IISControl iis = NewSite("deleted", out id);
            iis.DeleteWebSite(id);
            Assert.DoesNotContain("deleted", iis.WebSites);
            // Reading the folder of the deleted id is expected to fail, with any exception type.
            Assert.ThrowsAny<Exception>(() => iis.GetWebSiteFolder(id));
        }

        [Fact]
        public void AnEmptySiteIdOrNameIsRefused()
        {
            IISControl iis = new IISControl();
            // Assert.Throws<Exception> passes only for exactly that type, so each of these calls
            // throws a plain Exception, not a subclass.
            Assert.Equal("Please enter site ID", Assert.Throws<Exception>(() => iis.GetAllHostHeaders("")).Message);
            Assert.Equal("Please enter site ID", Assert.Throws<Exception>(() => iis.GetWebSite("")).Message);
            Assert.Equal("Please enter site ID", Assert.Throws<Exception>(() => iis.UpdateWebSitePath("")).Message);
            Assert.Equal("Please enter site ID", Assert.Throws<Exception>(() => iis.GetWebSiteFolder("")).Message);
            Assert.Equal("Please enter site name", Assert.Throws<Exception>(() => iis.AddHostHeader("")).Message);
            Assert.Equal("Please enter site name", Assert.Throws<Exception>(() => iis.RemoveHostHeader("")).Message);
            Assert.Equal("Please enter site name", Assert.Throws<Exception>(() => iis.DeleteWebSite("")).Message);
            // With a non-empty id but no host header set, AddHostHeader fails on the header
            // instead.
            Assert.Equal("Please enter the host header", Assert.Throws<Exception>(() => iis.AddHostHeader("1")).Message);
        }

        [Fact]
        public void CreateWebSiteRequiresNameFolderServerAndHostHeader()
        {
            IISControl iis = new IISControl();
            // Each setting that is added moves the failure on to the next check, in the order
            // name, folder, server address, host header.
            Assert.Equal("Please enter the web site name", Assert.Throws<Exception>(() => iis.CreateWebSite()).Message);
            iis.SetWebSiteName = "incomplete";
            Assert.Equal("Please enter the web site folder", Assert.Throws<Exception>(() => iis.CreateWebSite()).Message);
            iis.SetWebSitePath = @"C:\incomplete";
            Assert.Equal("Please enter the web server address or name", Assert.Throws<Exception>(() => iis.CreateWebSite()).Message);
            iis.SetWebServerAddress = "localhost";
            Assert.Equal("Please enter the host header", Assert.Throws<Exception>(() => iis.CreateWebSite()).Message);
            Assert.DoesNotContain("incomplete", iis.WebSites);
        }

        [Fact]
        public void ASiteNameNotFoundIsReported()
        {
            IISControl iis = new IISControl();
            iis.SetWebServerAddress = "localhost";
            // An unknown name is reported with the name after the colon.
            Assert.Equal("Web Site Not Found:missing", Assert.Throws<Exception>(() => iis.StartWebSite("missing")).Message);
        }

        [Fact]
        public void AServerThatIsNotThereIsRaisedWhenListingSites()
        {
            IISControl iis = new IISControl();
            iis.SetWebServerAddress = "no-such-server";
            // Reading WebSites is what contacts the server, so the failure surfaces from the
            // property getter as a plain Exception whose message holds the RPC error text.
            Assert.Contains("RPC server is unavailable", Assert.Throws<Exception>(() => iis.WebSites).Message);
        }
    }
}

/*
 * Checks IPInformation against Dns for this machine: HostName must equal Dns.GetHostName(), and
 * GetIPAddresses must be non-empty and contain the string of each address Dns.GetHostEntry
 * resolves.
 */
using System.Net;
using Xunit;

namespace ip.Tests
{
    public class IPInformationTests
    {
        [Fact]
        public void HostNameIsThisMachinesName()
        {
            Assert.Equal(Dns.GetHostName(), new IPInformation().HostName);
        }

        [Fact]
        public void GetIPAddressesListsEachAddressOfThisMachine()
        {
            var addresses = new IPInformation().GetIPAddresses;

            Assert.NotEmpty(addresses);
            foreach (IPAddress address in Dns.GetHostEntry(Dns.GetHostName()).AddressList)
                Assert.Contains(address.ToString(), addresses.ToArray());
        }
    }
}

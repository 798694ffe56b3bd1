using System;
using System.Net;
using System.Net.Sockets;
using System.Collections;

namespace ip
{
	public class IPInformation
	{
		
		private string strHostName = "";
		private ArrayList IPaddrresses = new ArrayList();

		public string HostName
		{
			get
			{
                // Return the Host Name for the PC we are on.
				strHostName = Dns.GetHostName();
				return strHostName;
			}
			// The setter has no effect on lookups because both getters refetch the name first.
			set
			{
					strHostName = value; 
			}
		}

		public ArrayList GetIPAddresses
		{
			get
			{
                //Return all the IP Addresses associated with the PC        
                strHostName = Dns.GetHostName();
				checkhostname( );
				// The lookup always uses the local machine name fetched just above, so a name
				// assigned through HostName is overwritten and never queried.
				IPHostEntry IPEntry = Dns.GetHostEntry (strHostName);
				IPAddress [] addr = IPEntry.AddressList;
				// The same list instance is cleared and refilled on every read, so callers holding
				// an earlier result see it change.
				IPaddrresses.Clear();
				for (int i=0; i< addr.Length; i++)
				{
					IPaddrresses.Add (addr[i].ToString());
				}
				return IPaddrresses;
			}
		}

		private void checkhostname()
		{
            //Check if the HostName was set.
			if (strHostName.Length == 0)
			{
				throw (new Exception("Host name not set!"));
			}
		}
		
	}
}

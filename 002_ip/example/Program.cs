using System;

namespace ip.Example
{
    // Prints this machine's host name and its IP addresses.
    class Program
    {
        static void Main()
        {
            IPInformation info = new IPInformation();
            Console.WriteLine("Host name: " + info.HostName);
            foreach (string address in info.GetIPAddresses)
                Console.WriteLine("Address: " + address);
        }
    }
}

// Stand-in for the PC-side host, which is not to be had here: it listens on 127.0.0.1 at the
// port given on its command line, sends each client "GetType" and prints what the client sends.
using System;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;

static class Host
{
    static void Main(string[] args)
    {
        TcpListener listener = new TcpListener(IPAddress.Loopback, int.Parse(args[0]));
        listener.Start();
        Console.WriteLine("host: listening on 127.0.0.1:" + args[0]);
        while (true)
        {
            using (TcpClient client = listener.AcceptTcpClient())
            {
                Console.WriteLine("host: client connected");
                NetworkStream stream = client.GetStream();
                byte[] query = Encoding.UTF8.GetBytes("GetType");
                stream.Write(query, 0, query.Length);
                byte[] buffer = new byte[1024];
                try
                {
                    int n;
                    while ((n = stream.Read(buffer, 0, buffer.Length)) > 0)
                    {
                        Console.WriteLine(Encoding.UTF8.GetString(buffer, 0, n));
                    }
                }
                catch (IOException)
                {
                }
                Console.WriteLine("host: client gone");
            }
        }
    }
}

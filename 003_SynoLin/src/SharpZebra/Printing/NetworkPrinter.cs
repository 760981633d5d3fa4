/*
 * Sends raw bytes to a printer over TCP. Each Print call opens a new connection to the host and
 * port in Settings, writes the whole array, and closes the connection. Print always returns null,
 * so callers get no success result from it.
 */
using System.Net.Sockets;

namespace SharpZebra.Printing
{
    public class NetworkPrinter : IZebraPrinter
    {
        public PrinterSettings Settings { get; set; }

        public NetworkPrinter(PrinterSettings settings)
        {
            Settings = settings;
        }

        #region IZebraPrinter Members

        public bool? Print(byte[] data)
        {
            using (var client = new TcpClient(Settings.PrinterName, Settings.PrinterPort))
            {
                using (var stream = client.GetStream())
                {
                    stream.Write(data, 0, data.Length);
                    stream.Close();
                }

                client.Close();
            }
            return null;
        }

        #endregion
    }
}

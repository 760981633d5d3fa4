/*
 * Sends raw bytes to a printer named in Settings through UsbPrinterConnector. Print returns true
 * only when the connection starts and the byte count Send reports equals the data length, and
 * false otherwise.
 */
using System.Drawing.Printing;

namespace SharpZebra.Printing
{
    public class USBPrinter : IZebraPrinter
    {
        public PrinterSettings Settings { get; set; }

        public USBPrinter(PrinterSettings settings) { 
            Settings = settings;
        }

        #region IZebraPrinter Members

        public bool? Print(byte[] data)
        {
            //  printer connection object
            var connection = new UsbPrinterConnector(Settings.PrinterName);

            //  begin the connection
            if (connection.BeginSend())
            {
                //  send the data to the printer
                return connection.Send(data, 0, data.Length) == data.Length;
            }

            return false;
        }

        #endregion
    }
}

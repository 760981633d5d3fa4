namespace SharpZebra.Printing
{
    /// <summary>
    /// The printer a print job goes to: the printer name (or host) and, for a network printer, its
    /// TCP port.
    /// </summary>
    public class PrinterSettings
    {
        public string PrinterName { get; set; }
        public int PrinterPort { get; set; }
    }
}

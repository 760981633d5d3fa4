/*
 * A printer that takes one whole job as raw bytes.
 */
namespace SharpZebra.Printing
{
    public interface IZebraPrinter
    {
        bool? Print(byte[] data);
    }
}

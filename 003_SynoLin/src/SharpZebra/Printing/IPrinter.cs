/*
 * Printer link contract: toggle the connection, send bytes, read replies.
 */
namespace SharpZebra.Printing
{
	/// <summary>
	/// プリンターと通信するためのインターフェース
	/// </summary>
	public interface IPrinter
	{
		void SetConnected(bool value);
		int Send(byte[] buffer);
		int Read(out byte[] buffer);
	}
}

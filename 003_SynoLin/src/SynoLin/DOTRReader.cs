/*
 * Every override and the constructor are empty, so starting, stopping or sending on this reader
 * does nothing here.
 */
namespace SynoLin
{
    public class DOTRReader : HandyClass
    {
        public override void Start(int port)
        {
        }

        public override void SendData(string data)
        {
        }

        public override void SendIndex(int index)
        {
        }

        public override void Stop()
        {
        }

        public DOTRReader() : base()
        {
        }
    }
}

// Stand-in for the ATM2000LibNet reader module SDK (ModuleApi and its types): the members ATM2000
// calls. The module opens while SYNOLIN_TAGS_ATM2000 names an existing file; each inventory round
// calls back once per line of that file (see stubs/TagFile/TagFile.cs) with PC + EPC bytes.
using System;
using System.Collections.Generic;
using ATM2000LibNet.Types;
using StubTags;

namespace ATM2000LibNet.Types
{
    public class Result
    {
        public enum Type { Result_OK, Result_Error }

        public Result(Type errorType) { ErrorType = errorType; }
        public Type ErrorType { get; private set; }
    }

    public class AntennaState
    {
        public bool Enable { get; set; }
        public int RfPower { get; set; }
        public int DwellTime { get; set; }
    }

    public class ExtInformation
    {
    }
}

namespace ATM2000LibNet
{
    public delegate void InventoryCallback(List<byte> bytes, ExtInformation info);

    public class ModuleApi
    {
        const string SDK = "ATM2000";
        readonly AntennaState[] _antennas = new AntennaState[2];

        public bool IsOpened { get; private set; }

        public Result Open(int port, int baud)
        {
            IsOpened = TagFile.Present(SDK);
            return new Result(IsOpened ? Result.Type.Result_OK : Result.Type.Result_Error);
        }

        public Result SetAntennaState(int antenna, AntennaState state)
        {
            _antennas[antenna] = state;
            return new Result(Result.Type.Result_OK);
        }

        public Result Inventory(bool single, InventoryCallback callback)
        {
            if (!IsOpened || !TagFile.Present(SDK))
            {
                IsOpened = false;
                return new Result(Result.Type.Result_Error);
            }
            foreach (string epc in TagFile.Read(SDK))
            {
                byte[] epcBytes = TagFile.HexBytes(epc);
                // PC word: the EPC length in 16-bit words in its top five bits.
                List<byte> bytes = new List<byte> { (byte)((epcBytes.Length / 2) << 3), 0 };
                bytes.AddRange(epcBytes);
                callback(bytes, new ExtInformation());
            }
            return new Result(Result.Type.Result_OK);
        }

        public Result StopOperation()
        {
            return new Result(Result.Type.Result_OK);
        }

        public Result Close()
        {
            IsOpened = false;
            return new Result(Result.Type.Result_OK);
        }
    }
}

// Stand-in for the FeliCa reader library class Felica.Felica (a PaSoRi-style reader): the members
// FeliCaReader calls. The reader is attached while SYNOLIN_TAGS_FELICA names an existing file; the
// card on it is the file's first line, taken as its IDm in hex (see stubs/TagFile/TagFile.cs).
using System;
using System.Collections.Generic;
using StubTags;

namespace Felica
{
    public class Felica : IDisposable
    {
        const string SDK = "FELICA";
        byte[] _idm;

        public Felica()
        {
            if (!TagFile.Present(SDK))
            {
                throw new InvalidOperationException("FeliCa reader not found");
            }
        }

        public bool Polling()
        {
            if (!TagFile.Present(SDK))
            {
                throw new InvalidOperationException("FeliCa reader not connected");
            }
            List<string> cards = TagFile.Read(SDK);
            _idm = cards.Count > 0 ? TagFile.HexBytes(cards[0]) : null;
            return _idm != null;
        }

        public byte[] IDm()
        {
            if (_idm == null)
            {
                throw new InvalidOperationException("no card polled");
            }
            return _idm;
        }

        public void Dispose()
        {
            _idm = null;
        }
    }
}

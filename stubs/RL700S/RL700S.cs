// Stand-in for the RL700S card reader SDK (class RL700S.RL700S): the members RL700SReader calls.
// The reader is attached while SYNOLIN_TAGS_RL700S names an existing file; the card on it is the
// file's first line, taken as its UID (see stubs/TagFile/TagFile.cs), and an empty file means no card.
using System;
using System.Collections.Generic;
using StubTags;

namespace RL700S
{
    public class RL700S : IDisposable
    {
        const string SDK = "RL700S";
        bool _open;

        public RL700S()
        {
            if (!TagFile.Present(SDK))
            {
                throw new InvalidOperationException("RL700S reader not found");
            }
            _open = true;
        }

        public string GetUID()
        {
            if (!_open || !TagFile.Present(SDK))
            {
                throw new InvalidOperationException("RL700S reader not connected");
            }
            List<string> cards = TagFile.Read(SDK);
            return cards.Count > 0 ? cards[0] : "";
        }

        public void Dispose()
        {
            _open = false;
        }
    }
}

// Stand-in helper shared by the reader SDK stand-ins in stubs/ (each stand-in project links this file).
// It stands in for the radio field of a reader: the tags a stand-in reports are the lines of a text
// file that the person running the program names in an environment variable, one variable per SDK
// (SYNOLIN_TAGS_<SDK>, e.g. SYNOLIN_TAGS_OCTANE=/tmp/tags.txt). While the variable names an existing
// file, the SDK's device counts as attached; each non-empty line is one tag in the field (hex EPC, UID
// or IDm), read again on every inventory round, so editing the file adds or removes tags.
using System;
using System.Collections.Generic;
using System.IO;

namespace StubTags
{
    internal static class TagFile
    {
        static string PathOf(string sdk)
        {
            return Environment.GetEnvironmentVariable("SYNOLIN_TAGS_" + sdk);
        }

        public static bool Present(string sdk)
        {
            string path = PathOf(sdk);
            return !string.IsNullOrEmpty(path) && File.Exists(path);
        }

        public static List<string> Read(string sdk)
        {
            List<string> tags = new List<string>();
            if (!Present(sdk))
            {
                return tags;
            }
            try
            {
                // Shared for writing, so that whoever places the tags can rewrite the file while it is read.
                string text;
                using (StreamReader reader = new StreamReader(new FileStream(PathOf(sdk), FileMode.Open, FileAccess.Read, FileShare.ReadWrite | FileShare.Delete)))
                {
                    text = reader.ReadToEnd();
                }
                foreach (string line in text.Split('\n'))
                {
                    if (line.Trim().Length > 0)
                    {
                        tags.Add(line.Trim());
                    }
                }
            }
            catch (IOException)
            {
            }
            return tags;
        }

        public static byte[] HexBytes(string hex)
        {
            byte[] bytes = new byte[hex.Length / 2];
            for (int i = 0; i < bytes.Length; i++)
            {
                bytes[i] = Convert.ToByte(hex.Substring(i * 2, 2), 16);
            }
            return bytes;
        }
    }
}

/*
 * Static helpers drive a label printer's UHF tag encoder over a SharpZebra IPrinter connection:
 * they query printer status, read a tag's EPC and write a tag's EPC. The two tag methods send "UHF
 * QUERY H,0,0" and, when the reply is too short or does not match, send FORMFEED and try again, up
 * to three attempts. Their result is also kept in the shared static EPC field.
 */
using SharpZebra.Printing;
using System;
using System.Text;

namespace SynoLin.Printing
{
    public class D81RPrinter
    {
        /// <summary>
        /// Static, so one value is shared by every caller. ReadEPC and WriteEPC set it after a
        /// success and reset it to "" after a failure.
        /// </summary>
        public static string EPC = "";

        /// <summary>
        /// Check printer status
        /// </summary>
        /// <param name="con"></param>
        /// <returns></returns>
        public static string CheckStatus(IPrinter con)
        {
            string str = "";

            // Sends the three-byte status query and reads the reply, of which only the first byte
            // is examined.
            con.Send(new byte[] { 0x1B, 0x21, 0x3F });
            byte[] data = null;
            con.Read(out data);

            // The listed cases combine flag bits: 01 head open, 02 jam, 04 paper out, 08 ribbon
            // out. For example, 0B = 08 + 02 + 01 gives ribbon, jam and head. Unlisted bytes such
            // as 00 or 06 leave str empty.
            switch (data[0].ToString("X02"))
            {
                case "01":
                    str = "Head Opened";
                    break;
                case "02":
                    str = "Paper Jam";
                    break;
                case "03":
                    str = "Paper Jam and head opened";
                    break;
                case "04":
                    str = "Out of Paper";
                    break;
                case "05":
                    str = "Out of Paper and head opened";
                    break;
                case "08":
                    str = "Out of ribbon";
                    break;
                case "09":
                    str = "Out of ribbon and head opened";
                    break;
                case "0A":
                    str = "Out of ribbon and paper jam";
                    break;
                case "0B":
                    str = "Out of ribbon, paper jam and head opened";
                    break;
                case "0C":
                    str = "Out of ribbon and out of paper";
                    break;
                case "0D":
                    str = "Out of ribbon, out of paper and head opened";
                    break;
                case "10":
                    str = "Pause";
                    break;
                case "20":
                    str = "Printing";
                    break;
                case "80":
                    str = "Other error";
                    break;
            }

            return str;
        }

        /// <summary>
        /// Read EPC of tag
        /// </summary>
        /// <param name="con"></param>
        /// <returns></returns>
        public static string ReadEPC(IPrinter con)
        {
            int tearCount = 0;
            int readingResult = 0;
            byte[] rcvdata = new byte[1024];
            // A reply of one byte or less counts as a failed read, so the label is fed and the query is sent
            // again, giving up after three feeds. A longer reply ends the loop at once.
            while ((tearCount < 3) && (readingResult <= 1))
            {
                con.Send(Encoding.ASCII.GetBytes("UHF QUERY H,0,0\r\n"));
                // Read replaces rcvdata with the reply and returns its byte count, and that count
                // decides whether to retry.
                readingResult = con.Read(out rcvdata);
                if (readingResult <= 1)
                {
                    //Dial tear
                    con.Send(Encoding.ASCII.GetBytes("FORMFEED\r\n"));
                    tearCount++;
                }
            }

            // The loop ends either on a reply longer than one byte or after three failed attempts,
            // so checking again here tells the two apart.
            if (readingResult <= 1)
            {
                EPC = "";
                return "ERROR";
            }
            else
            {
                // The bytes that Read returned become the EPC.
                EPC = Encoding.ASCII.GetString(rcvdata, 0, readingResult);
                return EPC;
            }
        }

        /// <summary>
        /// Write EPC to tag
        /// </summary>
        /// <param name="con"></param>
        /// <param name="ascii"></param>
        /// <param name="data"></param>
        /// <returns></returns>
        public static bool WriteEPC(IPrinter con, bool ascii, string data)
        {
            int tearCount = 0;
            byte[] rcvdata = new byte[1024];
            string value = data;

            if (ascii)
            {
                value = BitConverter.ToString(Encoding.ASCII.GetBytes(data)).Replace("-", "");
            }

            // Hex length / 2 gives bytes, / 2 again gives 16-bit words, and << 3 multiplies by 8.
            // ASCII "ABCD" becomes "41424344": 8 → 4 → 2 → 16 = 0x10, so value becomes "1000" +
            // "41424344". An odd byte count loses its half word.
            int datalen = ((value.Length / 2) / 2) << 3;
            value = datalen.ToString("X02") + "00" + value;

            while (tearCount < 3)
            {
                // The length field is the byte count including the two-byte prefix, so
                // "100041424344" sends 6.
                con.Send(Encoding.ASCII.GetBytes("UHF WRITE H,1," + (value.Length / 2).ToString() + ",E," + value + "\r\n"));
                con.Send(Encoding.ASCII.GetBytes("UHF QUERY H,0,0\r\n"));
                int count = con.Read(out rcvdata);

                // Substring(4) drops the four hex digits of the prefix, so the reply must equal
                // the data hex exactly, e.g. "41424344". The comparison is case-sensitive, and
                // BitConverter produces uppercase.
                if (Encoding.ASCII.GetString(rcvdata, 0, count).Equals(value.Substring(4)))
                {
                    EPC = value.Substring(4);
                    return true;
                }
                else
                {                    
                    con.Send(Encoding.ASCII.GetBytes("FORMFEED\r\n"));
                    tearCount++;
                }
            }

            // All three write-and-verify attempts failed.
            EPC = "";
            return false;
        }
    }
}

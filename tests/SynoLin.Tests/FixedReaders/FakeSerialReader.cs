using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading;

namespace SynoLin.Tests.FixedReaders
{
	/// <summary>
	/// A fake fixed reader on a <see cref="Pty"/>: cuts what the class sends into messages with
	/// <c>frameLength</c> (the length of the message at the start of the bytes, 0 while it is not
	/// whole), keeps them in order and writes back <see cref="Answer"/>'s reply when it is not null.
	/// </summary>
	sealed class FakeSerialReader : IDisposable
	{
		public readonly Pty Pty;
		public Func<byte[], byte[]> Answer = message => null;
		readonly Func<List<byte>, int> _frameLength;
		readonly List<byte[]> _messages = new List<byte[]>();

		public FakeSerialReader(int n, Func<List<byte>, int> frameLength)
		{
			Pty = new Pty(n);
			_frameLength = frameLength;
			new Thread(Run) { IsBackground = true }.Start();
		}

		/// <summary>Messages that end with the byte <paramref name="end"/> (e.g. CR or LF).</summary>
		public static Func<List<byte>, int> Lines(byte end)
		{
			return bytes => bytes.IndexOf(end) + 1;
		}

		/// <summary>Answers each text line (line end cut off) with <paramref name="answer"/>'s text.</summary>
		public void AnswerLines(Func<string, string> answer)
		{
			Answer = m => { string reply = answer(Text(m).TrimEnd('\r', '\n')); return reply == null ? null : Encoding.ASCII.GetBytes(reply); };
		}

		/// <summary>The frame of TAKAYA and TR3, both ways: 02 00 cmd len data 03 sum 0D (sum of the bytes before it).</summary>
		public static byte[] Frame(byte cmd, params byte[] data)
		{
			byte[] f = new byte[] { 2, 0, cmd, (byte)data.Length }.Concat(data).Concat(new byte[] { 3, 0, 0x0D }).ToArray();
			f[f.Length - 2] = (byte)f.Take(f.Length - 2).Sum(b => b);
			return f;
		}

		public static string Hex(byte[] b)
		{
			return BitConverter.ToString(b).Replace('-', ' ');
		}

		/// <summary>Writes to the class; the replies and a test's own writes take turns.</summary>
		public void Send(params byte[] data)
		{
			lock (Pty)
				Pty.Send(data);
		}

		public void Say(string text)
		{
			Send(Encoding.ASCII.GetBytes(text));
		}

		public byte[][] Messages()
		{
			lock (_messages)
				return _messages.ToArray();
		}

		/// <summary>The messages as text lines, line ends cut off.</summary>
		public string[] Lines()
		{
			return Messages().Select(m => Text(m).TrimEnd('\r', '\n')).ToArray();
		}

		/// <summary>The messages as hex, e.g. "0C 00 00 00 00".</summary>
		public string[] Hex()
		{
			return Messages().Select(Hex).ToArray();
		}

		static string Text(byte[] m)
		{
			return Encoding.ASCII.GetString(m);
		}

		void Run()
		{
			var pending = new List<byte>();
			var buffer = new byte[512];
			try
			{
				int count;
				while ((count = Pty.Device.Read(buffer, 0, buffer.Length)) > 0)
				{
					pending.AddRange(buffer.Take(count));
					int length;
					while (pending.Count > 0 && (length = _frameLength(pending)) > 0 && length <= pending.Count)
					{
						byte[] message = pending.GetRange(0, length).ToArray();
						pending.RemoveRange(0, length);
						lock (_messages)
							_messages.Add(message);
						byte[] reply = Answer(message);
						if (reply != null)
						{
							Thread.Sleep(20); // a reader's time to answer
							Send(reply);
						}
					}
				}
			}
			catch (IOException) { }
			catch (ObjectDisposedException) { }
		}

		public void Dispose()
		{
			Pty.Dispose();
		}
	}
}

using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using System.Threading;

namespace SynoLin.Tests.Dotr
{
	/// <summary>
	/// A fake DOTR handheld on a <see cref="Pty"/>: reads CRLF command lines, records them in
	/// <see cref="Lines"/> and answers as the reader does (the prompt "$>" to empty lines until
	/// "Online", to "s", "Time,0", "Online" and "Default"; "ok,30" to "Maxp", "ok,-4" to "G,Txp",
	/// "ok" to "Bye"). <see cref="Answer"/> answers other commands; null sends nothing.
	/// </summary>
	sealed class FakeDotr : IDisposable
	{
		public readonly Pty Pty;
		public readonly List<string> Lines = new List<string>();
		public Func<string, string> Answer = cmd => null;
		bool _online;

		public FakeDotr(int n)
		{
			Pty = new Pty(n);
			new Thread(Run) { IsBackground = true }.Start();
		}

		public void Say(string text)
		{
			Pty.Send(Encoding.ASCII.GetBytes(text));
		}

		/// <summary>The command lines received so far, without the link probes.</summary>
		public string[] Commands()
		{
			lock (Lines)
				return Lines.FindAll(l => l != "").ToArray();
		}

		void Run()
		{
			var line = new StringBuilder();
			var buffer = new byte[256];
			try
			{
				int count;
				while ((count = Pty.Device.Read(buffer, 0, buffer.Length)) > 0)
					for (int i = 0; i < count; i++)
						if (buffer[i] == '\n')
						{
							Handle(line.ToString().TrimEnd('\r'));
							line.Clear();
						}
						else
							line.Append((char)buffer[i]);
			}
			catch (IOException) { }
			catch (ObjectDisposedException) { }
		}

		void Handle(string cmd)
		{
			lock (Lines)
				Lines.Add(cmd);
			string reply = Answer(cmd);
			if (reply == null)
				switch (cmd)
				{
					case "": reply = _online ? null : "$>"; break;
					case "s": case "Time,0": case "Default": reply = "$>"; break;
					case "Online,6000": _online = true; reply = "$>"; break;
					case "Maxp": reply = "ok,30\r\n"; break;
					case "G,Txp": reply = "ok,-4\r\n"; break;
					case "Bye": reply = "ok\r\n"; break;
				}
			if (reply != null)
				Say(reply);
		}

		public void Dispose()
		{
			Pty.Dispose();
		}
	}
}

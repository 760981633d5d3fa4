using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;

namespace SynoLin.Tests
{
	/// <summary>
	/// Answers the message boxes that the program shows while it lives, as a person would click:
	/// each box gets the next of the given answers (OK once they are used up), on whatever thread
	/// showed it. Mono's MessageBox.Show opens a form of its own (MessageBox.MessageBoxForm); a
	/// watcher thread finds it among Application.OpenForms, notes "caption: text" in
	/// <see cref="Shown"/>, and ends it with the answer. The program's code stays as it is.
	/// Usage: using (var boxes = new MessageBoxes(DialogResult.Cancel)) { press a button; }
	/// then boxes.Shown holds every box in order.
	/// </summary>
	public sealed class MessageBoxes : IDisposable
	{
		static readonly Type BoxType = typeof(MessageBox).GetNestedType("MessageBoxForm", BindingFlags.NonPublic);
		static readonly FieldInfo BoxText = BoxType.GetField("msgbox_text", BindingFlags.NonPublic | BindingFlags.Instance);
		readonly Queue<DialogResult> _answers;
		readonly List<string> _shown = new List<string>();
		readonly Thread _watcher;
		volatile bool _stop;

		public MessageBoxes(params DialogResult[] answers)
		{
			_answers = new Queue<DialogResult>(answers);
			_watcher = new Thread(Watch) { IsBackground = true, Name = "MessageBoxes" };
			_watcher.Start();
		}

		/// <summary>Every box answered so far, as "caption: text".</summary>
		public string[] Shown
		{
			get { lock (_shown) return _shown.ToArray(); }
		}

		void Watch()
		{
			var answered = new HashSet<Form>();
			while (!_stop)
			{
				Thread.Sleep(50);
				Form[] forms;
				try { forms = Application.OpenForms.Cast<Form>().ToArray(); }
				catch (InvalidOperationException) { continue; }
				foreach (Form box in forms.Where(f => f.GetType() == BoxType && f.Visible && answered.Add(f)))
				{
					lock (_shown) _shown.Add(box.Text + ": " + BoxText.GetValue(box));
					DialogResult answer = _answers.Count > 0 ? _answers.Dequeue() : DialogResult.OK;
					box.BeginInvoke((Action)(() => box.DialogResult = answer));
				}
			}
		}

		public void Dispose()
		{
			_stop = true;
			_watcher.Join();
		}
	}
}

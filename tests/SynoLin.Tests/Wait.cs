using System;
using System.Threading;

namespace SynoLin.Tests
{
	static class Wait
	{
		/// <summary>Polls until the condition holds or the time is up; returns the condition.</summary>
		public static bool Until(Func<bool> condition, int milliseconds = 5000)
		{
			for (int waited = 0; !condition() && waited < milliseconds; waited += 20)
				Thread.Sleep(20);
			return condition();
		}
	}
}

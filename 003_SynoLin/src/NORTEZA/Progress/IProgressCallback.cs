namespace NORTEZA.Progress
{
    using System;

    /// <summary>
    /// Progress sink: set a range, advance with StepTo or Increment, show text, finish with End,
    /// and poll IsAborting.
    /// </summary>
    public interface IProgressCallback
    {
        void Begin(int minimum, int maximum);
        void Begin();
        void End();
        void Increment(int val);
        void SetRange(int minimum, int maximum);
        void SetText(string text);
        void StepTo(int val);

        bool IsAborting { get; }
    }
}

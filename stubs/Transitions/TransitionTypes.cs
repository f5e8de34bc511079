// Stand-in for the Transitions animation library: the transition shapes ELLARIO.Utility.WinForms
// names. Each maps the elapsed fraction x of its time (0..1) to a progress, ending at 1.
using System;

namespace Transitions
{
    public abstract class TransitionTypeBase : ITransitionType
    {
        private readonly int _time;

        protected TransitionTypeBase(int iTransitionTime)
        {
            if (iTransitionTime <= 0) throw new ArgumentException("Transition time must be greater than zero.");
            _time = iTransitionTime;
        }

        public double GetProgress(int elapsedMs, out bool completed)
        {
            double x = Math.Min(1.0, (double)elapsedMs / _time);
            completed = x >= 1.0;
            return Shape(x);
        }

        protected abstract double Shape(double x);
    }

    public class TransitionType_Linear : TransitionTypeBase
    {
        public TransitionType_Linear(int iTransitionTime) : base(iTransitionTime) { }
        protected override double Shape(double x) { return x; }
    }

    public class TransitionType_Acceleration : TransitionTypeBase
    {
        public TransitionType_Acceleration(int iTransitionTime) : base(iTransitionTime) { }
        protected override double Shape(double x) { return x * x; }
    }

    public class TransitionType_Deceleration : TransitionTypeBase
    {
        public TransitionType_Deceleration(int iTransitionTime) : base(iTransitionTime) { }
        protected override double Shape(double x) { return 1 - (1 - x) * (1 - x); }
    }

    public class TransitionType_EaseInEaseOut : TransitionTypeBase
    {
        public TransitionType_EaseInEaseOut(int iTransitionTime) : base(iTransitionTime) { }
        protected override double Shape(double x) { return x < 0.5 ? 2 * x * x : 1 - 2 * (1 - x) * (1 - x); }
    }

    /// <summary>Fast at first, then settling on the destination without overshooting.</summary>
    public class TransitionType_CriticalDamping : TransitionTypeBase
    {
        public TransitionType_CriticalDamping(int iTransitionTime) : base(iTransitionTime) { }
        protected override double Shape(double x) { return (1 - Math.Exp(-5 * x)) / (1 - Math.Exp(-5)); }
    }

    /// <summary>Falls onto the destination and bounces back twice before resting there.</summary>
    public class TransitionType_Bounce : TransitionTypeBase
    {
        public TransitionType_Bounce(int iTransitionTime) : base(iTransitionTime) { }
        protected override double Shape(double x)
        {
            if (x < 0.5) return 4 * x * x;
            if (x < 0.8) { double d = (x - 0.65) / 0.15; return 0.85 + 0.15 * d * d; }
            double e = (x - 0.9) / 0.1;
            return 0.95 + 0.05 * e * e;
        }
    }

    /// <summary>Thrown past the destination, then caught and brought back to it.</summary>
    public class TransitionType_ThrowAndCatch : TransitionTypeBase
    {
        public TransitionType_ThrowAndCatch(int iTransitionTime) : base(iTransitionTime) { }
        protected override double Shape(double x)
        {
            const double s = 1.70158;
            double y = x - 1;
            return y * y * ((s + 1) * y + s) + 1;
        }
    }

    /// <summary>Switches between the start value and the destination the given number of
    /// times, then stays at the destination.</summary>
    public class TransitionType_Flash : TransitionTypeBase
    {
        private readonly int _flashes;

        public TransitionType_Flash(int iNumberOfFlashes, int iFlashTime) : base(Math.Max(1, iNumberOfFlashes) * iFlashTime)
        {
            _flashes = Math.Max(1, iNumberOfFlashes);
        }

        protected override double Shape(double x)
        {
            if (x >= 1) return 1;
            return (int)(x * _flashes * 2) % 2 == 0 ? 1 : 0;
        }
    }
}

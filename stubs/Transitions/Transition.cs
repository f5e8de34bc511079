// Stand-in for the Transitions animation library: only the members ELLARIO.Utility.WinForms
// calls. A Transition moves one or more numeric properties of an object from their current
// value to a destination over time, on the UI thread (a WinForms timer), following the
// progress curve of its ITransitionType.
using System;
using System.Collections.Generic;
using System.Reflection;
using System.Windows.Forms;

namespace Transitions
{
    /// <summary>The shape of a transition: how far along it is after some elapsed time.</summary>
    public interface ITransitionType
    {
        /// <summary>Returns the progress (0 = start value, 1 = destination) after elapsedMs; sets
        /// completed once the transition has reached its end.</summary>
        double GetProgress(int elapsedMs, out bool completed);
    }

    public class Transition
    {
        private class Target
        {
            public object Owner;
            public PropertyInfo Property;
            public double Start;
            public double End;
        }

        private const int Interval = 15;
        private readonly ITransitionType _type;
        private readonly List<Target> _targets = new List<Target>();
        private Timer _timer;
        private DateTime _started;

        public event EventHandler<EventArgs> TransitionCompletedEvent;

        public Transition(ITransitionType transitionMethod)
        {
            _type = transitionMethod;
        }

        /// <summary>Adds a property of target to animate towards destinationValue.</summary>
        public void add(object target, string strPropertyName, object destinationValue)
        {
            PropertyInfo property = target.GetType().GetProperty(strPropertyName);
            if (property == null)
                throw new ArgumentException("Object does not have a property named " + strPropertyName);
            _targets.Add(new Target { Owner = target, Property = property, End = Convert.ToDouble(destinationValue) });
        }

        /// <summary>Starts the animation from the properties' current values.</summary>
        public void run()
        {
            foreach (Target t in _targets)
                t.Start = Convert.ToDouble(t.Property.GetValue(t.Owner, null));
            _started = DateTime.Now;
            _timer = new Timer { Interval = Interval };
            _timer.Tick += OnTick;
            _timer.Start();
        }

        /// <summary>Stops the animation where it is; the completed event is not raised.</summary>
        public void stop()
        {
            if (_timer == null) return;
            _timer.Stop();
            _timer.Dispose();
            _timer = null;
        }

        private void OnTick(object sender, EventArgs e)
        {
            bool completed;
            double progress = _type.GetProgress((int)(DateTime.Now - _started).TotalMilliseconds, out completed);
            if (completed) progress = 1.0;
            foreach (Target t in _targets)
            {
                double value = t.Start + (t.End - t.Start) * progress;
                t.Property.SetValue(t.Owner, Convert.ChangeType(value, t.Property.PropertyType), null);
            }
            if (!completed) return;
            stop();
            TransitionCompletedEvent?.Invoke(this, EventArgs.Empty);
        }
    }
}

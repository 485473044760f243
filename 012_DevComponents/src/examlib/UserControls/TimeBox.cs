using System;
using System.Windows.Forms;

namespace examlib.UserControls
{
    /// <summary>
    /// A time entry in hh:mm:ss whose Value is the number of seconds. Typed text is taken when
    /// the box loses focus; text that does not read as a time puts the last value back. Values are kept between 0 and Maximum, and ValueChanged is raised whenever
    /// Value changes, whether typed or set.
    /// </summary>
    public class TimeBox : TextBox
    {
        private long _value = 0;
        private long _maximum = long.MaxValue;

        public event EventHandler ValueChanged;

        public TimeBox()
        {
            base.Text = Format(0);
        }

        public long Maximum
        {
            get { return _maximum; }
            set
            {
                _maximum = value;
                if (_value > _maximum)
                    Value = _maximum;
            }
        }

        public long Value
        {
            get { return _value; }
            set
            {
                long v = Math.Max(0, Math.Min(value, _maximum));
                base.Text = Format(v);
                if (v != _value)
                {
                    _value = v;
                    if (ValueChanged != null)
                        ValueChanged(this, EventArgs.Empty);
                }
            }
        }

        private static string Format(long seconds)
        {
            return string.Format("{0:00}:{1:00}:{2:00}", seconds / 3600, (seconds / 60) % 60, seconds % 60);
        }

        /// <summary>
        /// Reads "h:m:s", "m:s" or plain seconds.
        /// </summary>
        private static bool TryParse(string text, out long seconds)
        {
            seconds = 0;
            if (string.IsNullOrEmpty(text))
                return false;
            foreach (string part in text.Trim().Split(':'))
            {
                long n;
                if (!long.TryParse(part, out n) || n < 0)
                    return false;
                seconds = seconds * 60 + n;
            }
            return true;
        }

        private void Commit()
        {
            long seconds;
            if (TryParse(this.Text, out seconds))
                Value = seconds;
            else
                base.Text = Format(_value);
        }

        protected override void OnLeave(EventArgs e)
        {
            Commit();
            base.OnLeave(e);
        }
    }
}

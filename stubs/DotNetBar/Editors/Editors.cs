// Stand-in for DevComponents.Editors: ComboItem (an entry of a ComboBoxEx, shown by its Text),
// IntegerInput (a whole-number box between MinValue and MaxValue that raises ValueChanged) and
// DateTimeAdv.DateTimeInput (a date picker that holds its Value and raises ValueChanged) with
// the MonthCalendarItem settings of its drop-down calendar.
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using DevComponents.DotNetBar;

namespace DevComponents.Editors
{
    public class ComboItem : Component
    {
        public ComboItem() { }
        public string Text { get; set; } = "";
        public object Tag { get; set; }
        public override string ToString() => Text ?? "";
    }

    public class IntegerInput : Control, ISupportInitialize
    {
        private readonly NumericUpDown _box = new NumericUpDown { Dock = DockStyle.Fill, Minimum = int.MinValue, Maximum = int.MaxValue, DecimalPlaces = 0 };
        private int _value, _min = int.MinValue, _max = int.MaxValue;
        private bool _syncing;

        public IntegerInput()
        {
            Controls.Add(_box);
            _box.ValueChanged += (s, e) => { if (!_syncing) Value = (int)_box.Value; };
        }

        public ElementStyle BackgroundStyle { get; } = new ElementStyle();
        public bool ShowUpDown { get; set; }
        public event EventHandler ValueChanged;

        public int MinValue
        {
            get => _min;
            set { _min = value; if (_max < _min) _max = _min; Sync(); if (_value < _min) Value = _min; }
        }
        public int MaxValue
        {
            get => _max;
            set { _max = value; if (_min > _max) _min = _max; Sync(); if (_value > _max) Value = _max; }
        }

        /// <summary>The value, kept between MinValue and MaxValue; a change raises ValueChanged.</summary>
        public int Value
        {
            get => _value;
            set
            {
                int v = Math.Max(_min, Math.Min(_max, value));
                if (v == _value) { Sync(); return; }
                _value = v;
                Sync();
                OnValueChanged(EventArgs.Empty);
            }
        }

        public override string Text { get => _value.ToString(); set { if (int.TryParse(value, out int v)) Value = v; } }

        protected virtual void OnValueChanged(EventArgs e) => ValueChanged?.Invoke(this, e);

        private void Sync()
        {
            _syncing = true;
            try { _box.Minimum = _min; _box.Maximum = _max; _box.Value = _value; }
            finally { _syncing = false; }
        }

        public void BeginInit() { }
        public void EndInit() => Sync();
    }
}

namespace DevComponents.Editors.DateTimeAdv
{
    /// <summary>Settings of the calendar that drops down from a DateTimeInput.</summary>
    public class MonthCalendarItem : BaseItem
    {
        public DateTime[] AnnuallyMarkedDates { get; set; } = new DateTime[0];
        public DateTime[] MarkedDates { get; set; } = new DateTime[0];
        public DateTime[] MonthlyMarkedDates { get; set; } = new DateTime[0];
        public DayOfWeek[] WeeklyMarkedDays { get; set; } = new DayOfWeek[0];
        public ElementStyle BackgroundStyle { get; } = new ElementStyle();
        public ElementStyle CommandsBackgroundStyle { get; } = new ElementStyle();
        public ElementStyle NavigationBackgroundStyle { get; } = new ElementStyle();
        public Size CalendarDimensions { get; set; } = new Size(1, 1);
        public bool ClearButtonVisible { get; set; }
        public bool TodayButtonVisible { get; set; }
        public DateTime DisplayMonth { get; set; } = DateTime.Today;
        public DayOfWeek FirstDayOfWeek { get; set; }
    }

    public class DateTimeInput : DateTimePicker, ISupportInitialize
    {
        public ElementStyle BackgroundStyle { get; } = new ElementStyle();
        public InputButtonSettings ButtonDropDown { get; } = new InputButtonSettings();
        public bool IsPopupCalendarOpen { get; set; }
        public MonthCalendarItem MonthCalendar { get; } = new MonthCalendarItem();
        public eDotNetBarStyle Style { get; set; }
        public void BeginInit() { }
        public void EndInit() { }
    }
}

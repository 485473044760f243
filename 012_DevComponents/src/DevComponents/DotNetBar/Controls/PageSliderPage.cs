/*
 * A page inside a PageSlider: a Panel with a PageNumber that sets its place in the page order, and
 * a left-button press that asks the PageSlider to navigate. Changing PageNumber calls a virtual
 * hook with the old and new values, so derived pages can react to the new order.
 */
using System;
using System.Windows.Forms;
using DevComponents.DotNetBar.Controls;
using System.Runtime.InteropServices;
using DevComponents.DotNetBar.Rendering;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Drawing.Drawing2D;
using DevComponents.DotNetBar.Metro.ColorTables;

namespace DevComponents.DotNetBar.Controls
{
    /// <summary>
    /// Defines a page of the PageSlider control.
    /// </summary>
    [Designer("DevComponents.DotNetBar.Design.PageSliderPageDesigner, DevComponents.DotNetBar.Design, Version=12.1.0.8, Culture=neutral,  PublicKeyToken=90f470f34c89ccaf"), ToolboxItem(false), ComVisible(true)]
    public class PageSliderPage : Panel
    {
        /// <summary>
        /// Gets or sets page number. Page number determines the order in which pages are displayed inside of the control.
        /// </summary>
        [DefaultValue(1), Category("Behavior"), Description("Indicates page number. Page number determines the order in which pages are displayed inside of the PageSlider control.")]
        public int PageNumber
        {
            get { return _PageNumber; }
            set
            {
                // Setting the current value again does nothing, so OnPageNumberChanged runs only
                // on a real change.
                if (value != _PageNumber)
                {
                    int oldValue = _PageNumber;
                    _PageNumber = value;
                    OnPageNumberChanged(oldValue, value);
                }
            }
        }

        /// <summary>
        /// Empty hook for derived classes; it runs after _PageNumber already holds newValue.
        /// </summary>
        protected virtual void OnPageNumberChanged(int oldValue, int newValue)
        {
        }

        /// <summary>
        /// Starts at 1 to match the DefaultValue attribute on PageNumber.
        /// </summary>
        private int _PageNumber = 1;

        protected override void OnMouseDown(MouseEventArgs e)
        {
            if (e.Button == MouseButtons.Left)
            {
                // If the page is hosted by anything other than a PageSlider, the press only
                // reaches the base handler; base.OnMouseDown runs for every button either way.
                PageSlider parent = this.Parent as PageSlider;
                if (parent != null)
                    parent.RequestNavigate();
            }
            base.OnMouseDown(e);
        }
    }
}

namespace DevComponents.DotNetBar
{
    using System.Drawing;
    using System.Runtime.InteropServices;
    using System.Windows.Forms;

    /// <summary>
    /// Represents the ButtonX accessible object.
    /// </summary>
    [ComVisible(true)]
    public class ButtonXAccessibleObject : Control.ControlAccessibleObject
    {
        #region Private Variables

        private ButtonX _Owner;

        #endregion

        #region Constructors

        /// <summary>
        /// Creates new instance of the ButtonXAccessibleObject class.
        /// </summary>
        /// <param name="owner">Reference to ButtonX this accessible object if created for.</param>
        public ButtonXAccessibleObject(ButtonX owner)
            : base(owner)
        {
            this._Owner = owner;
        }

        #endregion

        #region Properties

        /// <summary>
        /// Returns reference to the ButtonX instance that is owner of this accessible object.
        /// </summary>
        protected ButtonX Owner
        {
            get { return _Owner; }
        }

        #endregion

        #region Overrides

        /// <summary>
        /// Returns accessible object role.
        /// </summary>
        public override AccessibleRole Role
        {
            get
            {
                // A disposed or missing owner reports the role None instead of touching the
                // disposed control.
                if (_Owner != null && !_Owner.IsDisposed)
                    return _Owner.AccessibleRole;
                return AccessibleRole.None;
            }
        }

        /// <summary>
        /// Gets the parent container object
        /// </summary>
        public override AccessibleObject Parent
        {
            get
            {
                // Returns null when the button has no parent, so the tool treats it as a top-level
                // object.
                if (_Owner != null && !_Owner.IsDisposed && _Owner.Parent != null)
                    return _Owner.Parent.AccessibilityObject;
                return null;
            }
        }

        public override Rectangle Bounds
        {
            get
            {
                if (_Owner != null && !_Owner.IsDisposed && _Owner.Parent != null)
                {
                    // The owner's Bounds are relative to its parent, so they are converted through
                    // the parent to screen coordinates; a button with no parent reports an empty
                    // rectangle.
                    return _Owner.Parent.RectangleToScreen(_Owner.Bounds);
                }
                return Rectangle.Empty;
            }
        }

        /// <summary>
        /// Returns the number of children belonging to an accessible object.
        /// </summary>
        public override int GetChildCount()
        {
            if (_Owner != null && !_Owner.IsDisposed)
                return _Owner.InternalItem.AccessibleObject.GetChildCount();
            return 0;
        }

        /// <summary>
        /// Returns an accessible child object based on the specified index.
        /// </summary>
        /// <returns>Returns AccessibleObject</returns>
        public override AccessibleObject GetChild(int iIndex)
        {
            if (_Owner != null && !_Owner.IsDisposed)
                return _Owner.InternalItem.AccessibleObject.GetChild(iIndex);
            return null;
        }

        /// <summary>
        /// Returns the state of this accessible object.
        /// </summary>
        public override AccessibleStates State
        {
            get
            {
                // State reads from the owner's internal item with no null or disposed check,
                // unlike the members above, so it throws once the owner is gone.
                return _Owner.InternalItem.AccessibleObject.State;
            }
        }

        /// <summary>
        /// Sets or returns a string that is the value of an accessible object.
        /// </summary>
        public override string Value
        {
            get
            {
                // Value reads and writes the button's Text directly, so a tool setting the value
                // changes the visible caption.
                return _Owner.Text;
            }
            set
            {
                _Owner.Text = value;
            }
        }

        /// <summary>
        /// Performs the default action associated with this accessible object.
        /// </summary>
        public override void DoDefaultAction()
        {
            // Pressing goes through PerformClick, so the press runs the button's own click
            // handling; a disposed owner is not checked here.
            if (_Owner != null)
                _Owner.PerformClick();
        }

        /// <summary>
        /// Returns a string that describes the default action of the object. Not all objects have a default action.
        /// </summary>
        public override string DefaultAction
        {
            get
            {
                // An empty description falls through to "Click", the same as having no owner; a
                // null description is returned as is.
                if (_Owner != null && _Owner.AccessibleDefaultActionDescription != "")
                    return _Owner.AccessibleDefaultActionDescription;
                return "Click";
            }
        }

        #endregion
    }
}

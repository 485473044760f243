namespace DevComponents.DotNetBar {
    [System.Runtime.InteropServices.ComVisible(true)]
    public class SuperTabGetTabItemContentRectangleEventArgs : System.EventArgs {
        private SuperTabItem _tab;
        private System.Drawing.Rectangle _contentRectangle;

        public SuperTabGetTabItemContentRectangleEventArgs(SuperTabItem tab) {
            _tab = tab;
            // Seeds the rectangle from the tab's display when the args are created, so handlers
            // start from the default content area; a null tab throws here.
            _contentRectangle = tab.TabItemDisplay.GetContentRectangle();
        }

        public SuperTabItem Tab {
            get {
                return _tab;
            }
        }

        public System.Drawing.Rectangle ContentRectangle {
            get {
                return _contentRectangle;
            }
            // A handler can replace the computed rectangle, and the getter returns the replacement
            // from then on.
            set {
                _contentRectangle = value;
            }
        }
    }
}

/*
 * Shows one drag-and-drop item (an image, text or both) as a control whose position, size and font
 * are scaled by displayScale. The item's image is fetched from the store on a thread-pool thread
 * and posted back to the captured SynchronizationContext, and a version counter makes only the
 * latest load count. Painting draws background, image, text and border once into a cached bitmap,
 * and resetCacheImg drops that bitmap whenever the value or image changes. swapItemObj exchanges
 * contents between two items while leaving non-USER items unchanged, and mouse presses set and
 * clear Dragging around the re-raised Item* events.
 */
using System.ComponentModel;
using System.Drawing;
using System.Runtime.CompilerServices;
using System.Threading;
using System.Windows.Forms;
using examdata;
using examdata.client.examProperties.answers;
using MouseEventHandler = System.Windows.Forms.MouseEventHandler;

namespace examlib.UserControls.Draggable
{
    public class DraggableItemControl : UserControl
    {
        private const int MaxWidth = 192;
        private const int MaxHeight = 192;

        private IContainer components = null;

        /// <summary>
        /// Assigned from newID in the constructor, so each instance gets the next counter value.
        /// </summary>
        public int ID { get; set; }

        private static int _newID;

        /// <summary>
        /// Post-increment on a static counter shared by all instances: the first read returns 0,
        /// the next 1, and so on.
        /// </summary>
        public static int newID
        {
            get { return _newID++; }
        }

        /// <summary>
        /// Rendered border, image and text; null means OnPaint must rebuild it. Disposed by
        /// resetCacheImg.
        /// </summary>
        private Image _cacheImage;

        private bool _dragging;
        private bool _draggable;

        public bool Dragging
        {
            get { return _dragging; }
        }

        /// <summary>
        /// Setting false also clears _dragging, so a drag in progress ends at once.
        /// </summary>
        public bool Draggable
        {
            get { return _draggable; }
            set
            {
                if(!value)
                { _dragging = false; }
                _draggable = value;
            }
        }

        public ItemLocation Value { get; set; }

        public DraggableType itemType { set; get; }

        /// <summary>
        /// Border colour for BACKGROUND items outside edit mode; only the eight-argument
        /// constructor sets it.
        /// </summary>
        private Color col;
        private bool HighLight;
        private bool EditMode { get; set; }

        private stores.IExamMassStore massStore;
        /// <summary>
        /// True only after a load produced a non-null image; OnPaint draws storeImg only when this
        /// is set.
        /// </summary>
        private bool imageLoaded;
        private Image storeImg;

        /// <summary>
        /// The font size is divided by the source's displayScale because setupDisplay multiplies it
        /// back: source 12pt at scale 1.5 passes 8pt, which becomes 12pt again. The Value object
        /// itself is passed on, not copied, and col is not copied.
        /// </summary>
        public DraggableItemControl(stores.IExamMassStore p_massStore, DraggableItemControl toCopy)
            : this(p_massStore, toCopy.Value, toCopy.itemType, toCopy.EditMode, toCopy.HighLight, toCopy.displayScale,
                new Font(toCopy.Font.FontFamily, (float)(toCopy.Font.Size / toCopy.displayScale), toCopy.Font.Style))
        { }

        /// <summary>
        /// col is assigned after the chained constructor has run.
        /// </summary>
        public DraggableItemControl(stores.IExamMassStore p_massStore, ItemLocation item, DraggableType dragType, bool p_EditMode, bool p_HighLight, double p_displayScale, Font _font, Color p_col)
            : this(p_massStore, item, dragType, p_EditMode, p_HighLight, p_displayScale, _font)
        { col = p_col; }

        private double displayScale = 1;

        /// <summary>
        /// Value must be set before loadImage, since the worker reads Value; displayScale must be
        /// set before setupDisplay uses it.
        /// </summary>
        public DraggableItemControl(stores.IExamMassStore p_massStore, ItemLocation item, DraggableType dragType, bool p_EditMode, bool p_HighLight, double p_displayScale, Font _font)
        {
            this.Font = _font;
            massStore = p_massStore;
            ID = newID;
            InitializeComponent();
            Value = item;
            loadImage();
            EditMode = p_EditMode;
            HighLight = p_HighLight;
            displayScale = p_displayScale;

            // not draggable if we are not in edit mode
            // or if we are background type (these don't move at any stage)
            if(!EditMode && (dragType == DraggableType.BACKGROUND ||
                (dragType == DraggableType.USER && item.isNull())))
            { Draggable = false; }
            else
            { Draggable = true; }

            itemType = dragType;

            this.BackColor = Color.White;
            // Double-buffered user painting lets OnPaint blit the cached bitmap without flicker.
            this.SetStyle(ControlStyles.UserPaint | ControlStyles.AllPaintingInWmPaint | ControlStyles.DoubleBuffer, true);
            // Positions and sizes the control, then calls checkValue, which recomputes Draggable
            // from EditMode and Value.
            setupDisplay();
        }

        /// <summary>
        /// Load image asyncrnously, 
        /// and just take cached image in the meantime
        /// this prevents lag when loading images from store
        /// </summary>
        private void loadImage()
        {
            // Cleared so the previous storeImg is not painted while the new load runs.
            imageLoaded = false;
            // Each call bumps loadVersion; the worker carries its own number so applyLoadedImage
            // can tell whether a later call superseded it.
            int version = ++loadVersion;
            // Captured on the calling thread so the result is applied there.
            SynchronizationContext uiContext = SynchronizationContext.Current ?? new SynchronizationContext();
            ThreadPool.QueueUserWorkItem(ThreadedLoadImage, new object[] { version, uiContext });
        }

        private int loadVersion;

        /// <summary>
        /// Runs on a thread-pool thread; getImage may be slow and is kept off the calling thread.
        /// </summary>
        private void ThreadedLoadImage(object obj)
        {
            object[] state = (object[])obj;
            int version = (int)state[0];
            Image img = Value.getImage();
            ((SynchronizationContext)state[1]).Post(_ => applyLoadedImage(version, img), null);
        }

        private void applyLoadedImage(int version, Image img)
        {
            // A newer load has been started since this one, so its result is dropped.
            if(version != loadVersion)
            { return; }

            storeImg = img;

            // A null image leaves imageLoaded false, so only text and border are painted.
            if(storeImg != null)
            { imageLoaded = true; }

            // Drops the cached bitmap so the next paint includes the new image.
            resetCacheImg();
        }

        private void setupDisplay()
        {
            // Example: location (100,40) at scale 1.5 becomes (150,60); the int cast truncates
            // fractions.
            this.Location = new Point((int)(Value.Location.X * displayScale), (int)(Value.Location.Y * displayScale));
            this.Size = new Size((int)(Value.Size.Width * displayScale), (int)(Value.Size.Height * displayScale));
            this.Anchor = AnchorStyles.Left | AnchorStyles.Top;

            // Scales the current font, so each further call would scale it again.
            this.Font = new Font(this.Font.FontFamily, (this.Font.Size * (float)displayScale), this.Font.Style);

            checkValue(this);
        }

        private void resetCacheImg()
        {
            if(_cacheImage != null)
            { _cacheImage.Dispose(); }

            _cacheImage = null;
            this.Invalidate();
        }

        /// <summary>
        /// Example: if this is USER and fromObj is ANSWER, this takes fromObj's value and fromObj
        /// keeps its own.
        /// </summary>
        public void swapItemObj(DraggableItemControl fromObj)
        {
            utils.Log.LogMessage("exam.client.dragitem", utils.LogLevel.DEBUG, "swap this ID={0} ImgId={1} with ID={2} imgId={3}", ID, this.Value.ImageID, fromObj.ID, fromObj.Value.ImageID);
            // Snapshot of this item's text and image ID, taken before setValue overwrites Value,
            // so fromObj can receive the old contents.
            Item tmpItem = new Item(massStore, this.Value.Text, this.Value.ImageID);

            // NOTE: only move the pictures in USER image, NOT
            // the ones in the answer area!!  The user one need to stay
            // for statistic purposes.
            if(itemType == DraggableType.USER)
            { setValue(this, fromObj.Value); }
            // Runs even when this item is not USER, so it repaints either way.
            this.resetCacheImg();

            if(fromObj.itemType == DraggableType.USER)
            { setValue(fromObj, tmpItem); }
        }

        /// <summary>
        /// Copies the item into the existing Value object, then rechecks draggability and reloads
        /// the image.
        /// </summary>
        private static void setValue(DraggableItemControl fromObj, Item tmpItem)
        {
            fromObj.Value.setItem(tmpItem);
            checkValue(fromObj);
            fromObj.loadImage();
        }

        /// <summary>
        /// Draggable is false only for an empty value outside edit mode; both branches drop the
        /// cached bitmap.
        /// </summary>
        private static void checkValue(DraggableItemControl fromObj)
        {
            if(!fromObj.EditMode && fromObj.Value.isNull())
            {
                fromObj.Draggable = false;
                fromObj.resetCacheImg();
            }
            else
            {
                fromObj.Draggable = true;
                fromObj.resetCacheImg();
            }
        }

        /// <summary>
        /// used for ansers to work out if the image/text from an
        /// item matches another item
        /// </summary>
        /// <param name="item">iitem to check against</param>
        /// <returns>both refer to the same item on right</returns>
        public bool itemMatches(ItemLocation item)
        { return ((this.Value.ImageID == item.ImageID) && (this.Value.Text == item.Text)); }

        /// <summary>
        /// used to generate
        /// </summary>
        public void GeneratePlaceholder()
        {
            // Created only once; a copy of this item is put at the front of the z-order of the
            // parent and stays at the original spot.
            if(origLocHolder == null)
            {
                origLocHolder = new DraggableItemControl(massStore, this);
                this.Parent.Controls.Add(origLocHolder);
                this.Parent.Controls.SetChildIndex(origLocHolder, 0);
                // Remembered so closePlaceholder removes it from the right parent even if this
                // control has moved.
                _parent = this.Parent;
            }
        }

        /// <summary>
        /// Does nothing when no placeholder exists.
        /// </summary>
        public void closePlaceholder()
        {
            if(origLocHolder != null)
            {
                _parent.Controls.Remove(origLocHolder);
                origLocHolder.Dispose();
                origLocHolder = null;
            }
        }

        private DraggableItemControl origLocHolder;
        private Control _parent;

        #region Mouse events
        public event MouseEventHandler ItemMouseDown;
        public event MouseEventHandler ItemMouseUp;
        public event MouseEventHandler ItemMouseMove;
        #endregion

        /// <summary>
        /// The bitmap is built lazily on the first paint after a reset and reused until
        /// resetCacheImg clears it.
        /// </summary>
        protected override void OnPaint(PaintEventArgs e)
        {
            if(_cacheImage == null)
            {
                Bitmap img = new Bitmap(this.Size.Width, this.Size.Height);
                using (var newImg = Graphics.FromImage(img))
                {
                    Pen bordCol = null;
                    switch (itemType)
                    {
                        case DraggableType.USER:
                            newImg.Clear(Color.Transparent);
                            bordCol = new Pen(Theme.DragDropUserCol);
                            break;
                        case DraggableType.ANSWER:
                            newImg.Clear(BackColor);
                            bordCol = new Pen(Theme.DragDropAnswerCol);
                            break;
                        case DraggableType.BACKGROUND:
                            if (EditMode)
                            {
                                newImg.Clear(BackColor);
                                bordCol = new Pen(Theme.DragDropStoryCol);
                            }
                            else
                            {
                                newImg.Clear(Color.Transparent);
                                bordCol = new Pen(col);
                            }
                            break;
                        // CORRECT items skip Clear, so the new bitmap's initial transparent pixels
                        // stay.
                        case DraggableType.CORRECT:
                            bordCol = new Pen(Theme.DragDropUserCol);
                            break;
                    }

                    bool imgPainted = false;
                    // uint.MaxValue marks an item with no image.
                    if (Value.ImageID != uint.MaxValue && imageLoaded)
                    {
                        // Centres the image: control 150 wide with a 100-wide image gives x=25; an
                        // image larger than the control is pinned at 0 and clipped.
                        int x = (Width / 2) - (storeImg.Width / 2);
                        if (x < 0)
                        { x = 0; }

                        int y = Height / 2 - storeImg.Height / 2;
                        if (y < 0)
                        { y = 0; }

                        newImg.DrawImage(storeImg, x, y);

                        imgPainted = true;
                    }

                    if (!string.IsNullOrEmpty(Value.Text))
                    {
                        if (!imgPainted)
                        {
                            // White fill sits behind the text only when no image was drawn.
                            newImg.FillRectangle(Brushes.White, 1, 1, Width - 2, Height - 2); 
                        }
                        var Size = newImg.MeasureString(Value.Text, this.Font);
                        // Text starts 3 pixels from the left and is centred vertically using its
                        // measured height.
                        newImg.DrawString(Value.Text, this.Font, Brushes.Black, 3, Height / 2 - Size.Height / 2);
                    }

                    if (bordCol != null)
                    {
                        // Highlighted items get a 4-pixel border.
                        if (HighLight)
                        { bordCol.Width = 4; }

                        newImg.DrawRectangle(bordCol, new Rectangle(0, 0, Width - 1, Height - 1));
                    }
                }

                _cacheImage = img;
            }

            if(_cacheImage != null)
            { e.Graphics.DrawImageUnscaled(_cacheImage, 0, 0); }
        }

        /// <summary>
        /// Dragging is set before handlers run, so listeners see it already true.
        /// </summary>
        protected override void OnMouseDown(MouseEventArgs e)
        {
            if(Draggable)
            { _dragging = true; }

            if(ItemMouseDown != null)
            { ItemMouseDown(this, e); }
        }

        /// <summary>
        /// Handlers run before Dragging is cleared, so they still see the drag in progress.
        /// </summary>
        protected override void OnMouseUp(MouseEventArgs e)
        {
            if(ItemMouseUp != null)
            { ItemMouseUp(this, e); }

            if(Draggable)
            { _dragging = false; }
        }

        protected override void OnMouseMove(MouseEventArgs e)
        {
            if(ItemMouseMove != null)
            { ItemMouseMove(this, e); }
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            { components.Dispose(); }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            this.SuspendLayout();
            // 
            // DraggableItemControl
            // 
            this.Name = "DraggableItemControl";
            this.ResumeLayout(false);
        }
    }
}

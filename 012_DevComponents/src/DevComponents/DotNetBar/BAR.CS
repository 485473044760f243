 using System;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Runtime.CompilerServices;
using System.Windows.Forms;
using System.Drawing;
using System.Drawing.Design;
using System.Drawing.Text;
using System.Drawing.Drawing2D;
using Microsoft.Win32;
using DevComponents.DotNetBar.Rendering;

namespace DevComponents.DotNetBar
{
    public partial class Bar: Control, IOwner, IDockInfo, IBarImageSize, IOwnerMenuSupport, IOwnerLocalize, IAccessibilitySupport, IRenderingSupport, IOwnerItemEvents, IBarDesignerServices, ICustomSerialization, ISupportInitialize {
        #region Dispose

        protected override void Dispose(bool disposing)
        {
            StyleManager.Unregister(this);

            m_Disposing = true;

            if (m_DotNetBarManagerMsgHandlerActive)
            {
                DotNetBarManager.UnRegisterOwnerParentMsgHandler(this, null);
                m_DotNetBarManagerMsgHandlerActive = false;
            }

			if (m_ExpandChart != null && disposing)
			{
				try
				{
					if (m_ExpandChart.Controls.Contains(this))
					{
						m_ExpandChart.Controls.Remove(this);
					}
					m_ExpandChart.FinalizeDispose();
					m_ExpandChart.Dispose();
					m_ExpandChart = null;
				}
				catch (Exception) { }
			}

            if (m_Owner is DotNetBarManager && ((DotNetBarManager)m_Owner).ClearControls)
            {
                this.Controls.Clear();
            }

            if (this.Parent != null)
            {
                try
                {
                    this.Parent.Controls.Remove(this);
                }
                catch (Exception) { }
            }

            SystemEvents.UserPreferenceChanged -= new UserPreferenceChangedEventHandler(this.OnUserPreferenceChanged);
            if (m_DesignTimeProvider != null)
            {
                m_DesignTimeProvider.Dispose();
                m_DesignTimeProvider = null;
            }

            if (m_ControlAdapter != null)
            {
                m_ControlAdapter.Hide();
                m_ControlAdapter.Dispose();
                m_ControlAdapter = null;
            }

            if (m_CaptionStyleAssigned)
            {
                CaptionStyleHelper.ResetToolbarCaptionStyle(this);
                m_CaptionStyleAssigned = false;
            }

            ClearItems();
            m_Owner = null;
            m_HostItem = null;
            m_ParentForm = null;
            if (m_Layout != null) m_Layout.Dispose();
            m_Layout = null;
            base.Dispose(disposing);
            m_Disposing = false;
        }
		#endregion

		#region Rendering

        protected override CreateParams CreateParams
        {
            get
            {
                CreateParams baseParams = base.CreateParams;
                if (this.m_ManagerUpdatingBars)
                    return baseParams;

                if (this.m_BarState == eBarState.Popup)
                {
                    if (m_HostItem == null || m_HostItem.Site == null || !m_HostItem.Site.DesignMode)
                    {
                        // This will eliminate most of the flicker on a repaint since the children are 
                        // clipped.
                        baseParams.Style = unchecked((int)0x86000000); // WS_POPUP | WS_CLIPSIBLINGS | WS_CLIPCHILDREN
                        baseParams.ExStyle = 0x00000008 | 0x00000080; // WS_EX_TOPMOST | WS_EX_TOOLWINDOW
                    }
                }

                baseParams.Caption = "";
                return baseParams;
            }
        }

        internal bool BarHasFocus
        {
            get
            {
                return m_BarHasFocus;
            }
        }

        internal void HasFocus(bool nValue)
        {
            m_BarHasFocus = nValue;
            if (DockSide == eDockSide.Top && LayoutType == eLayoutType.DockContainer && this.Owner is DotNetBarManager)
            {
                DotNetBarManager bm = this.Owner as DotNetBarManager;
                if (nValue == true)
                    bm.InternalDockContainerActivated(this.SelectedDockContainerItem);
                else
                    bm.InternalDockContainerDeactivated(this.SelectedDockContainerItem);
            }
            Refresh();
        }

        /// <summary>
        /// Handles OnLeave event to refresh focus for the auto-hide bars.
        /// </summary>
        protected override void OnLeave(EventArgs e)
        {
            base.OnLeave(e);
            if (m_BarHasFocus == true)
            {
                m_BarHasFocus = false;

                if (m_GrabHandleStyle == eGrabHandleStyle.Caption)
                {
                    if (m_BarState == eBarState.Docked || m_BarState == eBarState.AutoHide)
                    {
                        this.Invalidate();
                    }
                }
                if (m_BarState == eBarState.AutoHide)
                {
                    GetDockTab(m_SideMenu.DockSide).Deactivate();
                }
            }
        }

        /// <summary>
        /// Handles OnEnter event to refresh focus.
        /// </summary>
        protected override void OnEnter(EventArgs e)
        {
            base.OnEnter(e);
            if (m_BarHasFocus == false)
            {
                m_BarHasFocus = true;

                if (m_GrabHandleStyle == eGrabHandleStyle.Caption)
                {
                    if (m_BarState == eBarState.Docked || m_BarState == eBarState.AutoHide)
                    {
                        this.Invalidate();
                    }
                }

                if (m_BarState == eBarState.AutoHide)
                {
                    Point pMouse = PointToClient(Control.MousePosition);
                    Rectangle rb = this.ClientRectangle;

                    if (rb.Contains(pMouse))
                    {
                        GetDockTab(m_SideMenu.DockSide).Activate();
                    }
                }
            }
        }

		protected override bool IsInputKey(Keys keyData)
		{
			switch(keyData)
			{
				case Keys.Left:
				case Keys.Right:
				case Keys.Up:
				case Keys.Down:
				case Keys.Return:
				case Keys.Tab:
				case Keys.Escape:
					return true;
				default:
					return base.IsInputKey (keyData);
			}
		}

        internal bool AutoHideInProgress
        {
            get
            {
                return m_AutoHideInProgress;
            }
            set
            {
                if (m_AutoHideInProgress != value && Visible)
                {
                    m_AutoHideInProgress = value;
                    if (m_AutoHideInProgress)
                        NativeFunctions.SendMessage(this.Handle, WM_USER_BAR, 1, 0);
                    else
                        NativeFunctions.SendMessage(this.Handle, WM_USER_BAR, 0, 0);
                }
            }
        }
		#endregion

		#region Events

        protected override void OnBindingContextChanged(EventArgs e)
        {
            base.OnBindingContextChanged (e);
            if (m_Layout != null)
                m_Layout.UpdateBindings();
        }

        protected override void WndProc(ref Message m)
        {
            if (m.Msg == WM_MOUSEACTIVATE)
            {
                if (m_BarState == eBarState.Popup || m_BarState == eBarState.Floating && m_Layout.LayoutType == eLayoutType.TaskList)
                {
                    m.Result = new IntPtr(3); // MA_NOACTIVATE
                    return;
                }
            }
            else if (m.Msg == 1125)
            {
				if(!m_FloatingZOrderSuspended && m_BarState==eBarState.Floating)
                    NativeFunctions.SetWindowPos(this.Handle, new IntPtr(0), 0, 0, 0, 0, 0x13); // SWP_NOSIZE | SWP_NOMOVE | SWP_NOACTIVATE
            }
            else if (m.Msg == 1126)
            {
                if (this.Name == "StatusBar")
                    this.Name = Name;
                if (LayoutType != eLayoutType.DockContainer)
                    this.Font = SystemFonts.MenuFont;
                RecalcLayout();
                m_BarSizeSet = false;
            }
            else if(m.Msg==1131)
            {
                if(m_DoAccessibleDefaultAction!=null)
                {
                    m_DoAccessibleDefaultAction.DoAccesibleDefaultAction();
                    m_DoAccessibleDefaultAction=null;
                }
            }
			else if(m.Msg==win32.WM_SETFOCUS)
			{
				IntPtr wParam = m.WParam;
				Control ctrl = Control.FromChildHandle(wParam);
				// Fix for "Object reference not set to an instance of an object"
				if(ctrl!=null && !(ctrl is Bar) && !(ctrl is MenuPanel) && !(ctrl is DevComponents.DotNetBar.Controls.TextBoxX))
				{
                    Form frm = ctrl.FindForm();
                    if (frm == this.FindForm())
                    {
					    m_WndProcFocusControl = m.WParam;
                    }
                    else if (frm != null)
                    {
                        m_WndProcFocusControl = m.WParam;
                    }
				}
			}
			else if(m.Msg==win32.WM_KILLFOCUS)
			{
				// restore the last control focus only if the store focus control still exists.
                bool resetContext = false;
                Control c = Control.FromChildHandle(m.WParam);
                if (c != null)
                {
                    while (c.Parent != null)
                        c = c.Parent;
                    if (c != this && m_Layout!=null && !m_Layout.IsAnyOnHandle(c.Handle))
                        resetContext = true;
                }
                else
                    resetContext = true;
                if (resetContext && m_Layout != null)
                    m_Layout.ContainerLostFocus(false);
            }
            else if (m.Msg == 0x031A) // WM_THEMECHANGED
            {
                DisposeThemes();
                RefreshThemes();
                ThemeCache.Reset();
            }
			base.WndProc (ref m);
		}

        /// <summary>
        /// Handles OnSystemColorsChanged event to refresh the color scheme.
        /// </summary>
        protected override void OnSystemColorsChanged(EventArgs e)
        {
            base.OnSystemColorsChanged(e);

            Application.DoEvents();
            GetColorScheme().Refresh(null, true);
            Refresh();
        }

        BaseItem IAccessibilitySupport.DoDefaultActionItem
        {
            get { return m_DoAccessibleDefaultAction; }
            set { m_DoAccessibleDefaultAction = value; }
        }
        #endregion

        #region Focus
        public void ReleaseFocus()
        {
            if (this.Focused && m_WndProcFocusControl != IntPtr.Zero)
            {
                Control ctrl = Control.FromChildHandle(m_WndProcFocusControl);
                if (ctrl != null)
                {
                    ctrl.Select();
                    if (!ctrl.Focused)
                        NativeFunctions.SetFocus(m_WndProcFocusControl);
                }
                else
                    NativeFunctions.SetFocus(m_WndProcFocusControl);
                m_WndProcFocusControl = IntPtr.Zero;
                m_Layout.AutoExpand = false;
            }
        }
        [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [DevCoBrowsable(false)]
        public Control LastFocusControl
        {
            get
            {
                if(this.Focused && m_WndProcFocusControl != IntPtr.Zero)
                {
                    Control ctrl = Control.FromChildHandle(m_WndProcFocusControl);
                    return ctrl;
                }
                return null;
            }
        }

        internal void ContainerFocusSet()
        {
            if (!this.Focused)
            {
                m_Layout.ContainerFocusSet();
                Focus();
            }
        }
        #endregion

        #region OnPaint

		/// <summary>
		/// Handles the OnPaint event.
		/// </summary>
		protected override void OnPaint(PaintEventArgs e)
		{
			if(m_Layout==null || IsDisposed)
				return;

            // Forces refresh if behind transparent group/container
            if (this.BackColor == Color.Transparent)
                base.OnPaintBackground(e);

			Graphics g=e.Graphics;
            g.PageUnit = GraphicsUnit.Pixel;

            if (m_Layout.EffectiveStyle == eDotNetBarStyle.Office2000)
            {
                // Office 2000 is not graphics path optimized so we play it safe here.
                this.PaintOffice(g);
            }
            else
            {
                this.PaintDotNet(e);
            }
		}

        protected override void OnResize(EventArgs e)
        {
            base.OnResize(e);
            if (m_Suspend || Width == 0 || Height == 0)
                return;
            if (!(Parent is DockSite) && !(Parent is ExpandChartPanel) && m_BarState == eBarState.Docked && !m_Layouting)
            {
                RecalcLayout();
            }
            RecalcSize();
        }
        private void DrawBackImage(Graphics g)
        {
            if (BackgroundImage == null)
                return;

            Rectangle r = ClientRectangle;
            
            BarFunctions.DrawImage(g, r, BackgroundImage, m_BackgroundImagePosition, (int)m_BackgroundImageAlpha);
        }

        private bool IsParentForm
        {
            get
            {
                if (this.Style != eDotNetBarStyle.Office2003 && this.Style != eDotNetBarStyle.VS2005 && !BarFunctions.IsOffice2007Style(this.Style))
                    return false;
                return true;
            }
        }

        /// <summary>
        /// Returns reference to the Graphics object for this <see cref="Bar">Bar</see> control.
        /// </summary>
        /// <returns>graphics</returns>
        public new Graphics CreateGraphics()
        {
            Graphics g = base.CreateGraphics();
            if (m_AntiAlias)
            {
                g.SmoothingMode = SmoothingMode.AntiAlias;
                if (!SystemInformation.IsFontSmoothingEnabled)
                    g.TextRenderingHint = DisplayHelp.AntiAliasTextRenderingHint;
            }
            return g;
        }

        /// <summary>
        /// Retrieves current renderer specified for the control.
        /// </summary>
        /// <returns>Reference to the BaseRenderer object.</returns>
        public virtual DevComponents.DotNetBar.Rendering.BaseRenderer GetRenderer()
        {
            if (m_RenderMode == eRenderMode.Global && DevComponents.DotNetBar.Rendering.GlobalManager.Renderer != null)
                return DevComponents.DotNetBar.Rendering.GlobalManager.Renderer;
            if (m_RenderMode == eRenderMode.Custom && m_Renderer != null)
                return m_Renderer;

            if (m_ControlRenderer == null && BarFunctions.IsOffice2007Style(this.Style))
                m_ControlRenderer = new Rendering.Office2007Renderer();
            return m_Renderer;
        }

        /// <summary>
        /// Indicates whether the renderer to layout and paint the background of the bar is the renderer specified in DevComponents.DotNetBar.Rendering.GlobalManager.Renderer global
        /// property, or renderer specified by bar's Renderer property.
        /// </summary>
        [DefaultValue(eRenderMode.Global),Browsable(false)]
        public eRenderMode RenderMode
        {
            get { return m_RenderMode; }
            set
            {
                 if(m_RenderMode!=value)
                 {
                     m_RenderMode=value;
                    Invalidate(true);
                 }
            }
        }

        /// <summary>
        /// Gets or sets the renderer used for this specific bar. Use RenderMode property to indicate whether local or global renderer will be used to
        /// layout and paint this bar control.
        /// </summary>
        [DefaultValue(null),Browsable(false)]
        public DevComponents.DotNetBar.Rendering.BaseRenderer Renderer
        {
            get{return m_Renderer;}
            set{m_Renderer=value;}
        }

        internal ItemPaintArgs GetItemPaintArgs(Graphics g)
        {
            ItemPaintArgs p = new ItemPaintArgs(m_Owner as IOwner, this, g, this.GetColorScheme());
            p.DesignerSelection = m_DesignSelected;
            p.Renderer = this.GetRenderer();
            if(this.m_BarState==eBarState.Popup && this.m_HostItem!=null && this.m_HostItem.DesignMode)
            {
                ISite bs=this.GetDesignerSite();
                if(bs!=null && bs.DesignMode)
                    p.DesignerSelection=true;
            }
            return p;
        }

        /// <summary>
        /// Paints the bar using the .NET style.
        /// </summary>
        /// <param name="e">An event handler.</param>
		protected void PaintDotNet(PaintEventArgs e)
		{
			Graphics g = e.Graphics;
			// Quality mode will be reset at the end
			SmoothingMode sm = g.SmoothingMode;
			TextRenderingHint th=g.TextRenderingHint;
			
			RenderBarEventArgs rbea=null;

			if(m_AntiAlias)
			{
				g.SmoothingMode = SmoothingMode.AntiAlias;
                g.TextRenderingHint = DisplayHelp.AntiAliasTextRenderingHint;
			}
            
			// Reset the Extents
            m_GetItemsWidth.TopBottom = Rectangle.Empty;
            m_GetItemsWidth.RightCloseButton = Rectangle.Empty;
            m_GetItemsWidth.RightCustomizeButton = Rectangle.Empty;
			m_GetItemsWidth.TabControlStripButtons=Rectangle.Empty;
			
			ColorScheme Colors=this.GetColorScheme();
                        
			ItemPaintArgs colors = GetItemPaintArgs(g);
			colors.ClipRectangle = e.ClipRectangle; // Initialize clip rectangle
			
			Pen border;
            
			if(m_BarState==eBarState.Popup)
				border = new Pen(colors.Colors.BarPopupBorder, 1);
			else
				border = new Pen(colors.Colors.BarFloatingBorder);

            if (DisplayShadow && !AlphaShadow && m_HostItem != null && !BarFunctions.IsOffice2007Style(m_HostItem.EffectiveStyle))
                UpdateShadow();

            if (m_BarState==eBarState.Popup)
			{
				rbea=new RenderBarEventArgs(this, g, eBarRenderPart.Background, this.ClientRectangle);
				OnPreRender(rbea);
				if(!rbea.Cancel)
				{
                    if (m_HostItem != null && BarFunctions.IsOffice2007Style(m_HostItem.EffectiveStyle) && this.GetRenderer() != null)
                    {
                        Rendering.ToolbarRendererEventArgs b = new Rendering.ToolbarRendererEventArgs(this, g, this.DisplayRectangle);
                        b.ItemPaintArgs = colors;
                        this.GetRenderer().DrawPopupToolbarBackground(b);
                    }
                    else
                    {
                        SolidBrush bgBrush = new SolidBrush(colors.Colors.BarPopupBackground);
                        try
                        {
                            g.FillRectangle(bgBrush, this.DisplayRectangle);
                        }
                        finally
                        {
                            if (bgBrush != null) bgBrush.Dispose();
                        }
                        DrawBackImage(colors.Graphics);
                        DrawPopupBackground(g);

                        Rectangle bounds = ClientRectangle;
                        if (DisplayShadow && !AlphaShadow)
                        {
                            bounds = new Rectangle(0, 0, ClientSize.Width - 2, ClientSize.Height - 2);
                        }
                        if (m_HostItem != null && BarFunctions.IsOffice2007Style(m_HostItem.EffectiveStyle))
                            DisplayHelp.DrawRoundedRectangle(g, border, bounds, m_Roundness);
                        else
                            NativeFunctions.DrawRect(g, border, bounds);

                        if (DisplayShadow && !AlphaShadow)
                        {
                            border.Dispose();
                            border = new Pen(SystemColors.ControlDark, 2);
                            Point[] pts = new Point[3];
                            pts[0].X = 2;
                            pts[0].Y = ClientSize.Height - 1;
                            pts[1].X = ClientSize.Width - 1;
                            pts[1].Y = ClientSize.Height - 1;
                            pts[2].X = ClientSize.Width - 1;
                            pts[2].Y = 2;
                            g.DrawLines(border, pts);
                        }

                        if (m_HostItem != null && !BarFunctions.IsOffice2007Style(m_HostItem.EffectiveStyle) &&
                            m_HostItem is ButtonItem && m_HostItem.Displayed)
                        {
                            // Draw part of a line above Popup so the lines looks correct between two buttons
                            if (m_DotNetMenuLocation.Y < Location.Y)
                            {
                                Point p1 = new Point(m_DotNetMenuLocation.X - Location.X + 1, 0),
                                    p2 = new Point(p1.X + m_HostItem.WidthInternal - 5, 0);
                                DisplayHelp.DrawLine(g, p1, p2, colors.Colors.ItemExpandedBackground, 1);
                            }
                        }
                    }
				}
			}
			else if(m_BarState==eBarState.Floating)
			{
                bool bDrawText = true;
                rbea=new RenderBarEventArgs(this, g, eBarRenderPart.Background, this.ClientRectangle);
                OnPreRender(rbea);
                // Fills entire rectangle with bar background color
                if (!rbea.Cancel)
				{
                    if (BarFunctions.IsOffice2007Style(this.Style) && this.GetRenderer() != null)
                    {
                        Rendering.ToolbarRendererEventArgs b = new Rendering.ToolbarRendererEventArgs(this, g, this.DisplayRectangle);
                        b.ItemPaintArgs = colors;
                        this.GetRenderer().DrawToolbarBackground(b);
                    }
                    else
                    {
                        sm = g.SmoothingMode;
                        g.SmoothingMode = SmoothingMode.Default;
                        if (MenuBar)
                            DisplayHelp.FillRectangle(g, this.ClientRectangle, colors.Colors.MenuBarBackground, colors.Colors.MenuBarBackground2, colors.Colors.MenuBarBackgroundGradientAngle);
                        else
                            DisplayHelp.FillRectangle(g, this.ClientRectangle, colors.Colors.BarBackground, colors.Colors.BarBackground2, colors.Colors.BarBackgroundGradientAngle);

                        DrawBackImage(colors.Graphics);

                        g.SmoothingMode = sm;
                    }
                }

				#region Draw Border
                Rectangle rb = new Rectangle(0, 0, this.Width, this.Height);
                BarCaptionPainter captionPainter = null;
                eCaptionPart captionPart = eCaptionPart.LeftBorder;
                eCaptionPartState captionPartState = eCaptionPartState.Normal;

                rbea = new RenderBarEventArgs(this, g, eBarRenderPart.Caption, Rectangle.Empty);
                if (IsTabControl)
                {
                    rbea.Bounds = new Rectangle(0, 0, this.Width, m_TabCaptionLayout.TabStripHeight + 1);
                    OnPreRender(rbea);
                    if(!rbea.Cancel)
                    {
                        captionPainter = CaptionPainter;
                        if(LayoutType==eLayoutType.DockContainer && !m_BarHasFocus)
                            captionPartState=eCaptionPartState.Disabled;
                        captionPainter.PaintPart(g, captionPart, captionPartState, new Rectangle(0, 0, m_TabCaptionLayout.BorderWidth, this.Height));
                        captionPart = eCaptionPart.RightBorder;
                        captionPainter.PaintPart(g, captionPart, captionPartState, new Rectangle(this.Width - m_TabCaptionLayout.RightBorderWidth, 0, m_TabCaptionLayout.BorderWidth, this.Height));
                        captionPart = eCaptionPart.BottomBorder;
                        captionPainter.PaintPart(g, captionPart, captionPartState, new Rectangle(0, this.Height - m_TabCaptionLayout.BottomBorderHeight, this.Width, m_TabCaptionLayout.BottomBorderHeight));
                        if (LayoutType == eLayoutType.DockContainer && !m_BarHasFocus)
                            captionPartState = eCaptionPartState.Inactive;
                        captionPart = eCaptionPart.TabStrip;
                    }

                    rb = new Rectangle(0, 0, this.Width, m_TabCaptionLayout.TabStripHeight + 1);
                    if (captionPainter != null)
                        captionPainter.PaintPart(g, captionPart, captionPartState, rb);
                        
                    rb.Offset(0, 1);
                }
                else if (m_GrabHandleStyle == eGrabHandleStyle.Caption && LayoutType == eLayoutType.DockContainer && Style == eDotNetBarStyle.Office2000)
                {
                    Rectangle rbb = new Rectangle(3, 3, Width - 6, GetGrabHandleHeight());
                    rbea.Bounds = rbb;
                    OnPreRender(rbea);
                    if (!rbea.Cancel)
                    {
                        System.Windows.Forms.ControlPaint.DrawBorder3D(g, rb, System.Windows.Forms.Border3DStyle.Raised, System.Windows.Forms.Border3DSide.All);

                        win32.DrawCaptionFlags dcf = win32.DrawCaptionFlags.DC_GRADIENT | win32.DrawCaptionFlags.DC_TEXT | win32.DrawCaptionFlags.DC_SMALLCAP;
                        if (m_BarHasFocus)
                            dcf |= win32.DrawCaptionFlags.DC_ACTIVE;
                        IntPtr hdc = g.GetHdc();
                        NativeFunctions.RECT rect = new NativeFunctions.RECT(rbb.X, rbb.Y, rbb.Right, rbb.Bottom);
                        try
                        {
                            NativeFunctions.DrawCaption(this.Handle, hdc, ref rect, dcf);
                        }
                        finally
                        {
                            g.ReleaseHdc(hdc);
                        }
                    }
                    bDrawText = false;
                    rb = rbb;
                }
                else
                {
                    Rectangle r = new Rectangle(3, 3, Width - 6, GetGrabHandleHeight());
                    rbea.Bounds = r;
                    OnPreRender(rbea);
                    if (!rbea.Cancel)
                    {
                        Pen border2 = new Pen(colors.Colors.BarFloatingBorder, 1);
                        NativeFunctions.DrawRect(g, border, rb);
                        rb.Inflate(-1, -1);
                        NativeFunctions.DrawRect(g, border, rb);
                        border2.Dispose();

                        border2 = new Pen(colors.Colors.BarFloatingBorder, 1);
                        g.DrawLine(border2, new Point(1, 2), new Point(2, 2));
                        g.DrawLine(border2, new Point(Width - 3, 2), new Point(Width - 2, 2));
                        g.DrawLine(border2, new Point(1, Height - 3), new Point(2, Height - 3));
                        g.DrawLine(border2, new Point(Width - 3, Height - 3), new Point(Width - 2, Height - 3));
                        border2.Dispose();
                        border2 = null;

                        if (GrabHandleStyle != eGrabHandleStyle.CaptionTaskPane)
                        {
                            sm = g.SmoothingMode;
                            g.SmoothingMode = SmoothingMode.Default;

                            // Paint background
                            if (m_CaptionBackColor.IsEmpty)
                            {
                                if (LayoutType == eLayoutType.Toolbar || m_BarHasFocus)
                                    DisplayHelp.FillRectangle(g, r, colors.Colors.BarCaptionBackground, colors.Colors.BarCaptionBackground2, colors.Colors.BarCaptionBackgroundGradientAngle);
                                else
                                    DisplayHelp.FillRectangle(g, r, colors.Colors.BarCaptionInactiveBackground, colors.Colors.BarCaptionInactiveBackground2, colors.Colors.BarCaptionInactiveBackgroundGradientAngle);
                            }
                            else
                            {
                                DisplayHelp.FillRectangle(g, new Rectangle(3, 3, Width - 6, GetGrabHandleHeight()), m_CaptionBackColor, Color.Empty);
                            }
                            g.SmoothingMode = sm;
                        }
                    }
                    rb = r;
                }

                rb.Inflate(-1, -1);

                if (GrabHandleStyle != eGrabHandleStyle.CaptionTaskPane)
                {
                    if (ShowCaptionCloseButton)
                    {
                        m_GetItemsWidth.RightCloseButton = new Rectangle(rb.Right - (m_GetItemsWidth.ButtonSize.Width + 3), rb.Y + (rb.Height - m_GetItemsWidth.ButtonSize.Height) / 2, m_GetItemsWidth.ButtonSize.Width, m_GetItemsWidth.ButtonSize.Height);
                        rbea = new RenderBarEventArgs(this, g, eBarRenderPart.CloseButton, m_GetItemsWidth.RightCloseButton);
                        OnPreRender(rbea);
                        m_GetItemsWidth.RightCloseButton = rbea.Bounds;
                        rb.Width = rb.Width - (m_GetItemsWidth.RightCloseButton.Width + 3);
                        if (!rbea.Cancel)
                            DrawCaptionCloseButton(colors);
                    }
                    if (ShowCaptionCustomizeButton)
                    {
                        m_GetItemsWidth.RightCustomizeButton = new Rectangle(rb.Right - (m_GetItemsWidth.ButtonSize.Width + 1), rb.Y + (rb.Height - m_GetItemsWidth.ButtonSize.Height) / 2, m_GetItemsWidth.ButtonSize.Width, m_GetItemsWidth.ButtonSize.Height);
                        rbea = new RenderBarEventArgs(this, g, eBarRenderPart.CustomizeButton, m_GetItemsWidth.RightCustomizeButton);
                        OnPreRender(rbea);
                        m_GetItemsWidth.RightCustomizeButton = rbea.Bounds;
                        rb.Width = rb.Width - (m_GetItemsWidth.RightCustomizeButton.Width + 2);
                        if (!rbea.Cancel)
                            DrawCaptionCustomizeButton(colors);
                    }

                    rb.X = rb.X + 2;
                    rb.Width = rb.Width - 2;
                    if (rb.Width > 0 && bDrawText)
                    {
                        rbea = new RenderBarEventArgs(this, g, eBarRenderPart.CaptionText, rb);
                        OnPreRender(rbea);
                        if (!rbea.Cancel)
                        {
                            Font titleFont = null;
                            try
                            {
                                titleFont = new Font(this.Font, FontStyle.Bold);
                            }
                            catch { titleFont = SystemFonts.MenuFont; }
                            eTextFormat textFormat = eTextFormat.SingleLine | eTextFormat.EndEllipsis | eTextFormat.VerticalCenter;
                            if (m_TitleTextColor.IsEmpty)
                            {
                                if (IsTabControl)
                                {
                                    rb.Y++;
                                }
                                TextDrawing.DrawString(g, this.Text, titleFont,
                                    (BarHasFocus || LayoutType == eLayoutType.Toolbar) ? colors.Colors.BarCaptionText : colors.Colors.BarCaptionInactiveText, rb, textFormat);
                            }
                            else
                                TextDrawing.DrawString(g, this.Text, titleFont, m_TitleTextColor, rb, textFormat);
                            titleFont.Dispose();
                            titleFont = null;
                        }
                    }
                }
                else
                    DrawControlCommandButtons(colors);
                #endregion
            }
            else// Docked
            {
                if (m_BarState == eBarState.Docked && BarFunctions.IsOffice2007Style(Style) &&
                    this.GetRenderer() != null && (!IsThemed || MenuBar))
                {
                    rbea = new RenderBarEventArgs(this, g, eBarRenderPart.Background, this.DisplayRectangle);
                    OnPreRender(rbea);
                    if (!rbea.Cancel && this.BackColor != Color.Transparent)
                    {
                        Rendering.ToolbarRendererEventArgs b = new Rendering.ToolbarRendererEventArgs(this, g, this.DisplayRectangle);
                        b.ItemPaintArgs = colors;
                        this.GetRenderer().DrawToolbarBackground(b);
                    }
                    else
                        DrawControlCommandButtons(colors);
                }
                else
                {
                    border.Dispose();
				    border=null;
                
				    bool ThemePainted=true;
				    if(m_Layout.m_BackgroundColor.IsEmpty && this.BackColor!=Color.Transparent)
				    {
                        if(IsThemed)
                        {
                            Rectangle docRect = new Rectangle(-this.Location.X, -this.Location.Y, this.Parent.Width, this.Parent.Height);
                            BarBackgroundPainter docFill = this.BackgroundPainter;
                            docFill.PaintPart(g, eBackgroundPart.Document, eBackgroundPartState.Normal, docRect);
                        }
                        else
                        {
                            sm = g.SmoothingMode;
                            g.SmoothingMode = SmoothingMode.Default;
                            rbea = new RenderBarEventArgs(this, g, eBarRenderPart.Background, this.ClientRectangle);
                            OnPreRender(rbea);
                            if (!rbea.Cancel)
                            {
                                if (MenuBar)
                                {
                                    // If gradient is set for MenuBackground, then paint menu background gradient
                                    Color mbb2 = colors.Colors.MenuBarBackground2;
                                    if (!mbb2.IsEmpty && mbb2.A > 0)
                                    {
                                        LinearGradientBrush bgbrushb = BarFunctions.CreateDotNetMenuBarLinearGradient(ClientRectangle, colors.Colors.MenuBarBackground, colors.Colors.MenuBarBackground2, (float)colors.Colors.MenuBarBackgroundGradientAngle);
                                        g.FillRectangle(bgbrushb, ClientRectangle);
                                        bgbrushb.Dispose();
                                    }
                                    else if (IsParentForm && Parent != null && !colors.Colors.DockSiteBackColor2.IsEmpty && !colors.Colors.DockSiteBackColor.IsEmpty)
                                    {
                                        LinearGradientBrush bgbrushb = BarFunctions.CreateDotNetMenuBarLinearGradient(new Rectangle(-Left, -Top, Parent.Width, Parent.Height), colors.Colors.DockSiteBackColor, colors.Colors.DockSiteBackColor2, 0);
                                        g.FillRectangle(bgbrushb, -this.Left, -this.Top, Parent.Width, Parent.Height);
                                        bgbrushb.Dispose();
                                    }
                                    else
                                    {
                                        SolidBrush bg = new SolidBrush(colors.Colors.MenuBarBackground);
                                        try { g.FillRectangle(bg, this.DisplayRectangle); }
                                        finally
                                        {
                                            if (bg != null) bg.Dispose();
                                        }
                                    }
                                }
                                else if (Style == eDotNetBarStyle.VS2005 && LayoutType == eLayoutType.DockContainer && !this.BackColor.IsEmpty)
                                {
                                    // Fix for weird background color behind controls in docked bar
                                    DisplayHelp.FillRectangle(g, this.ClientRectangle, this.BackColor, Color.Empty);
                                }
                                else if (UseGradientBackground)
                                    DisplayHelp.FillRectangle(g, this.ClientRectangle, colors.Colors.BarBackground, colors.Colors.BarBackground2, colors.Colors.BarBackgroundGradientAngle);
                                else
                                {
                                    SolidBrush bgBrush = new SolidBrush(colors.Colors.BarBackground);
                                    try { g.FillRectangle(bgBrush, this.ClientRectangle); }
                                    finally
                                    {
                                        if (bgBrush != null) bgBrush.Dispose();
                                    }
                                }
                            }
                            else
                                ThemePainted = false;

                            g.SmoothingMode = sm;
                        }
                    }
				    else
				    {
					    Color bg=m_Layout.BackColor;
					    if(!bg.IsEmpty)
					    {
						    // Fills entire rectangle with settings background color
						    sm = g.SmoothingMode;
						    g.SmoothingMode = SmoothingMode.Default;
						    rbea=new RenderBarEventArgs(this, g, eBarRenderPart.Background, this.DisplayRectangle);
						    OnPreRender(rbea);
						    if(!rbea.Cancel)
						    {
							    SolidBrush bgBrush=new SolidBrush(m_Layout.BackColor);
							    try{g.FillRectangle(bgBrush, this.DisplayRectangle);}
							    finally
							    {
								    if(bgBrush!=null)bgBrush.Dispose();
							    }
						    }
						    else
							    ThemePainted=false;
                            g.SmoothingMode = sm;
                        }
				    }
				    // Paint background image
				    if(Parent!=null && Parent.BackgroundImage!=null && Parent is DockSite)
				    {
					    Rectangle r=new Rectangle(-this.Location.X, -this.Location.Y, this.Parent.Width, this.Parent.Height);
					    DockSite site=this.Parent as DockSite;
                        BarFunctions.DrawImage(g,r, site.BackgroundImage, site.BackgroundImagePosition, (int)site.BackgroundImageAlpha);
                    }
                    else
                        DrawBackImage(colors.Graphics);

                    if (ThemePainted)
                    {
                        if (IsParentForm && !IsThemed && LayoutType == eLayoutType.Toolbar && !MenuBar && 
                            BarType == eBarType.Normal && this.BackColor!=Color.Transparent)
                        {
                            // Paint Bottom line
                            if (border != null) border.Dispose();
                            border = new Pen(colors.Colors.BarDockedBorder, 1);
                            g.DrawLine(border, 0, this.Height - 1, this.Width, this.Height - 1);
                            border.Dispose();
                            border = null;
                        }
                        else
                        {
                            Rectangle r = this.ClientRectangle;
                            r.Inflate(-2, -2);
                            BarFunctions.Draw3DBorder(g, m_BarShadeImage, r, m_ShadeAlphaTransform);
                        }
                    }
                    DrawControlCommandButtons(colors);
                }
            }

            m_Layout.Paint(colors);
			
            if (m_BarType == eBarType.StatusBar && GrabHandleStyle == eGrabHandleStyle.ResizeHandle)
                DrawControlCommandButtons(colors);

            // Release pen unused resources
            if (border != null) border.Dispose();

			// Restore the back the quality mode.
			g.SmoothingMode=sm;
			g.TextRenderingHint=th;

            if (HasRenderPaint)
            {
                rbea = new RenderBarEventArgs(this, g, eBarRenderPart.All, this.ClientRectangle);
                OnPostRender(rbea);
            }
			
		}
        /// <summary>
        /// Occurs before the Bar is painted.
        /// </summary>
        protected virtual void OnPreRender(RenderBarEventArgs e)
        {
            if (this.PreRender != null)
                PreRender(this, e);
        }

		#endregion
    }
}

/*
 * Shows a modal two-button prompt and reports which button was pressed as a MessageResult. The
 * static Show overloads fill in defaults (close box allowed, centred on the parent) and call the
 * private constructor, which only stores the texts and the position choice. Layout waits until the
 * form becomes visible, after the designer's auto-sized controls have measured their text. Then
 * the window is sized around the label and buttons and, for AboveMouse, placed over the pointer
 * position captured at construction.
 */
using System;
using System.Windows.Forms;

namespace LanviRo
{
    public partial class MessageBox2Btns : DevComponents.DotNetBar.Office2007Form
    {
        private const Int32 frameBorderWidth = 5;
        private const Int32 frameBorderHeight = 40;
        private const Int32 btnMarginHoriz = 16;
        private const Int32 btnMarginVert = 8;

        private StartingPosition _startPos;
        private System.Drawing.Point mousePt;

        /// <summary>
        /// Stays Cancel when the dialog closes any way other than the two buttons, such as the
        /// title-bar close box.
        /// </summary>
        public MessageResult result = MessageResult.Cancel;
        public static MessageResult Show(IWin32Window parent, string text, string title, string btn1Text, string btn2Text)
        {
            return Show(parent, text, title, btn1Text, btn2Text, true);
        }

        public static MessageResult Show(IWin32Window parent, string text, string title, string btn1Text, string btn2Text, bool allowCancel)
        {
            return Show(parent, text, title, btn1Text, btn2Text, allowCancel, StartingPosition.CenterParent);
        }

        public static MessageResult Show(IWin32Window parent, string text, string title, string btn1Text, string btn2Text, bool allowCancel, StartingPosition p_startPos)
        {
            MessageBox2Btns ctrl = new MessageBox2Btns(text, title, btn1Text, btn2Text, allowCancel, p_startPos);
            ctrl.ShowDialog(parent);
            return ctrl.result;
        }


        private MessageBox2Btns(string text, string title, string btn1Text, string btn2Text, bool allowCancel, StartingPosition p_startPos)
        {
            InitializeComponent();

            _startPos = p_startPos;
            if (_startPos == StartingPosition.AboveMouse)
            {
                // Captured now rather than at layout time, so the box appears where the pointer
                // was when Show was called.
                this.mousePt = System.Windows.Forms.Control.MousePosition;
            }

            this.ControlBox = allowCancel;

            this.btnOne.Text = btn1Text;
            this.btnTwo.Text = btn2Text;
            this.lbltext.Text = text;
            this.Text = title;

            this.VisibleChanged += this.MessageBoxOpenOrSave_VisibleChanged;
        }

        private void MessageBoxOpenOrSave_VisibleChanged(object sender, System.EventArgs e)
        {
            // This resizes the messagebox/sizes and positions the text and buttons appropriatley
            if (this.Visible)
            {
                // Turning AutoSize off keeps the sizes the controls measured for their text, so
                // the height increases below are kept.
                this.btnOne.AutoSize = false;
                this.btnOne.Height += frameBorderWidth;
                this.btnTwo.AutoSize = false;
                this.btnTwo.Height += frameBorderWidth;
                this.lbltext.AutoSize = false;
                this.lbltext.Height += 12;

                // The wider requirement wins: the label plus 16, or both buttons plus three
                // 8-pixel gaps. A 228-wide label and two 75-wide buttons give 244 against 174, so
                // the client area becomes 244 wide.
                int minWidthWithText = this.lbltext.Width + btnMarginHoriz;
                int minWidthWithButtons = (this.btnOne.Width + this.btnTwo.Width) + 8 * 3;

                if (minWidthWithText < minWidthWithButtons)
                {
                    this.ClientSize = new System.Drawing.Size(minWidthWithButtons, this.ClientSize.Height);
                }
                else
                {
                    this.ClientSize = new System.Drawing.Size(minWidthWithText, ClientSize.Height);
                }

                // Centres the label, never closer than 8 pixels to the left edge; in the 244
                // example, 122 - 114 = 8.
                int intLeft = (this.ClientSize.Width / 2 - this.lbltext.Width / 2);
                if (intLeft < 8)
                {
                    intLeft = 8;
                }
                this.lbltext.Location = new System.Drawing.Point(intLeft, btnMarginVert);

                // Centres the button pair: (244 - 174) / 2 = 35, so btnOne starts at 43 and btnTwo
                // at 43 + 75 + 8 = 126, both 8 pixels below the label.
                int btn1togetherX = (this.ClientSize.Width - minWidthWithButtons) / 2;
                intLeft = btn1togetherX + 8;
                this.btnOne.Location = new System.Drawing.Point(intLeft, lbltext.Bottom + btnMarginVert);

                intLeft = this.btnOne.Right + 8;
                this.btnTwo.Location = new System.Drawing.Point(intLeft, this.lbltext.Bottom + btnMarginVert);

                // The height ends 8 pixels under the buttons, after the extra label and button
                // heights added above.
                this.ClientSize = new System.Drawing.Size(this.ClientSize.Width, btnOne.Bottom + btnMarginVert);
                
                // Any value other than these two cases keeps the designer's CenterParent setting.
                switch (_startPos)
                {
                    case StartingPosition.CenterParent:
                        this.StartPosition = FormStartPosition.CenterParent;
                        break;

                    case StartingPosition.AboveMouse:
                        this.StartPosition = FormStartPosition.Manual;

                        System.Windows.Forms.Screen screen = System.Windows.Forms.Screen.FromPoint(mousePt);
                        // Centres the window horizontally on the pointer with its bottom edge at
                        // the pointer. With the pointer at (100, 50) and a 260x130 window this
                        // gives (-30, -80), which the checks below move to 5 pixels inside a
                        // working area that starts at (0, 0).
                        System.Drawing.Point locPt = new System.Drawing.Point(mousePt.X - this.Width / 2, mousePt.Y - this.Height);

                        if (locPt.X + this.Width > screen.WorkingArea.Right)
                        {
                            locPt.X = screen.WorkingArea.Right - this.Width - 5;
                        }
                        if (locPt.Y + this.Height > screen.WorkingArea.Bottom)
                        {
                            locPt.Y = screen.WorkingArea.Bottom - this.Height - 5;
                        }

                        // Left and top are checked after right and bottom, so a window larger than
                        // the working area keeps its top-left corner on screen.
                        if (locPt.X < screen.WorkingArea.Left)
                        {
                            locPt.X = screen.WorkingArea.Left + 5;
                        }

                        if (locPt.Y < screen.WorkingArea.Top)
                        {
                            locPt.Y = screen.WorkingArea.Top + 5;
                        }

                        this.Location = locPt;
                        break;
                }
            }
        }

        private void btnBtn1_Click(object sender, EventArgs e)
        {
            // Set before Close so that Show reads it after ShowDialog returns.
            this.result = MessageResult.Btn1;
            this.Close();
        }

        private void btnBtn2_Click(object sender, EventArgs e)
        {
            this.result = MessageResult.Btn2;
            this.Close();
        }
    }
}

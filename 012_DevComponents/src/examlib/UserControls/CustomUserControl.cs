/*
 * Base class for answer widgets hosted by QuestionAndAnswerControl; subclasses fill in the virtual
 * hooks for setting the question, layout, display, shutdown, scrolling, marking lock and
 * instruction text. Display checks for a question, queues the background-image load on the thread
 * pool, then marshals back to the UI thread to set the control's background and call
 * DisplayControl. The host injects itself through setParent and sets the LockedNoMoreAnswers flag
 * through LockAnswer. Subclasses raise LayoutAnswerControl to ask the host to re-centre them.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using System.Threading;
using examdata.client.examProperties;
using ClientExam;

namespace examlib.UserControls 
    {
    public class CustomUserControl : UserControl
    {
        public delegate void InvokeDelegate();
        protected Question _question;
        protected double displayScale = 1;
        protected int MaxWidth;
        protected int MaxHeight;
        private System.ComponentModel.IContainer components;
        public CustomUserControl()
            : base()
        {
            this.InitializeComponent();
            this.DoubleBuffered = true;
            // Forces creation of the window handle so InvokeRequired and BeginInvoke work before
            // the control is shown.
            IntPtr handle = this.Handle;
        }

        protected virtual void setQuestionToDisplay(Question value) {
        }

        public Question QuestionToDisplay
        {
            get { return _question; }
            set
            {
                if (value != null)
                {

                  // The base setter never stores the value itself, so an override of
                  // setQuestionToDisplay must set _question. Otherwise Display and calcMinSize see
                  // null and do nothing.
                  setQuestionToDisplay(value);
                }

            }
        }

        public virtual void calcMinSize() {
            if (_question != null) {
                examdata.client.examProperties.AnswerDetail answerDetail = _question.answerDetail;
                System.Drawing.Size sizerecq = new System.Drawing.Size(0,0);

                // uint.MaxValue marks a question with no background image, which leaves the
                // minimum size at 0x0.
                if (answerDetail.getBackgroundImageID() != uint.MaxValue) {
                    System.Drawing.Size bisize = answerDetail.getBackgroundImage().Size;
                    if (bisize.Width > sizerecq.Width) {
                        // Because the size starts at 0x0, an 800x600 background gives a MinSize of
                        // 800x600.
                        sizerecq = new System.Drawing.Size( bisize.Width, sizerecq.Height);
                    }
                    if (bisize.Height > sizerecq.Height) {
                        sizerecq = new System.Drawing.Size(sizerecq.Width, bisize.Height);
                    }
                }
                answerDetail.MinSize = sizerecq; 
                
            }
        }

        protected virtual void UpdateLayoutControl() {
        }

        public void UpdateLayout() {
            if (this.InvokeRequired)
            {
                this.BeginInvoke(new CustomUserControl.InvokeDelegate(this.UpdateLayout));
                return;
            }
            this.UpdateLayoutControl();
        }

        protected virtual void DisplayControl() {
        }

        public void Display() {
            if (_question != null) {          
                if (this.InvokeRequired)
                {
                    this.BeginInvoke(new CustomUserControl.InvokeDelegate(this.Display));
                    return;
                }
                // The image is fetched on a pool thread so the UI stays responsive. The state
                // argument is not read by the callback.
                ThreadPool.QueueUserWorkItem(getBackgroundImageThreaded,false);
               
            }
        }

        public virtual void showPanelForBackground() {
        }
        
               
        private void getBackgroundImageThreaded (object obTaltetraLogo) {           
            System.Drawing.Image _BackImage = _question.answerDetail.getBackgroundImage();
            SetBackgroundAndDisplayControl(_BackImage);              
        }
               
        private void SetBackgroundAndDisplayControl(object oImage) {
            if (this.InvokeRequired) {
                // Marshals back to the UI thread, since the background and child controls may only
                // be changed there.
                this.BeginInvoke((Action<object>)SetBackgroundAndDisplayControl, oImage);
                return;
            }
            // The control may be disposed while the image is still loading, so the result is
            // dropped in that case.
            if (!this.IsDisposed) {
                // Reset so that DisplayControl overrides can work out the extents again for this
                // display pass.
                MaxWidth = 0;
                MaxHeight = 0;
                System.Drawing.Image _BackImage = (System.Drawing.Image)oImage;

                if (_BackImage != null) {
                    this.BackgroundImage = _BackImage;
                    // None draws the image unscaled at the top-left, so its pixels line up with
                    // the control's coordinates.
                    this.BackgroundImageLayout = ImageLayout.None;
                        
                } else {
                    this.BackgroundImage = null;
                }

                DisplayControl();
            }
        }
        
               
            
	    public event EventHandler LayoutAnswerControl;
	    protected void OnLayoutAnswerControl(object obj, EventArgs args) {
		    // The host handles this by calling LayoutAnswer, which re-centres the widget in the
		    // answer panel.
		    if (LayoutAnswerControl != null) LayoutAnswerControl(obj, args);
	    }
            
        public void ShutDown() {
            // The subclass hook runs first, while its child controls are still present, and then
            // the children are removed.
            this.ControlShutDown();
            this.Controls.Clear();
        }

        protected virtual void ControlShutDown() {
        }

        internal virtual void lockDisplayforMarking(bool lockDisplay) {
        }

        internal virtual string HowToStr() {
            // The host shows this text in its description label, so an empty string leaves that
            // label blank.
            return "";
        }

        internal void setParent(QuestionAndAnswerControl qAControl) {
            parentCtrl = qAControl;
        }
        protected bool LockedNoMoreAnswers;
        internal void LockAnswer() {
            // Sets a flag for subclasses to read.
            LockedNoMoreAnswers = true;
        }

        protected QuestionAndAnswerControl parentCtrl;

        internal virtual void OnScroll(object sender, ScrollEventArgs e) {
            
        }

        private void InitializeComponent() {
            this.SuspendLayout();
            // 
            // CustomUserControl
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None;
            this.Name = "CustomUserControl";
            this.Size = new System.Drawing.Size(232, 215);
            this.ResumeLayout(false);
        }

    }
}

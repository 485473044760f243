/*
 * An editing version of the order/rank answer control, with three modes: editing the items, the
 * starting order or the correct order. ViewOnly sets exactly one mode flag and redraws.
 * DisplayControl then rebuilds a column of buttons from either the user-answer order or the
 * correct order. Drag handlers are attached only in start-order and correct-order modes. A drop
 * swaps two entries through moveButtonIndexes and saves the answer with updateMeInStore. In
 * correct-order mode the full correct array is captured when a drag starts and written back if the
 * drag leaves a button.
 */
using System;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;
using examdata.client.examProperties;
using examdata;
using examdata.client.examProperties.answers;
using examlib.UserControls;
using examlib.UserControls.OrderRankUI;
using examlib.UserControls.TrueFalseUI;
using examlib.Usercontrols;
using System.Threading;
namespace ClientExam.QuestionEditors.OrderRankUI
{
	public class EditOrderRankCtrl : OrderRankCtrl,IEditMode
	{
		/// <summary>
		/// Required designer variable.
		/// </summary>
		private System.ComponentModel.Container components = null;
		
		/// <summary>
		/// Mode flags read by DisplayControl and the drag overrides. While all three are false, the
		/// buttons show the user order and cannot be dragged.
		/// </summary>
		private bool EditItems = false;
		private bool EditStartOrder = false;
		private bool EditCorrect = false;

        /// <summary>
        /// Copy of the correct-order array taken in GeneralDoDrag and restored in myBut_DragLeave.
        /// It is only used in correct-order mode.
        /// </summary>
        private int[] CorrArray = null;

		public EditOrderRankCtrl()
		{
			//
			// Required for Windows Form Designer support
			//
			InitializeComponent();
		}
		public override void showPanelForBackground()
		{
			// The background panel uses Items mode, so the buttons are laid out but no drag
			// handlers are attached.
			ViewOnly(AnswerView.Items);
		}
		internal void ViewOnly(AnswerView val)
		{
			// All flags are cleared first so at most one mode is active. An AnswerView value not
			// matched below leaves all three false.
			EditCorrect = false;
			EditItems = false;
			EditStartOrder = false;

			switch(val)
			{
				case AnswerView.Items:
					EditItems = true;
					break;
				case AnswerView.StartOrder:
					EditStartOrder = true;
					break;
				case AnswerView.Correct:
					EditCorrect = true;
					break;
			}

			Display();
		}
		/// <summary>
		/// The panels are returned in a fixed order: items, start order, correct order, then the
		/// generic background-image panel.
		/// </summary>
		ClientExam.QuestionWizard.SuperEditPanel[] IEditMode.GetEditPanels()
		{
            // Unlike the other panels, this one is given the answer and owner through init rather
            // than through its constructor.
            ClientExam.QuestionWizard.OrderRankEditPanels.EditPanelOrderCorrectOrder editPanelOrderCorrectOrder = new ClientExam.QuestionWizard.OrderRankEditPanels.EditPanelOrderCorrectOrder();
            editPanelOrderCorrectOrder.init(_answer, this);
            
			ClientExam.QuestionWizard.SuperEditPanel[] pnl = {
				new ClientExam.QuestionWizard.OrderRankEditPanels.EditPanelOrderItems(_answer,this),
				new ClientExam.QuestionWizard.OrderRankEditPanels.EditPanelOrderStartOrder(_answer,this),
				editPanelOrderCorrectOrder,
																 new ClientExam.QuestionWizard.EditPanelGenericBackImg(_answer,this)
			};
			return pnl;
		}
		protected override void setQuestionToDisplay (Question value)
		{
			// A null question, or one whose answer is not an OrderRank, is ignored, and the
			// previous question stays displayed.
			if(value!=null)
			{
				if(value.answerDetail is OrderRank)
				{
					_question = value;
					_answer = (OrderRank)_question.answerDetail;
					UpdateLayout();
					Display();
				}
			}
		}
		public override void calcMinSize()
		{
			int min_height;
			int min_width;

			if(_question!=null)
			{
				Size sz = new Size(50,50);

				// With no answers and a background image ID of uint.MaxValue, the minimum stays at
				// 50x50. The code compares against uint.MaxValue to mean "no background image".
				if(_answer.AnswerCount==0 && _answer.getBackgroundImageID()==uint.MaxValue)
				{
					_answer.MinSize = sz;
					return;
				}

				if(_answer.AnswerCount>0)
				{
					// The buttons are stacked with 8 px gaps plus an 8 px top margin. For example,
					// a 30 px button height and 3 answers give (30+8)*3+8 = 122.
					min_height = (StaticValues.orderButSize.Height+8) * _answer.AnswerCount + 8;
					if(min_height>sz.Height)
						sz.Height = min_height;
					min_width = StaticValues.orderButSize.Width+16;
					if(min_width>sz.Width)
						sz.Width = min_width;
				}

				// The minimum grows to at least the background image's size on each axis, and
				// never shrinks below the button column.
				if(_answer.getBackgroundImageID()!=uint.MaxValue)
				{
					Size szBackImg = _answer.getBackgroundImage().Size;
					if(szBackImg.Width>sz.Width)
						sz.Width = szBackImg.Width;
					if(szBackImg.Height>sz.Height)
						sz.Height = szBackImg.Height;
				}

				_answer.MinSize = sz;
			}
		}
		protected override void DisplayControl()
		{
			this.BackColor = _answer.BackColor;
			this.SuspendLayout();
			// The handlers are unhooked before each old button is disposed, and the list is
			// emptied, so a redraw never leaves a button with handlers attached twice.
			this.Controls.Clear();
			foreach(CheckBox cb in AnswerRenderings)
			{
				cb.MouseDown -= new MouseEventHandler(GeneralDoDrag);
				cb.DragEnter -= new DragEventHandler(GeneralDragEnter);
				cb.DragLeave -= new EventHandler(myBut_DragLeave);
				cb.DragDrop -= new DragEventHandler(GeneralDragDrop);

				cb.Dispose();
			}
			AnswerRenderings.Clear();

			// make sure we don't get too many user answers (requested when clear used).
			if(_answer.UserCount!=_answer.AnswerCount)
			{
				// to ensure not too many - we clear!
				_answer.ClearUserAnswers();
				// The user order is reset to identity, with position i holding item i, so there is
				// exactly one user entry per answer.
				for(int i =0; i<_answer.AnswerCount; i++)
					_answer.addUserAnswer(i,i);
			}
			int x = 8;
			int y = 8;
			int j = 0;
			// Correct-order mode walks the correctCount entries of the correct order instead of
			// the user order.
			int n = _answer.UserCount;
			if(EditCorrect)
				n = _answer.correctCount;

            for (int i = 0; i < n; i++)
            {
                // m is an item index looked up from the chosen order array at row i.
                int m = EditCorrect ? _answer.getCorrectAnswer(i) : _answer.getUserAns(i);

                Item a = _answer.getAnswer(m);
                CheckBox cb = setupDragButton();

                if (!string.IsNullOrEmpty(a.Text))
                {
                    cb.Text = a.Text;
                }

                cb.Location = new Point(x, y);
                cb.Size = StaticValues.orderButSize;
                cb.ForeColor = _answer.ForeColor;
                cb.BackColor = _answer.BackColor;
                cb.Visible = true;

                // The tag holds the button's row position, which starts at 0 and increases by one
                // per row.
                cb.Tag = j;

                {
                    // The item image is loaded on a thread-pool thread, so the button may appear
                    // before its image does.
                    ThreadPool.QueueUserWorkItem(
                        new WaitCallback(DrawingUtils.SetDisplayImageThreaded), 
                        new object[] { a.ImageID, cb, a.MassStore });
                }
                this.Controls.Add(cb);
                AnswerRenderings.Add(cb);

                if (EditStartOrder || EditCorrect)
                {
                    cb.MouseDown += new MouseEventHandler(GeneralDoDrag);
                    cb.DragEnter += new DragEventHandler(GeneralDragEnter);
                    cb.DragLeave += new EventHandler(myBut_DragLeave);
                    cb.DragDrop += new DragEventHandler(GeneralDragDrop);
                }

                y += cb.Height + 8;
                ++j;
            }

            // The control is sized to the last button plus an 8 px margin, then widened or
            // heightened to fit the background image.
            if (AnswerRenderings.Count > 0)
            {
                CheckBox lastcb = (CheckBox)AnswerRenderings[AnswerRenderings.Count - 1];
                this.Size = new Size(lastcb.Right + 8, lastcb.Bottom + 8);

                if (_answer.getBackgroundImage() != null)
                {
                    Size sz = _answer.getBackgroundImage().Size;
                    if (this.Size.Width < sz.Width)
                        this.Width = sz.Width;
                    if (this.Size.Height < sz.Height)
                        this.Height = sz.Height;
                }
            }
            this.ResumeLayout();
            OnLayoutAnswerControl(new Object(), EventArgs.Empty);
        }
        protected override void moveButtonIndexes(int i, int j)
        {
            // The swap applies to whichever array is on screen, matching what DisplayControl
            // rendered.
            if (EditCorrect)
                _answer.swapCorrectAnswers(i, j);
            else
                _answer.swapUserAnswers(i, j);
        }

        protected override void GeneralDragDrop(object sender, DragEventArgs e)
        {
            // The answer is saved to the store after the base drop has done its reordering.
            base.GeneralDragDrop(sender, e);
            _answer.updateMeInStore();
        }

        protected override void myBut_DragLeave(object sender, EventArgs e)
        {
            // In correct-order mode, a drag leaving a button restores the array captured at drag
            // start and redraws, discarding any reordering made so far.
            if (EditCorrect)
            {
                _answer.setCorrArray(CorrArray);
                Display();
            }
            base.myBut_DragLeave(sender, e);

        }

        protected override void GeneralDoDrag(object sender, MouseEventArgs e)
        {
            if (EditCorrect)
            {
                // The correct array is captured before the base drag starts, and CurrUserArray is
                // cleared once the base call returns.
                CorrArray = _answer.getCorrFullArray();
                base.GeneralDoDrag(sender, e);
                CurrUserArray = null;
            }
            else
            {
                base.GeneralDoDrag(sender, e);
            }
        }

		protected override void Dispose( bool disposing )
		{
			if( disposing )
			{
				if (components != null) 
				{
					components.Dispose();
				}
			}
			base.Dispose( disposing );
		}

		#region Component Designer generated code
		/// <summary>
		/// Required method for Designer support - do not modify 
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			components = new System.ComponentModel.Container();
			// 
			// EditOrderRankCtrl
			// 
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;

		}
		#endregion

	}
}

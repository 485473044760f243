/*
 * Shows an order-rank answer as a column of buttons and lets an editor rearrange them in one of
 * three modes: viewing the items, setting the start order, or setting the correct order. ViewOnly
 * picks the mode and redraws. DisplayControl then rebuilds the buttons from either the user order
 * or the correct order, and hooks drag events only in the two ordering modes. Drag handling is
 * inherited; moveButtonIndexes sends each swap to the array the current mode shows, and a finished
 * drop saves the answer to the store. In correct-order mode the correct array is snapshotted when
 * a drag starts and put back if the drag leaves a button.
 */
using System;
using System.Drawing;
using System.Threading;
using System.Windows.Forms;
using ClientExam;
using ClientExam.QuestionWizard;
using ClientExam.QuestionWizard.OrderRankEditPanels;
using examdata;
using examdata.client.examProperties;
using examdata.client.examProperties.answers;
using examlib.Usercontrols;
using examlib.UserControls;
using examlib.UserControls.OrderRankUI;

namespace ClientExam.QuestionEditors.OrderRankUI
{
	public class EditOrderRankCtrl : OrderRankCtrl, IEditMode
	{

		/// <summary>
		/// Mode flags set by ViewOnly; at most one is true, and with all three false the buttons
		/// are drawn without drag handlers.
		/// </summary>
		private bool EditItems;
		private bool EditStartOrder;
		private bool EditCorrect;
		/// <summary>
		/// Copy of the correct-order array taken when a drag starts in correct-order mode, used by
		/// myBut_DragLeave to restore that order.
		/// </summary>
		private int[] CorrArray;

		private System.ComponentModel.IContainer components = null;

		public EditOrderRankCtrl()
		{
			InitializeComponent();
		}

		#region AnswerEditor
		public override void showPanelForBackground()
		{
			ViewOnly(AnswerView.Items);
		}

		/// <summary>
		/// Clears all three flags before setting one, so a value outside the three cases leaves a
		/// read-only view; the control redraws at once.
		/// </summary>
		internal void ViewOnly(AnswerView val)
		{
			EditCorrect = false;
			EditItems = false;
			EditStartOrder = false;
			switch (val)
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
		/// Returns the four editor panels in a fixed order: items, start order, correct order,
		/// background image; the correct-order panel is set up through init rather than its
		/// constructor.
		/// </summary>
		SuperEditPanel[] IEditMode.GetEditPanels()
		{
			EditPanelOrderCorrectOrder corr = new EditPanelOrderCorrectOrder();
			corr.init(_answer, this);
			SuperEditPanel[] res = new SuperEditPanel[4];
			res[0] = new EditPanelOrderItems(_answer, this);
			res[1] = new EditPanelOrderStartOrder(_answer, this);
			res[2] = corr;
			res[3] = new EditPanelGenericBackImg(_answer, this);
			return res;
		}
		#endregion

		protected override void setQuestionToDisplay(examdata.client.examProperties.Question value)
		{
			// A null question, or one whose answer is not an order rank, is ignored and the
			// previous question stays shown.
			if (value != null && value.answerDetail is examdata.client.examProperties.answers.OrderRank)
			{
				this._question = value;
				this._answer = (OrderRank)this._question.answerDetail;

				this.UpdateLayout();
				Display();
			}
		}

		public override void calcMinSize()
		{
			if (this._question != null)
			{
				Size Min = new Size(50, 50);

				// An image ID of uint.MaxValue means no background image; with no answers and no
				// image the minimum stays 50 by 50.
				if (this._answer.AnswerCount == 0 && this._answer.getBackgroundImageID() == uint.MaxValue)
				{
					this._answer.MinSize = Min;
					return;
				}

				if (this._answer.AnswerCount > 0)
				{
					//add the minimum height, plus 8 for padding at the top.
					int tempHeight = (StaticValues.orderButSize.Height + 8) * _answer.AnswerCount + 8;
					// For example, a button height of 30 with three answers gives (30 + 8) * 3 + 8
					// = 122, which replaces the 50 floor.
					if (tempHeight > Min.Height)
						Min.Height = tempHeight;

					int tempWidth = StaticValues.orderButSize.Width + 16;
					if (tempWidth > Min.Width)
						Min.Width = tempWidth;
				}
				// A background image larger than the stacked buttons raises the minimum to the
				// image width or height.
				if (this._answer.getBackgroundImageID() != uint.MaxValue)
				{
					Size imageSize = this._answer.getBackgroundImage().Size;
					if (imageSize.Width > Min.Width)
						Min.Width = imageSize.Width;
					if (imageSize.Height > Min.Height)
						Min.Height = imageSize.Height;
				}
				this._answer.MinSize = Min;
			}
		}

		#region DisplayControl

		protected override void DisplayControl()
		{
			this.BackColor = _answer.BackColor;
			this.SuspendLayout();
			//Clear existing control array
			this.Controls.Clear();
			// Handlers are removed before each old button is disposed, so no discarded button
			// stays wired to this control's drag code.
			foreach (CheckBox box in AnswerRenderings)
			{
				box.MouseDown -= this.GeneralDoDrag;
				box.DragEnter -= this.GeneralDragEnter;
				box.DragLeave -= this.myBut_DragLeave;
				box.DragDrop -= this.GeneralDragDrop;
				box.Dispose();
			}
			AnswerRenderings.Clear();

			int i;
			// If the stored user order has a different length from the item list, it is reset to
			// the identity order; for example, three items give 0, 1, 2.
			if (_answer.UserCount != _answer.AnswerCount)
			{
				_answer.ClearUserAnswers();
				for (i = 0; i < _answer.AnswerCount; i++)
				{
					_answer.addUserAnswer(i, i);
				}
			}

			//displayed in the user order modify the tag to be location array.

			int x = 8;
			int y = 8;

			int j = 0;
			int count = _answer.UserCount;

			// Correct-order mode walks the correct array instead of the user order, so the button
			// count follows correctCount.
			if (EditCorrect)
				count = _answer.correctCount;

			while (j < count)
			{
				int currAns = EditCorrect ? _answer.getCorrectAnswer(j) : _answer.getUserAns(j);

				Item ans = _answer.getAnswer(currAns);
				CheckBox myBut = setupDragButton();

				if (!string.IsNullOrEmpty(ans.Text))
				{
					myBut.Text = ans.Text;
				}

				myBut.Location = new Point(x, y);
				myBut.Size = StaticValues.orderButSize;
				myBut.ForeColor = _answer.ForeColor;
				myBut.BackColor = _answer.BackColor;
				myBut.Visible = true;
				// Tag holds the display position j, not the item index.
				myBut.Tag = j;
				
				// The button image is loaded on a thread-pool thread, so building the column does
				// not wait for it.
				ThreadPool.QueueUserWorkItem(DrawingUtils.SetDisplayImageThreaded, new object[] { ans.ImageID, myBut, ans.MassStore });

				this.Controls.Add(myBut);
				AnswerRenderings.Add(myBut);

				// Only the two ordering modes can drag; item mode draws the same buttons with no
				// handlers.
				if (EditStartOrder || EditCorrect)
				{
					myBut.MouseDown += new MouseEventHandler(this.GeneralDoDrag);
					myBut.DragEnter += new DragEventHandler(this.GeneralDragEnter);
					myBut.DragLeave += new EventHandler(this.myBut_DragLeave);
					myBut.DragDrop += new DragEventHandler(this.GeneralDragDrop);
				}

				y += myBut.Height + 8;
				j++;
			}
			//Set Control Size here
			if (AnswerRenderings.Count > 0)
			{
				// The control is sized to the last button plus an 8-pixel margin, then grown to
				// any background image; with no buttons the size is left as it was.
				CheckBox lastBox = AnswerRenderings[AnswerRenderings.Count - 1];
				this.Size = new Size(lastBox.Right + 8, lastBox.Bottom + 8);

				if (_answer.getBackgroundImage() != null)
				{
					var imageSize = _answer.getBackgroundImage().Size;
					if (this.Size.Width < imageSize.Width)
						this.Width = imageSize.Width;
					if (this.Size.Height < imageSize.Height)
						this.Height = imageSize.Height;
				}
			}
			this.ResumeLayout();
			this.OnLayoutAnswerControl(new object(), EventArgs.Empty);
		}

		#endregion DisplayControl

		#region INDEX SWAPPING STUFFS

		/// <summary>
		/// Swaps in the correct array in correct-order mode and in the user order otherwise,
		/// matching the array DisplayControl drew from.
		/// </summary>
		protected override void moveButtonIndexes(int i, int j)
		{
			if (EditCorrect)
				_answer.swapCorrectAnswers(i, j);
			else
				_answer.swapUserAnswers(i, j);
		}

		protected override void GeneralDragDrop(object sender, DragEventArgs e)
		{
			base.GeneralDragDrop(sender, e);
			// Saves the answer after the base class has applied the drop.
			this._answer.updateMeInStore();
		}
		protected override void myBut_DragLeave(object sender, EventArgs e)
		{
			if (EditCorrect)
			{//restore to default answers, dirty correct answer changing.
				// Puts back the correct array saved when the drag began and redraws, so the column
				// returns to its order from the start of the drag.
				_answer.setCorrArray(CorrArray);
				Display();
			}
			base.myBut_DragLeave(sender, e);
		}
		protected override void GeneralDoDrag(object sender, MouseEventArgs e)
		{
			if (EditCorrect)
			{
				// The snapshot must be taken before the base starts the drag, so myBut_DragLeave
				// has an order to restore.
				CorrArray = _answer.getCorrFullArray();
				base.GeneralDoDrag(sender, e);
				CurrUserArray = null;
			}
			else
				base.GeneralDoDrag(sender, e);
		}

		#endregion

		#region Component Designer generated code

		/// <summary> 
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose(bool disposing)
		{
			if (disposing)
			{
				if (components != null)
					components.Dispose();
			}
			base.Dispose(disposing);
		}

		#region Component Designer generated code
		/// <summary> 
		/// Required method for Designer support - do not modify 
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			this.components = new System.ComponentModel.Container();
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
		}
		#endregion

		#endregion
	}
}

/*
 * Shows a drag-and-drop question as child item controls for the user's answer boxes, the answer
 * tiles and the storyboard background, and shrinks them to fit the parent when its answer area is
 * smaller than the question's minimum size. setQuestionToDisplay stores the question and its
 * DragDrop detail, then calls UpdateLayout and Display. DisplayControl clears and rebuilds the
 * three item lists from that detail. Mouse handlers on user and answer items move the item being
 * dragged inside this control. On release, it is swapped with the first user box it overlaps and
 * then put back where the press began. The lockDisplay4Mark flag keeps dragging off for items
 * created after a lock.
 */
namespace examlib.UserControls.DragDropUI
{
	using System;
	using System.Collections;
	using System.Collections.Generic;
	using System.ComponentModel;
	using System.Drawing;
	using System.Windows.Forms;
	using System.Windows.Forms.VisualStyles;
	using System.Xml.Schema;
	using examdata.client.examProperties;
	using examdata.client.examProperties.answers;
	using examlib.Usercontrols;
	using examlib.UserControls.Draggable;
	using utils;
	using ClientExam;
	using examdata;

	public class DragDropControl : CustomUserControl
	{
		protected DragDrop _answer;
		/// <summary>
		/// Answer tiles; they get drag handlers but are never swap targets.
		/// </summary>
		protected List<DraggableItemControl> AnswerDraggableItems = new List<DraggableItemControl>();
		/// <summary>
		/// User answer boxes; they are both draggable and the only drop targets, and the Paint
		/// handler outlines the hidden ones.
		/// </summary>
		protected List<DraggableItemControl> UserLocNonDragItems = new List<DraggableItemControl>();
		/// <summary>
		/// Storyboard background items; they get no mouse handlers.
		/// </summary>
		protected List<DraggableItemControl> StoryBoardItems = new List<DraggableItemControl>();
		/// <summary>
		/// Mouse point at press; each move offsets the item by the current mouse point minus this
		/// one.
		/// </summary>
		private Point previousLocation = new Point(-1, -1);
		private Point originalLocation = new Point(-1, -1);
		/// <summary>
		/// Remembered so items built by a later DisplayControl also start non-draggable.
		/// </summary>
		private bool lockDisplay4Mark;
		/// <summary>
		/// Kept so each rescale starts from the unscaled image rather than shrinking an already
		/// shrunk copy.
		/// </summary>
		private Image originalBackgroundImage;
		private Image scaledBackgroundImage;

		public DragDropControl() : base()
		{
			InitializeComponent();
			Name = "DragDropStoryboardControl";
		}

				internal override string HowToStr()
		{
			return ClientShell.getLanguagePhrase("Drag the answers between colored boxes until you are happy with the answer.");
		}

				internal override void OnScroll(object sender, ScrollEventArgs e)
		{
		}

		/// <summary>
		/// A question whose answerDetail is not DragDrop is ignored, and the previous question
		/// stays shown.
		/// </summary>
		protected override void setQuestionToDisplay(Question value)
		{
			if (value.answerDetail is DragDrop)
			{
				_question = value;
				_answer = (DragDrop)_question.answerDetail;
				UpdateLayout();
				Display();
			}
		}

                protected override void DisplayControl()
		{
			if (_question != null)
			{
				StoryBoardItems.Clear();
				UserLocNonDragItems.Clear();
				AnswerDraggableItems.Clear();
				// The old items are disposed once removed, so their handles do not build up.
				ArrayList oldItems = new ArrayList(Controls);
				Controls.Clear();
				foreach (Control old in oldItems)
				{
					if (old is DraggableItemControl)
						old.Dispose();
				}

				Size minSize = _answer.MinSize;
				displayScale = 1.0; // default scale to 1
				if (parentCtrl != null)
				{
					// Scaling happens only when either dimension is short; otherwise displayScale
					// stays 1 and the minimum size is used as is.
					if (parentCtrl.WidthAnswer < minSize.Width ||
						 parentCtrl.HeightAnswer < minSize.Height)
					{
						// figure out new scaling
						double scaleW = (double)parentCtrl.WidthAnswer / minSize.Width;
						double scaleH = (double)parentCtrl.HeightAnswer / minSize.Height;
						// The smaller ratio is used so both dimensions fit, e.g. minimum 800x600
						// in a 400x450 area gives 0.5 and 0.75, so 0.5 is used and minSize becomes
						// 400x300.
						if (scaleW < scaleH)
							displayScale = scaleW;
						else
							displayScale = scaleH;
						minSize = new Size((int)Math.Truncate(minSize.Width * displayScale),
											(int)Math.Truncate(minSize.Height * displayScale));
						if (BackgroundImage != null)
						{
							// A background image other than the scaled copy is taken to be a new
							// original.
							if (BackgroundImage != scaledBackgroundImage)
								originalBackgroundImage = BackgroundImage;
							Size scaleImageSize = new Size((int)Math.Truncate(originalBackgroundImage.Width * displayScale),
															(int)Math.Truncate(originalBackgroundImage.Height * displayScale));
							// The background image is replaced with a shrunk copy of the original
							// image on every display that needs scaling; the previous copy is
							// disposed.
							Image oldScaledImage = scaledBackgroundImage;
							scaledBackgroundImage = DrawingUtils.resizeImage(originalBackgroundImage, scaleImageSize);
							BackgroundImage = scaledBackgroundImage;
							if (oldScaledImage != null)
								oldScaledImage.Dispose();
						}
					}
				}
				// The control is sized to exactly the (possibly scaled) minimum.
				MinimumSize = minSize;
				Size = MinimumSize;
				Font = DrawingUtils.getFontFromNameAndSize(_answer.FontFamily, _answer.FontSize);
				BackColor = _answer.BackColor;
				addUserAnswers(_answer.UserAnswers);
				addAnswers(_answer.Answers);

				if (_answer.Storyboard != null)
				{
					foreach (ItemLocation storyboard in _answer.Storyboard)
					{
						DraggableItemControl item = new DraggableItemControl(_answer.massStore, storyboard,
											DraggableType.BACKGROUND, false, false, displayScale, this.Font);
						item.ForeColor = _answer.ForeColor;
						Controls.Add(item);
						// The last child index is the back of the z-order, so user and answer
						// items draw over the storyboard.
						Controls.SetChildIndex(item, Controls.Count - 1);
						StoryBoardItems.Add(item);
						// MaxWidth and MaxHeight only grow here, to the furthest right and bottom
						// edges of the items added.
						MaxWidth = (MaxWidth >= item.Right ? MaxWidth : item.Right);
						MaxHeight = (MaxHeight >= item.Bottom ? MaxHeight : item.Bottom);
					}
				}
			}
			// Raised even when no question is set.
			OnLayoutAnswerControl(new object(), EventArgs.Empty);
		}

		protected void addUserAnswers(List<ItemLocation> UserAnswers)
		{
			foreach (ItemLocation storyboard in UserAnswers)
			{
				DraggableItemControl item = new DraggableItemControl(_question.answerDetail.massStore, storyboard,
										DraggableType.USER, false, false, displayScale, this.Font);
				item.ForeColor = _question.answerDetail.ForeColor;
				Controls.Add(item);
				AddHandlers(item);
				UserLocNonDragItems.Add(item);
				MaxWidth = (item.Right <= MaxWidth ? MaxWidth : item.Right);
				MaxHeight = (item.Bottom <= MaxHeight ? MaxHeight : item.Bottom);
			}
		}

		protected void addAnswers(List<ItemLocation> Answers)
		{
			foreach (ItemLocation storyboard in Answers)
			{
				DraggableItemControl item = new DraggableItemControl(_question.answerDetail.massStore, storyboard,
										DraggableType.ANSWER, false, false, displayScale, this.Font);
				Controls.Add(item);
				AddHandlers(item);
				AnswerDraggableItems.Add(item);
				MaxWidth = (item.Right <= MaxWidth ? MaxWidth : item.Right);
				MaxHeight = (item.Bottom <= MaxHeight ? MaxHeight : item.Bottom);
			}
		}

		private void AddHandlers(DraggableItemControl c)
		{
			// Lock is applied before handlers are attached so rebuilt items honour an earlier
			// lockDisplayforMarking call.
			if (lockDisplay4Mark)
				c.Draggable = false;
			c.ItemMouseMove += c_ItemMouseMove;
			c.ItemMouseDown += c_ItemMouseDown;
			c.ItemMouseUp += c_ItemMouseUp;
		}

		private void c_ItemMouseMove(object sender, MouseEventArgs e)
		{
			DraggableItemControl parent = sender as DraggableItemControl;
			if (parent != null && parent.Dragging)
			{
				Log.LogMessage("exam.client.DDsuper", LogLevel.Verbose, "dragging item start loc=" + parent.Location);
				Point p = parent.Location;
				// The offset is the mouse movement since the press.
				p.Offset(e.Location.X - previousLocation.X, e.Location.Y - previousLocation.Y);
				// Keeps the item inside this control's client area.
				parent.Location = ValidateLocation(p, parent);
				// Keeps the dragged item above the others while it moves.
				parent.BringToFront();
				Log.LogMessage("exam.client.DDsuper", LogLevel.Verbose, "dragging item start loc=" + parent.Location);
			}
		}

		private void c_ItemMouseDown(object sender, MouseEventArgs e)
		{
			DraggableItemControl parent = sender as DraggableItemControl;
			if (parent != null && parent.Dragging)
			{
				// The placeholder is removed again in c_ItemMouseUp.
				parent.GeneratePlaceholder();
				previousLocation = e.Location;
				originalLocation = parent.Location;
			}
		}

		private void c_ItemMouseUp(object sender, MouseEventArgs e)
		{
			// While LockedNoMoreAnswers is set, a release is ignored entirely.
			if (!LockedNoMoreAnswers)
			{
				DraggableItemControl parent = sender as DraggableItemControl;
				if (parent != null && parent.Dragging)
				{
					Log.LogMessage("exam.client.DDsuper", LogLevel.Verbose, "dragItem bounds=" + parent.Bounds);
					foreach (DraggableItemControl r in UserLocNonDragItems)
					{
						Log.LogMessage("exam.client.DDsuper", LogLevel.Verbose, "r bounds=" + r.Bounds);
						// Only the first overlapping user box is used, and the check against
						// itself stops a user item from swapping with itself.
						if (parent.Bounds.IntersectsWith(r.Bounds) && r != parent)
						{
							r.swapItemObj(parent);
							break;
						}
					}
					parent.closePlaceholder();
					// The dragged control always returns to its starting point; the exchange
					// itself is left to swapItemObj.
					parent.Location = originalLocation;
				}
			}
		}

		/// <summary>
		/// Clamps left and top to 0, then right and bottom to the parent's size; e.g. parent width
		/// 400, item width 100 and X 350 gives X 300. An item wider than the parent ends up with a
		/// negative X, because the right-edge clamp runs last.
		/// </summary>
		private Point ValidateLocation(Point p, Control sender)
		{
			Control parent = sender.Parent;
			if (p.X < 0)
				p.X = 0;
			if (p.Y < 0)
				p.Y = 0;
			if (p.X + sender.Width > parent.Width)
				p.X = parent.Width - sender.Width;
			if (p.Y + sender.Height > parent.Height)
				p.Y = parent.Height - sender.Height;

			return p;
		}

		// outline each hidden user box in the drag-drop user colour
		protected void DragDropBackgroundControl_Paint(object sender, PaintEventArgs e)
		{
			foreach (DraggableItemControl r in UserLocNonDragItems)
			{
				if (!r.Visible)
				{
					Rectangle rect = r.Bounds;
					// Shrinking by one pixel on each side keeps the 2-pixel pen inside the box's
					// bounds.
					rect.Inflate(-1, -1);
					e.Graphics.DrawRectangle(new Pen(Theme.DragDropUserCol, 2), rect);
				}
			}
		}

		protected override void UpdateLayoutControl()
		{
		}

		internal override void lockDisplayforMarking(Boolean lockDisplay)
		{
			// Affects only the items that exist now; the flag stored below covers items built
			// later.
			foreach (Control c in Controls)
			{
				DraggableItemControl d = c as DraggableItemControl;
				if (d != null)
					d.Draggable = !lockDisplay;
			}
			lockDisplay4Mark = lockDisplay;
		}

		protected override void ControlShutDown()
		{
			// The collection is copied because items are removed from Controls while it is being
			// looped over.
			foreach (Control c in new ArrayList(Controls))
			{
				if (c is DraggableItemControl)
				{
					Controls.Remove(c);
					c.Dispose();
				}
			}
		}

		#region Component Designer generated code

		/// <summary> 
		/// Required designer variable.
		/// </summary>
		private IContainer components = null;

		/// <summary> 
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose(bool disposing)
		{
			if (disposing && (components != null))
			{
				components.Dispose();
			}
			base.Dispose(disposing);
		}

		private void InitializeComponent()
		{
			// 
			// DragDropControl
			// 
			this.SuspendLayout();
			this.AutoScaleDimensions = new SizeF(6F, 13F);
			this.AutoScaleMode = AutoScaleMode.None;
			this.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
			this.MinimumSize = new Size(150, 150);
			this.Paint += new PaintEventHandler(this.DragDropBackgroundControl_Paint);
			this.ResumeLayout(false);
		}
		#endregion
	}
}

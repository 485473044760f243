/*
 * Shows a drop-down answer to the student. Each text fragment of the answer becomes a label, and
 * each gap between two fragments on the same line becomes a combo box filled from that gap's
 * option list. setQuestionToDisplay accepts only DropDown answers and rebuilds the control.
 * DisplayControl tears down and recreates every label and combo box, then LayoutBoxes flows them
 * left to right and sizes the control. A choice made in a combo box is written straight back to
 * the answer model under the gap's fragment index, unless answering is locked.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using System.Drawing;
using examlib.Usercontrols;
using examdata.client.examProperties;
using examdata.client.examProperties.answers;
using DevComponents.DotNetBar;
using DevComponents.DotNetBar.Controls;
using ClientExam;

namespace examlib.UserControls.DropDownUI
{
	public class DropDownControl : CustomUserControl
	{
		/// <summary>
		/// Answer model shared with the edit subclass; it is assigned only when the shown question
		/// carries a DropDown answer.
		/// </summary>
		protected examdata.client.examProperties.answers.DropDown _answer;

		/// <summary>
		/// Combo boxes keyed by the index of the text fragment they follow; a fragment that ends a
		/// line, or is the last one, has no entry.
		/// </summary>
		Dictionary<int, ComboBoxEx> dropDownList = new Dictionary<int, ComboBoxEx>();

		List<LabelX> listText = new List<LabelX>();
		/// <summary>
		/// Kept so that combo boxes created by a later rebuild also start disabled, not just the
		/// ones present when the lock was set.
		/// </summary>
		private bool lockDisplay;

		public DropDownControl()
			: base()
		{
			InitializeComponent();
		}

		/// <summary>
		/// The title that describes how to answer the question.
		/// </summary>
		/// <returns>string</returns>
		internal override string HowToStr()
		{
			return ClientShell.getLanguagePhrase("select the correct answer from the drop down's.");
		}

		internal override void OnScroll(object sender, ScrollEventArgs e)
		{ }

		protected override void setQuestionToDisplay(Question value)
		{
			if (value.answerDetail is DropDown)
			{
				_question = value;
				_answer = (DropDown)_question.answerDetail;
				UpdateLayout();
				Display();
			}
		}

		protected override void UpdateLayoutControl()
		{
		}

		protected override void DisplayControl()
		{
			// Old controls are disposed, not only removed, because every display builds a fresh
			// set.
			foreach (LabelX old in listText)
				old.Dispose();
			foreach (ComboBoxEx old in dropDownList.Values)
				old.Dispose();
			this.Controls.Clear();
			listText.Clear();
			dropDownList.Clear();

			this.BackColor = _answer.BackColor;
			this.Font = DrawingUtils.getFontFromNameAndSize(_answer.FontFamily, _answer.FontSize);

			using (Graphics g = CreateGraphics())
			{
				int itemheight = 25;
				int wid = 20;

				string[] texth = _answer.Strings;
				for (int i = 0; i < texth.Length; i++)
				{
					LabelX label = new LabelX();
					label.BackColor = _answer.BackColor;

					// if the given foreground color and the background color are the same use a inverse color for better visability
					if (_answer.ForeColor == _answer.BackColor)
					{
						// This writes the inverted color into the answer model itself, so later
						// rebuilds see different colors and skip the swap.
						_answer.ForeColor = DrawingUtils.GetInverseColor(_answer.ForeColor);
					}

					label.ForeColor = _answer.ForeColor;
					label.Text = texth[i];
					label.AutoSize = true;
					this.Controls.Add(label);
					label.Show();
					listText.Add(label);

					// A box follows fragment i only when another fragment comes after it and i
					// does not end a line. With three fragments and a break after fragment 0, only
					// one box is made, after fragment 1.
					if (i < texth.Length - 1 && !_answer.isNewLine(i))
					{
						ComboBoxEx comboBox1 = createComboBoxEx();
						comboBox1.Name = "list " + i;
						comboBox1.TabIndex = i;
						comboBox1.DropDownStyle = ComboBoxStyle.DropDownList;
						comboBox1.Items.AddRange(_answer.getAnswerList(i).ToArray());
						// The stored choice is restored before the handler is attached, so loading
						// it does not write it back to the model.
						comboBox1.SelectedIndex = _answer.getUserAnswerIndex(i);
						comboBox1.SelectedIndexChanged += new System.EventHandler(dropDownList_SelectedIndexChanged);

						//get width of widest item
						int maxWid = 10;
						int curWid;
						foreach (string str in comboBox1.Items)
						{
							curWid = (int)g.MeasureString(str, this.Font).Width;
							if (curWid > maxWid)
							{
								maxWid = curWid;
							}
						}

						// With options measuring 34 and 52 pixels, the box is 52 + 20 = 72 pixels
						// wide and 25 high.
						comboBox1.Size = new Size(maxWid + wid, itemheight);

						if (lockDisplay)
						{
							comboBox1.Enabled = false;
						}
						dropDownList.Add(i, comboBox1);
						this.Controls.Add(comboBox1);
					}
				}
			}

			LayoutBoxes();

			// Reset the Scroll
			OnLayoutAnswerControl(new Object(), EventArgs.Empty);
		}

		private void LayoutBoxes()
		{
			int MARGIN = 5;
			int spot = MARGIN;
			int line = 5;
			int itemheight = 25;

			// Labels and boxes flow left to right from a 5-pixel margin. A label at x 5 that is 40
			// wide moves the spot to 45, and a 72-wide box there moves it to 45 + 72 + 8 = 125.
			for (int i = 0; i < listText.Count; i++)
			{
				LabelX text = listText[i];
				text.Location = new Point(spot, line);
				spot = text.Right;
				// MaxWidth and MaxHeight are only raised here, never reset, so they track the
				// furthest right and bottom edges reached.
				MaxWidth = MaxWidth < text.Location.X + text.Size.Width ? text.Location.X + text.Size.Width : MaxWidth;
				MaxHeight = MaxHeight < text.Location.Y + text.Size.Height ? text.Location.Y + text.Size.Height : MaxHeight;
				if (_answer.isNewLine(i))
				{
					// A line break moves down three item heights (75 pixels) and back to the left
					// margin.
					line += itemheight * 3;
					spot = MARGIN;
				}
				else
				{
					if (i < listText.Count - 1)
					{
						ComboBoxEx cb = dropDownList[i];
						cb.Location = new Point(spot, line);
						spot = cb.Right + 8;
						MaxWidth = MaxWidth < cb.Location.X + cb.Size.Width ? cb.Location.X + cb.Size.Width : MaxWidth;
						MaxHeight = MaxHeight < cb.Location.Y + cb.Size.Height ? cb.Location.Y + cb.Size.Height : MaxHeight;
					}
				}
			}

			// Any image ID other than UInt32.MaxValue counts as a background image, and the
			// control grows to cover that image's size.
			if (_answer.getBackgroundImageID() != UInt32.MaxValue)
			{
				Size s = _answer.getBackgroundImage().Size;
				if (s.Width > MaxWidth)
				{
					MaxWidth = s.Width;
				}
				if (s.Height > MaxHeight)
				{
					MaxHeight = s.Height;
				}
			}

			this.MinimumSize = new Size(MaxWidth, MaxHeight);
			this.Size = MinimumSize;
		}

		protected static ComboBoxEx createComboBoxEx()
		{
			return new ComboBoxEx
			{
				Anchor = AnchorStyles.Top | AnchorStyles.Left,
				DisplayMember = "Text",
				DrawMode = DrawMode.OwnerDrawFixed,
				FormattingEnabled = true,
				ItemHeight = 14,
				Style = eDotNetBarStyle.Metro
			};
		}

		protected override void ControlShutDown()
		{
		}

		internal override void lockDisplayforMarking(bool _lockDisplay)
		{
			Console.WriteLine(this.GetHashCode());
			// Boxes already built are toggled now; the stored flag covers boxes built later.
			foreach (ComboBoxEx cb in this.dropDownList.Values)
			{
				cb.Enabled = !_lockDisplay;
			}
			lockDisplay = _lockDisplay;
		}

		protected virtual void dropDownList_SelectedIndexChanged(object sender, EventArgs e)
		{
			if (!LockedNoMoreAnswers && sender is ComboBoxEx)
			{
				ComboBoxEx cbx = (ComboBoxEx)sender;

				// The sender is matched back to its fragment index so the chosen option index is
				// stored for the right gap.
				foreach (int i in dropDownList.Keys)
				{
					if (cbx == dropDownList[i])
					{
						_answer.setUserAnswer(cbx.SelectedIndex, i);
					}
				}
			}
		}

		protected override void Dispose(bool disposing)
		{
			// Disposes the designer's component container before the base class disposal.
			if (disposing && (components != null))
			{
				components.Dispose();
			}
			base.Dispose(disposing);
		}


		#region Designer generated code

		private System.ComponentModel.IContainer components;

		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			this.SuspendLayout();
			// 
			// DropDownControl
			// 
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None;
			this.AutoSize = true;
			this.Name = "DropDownControl";
			this.Size = new System.Drawing.Size(398, 118);
			this.ResumeLayout(false);

		}
		#endregion
	}
}

/*
 * Edits a drop-down answer in place, switching between a student-style preview and an editing
 * view. In the editing view each text fragment becomes a text box and each gap becomes a button
 * showing that gap's correct answer. Typing, Enter, Delete, Backspace and double-clicking a
 * selection change the answer model, save it and redisplay. Clicking a gap button toggles a popup
 * list editor placed in screen coordinates; the popup is closed or moved when the form moves,
 * scrolls or redraws. show and hide attach and detach the parent resize and form move handlers,
 * and ControlShutDown detaches the context menu handlers.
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
	public class EditDropDownCtrl : DropDownControl, IEditMode
	{
		/// <summary>
		/// Text boxes in fragment order; each Tag holds its fragment index.
		/// </summary>
		List<TextBoxX> listTextBox = new List<TextBoxX>();
		/// <summary>
		/// Gap buttons keyed by the index of the fragment they follow.
		/// </summary>
		Dictionary<int, ButtonX> listCombos = new Dictionary<int, ButtonX>();
		/// <summary>
		/// Line-break remove buttons keyed by the fragment index that ends the line; rebuilt on
		/// every display.
		/// </summary>
		Dictionary<int, ButtonX> listRemove = new Dictionary<int, ButtonX>();
		/// <summary>
		/// Fragment index whose text box gets focus after the next layout; -1 means none.
		/// </summary>
		int StrToSel = -1;
		/// <summary>
		/// The single open popup list editor, or null.
		/// </summary>
		ItemListctrl dlg;

		#region Right Click Menu
		private ContextMenuStrip rightClickMenu;
		private ToolStripMenuItem deleteItem;
		#endregion
		#region event counting
		/// <summary>
		/// Count how many times each group of handlers is attached, so show attaches the size and
		/// move handlers only once.
		/// </summary>
		int mainEveCt = 0;
		int sizemoveEveCt = 0;
		#endregion

		/// <summary>
		/// True only when ViewOnly was given AnswerView.Answers; otherwise the base class preview
		/// is drawn.
		/// </summary>
		private bool EditAnswers;

		public EditDropDownCtrl()
			: base()
		{
			rightClickMenu = new ContextMenuStrip();
			deleteItem = new ToolStripMenuItem();

			rightClickMenu.Items.AddRange(new ToolStripItem[] { deleteItem });
			rightClickMenu.Size = new Size(153, 48);
			deleteItem.Size = new Size(152, 22);
			deleteItem.Text = ClientShell.getLanguagePhrase("Delete");

			deleteItem.Click += this.deleteTool_Click;
			rightClickMenu.MouseLeave += this.rightClickMenu_MouseLeave;
			mainEveCt++;
		}

		private void rightClickMenu_MouseLeave(object sender, EventArgs e)
		{
			// Detaching the menu stops a later right-click on the control from showing it without
			// a target button.
			this.ContextMenuStrip = null;
			deleteItem.Tag = null;
			rightClickMenu.Hide();
		}

		public void show()
		{
			// Requires a parent, and the handlers are attached only once however often show is
			// called; hide expects the same parent and form to still be reachable to detach them.
			if (sizemoveEveCt == 0 && Parent != null)
			{
				this.Parent.SizeChanged += this.Parent_SizeChanged;
				this.FindForm().Move += this.Parent_Move;
				sizemoveEveCt++;
			}
		}

		public void hide()
		{
			if (sizemoveEveCt > 0)
			{
				this.Parent.SizeChanged -= this.Parent_SizeChanged;
				this.FindForm().Move -= this.Parent_Move;
				sizemoveEveCt--;
			}

			// Also drops every child control and list entry, so a later Display must rebuild them.
			closePopup();

			this.Controls.Clear();
			listTextBox.Clear();
			listCombos.Clear();
		}

		private void Parent_Move(object sender, EventArgs e)
		{
			movePopups();
		}

		private void Parent_SizeChanged(object sender, EventArgs e)
		{
			setSize();
		}

		public override void showPanelForBackground()
		{
			ViewOnly(AnswerView.None);
		}

		internal void ViewOnly(AnswerView val)
		{
			closePopup();

			EditAnswers = false;
			// Every view other than AnswerView.Answers, including None from
			// showPanelForBackground, turns editing off.
			switch (val)
			{
				case AnswerView.Answers:
					EditAnswers = true;
					break;
			}

			Display();
		}

		protected override void ControlShutDown()
		{
			deleteItem.Click -= this.deleteTool_Click;
			rightClickMenu.MouseLeave -= this.rightClickMenu_MouseLeave;
			mainEveCt--;
			// Detaches the Delete and mouse-leave handlers attached in the constructor, then hides
			// the control.
			this.Hide();
		}

		protected override void DisplayControl()
		{
			// The edit lists are emptied even for the preview path, so stale edit controls are
			// never laid out again.
			listTextBox.Clear();
			listCombos.Clear();
			listRemove.Clear();

			if (!EditAnswers)
			{
				base.DisplayControl();
			}
			else
			{
				this.Font = DrawingUtils.getFontFromNameAndSize(_answer.FontFamily, _answer.FontSize);

				List<Control> listControl = new List<Control>();

				string[] texth = _answer.Strings;
				for (int i = 0; i < texth.Length; i++)
				{
					TextBoxX text = new TextBoxX();
					text.Font = this.Font;
					text.Text = texth[i];
					text.WatermarkColor = Color.DarkGray;
					text.WatermarkText = ClientShell.getLanguagePhrase("Text Here");
					text.WatermarkBehavior = eWatermarkBehavior.HideNonEmpty;
					text.Tag = i;
					listTextBox.Add(text);

					if (EditAnswers)
					{
						text.Enabled = true;
						text.PreviewKeyDown += new PreviewKeyDownEventHandler(mytextbox_PreviewKeyDown);
						text.TextChanged += new EventHandler(t_TextChanged);
						text.MouseDoubleClick += new MouseEventHandler(text_MouseDoubleClick);
					}

					listControl.Add(text);

					// Uses the same gap rule as the preview, so button indexes match the preview's
					// combo box indexes.
					if (i < texth.Length - 1 && !_answer.isNewLine(i))
					{
						ButtonX drop = new ButtonX();
						drop.Tag = i;
						drop.TabIndex = i;
						drop.Font = this.Font;
						drop.AutoSize = true;
						// The button shows the gap's correct answer instead of an option list.
						drop.Text = _answer.getCorrectAnswer(i);
						if (EditAnswers)
						{
							drop.Tooltip = ClientShell.getLanguagePhrase("Click to Show / Hide the list of options in the Drop Down Menu");
							drop.MouseUp += new MouseEventHandler(cb_MouseClick);
						}
						listCombos.Add(i, drop);
						listControl.Add(drop);
					}
				}
				this.SuspendLayout();
				this.Controls.Clear();
				this.Controls.AddRange(listControl.ToArray());
				LayoutBoxes();
				this.ResumeLayout();
			}

			// Reset the Scroll
			OnLayoutAnswerControl(new Object(), EventArgs.Empty);
		}

		public void LayoutBoxes()
		{
			this.SuspendLayout();
			int MARGIN = 5;
			int spot = MARGIN;
			int line = 5;
			int itemheight = 25;

			int maxWidth = 50;
			int minHeight = 50;

			for (int i = 0; i < listTextBox.Count; i++)
			{
				TextBoxX text = listTextBox[i];
				text.MinimumSize = new Size(0, itemheight);
				SizeF s = SizeF.Empty;
				using (Graphics g = text.CreateGraphics())
				{
					// An empty box is measured by its watermark phrase, so it keeps a visible
					// width.
					s = DrawingUtils.MeasureDisplayStringWidth(g, text.Text, this.Font, int.MaxValue, itemheight);
					if (text.Text.Length < 1)
					{
						s = DrawingUtils.MeasureDisplayStringWidth(g, ClientShell.getLanguagePhrase("Text Here"), this.Font, int.MaxValue, itemheight);
					}
				}

				text.Location = new Point(spot, line);
				int h = s.Height > itemheight ? (int)s.Height : itemheight;
				// Height is at least one row of 25 and gets 40 extra; text measuring 30 by 18
				// gives a box 38 wide and 65 high.
				h += 40;
				text.Size = new Size((int)(s.Width + 8), h);
				spot += text.Width;

				Controls.Add(text);

				maxWidth = maxWidth < text.Location.X + text.Size.Width ? text.Location.X + text.Size.Width : maxWidth;
				minHeight = minHeight < text.Location.Y + text.Size.Height ? text.Location.Y + text.Size.Height : minHeight;

				if (_answer.isNewLine(i))
				{
					if (EditAnswers)
					{
						ButtonX remove;
						// A remove button is reused while the list persists, which happens across
						// relayouts triggered by typing.
						if (!listRemove.TryGetValue(i, out remove))
						{
							remove = new ButtonX();
							remove.Tag = i;
							remove.Image = ClientExam.Properties.Resources.DeleteImage;
							remove.ImageFixedSize = new Size(24, 24);
							remove.MouseUp += new MouseEventHandler(lineRemove_MouseUp);
							remove.Tooltip = ClientShell.getLanguagePhrase("Click to remove the new line");
							listRemove.Add(i, remove);
						}
						// Placed at the left margin, 1.5 rows below the current line, in the gap
						// left by the 75-pixel line step.
						remove.Location = new Point(MARGIN, (int)(line + itemheight * 1.5));
						remove.AutoSize = true;
						Controls.Add(remove);
					}
					line += itemheight * 3;
					spot = MARGIN;
				}
				else
				{
					if (i < listTextBox.Count - 1)
					{
						ButtonX cb = listCombos[i];
						cb.Location = new Point(spot, line);
						cb.MinimumSize = new Size(17, 28);
						cb.AutoSize = true;
						using (Graphics g = cb.CreateGraphics())
						{
							s = DrawingUtils.MeasureDisplayStringWidth(g, cb.Text, this.Font, int.MaxValue, itemheight);
						}
						// The button takes the measured size of its correct-answer text, and the
						// next fragment starts 3 pixels to its right.
						cb.Size = new Size((int)s.Width, (int)s.Height);
						spot = cb.Right + 3;

						minHeight = minHeight < cb.Location.Y + cb.Size.Height ? cb.Location.Y + cb.Size.Height : minHeight;
					}
				}
			}

			// Restores focus after a rebuild, caret at the start, then clears the request so later
			// relayouts do not steal focus.
			if (StrToSel != -1)
			{
				foreach (TextBoxX tb in listTextBox)
				{
					if ((int)tb.Tag == StrToSel)
					{
						this.ActiveControl = tb;
						tb.Select(0, 0);
						break;
					}
				}
				StrToSel = -1;
			}

			if (_answer.getBackgroundImageID() != UInt32.MaxValue)
			{
				Size s = _answer.getBackgroundImage().Size;
				if (s.Width > maxWidth)
				{
					maxWidth = s.Width;
				}
				if (s.Height > minHeight)
				{
					minHeight = s.Height;
				}
			}

			// The computed size is stored on the answer model; setSize then applies it to this
			// control.
			_answer.MinSize = new Size(maxWidth, minHeight);

			setSize();
			this.ResumeLayout();
		}

		/// <summary>
		/// Sets the minimum and standard size to the one in _answer
		/// this is mainly a method for the use of Edit mode 
		/// </summary>
		private void setSize()
		{
			// Also called on parent resize, so the control snaps back to the stored size.
			MinimumSize = _answer.MinSize;
			this.Size = MinimumSize;
		}

		/// <summary>
		/// When the main form is moved the open drop down list popup must be moved as well
		/// </summary>
		private void movePopups()
		{
			if (dlg != null)
			{
				// Re-places the popup under whichever button's index matches the list it is
				// editing.
				foreach (ButtonX cb in listCombos.Values)
				{
					if (cb.Tag != null && cb.Tag is int)
					{
						int tag = (int)cb.Tag;
						if (dlg.ComboListIndex == tag)
						{
							setPopupLocation(dlg, cb.Left, cb.Bottom, cb.Top);
							break;
						}
					}
				}
			}
		}

		private void lineRemove_MouseUp(object sender, MouseEventArgs e)
		{
			if (sender != null && sender is ButtonX)
			{
				ButtonX lineRemove = (ButtonX)sender;
				if (lineRemove.Tag != null && lineRemove.Tag is int)
				{
					int tag = (int)lineRemove.Tag;
					// Joins the line ending at this fragment with the next one, saves, and
					// rebuilds.
					_answer.removeLine(tag);

					_answer.updateMeInStore();

					Display();
				}
			}
		}

		// When enter is pressed:
		// 1. new string should be added
		// 2. take the one before this with enter pressed and insert the substring in - this will be moved around
		private void mytextbox_PreviewKeyDown(object sender, PreviewKeyDownEventArgs e)
		{
			// Any key closes the popup list editor first.
			closePopup();
			if (e.KeyData == Keys.Enter)
			{
				if (sender != null && sender is TextBoxX)
				{
					TextBoxX myTextBox = (TextBoxX)sender;
					int tag = (int)myTextBox.Tag;
					int index = myTextBox.SelectionStart;
					// Enter splits at the caret: in "Hello world" with the caret at 5, "world" is
					// inserted as fragment tag+1, a break is marked after tag, and "Hello" stays
					// at tag. Focus then moves to the new fragment.
					_answer.insertString(myTextBox.Text.Substring(index).Trim(), tag + 1);
					_answer.addNewLine(tag);
					_answer.UpdateString(myTextBox.Text.Substring(0, index).Trim(), tag);
					_answer.updateMeInStore();
					StrToSel = tag + 1;
					Display();
				}
			}
			else if (e.KeyData == Keys.Delete)
			{
				TextBoxX tb = (TextBoxX)sender;
				int tag = (int)tb.Tag;
				int index = tb.SelectionStart;
				// Delete at the very end of a fragment that ends a line joins it with the next
				// line.
				if (index == tb.Text.Length && _answer.isNewLine(tag))
				{
					_answer.removeLine(tag);
					_answer.updateMeInStore();
					StrToSel = tag;
					Display();
				}
			}
			else if (e.KeyData == Keys.Back)
			{
				TextBoxX tb = (TextBoxX)sender;
				int tag = (int)tb.Tag;
				int index = tb.SelectionStart;
				// Backspace at the very start of a fragment joins it with the previous line when
				// that fragment ends a line.
				if (index == 0 && _answer.isNewLine(tag - 1))
				{
					_answer.removeLine(tag - 1);
					_answer.updateMeInStore();
					StrToSel = tag - 1;
					Display();
				}
			}
		}

		private void t_TextChanged(object sender, EventArgs e)
		{
			TextBoxX tb;
			if ((tb = sender as TextBoxX) != null && tb.Tag != null && tb.Tag is int)
			{
				int index = (int)tb.Tag;
				// The model keeps trimmed text. The relayout resizes the box to the new text
				// before the whole question is saved.
				_answer.UpdateString(tb.Text.Trim(), index);
				LayoutBoxes();
				ItemUpdate();
			}
		}

		private void text_MouseDoubleClick(object sender, MouseEventArgs e)
		{
			// Holding Alt suppresses the conversion.
			if ((ModifierKeys & Keys.Alt) == 0 && sender != null && sender is TextBoxX)
			{
				TextBoxX myTextBox = (TextBoxX)sender;
				if (myTextBox.Tag != null && myTextBox.Tag is int && myTextBox.SelectionLength > 0)
				{
					// Only while the number of lists is below examdata.StaticValues.MaxItems;
					// otherwise a message box is shown.
					if (_answer.getNumOfLists() < examdata.StaticValues.MaxItems)
					{
						int tag = (int)myTextBox.Tag;
						int index = myTextBox.SelectionStart;
						int len = myTextBox.SelectionLength;
						// Turns the selection into a new gap. In "The sky is blue" with "blue"
						// selected, "The sky is " stays at tag, a list holding only "blue" becomes
						// the correct answer there, and the remaining empty text is inserted as
						// fragment tag+1.
						_answer.UpdateString(myTextBox.Text.Substring(0, index), tag);
						_answer.addListCombo(new List<string>(new string[] { myTextBox.SelectedText.Trim() }), tag);
						_answer.setCorrectAnswer(0, tag);
						_answer.insertString(myTextBox.Text.Substring(index + len), tag + 1);
						_answer.updateMeInStore();
						Display();
					}
					else
					{
						MessageBox.Show(this, ClientShell.getLanguagePhrase("You have reached the maximum amount of items allowed."), ClientShell.getLanguagePhrase("Maximum Items Reached"));
					}
				}
			}
		}

		#region Interface Mandetory Methods
		ClientExam.QuestionWizard.SuperEditPanel[] IEditMode.GetEditPanels()
		{
			// Supplies two panels: a correct-answer editor bound to this answer and control, and a
			// background image panel.
			var drop = new ClientExam.QuestionWizard.DropDownEditPanels.EditPanelDropDownCorrect();
			drop.init(_answer, this);
			return new ClientExam.QuestionWizard.SuperEditPanel[] { drop, new ClientExam.QuestionWizard.EditPanelGenericBackImg(_answer, this) };
		}
		#endregion //Interface Mandetory Methods

		private void cb_MouseClick(object sender, MouseEventArgs e)
		{
			ButtonX tb = sender as ButtonX;
			if (tb != null && tb.Tag != null)
			{
				if (e.Button == MouseButtons.Left)
				{
					if (tb.Tag is int)
					{
						int tag = (int)tb.Tag;
						// Closing first gives a toggle: clicking the button whose list is open
						// only closes it, and clicking any other button opens that button's list.
						int comboIndex = closePopup();
						if (comboIndex != tag)
						{
							dlg = new ItemListctrl(this, _answer, tag, this);
							setPopupLocation(dlg, tb.Left, tb.Bottom, tb.Top);
							dlg.Show(this.FindForm());
						}
					}
				}
				else if (e.Button == MouseButtons.Right)
				{
					this.ContextMenuStrip = rightClickMenu;
					// The clicked button is kept on the menu item so deleteTool_Click knows which
					// gap to remove.
					deleteItem.Tag = tb;
					this.ContextMenuStrip.Show();

					Point mouseCoord = Control.MousePosition;
					Point coord = new Point(mouseCoord.X, Control.MousePosition.Y);

					// The menu opens 10 pixels up and left of the pointer, so the pointer starts
					// inside it and leaving fires rightClickMenu_MouseLeave.
					coord.Offset(-10, -10);
					rightClickMenu.Location = coord;
				}
			}
		}

		private int closePopup()
		{
			// Returns the list index the disposed popup was editing, or -1 when none was open.
			int comboIndex = -1;
			if (dlg != null)
			{
				comboIndex = dlg.ComboListIndex;
				dlg.Dispose();
				dlg = null;
			}
			return comboIndex;
		}

		private void deleteTool_Click(object sender, EventArgs e)
		{
			ButtonX tb = deleteItem.Tag as ButtonX;
			if (tb != null && tb.Tag != null)
			{
				if (tb.Tag is int)
				{
					int tag = (int)tb.Tag;
					DeleteDropDown(tag);
					tb.Dispose();
				}
				closePopup();
				// The question is saved after DeleteDropDown changes the model, then the menu is
				// detached and the control rebuilt.
				ItemUpdate();
				this.ContextMenuStrip.Hide();
				this.ContextMenuStrip = null;
				deleteItem.Tag = null;
				Display();
			}
		}

		public void DeleteDropDown(int index)
		{
			// Merges fragment index, the gap's correct answer and fragment index+1 into one
			// fragment: "The sky is " + "blue" + " " + "today" gives "The sky is blue today".
			// Index+1 must exist in Strings.
			string finalstr = string.Format("{0}{1} {2}", _answer.Strings[index], _answer.getCorrectAnswer(index), _answer.Strings[index + 1]);
			_answer.UpdateString(finalstr, index);
			_answer.removeList(index);
			_answer.removeString(index + 1);
		}

		private void setPopupLocation(ItemListctrl dlg, int Left, int Bottom, int Top)
		{
			if (dlg != null)
			{
				// The button's bottom-left corner, relative to this control, becomes the popup's
				// screen position; the popup is then pushed back inside the virtual screen's right
				// and bottom edges.
				dlg.Location = this.PointToScreen(new Point(Left, Bottom));
				Rectangle rect = SystemInformation.VirtualScreen;
				if (dlg.Right > rect.Right)
				{
					dlg.Left = rect.Right - dlg.Width;
				}
				if (dlg.Bottom > rect.Bottom)
				{
					dlg.Top = rect.Bottom - dlg.Height;
				}
				dlg.BringToFront();
			}
		}

		private void ItemUpdate()
		{
			// Saves the whole question, not only the answer.
			_question.updateMeInStore(); 
		}

		internal override void OnScroll(object sender, ScrollEventArgs e)
		{
			// The popup sits at fixed screen coordinates, so it is closed rather than left behind
			// when the content scrolls.
			closePopup();
		}
	}
}

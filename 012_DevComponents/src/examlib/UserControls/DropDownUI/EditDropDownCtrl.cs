/*
 * Turns the drop-down answer into an editor: in edit mode each string becomes a text box and each
 * drop-down becomes a button showing its correct answer; otherwise the base read-only rendering is
 * used. Text edits, Enter, Delete, Backspace and double-clicks reshape _answer's strings, lines
 * and lists, then persist through updateMeInStore and rebuild via Display, with StrToSel naming
 * the text box to focus afterwards. Clicking a button toggles an ItemListctrl popup held in dlg;
 * right-clicking offers a Delete menu that merges the drop-down back into text. show and hide
 * attach and detach the parent resize and form move handlers that keep the size and popup in step.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using ClientExam.QuestionWizard;
using ClientExam.QuestionWizard.DropDownEditPanels;
using DevComponents.DotNetBar;
using System.Drawing;
using DevComponents.DotNetBar.Controls;
using examdata.client.examProperties.answers;
using examlib.Usercontrols;
using ClientExam;

namespace examlib.UserControls.DropDownUI
{
    public class EditDropDownCtrl : DropDownControl, IEditMode
    {
        /// <summary>
        /// Context menu assigned to the control only while a right-clicked button is pending
        /// deletion; deleteItem.Tag holds that button.
        /// </summary>
        ContextMenuStrip rightClickMenu;
        ToolStripMenuItem deleteItem;

        /// <summary>
        /// mainEveCt rises in the constructor and falls in ControlShutDown; sizemoveEveCt lets show
        /// attach the parent and form handlers at most once until hide removes them.
        /// </summary>
        int mainEveCt;
        int sizemoveEveCt;

        /// <summary>
        /// Index of the text box to focus after the next LayoutBoxes, or -1 for none; it is reset
        /// once used.
        /// </summary>
        private int StrToSel;

        /// <summary>
        /// True only when ViewOnly receives AnswerView.Answers; it selects editable rendering in
        /// DisplayControl.
        /// </summary>
        bool EditAnswers;
        /// <summary>
        /// Edit-mode text boxes, one per string, each tagged with its string index.
        /// </summary>
        private List<TextBoxX> listTextBox;
        /// <summary>
        /// Edit-mode buttons keyed like the base combo boxes: one per string index that is neither
        /// the last nor a new-line index.
        /// </summary>
        private Dictionary<int, ButtonX> listCombos;
        /// <summary>
        /// Currently open option-list popup, or null; closePopup disposes it.
        /// </summary>
        private ItemListctrl dlg;
        /// <summary>
        /// Per-line delete buttons, rebuilt on every LayoutBoxes call.
        /// </summary>
        private List<ButtonX> listDeleteLines = new List<ButtonX>();

        public EditDropDownCtrl()
        {
            StrToSel = -1;
            listTextBox = new List<TextBoxX>();
            listCombos = new Dictionary<int, ButtonX>();
            rightClickMenu = new ContextMenuStrip();
            deleteItem = new ToolStripMenuItem();
            rightClickMenu.Items.AddRange(new ToolStripItem[] { deleteItem });
            rightClickMenu.Size = new System.Drawing.Size(153, 48);
            deleteItem.Size = new System.Drawing.Size(152, 22);
            deleteItem.Text = ClientShell.getLanguagePhrase("Delete");
            deleteItem.Click += new System.EventHandler(this.deleteTool_Click);
            rightClickMenu.MouseLeave += new EventHandler(rightClickMenu_MouseLeave);

            mainEveCt++;
        }

        /// <summary>
        /// Leaving the menu cancels the pending delete by detaching the menu and clearing its
        /// target.
        /// </summary>
        void rightClickMenu_MouseLeave(object sender, EventArgs e)
        {
            ContextMenuStrip = null;
            deleteItem.Tag = null;
            rightClickMenu.Hide();
        }





        /// <summary>
        /// Subscribes only when a Parent exists and nothing is attached yet; the form's Move is
        /// used because moving the form shifts the popup's screen anchor.
        /// </summary>
        public void show()
        {
            if (sizemoveEveCt == 0 && Parent != null)
            {
                this.Parent.SizeChanged += new System.EventHandler(Parent_SizeChanged);
                this.FindForm().Move += new System.EventHandler(Parent_Move);
                sizemoveEveCt++;
            }


        }

        /// <summary>
        /// Undoes show, closes any popup, and empties the child collection and both edit lists.
        /// </summary>
        public void hide()
        {
            if (sizemoveEveCt > 0)
            {
                this.Parent.SizeChanged -= new System.EventHandler(Parent_SizeChanged);
                this.FindForm().Move -= new System.EventHandler(Parent_Move);
                sizemoveEveCt--;
            }
            closePopup();
            this.Controls.Clear();
            listTextBox.Clear();
            listCombos.Clear();

        }

        void Parent_Move(object sender, EventArgs e)
        {
            movePopups();
        }

        /// <summary>
        /// Reapplies the stored _answer.MinSize as both minimum and actual size.
        /// </summary>
        void Parent_SizeChanged(object sender, EventArgs e)
        {
            setSize();
        }



        public override void showPanelForBackground()
        {
            ViewOnly(AnswerView.None);
        }

        /// <summary>
        /// Any view other than AnswerView.Answers, including None from showPanelForBackground,
        /// falls back to the read-only base display; the popup is closed first because its
        /// anchoring button is about to be rebuilt.
        /// </summary>
        internal void ViewOnly(AnswerView val)
        {
            closePopup();
            EditAnswers = false;
            switch (val)
            {
                case AnswerView.Answers:
                    EditAnswers = true;
                    break;
            }
            Display();
        }

        /// <summary>
        /// Detaches the handlers added in the constructor and hides the control.
        /// </summary>
        protected override void ControlShutDown()
        {
            deleteItem.Click -= new System.EventHandler(this.deleteTool_Click);
            rightClickMenu.MouseLeave -= new EventHandler(rightClickMenu_MouseLeave);
            mainEveCt--;
            this.Hide();
        }

        /// <summary>
        /// In edit mode, builds a text box tagged i for each string i and, where the base would
        /// place a combo box, a button tagged i showing getCorrectAnswer(i). They are swapped into
        /// Controls under suspended layout and positioned by this class's LayoutBoxes. Both lists
        /// are cleared first so entries from an earlier build never match new tags.
        /// </summary>
        protected override void DisplayControl()
        {
            listTextBox.Clear();
            listCombos.Clear();
            if (!EditAnswers)
            {
                base.DisplayControl();
            }
            else
            {
                Font = DrawingUtils.getFontFromNameAndSize(_answer.FontFamily, _answer.FontSize);
                List<Control> newlist = new List<Control>();
                String[] strings = _answer.Strings;
                for (int i = 0; i < strings.Length; i++)
                {
                    String str = strings[i];

                    TextBoxX tb = new TextBoxX();
                    tb.Font = Font;
                    tb.Text = str;
                    tb.WatermarkColor = Color.DarkGray;
                    tb.WatermarkText = ClientShell.getLanguagePhrase("Text Here");
                    tb.WatermarkBehavior = eWatermarkBehavior.HideNonEmpty;
                    tb.Tag = i;
                    listTextBox.Add(tb);
                    if (EditAnswers)
                    {
                        tb.Enabled = true;
                        tb.PreviewKeyDown += new PreviewKeyDownEventHandler(mytextbox_PreviewKeyDown);
                        tb.TextChanged += new EventHandler(t_TextChanged);
                        tb.MouseDoubleClick += new MouseEventHandler(text_MouseDoubleClick);
                    }
                    newlist.Add(tb);
                    if (i < (strings.Length - 1) && !_answer.isNewLine(i))
                    {
                        ButtonX cb = new ButtonX();
                        cb.Tag = i;
                        cb.TabIndex = i;
                        cb.Font = Font;
                        cb.AutoSize = true;
                        cb.Text = _answer.getCorrectAnswer(i);
                        if (EditAnswers)
                        {
                            cb.Tooltip = ClientShell.getLanguagePhrase("Click to Show / Hide the list of options in the Drop Down Menu");
                            cb.MouseUp += new MouseEventHandler(cb_MouseClick);
                        }
                        listCombos.Add(i, cb);
                        newlist.Add(cb);
                    }
                }
                this.SuspendLayout();
                Controls.Clear();
                this.Controls.AddRange(newlist.ToArray());
                LayoutBoxes();
                this.ResumeLayout();
            }

            OnLayoutAnswerControl(new Object(), EventArgs.Empty);
        }


        /// <summary>
        /// Places the edit controls in the same flow as the base layout. Each text box is as wide
        /// as its measured text plus 8, using the watermark text when empty, and its height is at
        /// least 25 plus 40; text 18 pixels high gives 65. After a new-line index, y drops 75 and x
        /// returns to 5. The extent starts at 50 by 50, can be widened by a background image, is
        /// stored in _answer.MinSize, and is applied through setSize.
        /// </summary>
        public void LayoutBoxes()
        {
            SuspendLayout();
            // Delete-line buttons are recreated on every pass, so the old ones are removed and
            // disposed first.
            foreach (ButtonX oldDeleteLine in listDeleteLines)
            {
                Controls.Remove(oldDeleteLine);
                oldDeleteLine.Dispose();
            }
            listDeleteLines.Clear();
            int left = 5;
            int x = left;
            int y = (5);
            int boxHeight = 25;
            int maxX = 50;
            int maxY = 50;

            for (int i = 0; i < this.listTextBox.Count; i++)
            {
                TextBoxX l = this.listTextBox[i];
                l.MinimumSize = new System.Drawing.Size(0, boxHeight);
                SizeF dSize = SizeF.Empty;
                using (Graphics gfx = l.CreateGraphics())
                {
                    dSize = DrawingUtils.MeasureDisplayStringWidth(gfx, l.Text, Font, int.MaxValue, boxHeight);
                    if (l.Text.Length < 1)
                    {
                        dSize = DrawingUtils.MeasureDisplayStringWidth(gfx, ClientShell.getLanguagePhrase("Text Here"), Font, int.MaxValue, boxHeight);
                    }
                }
                l.Location = new Point(x, y);
                int resulth = (dSize.Height > boxHeight) ? (int)dSize.Height : boxHeight;
                //size with both row
                resulth += 40;
                l.Size = new Size((int)dSize.Width + 8, resulth);
                x = x + l.Width;
                this.Controls.Add(l);
                maxX = maxX < (l.Location.X + l.Size.Width) ? (l.Location.X + l.Size.Width) : maxX;
                maxY = maxY < (l.Location.Y + l.Size.Height) ? (l.Location.Y + l.Size.Height) : maxY;
                if (_answer.isNewLine(i))
                {
                    if (EditAnswers)
                    {
                        // Each line break in edit mode gets a delete button at the left margin, 37
                        // pixels below the line's top (25 × 1.5 truncated), tagged with the index
                        // that lineRemove_MouseUp passes to removeLine.
                        ButtonX deleteLine = new ButtonX();
                        deleteLine.Tag = i;
                        deleteLine.Image = ClientExam.Properties.Resources.DeleteImage;
                        deleteLine.ImageFixedSize = new System.Drawing.Size(24, 24);
                        deleteLine.MouseUp += new MouseEventHandler(lineRemove_MouseUp);
                        deleteLine.Tooltip = ClientShell.getLanguagePhrase("Click to remove the new line");
                        deleteLine.Location = new Point(left, y + (int)(boxHeight * 1.5));
                        deleteLine.AutoSize = true;
                        Controls.Add(deleteLine);
                        listDeleteLines.Add(deleteLine);
                    }
                    y = y + boxHeight * 3;
                    x = left;
                }
                else if (i < (this.listTextBox.Count - 1))
                {
                    ButtonX c = listCombos[i];
                    c.Location = new Point(x, y);
                    // Buttons get at least 17 by 28 pixels, otherwise the measured size of their
                    // text; the next text box starts 3 pixels after the button.
                    c.MinimumSize = new Size(17, 28);
                    c.AutoSize = true;
                    SizeF size;
                    using (Graphics graphics = c.CreateGraphics())
                    {
                        size = DrawingUtils.MeasureDisplayStringWidth(graphics, c.Text, Font, int.MaxValue, boxHeight);
                    }
                    c.Size = new System.Drawing.Size((int)size.Width, (int)size.Height);
                    x = c.Right + 3;
                    maxX = maxX < (c.Location.X + c.Size.Width) ? (c.Location.X + c.Size.Width) : maxX;
                    maxY = maxY < (c.Location.Y + c.Size.Height) ? (c.Location.Y + c.Size.Height) : maxY;

                }
            }

            // Focus is set here, after the rebuild, so the caret lands at the start of the text
            // box created for StrToSel.
            if (StrToSel != -1)
            {
                foreach (TextBoxX text in listTextBox)
                {
                    if ((int)text.Tag == StrToSel)
                    {
                        this.ActiveControl = text;
                        text.Select(0, 0);
                        break;
                    }
                }
                StrToSel = -1;
            }

            if (_answer.getBackgroundImageID() != uint.MaxValue)
            {
                Size imgSize = _answer.getBackgroundImage().Size;
                if (imgSize.Width > maxX) maxX = imgSize.Width;
                if (imgSize.Height > maxY) maxY = imgSize.Height;
            }

            _answer.MinSize = new System.Drawing.Size(maxX, maxY);

            setSize();
            ResumeLayout();
        }

        private void setSize()
        {
            this.MinimumSize = _answer.MinSize;
            this.Size = this.MinimumSize;
        }

        /// <summary>
        /// Finds the button whose tag equals the popup's ComboListIndex and anchors the popup under
        /// it again.
        /// </summary>
        private void movePopups()
        {
            if (dlg != null)
            {
                foreach (ButtonX c in listCombos.Values)
                {
                    if (c.Tag != null && c.Tag is int)
                    {
                        int index = (int)c.Tag;
                        if (dlg.ComboListIndex == index)
                        {
                            setPopupLocation(dlg, c.Left, c.Bottom, c.Top); break;
                        }
                    }
                }
            }
        }



        /// <summary>
        /// Removes the line break at the index tagged on the clicked button, persists the answer
        /// and rebuilds.
        /// </summary>
        private void lineRemove_MouseUp(object sender, MouseEventArgs e)
        {
            if (sender != null && sender is ButtonX)
            {
                ButtonX bx = (ButtonX)sender;
                if (bx.Tag != null && bx.Tag is int)
                {
                    int num = (int)bx.Tag;
                    _answer.removeLine(num);
                    _answer.updateMeInStore();
                    Display();
                }
            }
        }

        /// <summary>
        /// Any key closes the popup first. Enter splits the text at the caret: "Hello world" with
        /// the caret at 6 inserts "world" as string tagindex+1, calls addNewLine(tagindex) and
        /// trims the current string to "Hello", and StrToSel then focuses the new part. Delete at
        /// the end of a string followed by a line break, or Backspace at the start of a string
        /// preceded by one, calls removeLine.
        /// </summary>
        private void mytextbox_PreviewKeyDown(object sender, PreviewKeyDownEventArgs e)
        {
            closePopup();
            if (e.KeyData == Keys.Return)
            {
                if (sender != null && sender is TextBoxX)
                {
                    TextBoxX tb = (TextBoxX)sender;
                    int tagindex = (int)tb.Tag;
                    int startindex = tb.SelectionStart;
                    _answer.insertString((tb.Text.Substring(startindex)).Trim(), tagindex + 1);
                    _answer.addNewLine(tagindex);
                    _answer.UpdateString((tb.Text.Substring(0, startindex)).Trim(), tagindex);
                    _answer.updateMeInStore();
                    StrToSel = tagindex + 1;
                    Display();
                }
            }
            else if (e.KeyData == Keys.Delete)
            {
                TextBoxX tb = (TextBoxX)sender;
                int tagindex = (int)tb.Tag;
                int startindex = tb.SelectionStart;
                if (startindex == tb.Text.Length && (_answer.isNewLine(tagindex)))
                {
                    _answer.removeLine(tagindex);
                    _answer.updateMeInStore();
                    StrToSel = tagindex;
                    Display();
                }
            }
            else if (e.KeyData == Keys.Back)
            {
                TextBoxX tb = (TextBoxX)sender;
                int tagindex = (int)tb.Tag;
                int startindex = tb.SelectionStart;
                if (startindex == 0 && _answer.isNewLine(tagindex - 1))
                {
                    _answer.removeLine(tagindex - 1);
                    _answer.updateMeInStore();
                    StrToSel = tagindex - 1;
                    Display();
                }
            }

        }




        /// <summary>
        /// Each text change writes the trimmed text to the string at the box's tag, re-measures and
        /// places all boxes, and persists the question.
        /// </summary>
        private void t_TextChanged(object sender, EventArgs e)
        {
            TextBoxX tb = sender as TextBoxX;
            if (tb != null && tb.Tag != null && tb.Tag is int)
            {
                int num = (int)tb.Tag;
                _answer.UpdateString(tb.Text.Trim(), num);
                LayoutBoxes();
                ItemUpdate();
            }
        }

        /// <summary>
        /// A double-click without Alt turns the selected text into a new drop-down while
        /// getNumOfLists is below examdata.StaticValues.MaxItems. For example, "The cat sat" with
        /// "cat" selected (start 4, length 3): string num becomes "The ", a list holding "cat" is
        /// added at num with entry 0 as the correct answer, and " sat" is inserted as string num+1.
        /// </summary>
        private void text_MouseDoubleClick(object sender, MouseEventArgs e)
        {
            if ((Control.ModifierKeys & Keys.Alt) == 0)
            {
                if (sender != null && sender is TextBoxX)
                {
                    TextBoxX t = (TextBoxX)sender;
                    if (t.Tag != null && t.Tag is int)
                    {
                        if (t.SelectionLength > 0)
                        {
                            if (_answer.getNumOfLists() < examdata.StaticValues.MaxItems)
                            {
                                int num = (int)t.Tag;
                                int selstart = t.SelectionStart;
                                int length = t.SelectionLength;
                                _answer.UpdateString(t.Text.Substring(0, selstart), num);
                                _answer.addListCombo(new List<String>(new String[] { t.SelectedText.Trim() }), num);
                                _answer.setCorrectAnswer(0, num);
                                _answer.insertString((t.Text.Substring(selstart + length)), num + 1);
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
            }

        }


        /// <summary>
        /// Supplies two edit panels: correct-answer editing bound to _answer and this control, and
        /// generic background-image editing.
        /// </summary>
        SuperEditPanel[] IEditMode.GetEditPanels()
        {
            EditPanelDropDownCorrect panel1 = new EditPanelDropDownCorrect();
            panel1.init(_answer, this);
            SuperEditPanel panel2 =
                new EditPanelGenericBackImg(_answer, this);
            return new SuperEditPanel[] { panel1, panel2 };
        }



        /// <summary>
        /// A left click toggles the option popup: closePopup returns the index of any popup it
        /// closed, and a new ItemListctrl opens only if that index differs from this button's, so a
        /// second click on the same button just closes it. A right click shows the Delete menu 10
        /// pixels up and left of the pointer, with this button as its target.
        /// </summary>
        private void cb_MouseClick(object sender, MouseEventArgs e)
        {
            ButtonX b = sender as ButtonX;
            if (b != null && b.Tag != null)
            {

                if (e.Button == MouseButtons.Left)
                {
                    if (b.Tag is int)
                    {
                        int num = (int)b.Tag;

                        int prevnum = closePopup();
                        if (prevnum != num)
                        {
                            dlg = new ItemListctrl(this, _answer, num, this);
                            setPopupLocation(dlg, b.Left, b.Bottom, b.Top);
                            dlg.Show(FindForm());
                        }
                    }
                }
                else if (e.Button == MouseButtons.Right)
                {
                    ContextMenuStrip = rightClickMenu;
                    deleteItem.Tag = b;
                    ContextMenuStrip.Show();
                    Point po = Control.MousePosition;
                    po = new Point(Control.MousePosition.X, Control.MousePosition.Y);
                    po.Offset(-10, -10);
                    rightClickMenu.Location = po;
                }
            }

        }

        /// <summary>
        /// Returns the ComboListIndex of the popup it disposes, or -1 when no popup was open.
        /// </summary>
        private int closePopup()
        {
            int prevnum = -1;
            if (dlg != null)
            {
                prevnum = dlg.ComboListIndex;
                dlg.Dispose();
                dlg = null;
            }
            return prevnum;
        }


        /// <summary>
        /// Merges the target drop-down back into the text, then closes the popup, persists, clears
        /// the pending menu state and rebuilds.
        /// </summary>
        private void deleteTool_Click(object sender, EventArgs e)
        {

            ButtonX b = deleteItem.Tag as ButtonX;
            if (b != null && b.Tag != null)
            {
                if (b.Tag is int)
                {
                    int num = (int)b.Tag;
                    DeleteDropDown(num);
                    b.Dispose();

                }
                closePopup();
                ItemUpdate();
                ContextMenuStrip.Hide();
                ContextMenuStrip = null;
                deleteItem.Tag = null;
                Display();
            }
        }

        /// <summary>
        /// Joins string index, its correct answer and string index+1, with a space before the
        /// latter, so "The ", "cat" and "sat" become "The cat sat". It then removes list index and
        /// the following string. Needs index+1 to be a valid string index.
        /// </summary>
        public void DeleteDropDown(int index)
        {
            String finalstr = String.Format("{0}{1} {2}", _answer.Strings[index], _answer.getCorrectAnswer(index), _answer.Strings[index + 1]);
            _answer.UpdateString(finalstr, index);
            _answer.removeList(index);
            _answer.removeString(index + 1);
        }

        /// <summary>
        /// Converts the button's lower-left corner to screen coordinates, then shifts the popup
        /// left or up so it stays inside SystemInformation.VirtualScreen.
        /// </summary>
        private void setPopupLocation(ItemListctrl dlg, int Left, int Bottom, int Top)
        {
            if (dlg != null)
            {
                dlg.Location = this.PointToScreen(new Point(Left, Bottom));
                Rectangle rectangle = SystemInformation.VirtualScreen;
                if (dlg.Right > rectangle.Right)
                {
                    dlg.Left = rectangle.Right - dlg.Width;
                }
                if (dlg.Bottom > rectangle.Bottom)
                {
                    dlg.Top = rectangle.Bottom - dlg.Height;
                }
                dlg.BringToFront();
            }
        }

        /// <summary>
        /// Persists through the question rather than the answer, unlike the other edit paths.
        /// </summary>
        private void ItemUpdate()
        {
            _question.updateMeInStore();
        }

        /// <summary>
        /// Scrolling closes the popup rather than moving it along with its button.
        /// </summary>
        internal override void OnScroll(object sender, ScrollEventArgs e)
        {
            closePopup();
        }
    }
}

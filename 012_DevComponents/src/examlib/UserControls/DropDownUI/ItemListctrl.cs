/*
 * A borderless form that edits the option list of one combo inside a DropDown answer, with one row
 * per option holding a delete button, a text box and a "Correct" check box. InitControls rebuilds
 * every row from the answer's list at construction and after each add or remove. Each handler
 * finds its option by parsing the index after the three-character name prefix ("rem", "txt",
 * "chk"), changes the answer, then calls updateMeInStore. Clicking or entering the form makes it
 * the owning control's active control and brings it forward.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

using DevComponents.DotNetBar;
using examdata.client.examProperties.answers;
using System.Xml.Serialization;

namespace examlib.UserControls.DropDownUI
{
    public class ItemListctrl : Form
    {
        #region Data Members

        List<string> listAnswers = new List<string>();
        DropDown _answer;
        internal int ComboListIndex;
        EditDropDownCtrl _ctrl;
        bool bUpdating;

        private IContainer components;
        private ButtonX btnAddItem;
        private Panel panel1;
        private Panel panel2;

        #endregion //Private Data Members

        #region Construction & Destruction

        public ItemListctrl(Control _parent,DropDown answer,int iComboListIndex,EditDropDownCtrl ctrl)
		{
			_ctrl  = ctrl;
			_answer =answer;
			InitializeComponent();

            this.DoubleBuffered = true;
            // Reading Handle forces the window handle to be created before any child controls are
            // built.
            IntPtr handle = this.Handle;

            Font = new Font(ctrl.Font.FontFamily, 10.0f);

            listAnswers.AddRange(_answer.getAnswerList(iComboListIndex));
            // InitControls reads ComboListIndex and reloads listAnswers itself, so this must be
            // set before that call.
            ComboListIndex = iComboListIndex;
			InitControls();
            btnAddItem.Text = ClientExam.ClientShell.getLanguagePhrase("Add Item");
		}

		protected override void Dispose(bool disposing)
		{
			if(disposing && components!=null)
			{
				components.Dispose();
			}
			base.Dispose(disposing);
		}
		#endregion

		#region Event Handlers

		private void panel2_MouseDown(object sender, System.Windows.Forms.MouseEventArgs e)
		{
			_ctrl.ActiveControl = this;
			BringToFront();
		}

		private void ItemListctrl_Enter(object sender, System.EventArgs e)
		{
			_ctrl.ActiveControl = this;
			BringToFront();
		}
		#endregion
		#region Misc Private Methods

		void InitControls()
		{
            int MaxVisibleItems = 5;
			listAnswers = _answer.getAnswerList(ComboListIndex);
			int Width=0;
			int h=0;
			// figure out the height based on the number of items
			if(listAnswers.Count<=MaxVisibleItems)
			{
				Width = panel1.Width;
				h = listAnswers.Count*40;
			}
			else
			{
				Width = panel1.Width - SystemInformation.VerticalScrollBarWidth;
				h = MaxVisibleItems*40;
			}
			Height = this.btnAddItem.Bottom+8+h;

			// Splits the row width into sixths: one for delete, three for the text box, two for
			// the check box; at the designer width of 219 with five or fewer options, (219 - 15) /
			// 6 = 34.
			int EditWidth = (Width-15) / 6;
			int Top  = 3;
			List<Control> items = new List<Control>();
			int i=0;
			foreach(string str in listAnswers)
			{
				ButtonX btnDelete = new ButtonX();
                btnDelete.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
				btnDelete.Name = string.Format("rem{0}",i);
				btnDelete.Image= ClientExam.Properties.Resources.DeleteImage;
				btnDelete.ImageFixedSize = new Size(24,24);
				btnDelete.Size = new System.Drawing.Size(EditWidth,32);
				btnDelete.TabStop = false;
				btnDelete.Click+=new EventHandler(btnRemove_Click);
				btnDelete.Location = new Point(3,Top);
				// With a single option, deleting is disabled, so this form cannot empty the list.
				if(listAnswers.Count<2)
				{
					btnDelete.Enabled = false;
				}

				TextBox t = new TextBox();
				t.Text = str;
				t.Name = string.Format("txt{0}",i);
				// Centres the text box vertically within the 32-pixel row.
				t.Location = new Point(btnDelete.Right+3,Top+16-t.Height/2);
				t.Size = new System.Drawing.Size(EditWidth*3,32);
				t.TextChanged+=new EventHandler(t_TextChanged);

				CheckBox chk = new CheckBox();
				chk.Name = string.Format("chk{0}",i);
				chk.Text= ClientExam.ClientShell.getLanguagePhrase("Correct");
				chk.Font = new Font(this.Font.FontFamily,8);
				chk.AutoSize = false;
				chk.Size = new System.Drawing.Size(EditWidth*2,32);
				chk.TabStop = false;
				// Only the row whose index equals the answer's correct index starts checked.
				chk.CheckState = _answer.getCorrectAnswerIndex(this.ComboListIndex) == i+0? CheckState.Checked : CheckState.Unchecked;
				chk.Location    = new Point(t.Right+3,Top);
				chk.CheckStateChanged += new EventHandler(chkIsCorrect_CheckStateChanged);

				items.AddRange(new Control[]{btnDelete,t,chk});
				Top +=40;
				i++;
			}

			// All old rows are replaced, so the indices in the control names always restart from 0
			// and match list positions.
			this.SuspendLayout();
			panel2.Controls.Clear();
			panel2.Controls.AddRange(items.ToArray());
			ResumeLayout();
        }

		private void btnRemove_Click(object sender, EventArgs e)
		{
			ButtonX btn = sender as ButtonX;
			// A name like "rem2" yields "2" after the prefix, which is the option index.
			if(btn.Name.Length>3)
			{
				string str = btn.Name.Substring(3);
				int Selection=-1;
				if(int.TryParse(str,out Selection))
				{
					// Rows are rebuilt only when the removal succeeds, so the later rows get
					// renumbered.
					if(_answer.removeAnswerFromSpecifiedCombo(Selection,ComboListIndex))
					{
						InitControls();
						_answer.updateMeInStore();
					}
				}

			}
		}

		/// <summary>
		/// This event is fired any time the state of the checkbox changes.
		/// </summary>
		private void chkIsCorrect_CheckStateChanged(object sender, EventArgs e)
		{
			// Setting Checked on the other boxes raises this event again; the flag turns those
			// nested calls into no-ops.
			if(!bUpdating)
			{
				bUpdating=true;
				CheckBox chk = sender as CheckBox;
				
				if(chk.Name.Length>3)
				{
					string str = chk.Name.Substring(3);
					int Selection=-1;
					if(int.TryParse(str,out Selection))
					{
						_answer.setCorrectAnswer(Selection,ComboListIndex);
					}
				
					// turn off the rest of the check boxes
					for(int i=0;i<panel2.Controls.Count;i++)
					{
						CheckBox chkitem = panel2.Controls[i] as CheckBox;
						if(chkitem!=null)
						{
							str = chkitem.Name.Substring(3);
							int ItemSelection=-1;
							if(int.TryParse(str,out ItemSelection))
							{
								// The box whose index matches Selection is set to checked even if
								// the user just unchecked it, so one option stays marked correct.
								chkitem.Checked = ItemSelection == Selection;
							}
						}
					}
				}

				bUpdating=false;
				// Saving happens once per user change, after the nested updates finish.
				_answer.updateMeInStore();
			}
		}

		private void t_TextChanged(object sender, EventArgs e)
		{
			TextBox t = sender as TextBox;
			if(t.Name.Length>3)
			{
				string str = t.Name.Substring(3);
				int Selection=-1;
				if(int.TryParse(str,out Selection))
				{
					// Writes the new text into the option at the parsed index and saves on every
					// keystroke.
					_answer.getAnswerList(ComboListIndex)[Selection] = t.Text;
					_answer.updateMeInStore();
				}
			}
		}

		private void btnAddItem_Click(object sender, EventArgs e)
        {
            // A new option's text is its own index; with 3 options it is "3".
            if(_answer.getAnswerListSize(ComboListIndex)<examdata.StaticValues.MaxDropDownOptions)
            {
                _answer.addAnswerToCombo(_answer.getAnswerListSize(ComboListIndex).ToString(), ComboListIndex);
                _answer.updateMeInStore();
                InitControls();
            }
            else
            {
                MessageBox.Show(this, ClientExam.ClientShell.getLanguagePhrase("You have reached the maximum amount of items allowed."), ClientExam.ClientShell.getLanguagePhrase("Maximum Items Reached"));
            }
		}
#endregion

		#region Designer Code

		private void InitializeComponent()
		{
			this.btnAddItem = new ButtonX();
			this.panel1 = new Panel();
			this.panel2 = new Panel();
			this.panel1.SuspendLayout();
			this.SuspendLayout();
			// 
			// btnAddItem
			// 
			this.btnAddItem.AccessibleRole = AccessibleRole.PushButton;
			this.btnAddItem.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
			this.btnAddItem.Location = new Point(3, 3);
			this.btnAddItem.Name = "btnAddItem";
			this.btnAddItem.Size = new System.Drawing.Size(75, 23);
			this.btnAddItem.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
			this.btnAddItem.TabIndex = 2;
			this.btnAddItem.Text = "Add Item";
			this.btnAddItem.Click += new EventHandler(this.btnAddItem_Click);
			// 
			// panel1
			// 
			this.panel1.Anchor = AnchorStyles.Top | AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right;
			this.panel1.AutoScroll = true;
			this.panel1.Controls.Add(this.panel2);
			this.panel1.Location = new Point(3, 32);
			this.panel1.Name = "panel1";
			this.panel1.Size = new System.Drawing.Size(219, 270);
			this.panel1.TabIndex = 0;
			// 
			// panel2
			// 
			this.panel2.AutoSize = true;
			this.panel2.AutoSizeMode = AutoSizeMode.GrowAndShrink;
			this.panel2.Location = new Point(0, 0);
			this.panel2.Name = "panel2";
			this.panel2.Size = new System.Drawing.Size(0, 0);
			this.panel2.TabIndex = 0;
			// 
			// ItemListctrl
			// 
			this.ClientSize = new System.Drawing.Size(226, 305);
			this.Controls.Add(this.btnAddItem);
			this.Controls.Add(this.panel1);
			this.FormBorderStyle = FormBorderStyle.None;
			this.Name = "ItemListctrl";
			this.StartPosition = FormStartPosition.Manual;
			this.panel1.ResumeLayout(false);
			this.panel1.PerformLayout();
			this.ResumeLayout(false);
			this.PerformLayout();
		}

		#endregion
	}


}

using System;
using System.Drawing;
using System.Windows.Forms;

using DevComponents.DotNetBar;

using examdata.client.examProperties.answers;

using ClientExam.QuestionEditors.MatchUI;

namespace ClientExam.QuestionWizard.MatchEditPanels
{
    /// <summary>
    /// Edit panel for modifying and adding the correct matching positions and links
    /// </summary>
    public class EditPanelMatchCorrect : SuperEditPanel
    {
        #region Private members

        private Match _answer;
        private EditMatchCtrl _ctrl;

        private System.ComponentModel.IContainer components;
        private System.Windows.Forms.Label lblChoices;
        private DevComponents.DotNetBar.ButtonX btnMaxChoices;
        private System.Windows.Forms.NumericUpDown numMaxChoices;
        private EditPanelGenericMark editPanelGenericMark1;

        /// <summary>
        /// Used to determine the answer, whether it is or isn't limited
        /// </summary>
        int prevSelection = 1;

        /// <summary>
        /// UNLIMIT matches MaxLinks == 0; MAXCHOICE matches any positive limit.
        /// </summary>
        enum State { UNLIMIT, MAXCHOICE };

        State ChoiceState = State.UNLIMIT;
        
        /// <summary>
        /// Used to flag when programmatically setting the value of 
        /// numMaxChoices, to differentiate between when the user is settings
        /// the value.
        /// </summary>
        bool progSetting = false;

        #endregion

        #region Initialization

        /// <summary>
        /// <see cref="SuperEditPanel.SuperEditPanel"/>
        /// </summary>
        public EditPanelMatchCorrect()
        {
            InitializeComponent();
            
            DoubleBuffered = true;

            // Forces creation of the window handle during construction.
            IntPtr h = Handle;

            lblChoices.Text = ClientShell.getLanguagePhrase("Max Choices");
        }

        #endregion

        #region SuperEditPanel Overrides

        /// <summary>
        /// <see cref="EditPanel.blurb"/>
        /// </summary>
        public override string blurb() 
        {
            return ClientShell.getLanguagePhrase("Correct Links");
        }

        /// <summary>
        /// <see cref="EditPanel.ToolTipBlurb"/>
        /// </summary>
        public override string ToolTipBlurb() 
        {
            return ClientShell.getLanguagePhrase("Correct Links Setup");
        }

        /// <summary>
        /// <see cref="SuperEditPanel.init"/>
        /// </summary>
        public void init(Match answer, EditMatchCtrl ctrl)
        {
            base.init(answer, ctrl);

            editPanelGenericMark1.init(answer, ctrl);

            _ctrl = ctrl;
            _answer = answer;

            btnMaxChoices.Click += new EventHandler(btnMaxChoices_Click);
            numMaxChoices.ValueChanged += new EventHandler(numMaxChoices_ValueChanged);
            // The handler is attached in init rather than the constructor because it uses _ctrl
            // and _answer. If init is called twice, every handler runs twice.
            VisibleChanged += new EventHandler(EditPanelMatchCorrect_VisibleChanged);
            
        }

        /// <summary>
        /// Shows the instructions and the current link limit when the panel becomes visible.
        /// </summary>
        void EditPanelMatchCorrect_VisibleChanged(object sender, EventArgs e)
        {
            if (this.Visible)
            {
                InfoLabelText(ClientShell.getLanguagePhrase("Drag an item to another to create a correct link,") +
                    "\r\n" +
                    ClientShell.getLanguagePhrase("and set the maximum number of links allowed."));
                _ctrl.ViewOnly(AnswerView.Correct);
                // Syncs the button and spin box with the stored limit each time the panel is
                // shown.
                setupChoiceButtons(_answer.MaxLinks);
            }
        }
                
        #endregion

        #region Max Choices button and numMaxChoices numeric control

        /// <summary>
        /// <see cref="ClientExam.QuestionWizard.MatchEditPanels.EditPanelMatchCorrect.btnMaxChoices"/>
        /// Event ran when the user clicks on the 'Max Choices' button to toggle between 'Unlimited' and
        /// a integer limit for the number of links.
        /// </summary>
        void btnMaxChoices_Click(object sender, EventArgs e)
        {
            switch (ChoiceState)
            {
                case State.UNLIMIT:
                    setupChoiceButtons(prevSelection);
                    break;
                case State.MAXCHOICE:
                    // The current limit is saved first so a later toggle back restores it instead
                    // of resetting it to 1.
                    prevSelection = _answer.MaxLinks;
                    setupChoiceButtons(0);
                    break;
            }
        }

        /// <summary>
        /// Sets up the 'Max Choice' numeric control and the Button next to it to reflect the value
        /// it has been given.
        /// If 0, the links are unlimited and the numeric control is disabled.
        /// Otherwise the numeric control is enabled and shows the value.
        /// 
        /// Sets the value in the Match item.
        /// </summary>
        private void setupChoiceButtons(int value)
        {
            int setting = value;

            // Zero is the value that means unlimited; any non-zero value is treated as a limit.
            if (setting == 0) // unlimited
            {
                ChoiceState = State.UNLIMIT;
                btnMaxChoices.Text = ClientShell.getLanguagePhrase("Unlimited Choices");
                numMaxChoices.Enabled = false;
            }
            else
            {
                ChoiceState = State.MAXCHOICE;
                btnMaxChoices.Text = ClientShell.getLanguagePhrase("Max Selections") + "=";
                numMaxChoices.Enabled = true;
                // The flag stops numMaxChoices_ValueChanged from treating this programmatic set as
                // input from the user.
                progSetting = true;
                numMaxChoices.Value = value;
                progSetting = false;
            }

            // Validation runs only on a real change, so showing the panel does not prompt again
            // about existing links.
            if (_answer.MaxLinks != value)
            {
                validateMaxLinks(value);
            }
        }

        /// <summary>
        /// <see cref="ClientExam.QuestionWizard.MatchEditPanels.EditPanelMatchCorrect.numMaxChoices"/>
        /// Event ran when the 'Max Selection' numeric Spin Box value is changed.
        /// </summary>
        void numMaxChoices_ValueChanged(object sender, EventArgs e)
        {
            /// When the program changes the selection set the value of progSetting
            /// to 'true' and do not do any of this.
            if (!progSetting)
            {
                int iMax = (int)numMaxChoices.Value;
                // 0 is default, don't allow that to happen
                if (iMax > 0 && (_answer.MaxLinks != iMax))
                {
                    validateMaxLinks(iMax);
                    /// tell everyone this item has changed.
                    saveAndReDisplayAnswer();
                }
                else // refuse input
                {
                    progSetting = true;
                    // Restores the stored value under the flag so this reset does not fire the
                    // handler again.
                    numMaxChoices.Value = _answer.MaxLinks;
                    progSetting = false;
                }
            }
        }

        #endregion

        /// <summary>
        /// Validates the number of links allowed for correct matching 
        /// can be reached by examining the current linking scenario.
        /// </summary>
        private void validateMaxLinks(int newMaxLinks)
        {
            if (newMaxLinks == 0)
            {
                _answer.MaxLinks = newMaxLinks;
            }
            else
            {
                /// keep track of whether reduction has been confirmed
                bool bConfirmed = false;
                
                // One counter per item: how many correct links touch it. Every From and To must be
                // a valid item index, or this throws.
                int[] tempLinkArr = new int[_answer.Answers.Count];
                /// clear the array (all items set to 0)
                for (int i = 0; i < tempLinkArr.Length; i++)
                {
                    // New int arrays are already zero-filled, so this loop changes nothing.
                    tempLinkArr[i] = 0;
                }
                

                /// build an array showing the max number of links an item
                /// has on it.
                for (int iCorrectAnswer = 0; iCorrectAnswer < _answer.CorrectAnswers.Count; iCorrectAnswer++)
                {
                    // Both ends are counted, so a link 0->2 adds one to items 0 and 2.
                    tempLinkArr[_answer.CorrectAnswers[iCorrectAnswer].From]++;
                    tempLinkArr[_answer.CorrectAnswers[iCorrectAnswer].To]++;
                    
                    /// Confirm the deletion of links, if a link does not
                    /// fit inside the new link count
                    if (!bConfirmed)
                    {
                        // The prompt appears at most once: at the first item whose running count
                        // goes over the new limit.
                        if (tempLinkArr[_answer.CorrectAnswers[iCorrectAnswer].From] > newMaxLinks ||
                            tempLinkArr[_answer.CorrectAnswers[iCorrectAnswer].To] > newMaxLinks)
                        {
                            if (DevComponents.DotNetBar.MessageBoxEx.Show(this,
                                ClientShell.getLanguagePhrase("Set the maximum selections to the highest number of correct Links currently displayed?") +
                                "\r\n" +
                                ClientShell.getLanguagePhrase("Clicking 'No' will clear Current Links."),
                                ClientShell.getLanguagePhrase("Too Many Links!"),
                                MessageBoxButtons.YesNo) == DialogResult.Yes)
                            {
                                /// if confirmation recieved, flag to not ask again.
                                bConfirmed = true;
                            }
                            else
                            {
                                // Answering No removes all correct links, so the requested limit
                                // then fits trivially.
                                _ctrl.ClearLinks();
                                _answer.MaxLinks = newMaxLinks;
                                return;
                            }
                        }
                    }
                }
                if (bConfirmed)
                {
                    // Answering Yes replaces the requested limit with the highest link count on
                    // any item. For counts {2,3,1} the limit becomes 3 whatever was asked.
                    int iMax = 0;
                    /// find maximum number of links on an item and use it as 
                    /// the new value.
                    for (int i = 0; i < tempLinkArr.Length; i++)
                    {
                        if (tempLinkArr[i] > iMax)
                        {
                            iMax = tempLinkArr[i];
                        }
                    }
                    // The spin box is updated under the flag so the change does not trigger
                    // validation again.
                    progSetting = true;
                    numMaxChoices.Value = iMax;
                    _answer.MaxLinks = iMax;
                    progSetting = false;
                    // Saves the new limit before returning.
                    this.SaveOnly();
                    return;
                }
                else
                {
                    _answer.MaxLinks = newMaxLinks;
                }

            }
            /// do not recalculate controls as they don't need recalculating
            /// saveandredraw is overkill.
            this.SaveOnly();
        }

        #region Component Designer generated code
        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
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
            this.lblChoices = new System.Windows.Forms.Label();
            this.btnMaxChoices = new DevComponents.DotNetBar.ButtonX();
            this.numMaxChoices = new System.Windows.Forms.NumericUpDown();
            this.editPanelGenericMark1 = new EditPanelGenericMark();
            ((System.ComponentModel.ISupportInitialize)(this.numMaxChoices)).BeginInit();
            this.SuspendLayout();
            // 
            // lblChoices
            // 
            this.lblChoices.AutoSize = true;
            this.lblChoices.Location = new System.Drawing.Point(8, 8);
            this.lblChoices.Name = "lblChoices";
            this.lblChoices.Size = new System.Drawing.Size(68, 13);
            this.lblChoices.TabIndex = 22;
            this.lblChoices.Text = "Max Choices";
            // 
            // btnMaxChoices
            // 
            this.btnMaxChoices.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
            this.btnMaxChoices.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
            this.btnMaxChoices.Location = new System.Drawing.Point(125, 8);
            this.btnMaxChoices.Name = "btnMaxChoices";
            this.btnMaxChoices.Size = new System.Drawing.Size(115, 20);
            this.btnMaxChoices.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.btnMaxChoices.TabIndex = 21;
            this.btnMaxChoices.Text = "Unlimited Choices";
            // 
            // numMaxChoices
            // 
            this.numMaxChoices.Enabled = false;
            this.numMaxChoices.Location = new System.Drawing.Point(248, 8);
            this.numMaxChoices.Name = "numMaxChoices";
            this.numMaxChoices.Size = new System.Drawing.Size(39, 20);
            this.numMaxChoices.TabIndex = 20;
            // 
            // editPanelGenericMark1
            // 
            this.editPanelGenericMark1.AutoSize = true;
            this.editPanelGenericMark1.Location = new System.Drawing.Point(11, 34);
            this.editPanelGenericMark1.MinimumSize = new System.Drawing.Size(302, 62);
            this.editPanelGenericMark1.Name = "editPanelGenericMark1";
            this.editPanelGenericMark1.Size = new System.Drawing.Size(327, 64);
            this.editPanelGenericMark1.TabIndex = 23;
            // 
            // EditPanelMatchCorrect
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.editPanelGenericMark1);
            this.Controls.Add(this.lblChoices);
            this.Controls.Add(this.btnMaxChoices);
            this.Controls.Add(this.numMaxChoices);
            this.Name = "EditPanelMatchCorrect";
            this.Size = new System.Drawing.Size(486, 105);
            ((System.ComponentModel.ISupportInitialize)(this.numMaxChoices)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();
        }
        #endregion
    }
}

/*
 * Sets how a hotspot answer's regions are drawn and how many of them may be selected, next to the
 * shared mark panel. init fills the draw-mode combo with localized phrases, maps the chosen text
 * back to a HotspotDrawMode, and lays out the max-selection controls to the combo's right. The
 * max-selection value uses 0 for unlimited, and a toggle button switches between unlimited and a
 * numeric limit. Every change of the limit goes through validateMaxChoices, which reconciles it
 * with the number of correct answers already marked. The progSetting flag lets code set the
 * numeric box without its ValueChanged handler treating that as user input.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace ClientExam.QuestionWizard.HotSpotEditPanels
{
    public class EditPanelHotSpotFinal : ClientExam.QuestionWizard.SuperEditPanel
    {
        private examlib.UserControls.HotSpotUI.EditHotSpotCtrl _ctrl;
        private examdata.client.examProperties.answers.HotSpot _answer;

        private System.ComponentModel.IContainer components = null;
        private DevComponents.DotNetBar.Controls.ComboBoxEx cmbDrawMode;
        private EditPanelGenericMark editPanelGenericMark1;
        private System.Windows.Forms.NumericUpDown numMaxChoices;
        private System.Windows.Forms.Label labChoices;
        private DevComponents.DotNetBar.ButtonX btnMaxChoices;

        public EditPanelHotSpotFinal()
        {
            InitializeComponent();
            this.DoubleBuffered = true;

            //this line forces the original class constructor to run (otherwise you get null reference in INIT!)
            var s = this.Handle;
        }

        public override string blurb()
        {
            return ClientShell.getLanguagePhrase("Correct Answers");
        }

        public override string ToolTipBlurb()
        {
            return ClientShell.getLanguagePhrase("Correct Answer Setup and to set how hotspots are displayed (invisible, outline or filled in)");
        }

        public void init(examdata.client.examProperties.answers.HotSpot answer, examlib.UserControls.HotSpotUI.EditHotSpotCtrl ctrl)
        {
            base.init(answer, ctrl);
            editPanelGenericMark1.init(answer, ctrl);

            this._answer = answer;
            this._ctrl = ctrl;
            cmbDrawMode.Items.Add(ClientShell.getLanguagePhrase("Hotspot Drawn Filled in"));
            cmbDrawMode.Items.Add(ClientShell.getLanguagePhrase("Hotspot Outline only Drawn"));
            cmbDrawMode.Items.Add(ClientShell.getLanguagePhrase("Hotspot Invisible"));
            // Selects the item whose text equals the phrase for the stored mode; a mode outside
            // these three leaves nothing selected.
            switch (_answer.hotSpotMode)
            {
                case examdata.client.examProperties.answers.HotspotDrawMode.None:
                    cmbDrawMode.SelectedItem = ClientShell.getLanguagePhrase("Hotspot Invisible");
                    break;
                case examdata.client.examProperties.answers.HotspotDrawMode.OutLine:
                    cmbDrawMode.SelectedItem = ClientShell.getLanguagePhrase("Hotspot Outline only Drawn");
                    break;
                case examdata.client.examProperties.answers.HotspotDrawMode.Filled:
                    cmbDrawMode.SelectedItem = ClientShell.getLanguagePhrase("Hotspot Drawn Filled in");
                    break;
            }
            // Hooked only after the initial selection, so showing the stored mode does not fire a
            // save.
            this.cmbDrawMode.SelectedValueChanged += new EventHandler(cmbDrawMode_SelectedValueChanged);

            this.btnMaxChoices.Click += new EventHandler(btnMaxChoices_Click);
            this.numMaxChoices.ValueChanged += new EventHandler(numMaxChoices_ValueChanged);

            // Each control is placed a few pixels to the right of the previous one, so the row
            // follows the combo's width rather than the designer positions.
            this.labChoices.Location = new Point(this.cmbDrawMode.Right + 8, 8);
            this.labChoices.Text = ClientShell.getLanguagePhrase("Max Selections=");

            this.btnMaxChoices.Location = new Point(this.labChoices.Right + 3, 8);

            this.numMaxChoices.Location = new Point(this.btnMaxChoices.Right + 3, 8);

            // The value passed equals MaxToSelect, so only the button and numeric box are set
            // here; validateMaxChoices is skipped and nothing is saved.
            setupChoiceButtons(_answer.MaxToSelect);

            this.VisibleChanged += new EventHandler(EditPanelHotSpotFinal3_VisibleChanged);
        }

        void EditPanelHotSpotFinal3_VisibleChanged(object sender, EventArgs e)
        {
            if (Visible)
            {
                InfoLabelText(ClientShell.getLanguagePhrase("Select the Correct HotSpot(s), and how to mark them.") + "\r\n" +
                              ClientShell.getLanguagePhrase("Select how to display the HotSpots (Invisible, Outline or Filled In)"));
            }
            // Runs on both show and hide, passing the new visibility to selectCorrectAnswers.
            this._ctrl.selectCorrectAnswers(Visible);
        }

        private void cmbDrawMode_SelectedValueChanged(object sender, EventArgs e)
        {
            // Matching is by displayed text against the same localized phrases used to fill the
            // list. If none matches, the mode stays as it was, but the answer is still saved and
            // redisplayed.
            string s = ((ComboBox)sender).Text;
            if (s == ClientShell.getLanguagePhrase("Hotspot Drawn Filled in"))
            {
                _answer.hotSpotMode = examdata.client.examProperties.answers.HotspotDrawMode.Filled;
            }
            else if (s == ClientShell.getLanguagePhrase("Hotspot Outline only Drawn"))
            {
                _answer.hotSpotMode = examdata.client.examProperties.answers.HotspotDrawMode.OutLine;
            }
            else if (s == ClientShell.getLanguagePhrase("Hotspot Invisible"))
            {
                _answer.hotSpotMode = examdata.client.examProperties.answers.HotspotDrawMode.None;
            }
            saveAndReDisplayAnswer();
        }

        enum State { UNLIMIT, MAXCHOICE }
        /// <summary>
        /// new State() gives the enum's default, UNLIMIT, until init calls setupChoiceButtons.
        /// </summary>
        State ChoiceState = new State();
        /// <summary>
        /// The limit restored when leaving unlimited mode; it stays 1 until the button has set a
        /// limit aside.
        /// </summary>
        int prevSelection = 1;
        /// <summary>
        /// True while code writes numMaxChoices.Value, so that numMaxChoices_ValueChanged ignores
        /// those writes.
        /// </summary>
        bool progSetting = false;

        /// <summary>
        /// Toggles the limit. From a limit of 3, a click stores 3 in prevSelection and sets 0
        /// (unlimited); the next click calls setupChoiceButtons(3), which restores 3 through
        /// validateMaxChoices.
        /// </summary>
        private void btnMaxChoices_Click(object sender, EventArgs e)
        {
            switch (ChoiceState)
            {
                case State.UNLIMIT:
                    setupChoiceButtons(prevSelection);
                    break;
                case State.MAXCHOICE:
                    prevSelection = _answer.MaxToSelect;
                    setupChoiceButtons(0);
                    break;
            }
        }

        private void setupChoiceButtons(int value)
        {
            switch (value)
            {
                case 0:
                    ChoiceState = State.UNLIMIT;
                    btnMaxChoices.Text = ClientShell.getLanguagePhrase("Unlimited Choices");
                    numMaxChoices.Enabled = false;
                    break;
                default:
                    ChoiceState = State.MAXCHOICE;
                    btnMaxChoices.Text = ClientShell.getLanguagePhrase("Max Selections=");
                    numMaxChoices.Enabled = true;
                    progSetting = true;
                    // The numeric box has no Minimum or Maximum set, so its default range of 0 to
                    // 100 applies, and a value outside it throws ArgumentOutOfRangeException.
                    numMaxChoices.Value = value;
                    progSetting = false;
                    break;
            }
            // Only a real change reaches validateMaxChoices, so showing an existing limit again
            // does not save.
            if (_answer.MaxToSelect != value)
            {
                validateMaxChoices(value);
            }
        }

        private void numMaxChoices_ValueChanged(object sender, EventArgs e)
        {
            if (!progSetting)
            {//numeric changed by user
                int val = (int)numMaxChoices.Value;
                // A user value of 0, or one equal to the current limit, is answered by writing
                // MaxToSelect back into the box under the progSetting guard.
                if ((val > 0) && (_answer.MaxToSelect != val))
                {
                    validateMaxChoices(val);//8Aug04 should always be > 0
                    // validateMaxChoices has already saved; this call also redisplays the answer.
                    this.saveAndReDisplayAnswer();
                }
                else
                {
                    progSetting = true;
                    numMaxChoices.Value = _answer.MaxToSelect;
                    progSetting = false;
                }
            }
        }

        private void validateMaxChoices(int newMaxChoices)
        {
            // A value of 0 (unlimited) cannot conflict with existing correct answers, so it is
            // stored and saved without a redisplay.
            if (newMaxChoices == 0)
            {
                _answer.MaxToSelect = newMaxChoices;
                this.SaveOnly();
                return;//not display refresh
            }
            // Example: four correct answers are marked and the new limit is 2. Yes raises the
            // limit to 4 instead; No clears the correct answers, redisplays, and falls through to
            // store 2.
            if (_answer.correctCount > newMaxChoices)
            {
                //too many selections exist
                if (DevComponents.DotNetBar.MessageBoxEx.Show(this, ClientShell.getLanguagePhrase("Set the maximum selections to the number of correct answers currently displayed?") + "\r\n" +
                                                ClientShell.getLanguagePhrase("Clicking 'No' will clear Current Correct Answers."), ClientShell.getLanguagePhrase("To Many Selections"), MessageBoxButtons.YesNo) == DialogResult.Yes)
                {
                    progSetting = true;
                    numMaxChoices.Value = _answer.correctCount;
                    _answer.MaxToSelect = _answer.correctCount;
                    progSetting = false;
                    this.SaveOnly();
                    return;//not display refresh
                }
                _answer.ClearCorrectAnswers();
                this.redisplayAnswer();
            }
            // The box is written under progSetting so that its ValueChanged handler does not run
            // validation a second time.
            progSetting = true;
            _answer.MaxToSelect = newMaxChoices;
            numMaxChoices.Value = newMaxChoices;
            progSetting = false;
            this.SaveOnly();
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Designer layout; the numeric box starts disabled to match the unlimited state, and init
        /// recomputes the positions of the label, button and box.
        /// </summary>
        private void InitializeComponent()
        {
            this.cmbDrawMode = new DevComponents.DotNetBar.Controls.ComboBoxEx();
            this.editPanelGenericMark1 = new EditPanelGenericMark();
            this.numMaxChoices = new System.Windows.Forms.NumericUpDown();
            this.labChoices = new System.Windows.Forms.Label();
            this.btnMaxChoices = new DevComponents.DotNetBar.ButtonX();
            ((System.ComponentModel.ISupportInitialize)(this.numMaxChoices)).BeginInit();
            this.SuspendLayout();
            // 
            // cmbDrawMode
            // 
            this.cmbDrawMode.DisplayMember = "Text";
            this.cmbDrawMode.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed;
            this.cmbDrawMode.DropDownWidth = 200;
            this.cmbDrawMode.FormattingEnabled = true;
            this.cmbDrawMode.ItemHeight = 13;
            this.cmbDrawMode.Location = new System.Drawing.Point(8, 8);
            this.cmbDrawMode.Name = "cmbDrawMode";
            this.cmbDrawMode.Size = new System.Drawing.Size(200, 19);
            this.cmbDrawMode.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.cmbDrawMode.TabIndex = 4;
            // 
            // editPanelGenericMark1
            // 
            this.editPanelGenericMark1.AutoSize = true;
            this.editPanelGenericMark1.Location = new System.Drawing.Point(8, 34);
            this.editPanelGenericMark1.MinimumSize = new System.Drawing.Size(302, 62);
            this.editPanelGenericMark1.Name = "editPanelGenericMark1";
            this.editPanelGenericMark1.Size = new System.Drawing.Size(327, 64);
            this.editPanelGenericMark1.TabIndex = 5;
            // 
            // numMaxChoices
            // 
            this.numMaxChoices.Enabled = false;
            this.numMaxChoices.Location = new System.Drawing.Point(440, 8);
            this.numMaxChoices.Name = "numMaxChoices";
            this.numMaxChoices.Size = new System.Drawing.Size(39, 20);
            this.numMaxChoices.TabIndex = 20;
            // 
            // labChoices
            // 
            this.labChoices.AutoSize = true;
            this.labChoices.Location = new System.Drawing.Point(214, 10);
            this.labChoices.Name = "labChoices";
            this.labChoices.Size = new System.Drawing.Size(68, 13);
            this.labChoices.TabIndex = 22;
            this.labChoices.Text = "Max Choices";
            // 
            // btnMaxChoices
            // 
            this.btnMaxChoices.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
            this.btnMaxChoices.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
            this.btnMaxChoices.Location = new System.Drawing.Point(319, 8);
            this.btnMaxChoices.Name = "btnMaxChoices";
            this.btnMaxChoices.Size = new System.Drawing.Size(115, 20);
            this.btnMaxChoices.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.btnMaxChoices.TabIndex = 21;
            this.btnMaxChoices.Text = "Unlimited Choices";
            // 
            // EditPanelHotSpotFinal
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.numMaxChoices);
            this.Controls.Add(this.labChoices);
            this.Controls.Add(this.btnMaxChoices);
            this.Controls.Add(this.editPanelGenericMark1);
            this.Controls.Add(this.cmbDrawMode);
            this.Name = "EditPanelHotSpotFinal";
            this.Size = new System.Drawing.Size(534, 113);
            ((System.ComponentModel.ISupportInitialize)(this.numMaxChoices)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();
        }
    }
}

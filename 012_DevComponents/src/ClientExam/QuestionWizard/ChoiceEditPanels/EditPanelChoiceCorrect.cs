/*
 * Lets an author choose between unlimited selections and a fixed maximum for a multiple-choice
 * answer, and keeps that maximum no lower than the number of correct answers unless the user
 * clears them. init wires the handlers and calls setupChoiceButtons with the stored maximum. The
 * mode button and the number box both lead to validateMaxChoices, which writes MaxToSelect and
 * saves. progSetting guards every programmatic write to the number box.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

using examdata.client.examProperties.answers;
using examlib.UserControls.MultiChoiceUI;


namespace ClientExam.QuestionWizard.ChoiceEditPanels
{
    public partial class EditPanelChoiceCorrect : SuperEditPanel
    {
        private EditMultiChoice _ctrl;
        private MultiChoice _answer;
        /// <summary>
        /// Current mode of the button. Only setupChoiceButtons writes it, and the click handler
        /// reads it to decide which way to toggle.
        /// </summary>
        private State ChoiceState;
        /// <summary>
        /// Raised while code writes numMaxChoices.Value, so the ValueChanged handler skips that
        /// change and does not treat it as a user edit.
        /// </summary>
        private Boolean progSetting = false;
        /// <summary>
        /// Maximum restored when leaving unlimited mode. It is captured on each switch to unlimited
        /// and is 1 until then.
        /// </summary>
        private int prevSelection = 1;

        public EditPanelChoiceCorrect()
        {
            InitializeComponent();
            base.DoubleBuffered = true;

            IntPtr handle = Handle;  // force window handle creation so that it's on the GUI thread. Don't delete this. ::
        }



        public override String blurb()
        {
            return ClientShell.getLanguagePhrase("Correct Answers");
        }
        //to display in the forEditingLabel
        public override String ToolTipBlurb()
        {
            return ClientShell.getLanguagePhrase("selecting correct answers and maximum selections");
        }

        public void init(MultiChoice Answer, EditMultiChoice ctrl)
        {
            base.init(Answer, ctrl);
            editPanelGenericMark1.init(Answer, ctrl);
            _ctrl = ctrl;
            _answer = Answer;
            btnMaxChoices.Click += btnMaxChoices_Click;
            // The ValueChanged handler is attached before setupChoiceButtons runs, so the value
            // written there would reach it without the progSetting guard.
            numMaxChoices.ValueChanged += numMaxChoices_ValueChanged;

            labChoices.Location = new Point(8, 8);
            labChoices.Text = ClientShell.getLanguagePhrase("Max Selections=");
            // The button and the number box are each placed 3 pixels right of the element before
            // them, so their positions follow the width of the translated label.
            btnMaxChoices.Location = new Point(labChoices.Right + 3, 8);
            numMaxChoices.Location = new Point(btnMaxChoices.Right + 3, 8);

            setupChoiceButtons(_answer.MaxToSelect);

            this.VisibleChanged += EditPanelChoiceCorrect_VisibleChanged;

        }
        private void EditPanelChoiceCorrect_VisibleChanged(object sender, EventArgs e)
        {
            if (this.Visible)
            {
                InfoLabelText(ClientShell.getLanguagePhrase("Click to set correct answers,")
                                             + "\r\n" + ClientShell.getLanguagePhrase("and set the maximum number of selections allowed"));
                _ctrl.ViewOnly(AnswerView.Correct);
            }

        }



        private void btnMaxChoices_Click(Object sender, EventArgs e)
        {
            // Example: with a maximum of 3, a click remembers 3 and switches to unlimited. The
            // next click calls setupChoiceButtons(3), which finds the stored value still
            // unlimited, so it revalidates and saves 3.
            switch (ChoiceState)
            {
                case State.UNLIMIT:
                    setupChoiceButtons(prevSelection);
                    break;

                case State.MAXCHOICE:
                    prevSelection = _answer.MaxToSelect;
                    setupChoiceButtons(examdata.StaticValues.MultiChoice_SELECT_UNLIMITED);
                    break;
            } // case
        }


        enum State { UNLIMIT, MAXCHOICE }
        private void setupChoiceButtons(int value)
        {
            switch (value)
            {
                case examdata.StaticValues.MultiChoice_SELECT_UNLIMITED:
                    ChoiceState = State.UNLIMIT;
                    btnMaxChoices.Text = ClientShell.getLanguagePhrase("Unlimited Choices");
                    numMaxChoices.Enabled = false;
                    break;

                default:
                    ChoiceState = State.MAXCHOICE;
                    btnMaxChoices.Text = ClientShell.getLanguagePhrase("Max Selections") + "=";
                    numMaxChoices.Enabled = true;
                    progSetting = true;
                    numMaxChoices.Value = value;
                    progSetting = false;
                    break;
            }
            // Only a value that differs from the stored one is validated and saved, so the first
            // call from init, which passes the stored maximum, changes nothing.
            if (_answer.MaxToSelect != value)
            {
                validateMaxChoices(value);
            }
        } // fn setupChoiceButtons

        private void numMaxChoices_ValueChanged(object sender, EventArgs e)
        {
            if (!progSetting)
            {
                int newMaxChoices = (int)numMaxChoices.Value;
                // Zero or below is refused: the box is reset to the stored maximum under
                // progSetting, so stepping down from 1 to 0 puts it back to 1.
                if (newMaxChoices > 0)
                {
                    if (_answer.MaxToSelect != newMaxChoices)
                    {
                        validateMaxChoices(newMaxChoices);
                        saveAndReDisplayAnswer();
                    }
                }
                else // back to 0 is invalid
                {
                    progSetting = true;
                    numMaxChoices.Value = _answer.MaxToSelect;
                    progSetting = false;
                    return;
                }
            }
        } // fn numMaxChoices_ValueChanged


        // -----------------------------
        private void validateMaxChoices(int newMaxChoices)
        {
            if (newMaxChoices == examdata.StaticValues.MultiChoice_SELECT_UNLIMITED)
            {
                _answer.MaxToSelect = newMaxChoices;
                SaveOnly();
            }
            else
            {
                // A maximum below the number of correct answers conflicts. Example: with 3 correct
                // answers and a new maximum of 2, Yes sets both the box and MaxToSelect to 3 and
                // returns. No clears the correct answers, redisplays, then stores 2.
                if (_answer.correctCount > newMaxChoices)
                {
                    String msg = ClientShell.getLanguagePhrase("Set the maximum selections to the number of correct answers currently displayed?");
                    if (System.Windows.Forms.DialogResult.Yes == DevComponents.DotNetBar.MessageBoxEx.Show(this,
                        msg + "\r\n" + ClientShell.getLanguagePhrase("Clicking 'No' will clear Current Correct Answers."), ClientShell.getLanguagePhrase("To Many Selections"),
                        MessageBoxButtons.YesNo))
                    {
                        progSetting = true;
                        numMaxChoices.Value = _answer.correctCount;
                        _answer.MaxToSelect = _answer.correctCount;
                        progSetting = false;
                        SaveOnly();
                        return;
                    }
                    else
                    {
                        _answer.ClearCorrectAnswers();
                        redisplayAnswer();
                    }

                }
                    progSetting = true;
                    _answer.MaxToSelect = newMaxChoices;
                    numMaxChoices.Value = newMaxChoices;
                    progSetting = false;

                SaveOnly();
            }
        } // fn validateMaxChoices


    } // cls EditPanelChoiceCorrect
}// nSpace

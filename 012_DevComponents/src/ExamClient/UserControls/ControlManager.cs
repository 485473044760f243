using examdata.client.examProperties;
using examdata.client.examProperties.answers;
using examlib.UserControls;
using examlib.UserControls.MultiChoiceUI;

namespace ExamClient.UserControls
{
    /// <summary>
    /// Maps each AnswerDetail type to its control: GetEditControl builds the editing control and
    /// GetControl builds the answering control. A type with no matching branch gives null.
    /// </summary>
    public static class ControlManager
    {
        /// <summary>
        /// This delegate allows controls to be created from
        /// the correct threads
        /// </summary>
        /// <param name="ansDet">answer detail control is for</param>
        /// <param name="ctrlForUIThread">UI thread control (to test thread ownership)</param>
        /// <returns>control created for this question type</returns>
        private delegate CustomUserControl delGetCtrl(AnswerDetail ansDet, System.Windows.Forms.Control ctrlForUIThread);

        /// <summary>
        /// Get a user input control.
        /// 
        /// NOTE: This will always be called on the UI thread.
        /// </summary>
        /// <param name="ansDet">answer detail control is for</param>
        /// <param name="ctrlForUIThread">UI thread control (to test thread ownership)</param>
        /// <returns>control created for this question type</returns>
        public static CustomUserControl GetEditControl(AnswerDetail ansDet, System.Windows.Forms.Control ctrlForUIThread)
        {
            // When called from another thread, this runs again on ctrlForUIThread's thread through
            // Invoke. The caller blocks until the control is built, so the UI thread always owns
            // the new control.
            if (ctrlForUIThread.InvokeRequired)
            { return ctrlForUIThread.Invoke(new delGetCtrl(GetEditControl), new object[] { ansDet, ctrlForUIThread }) as CustomUserControl; }

            CustomUserControl ctrl = null;
            // The first matching "is" test wins. A type derived from one tested earlier would get
            // that earlier control.
            if(ansDet is Attachment)
            { ctrl = new examlib.UserControls.AttachmentUI.EditAttachmentCtrl(); }

            else if(ansDet is ColourPic)
            { ctrl = new examlib.UserControls.ColorPicUI.EditColourPicCtrl(); }

            else if(ansDet is examdata.client.examProperties.answers.DragDrop)
            { ctrl = new ClientExam.QuestionEditors.DragDropUI.EditDragDropCtrl(); }

            else if(ansDet is DropDown)
            { ctrl = new examlib.UserControls.DropDownUI.EditDropDownCtrl(); }

            else if(ansDet is Essay)
            { ctrl = new examlib.UserControls.EssayUI.EditEssayCtrl(); }

            else if(ansDet is examdata.client.examProperties.answers.Match)
            { ctrl = new ClientExam.QuestionEditors.MatchUI.EditMatchCtrl(); }

            else if(ansDet is examdata.client.examProperties.answers.HotSpot)
            { ctrl = new examlib.UserControls.HotSpotUI.EditHotSpotCtrl(); }

            else if(ansDet is MultiChoice)
            { ctrl = new examlib.UserControls.MultiChoiceUI.EditMultiChoice(); }

            else if(ansDet is examdata.client.examProperties.answers.OrderRank)
            { ctrl = new ClientExam.QuestionEditors.OrderRankUI.EditOrderRankCtrl(); }

            if(ctrl != null)
            {
                // Reading Handle creates the window now, on the UI thread. Otherwise it would be
                // created later, on whichever thread first touched it.
                var tmp = ctrl.Handle;
            }
            
            return ctrl;
        }

        /// <summary>
        /// Get a user input control.
        /// 
        /// NOTE: This will always be called on the UI thread.
        /// </summary>
        /// <param name="ansDet">answer detail control is for</param>
        /// <param name="ctrlForUIThread">UI thread control (to test thread ownership)</param>
        /// <returns>control created for this question type</returns>
        public static CustomUserControl GetControl(AnswerDetail ansDet, System.Windows.Forms.Control ctrlForUIThread)
        {
            // Same thread handoff as GetEditControl, so the control is always created on the UI
            // thread.
            if (ctrlForUIThread.InvokeRequired)
            { return ctrlForUIThread.Invoke(new delGetCtrl(GetControl), new object[] { ansDet, ctrlForUIThread }) as CustomUserControl; }

            CustomUserControl ctrl = null;
            if(ansDet is Attachment)
            { ctrl = new examlib.UserControls.AttachmentUI.AttachmentControl(); }

            else if(ansDet is ColourPic)
            { ctrl = new examlib.UserControls.ColorPicUI.ColourPicCtrl(); }

            else if(ansDet is examdata.client.examProperties.answers.DragDrop)
            { ctrl = new examlib.UserControls.DragDropUI.DragDropControl(); }

            else if(ansDet is DropDown)
            { ctrl = new examlib.UserControls.DropDownUI.DropDownControl(); }

            else if(ansDet is Essay)
            { ctrl = new examlib.UserControls.EssayUI.EssayControl(); }

            else if(ansDet is examdata.client.examProperties.answers.Match)
            { ctrl = new examlib.UserControls.MatchUI.MatchControl(); }

            else if(ansDet is examdata.client.examProperties.answers.HotSpot)
            { ctrl = new examlib.UserControls.HotSpotUI.HotSpotCtrl(); }

            else if(ansDet is MultiChoice)
            { ctrl = new examlib.UserControls.MultiChoiceUI.MultiChoiceCtrl(); }

            else if(ansDet is examdata.client.examProperties.answers.OrderRank)
            { ctrl = new examlib.UserControls.OrderRankUI.OrderRankCtrl(); }

            if(ctrl != null)
            {
                // Forces handle creation on the UI thread, as in GetEditControl.
                var tmp = ctrl.Handle;
            }

            return ctrl;
        }
    }
}

using System;

namespace ClientExam
{
    /// <summary>
    /// Carries the ID of the exam the teacher chose to deploy (ExamWizardWindow.evDeploy).
    /// </summary>
    public class DeployEventArgs : EventArgs
    {
        private uint _examID;

        public uint examID { get { return _examID; } }

        public DeployEventArgs(uint examID)
        {
            _examID = examID;
        }
    }
}

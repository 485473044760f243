/*
 * Shows a tree of exam summaries fetched from ClientShell on a thread-pool thread, and raises
 * evDeployed with the chosen exam ID when the send button is pressed on a deployable entry. The
 * summary is fetched once, in the constructor. UpdateDisplay then rebuilds the tree on the parent
 * control's UI thread, either directly, through BeginInvoke, or once the parent's handle exists.
 * The show-all check box rebuilds the tree from the same cached summary, and subscribers read
 * examToDeploy when the event fires.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using System.Threading;
using ClientExam;
using DevComponents.AdvTree;
using utils;

namespace examlib
{
    public partial class DeployExamCtrl : UserControl
    {
        /// <summary>
        /// Lets UpdateDisplay queue itself on the parent's UI thread through BeginInvoke.
        /// </summary>
        private delegate void delUpdateDisplay();
        /// <summary>
        /// Set by the send button click to the selected node's Tag just before evDeployed is
        /// raised.
        /// </summary>
        public uint examToDeploy;
        private ClientShell _clientShell;
        private Control _parent;
        /// <summary>
        /// Summary keyed by exam ID; UpdateDisplay splits each value on '©' into name,
        /// deployability, an iPad flag and, optionally, an owner user name.
        /// </summary>
        private Dictionary<uint, String> _exams;
        /// <summary>
        /// Compared with the selected node's text so that a node with this text is never deployed.
        /// </summary>
        static string StrExam = "Exams";

        public DeployExamCtrl(Control parentForm, ClientShell clientShell)
        {
            _parent = parentForm;

            _clientShell = clientShell;
            InitializeComponent();
            chkShowAllExam.Text = ClientShell.getLanguagePhrase("Show All Exams");
            btnExamTaker.Text = ClientShell.getLanguagePhrase("Send Exam");

            Log.LogMessage(ExamLogEntities.LogEntity_client_deployTeacher, LogLevel.FULLDETAILS, "getting store");

            // The fetch runs off the UI thread so the constructor returns before ClientShell
            // answers; the state object is not read by threadedGetExamSummary.
            ThreadPool.QueueUserWorkItem(threadedGetExamSummary, new Object());
        }

        private void threadedGetExamSummary(object oDummy)
        {
            _exams = _clientShell.GetExamSummary();
            Log.LogMessage(ExamLogEntities.LogEntity_client_deployTeacher, LogLevel.INITONLYERROR, "Exam Summary loaded");
            // Without a window handle on the parent InvokeRequired is false, so the update waits
            // for HandleCreated instead of touching the tree from this pool thread.
            if (!_parent.IsHandleCreated)
            {
                _parent.HandleCreated += parent_HandleCreated;
                // Checked again after subscribing because the handle may have been created in
                // between; if it now exists, the handler is removed and the update runs directly.
                if (!_parent.IsHandleCreated)
                {
                    return;
                }
                _parent.HandleCreated -= parent_HandleCreated;
            }
            UpdateDisplay();
            
        }

        private void parent_HandleCreated(object sender, EventArgs e)
        {
            // Unsubscribes first so the tree is built only once from this path even if the handle
            // is created again later.
            _parent.HandleCreated -= parent_HandleCreated;
            UpdateDisplay();
        }

        private void UpdateDisplay()
        {
            if (_parent.InvokeRequired)
            {
                // Re-enters this method on the parent's UI thread; the call returns without
                // waiting.
                _parent.BeginInvoke(new delUpdateDisplay(UpdateDisplay));
            }
            else
            {
                Log.LogMessage(ExamLogEntities.LogEntity_client_deployTeacher, LogLevel.FULLDETAILS, "updating Teacher Exams View");
                // Cleared before the null check, so a missing summary leaves an empty tree.
                DeployTree.Nodes.Clear();

                if (_exams != null)
                {
                    DeployTree.BeginUpdate();
                    foreach (uint id in _exams.Keys)
                    {
                        String value = _exams[id];
                        if (value != null)
                        {
                            //Name, Deployable ...
                            var details = value.Split('©');

                            //add a check to make sure that the terminating character has not been removed....
                            if (details.Length > 2)
                            {

                                // Entries with fewer than three fields are skipped; an entry is
                                // shown if show-all is checked or its fourth field equals the
                                // current user name, so an entry with exactly three fields appears
                                // only under show-all.
                                if (chkShowAllExam.Checked || (details.Length > 3 && details[3].Equals(_clientShell.strUserName)))
                                {
                                    var thisExam = new Node();
                                    thisExam.Tag = id;
                                    String szName = details[0];
                                    // Line breaks in the name become spaces so each node shows on
                                    // a single line.
                                    szName = szName.Replace('\r', ' ');
                                    szName = szName.Replace('\n', ' ');
                                    thisExam.Text = szName;
                                    String type = ClientShell.getLanguagePhrase("Deployable");
                                    // Only the exact text NotDeployable marks an exam as not
                                    // deployable; any other second field shows as deployable.
                                    if ("NotDeployable" == details[1]) type = ClientShell.getLanguagePhrase("Not Deployable");
                                    var cell = new Cell(type);
                                    thisExam.Cells.Add(cell);
                                    var bIPad = false;

                                    // The iPad cell is filled only when the third field parses as
                                    // true, such as "True" or "true"; otherwise an empty cell
                                    // keeps the cell count the same for every node.
                                    if (Boolean.TryParse(details[2], out bIPad) && bIPad)
                                    {
                                        thisExam.Cells.Add(new Cell(ClientShell.getLanguagePhrase("iPad Compatible")));
                                    }
                                    else
                                    {
                                        thisExam.Cells.Add(new Cell(""));
                                    }

                                    DeployTree.Nodes.Add(thisExam);
                                }
                            }
                        }
                    }
                    DeployTree.EndUpdate();

                }
                else
                {
                    Log.LogMessage(ExamLogEntities.LogEntity_client_deployTeacher, LogLevel.FULLDETAILS, "LocalStore is null");
                }
            }
        }

        private void btnExamTaker_Click(object sender, EventArgs e)
        {
            // Deploys only when Cells[1] holds the translated Deployable phrase, the same phrase
            // UpdateDisplay writes for deployable exams.
            if (DeployTree.SelectedNode != null && DeployTree.SelectedNode.Text != StrExam && DeployTree.SelectedNode.Cells[1].Text == ClientShell.getLanguagePhrase("Deployable"))
            {
                // UpdateDisplay sets each Tag to the uint exam ID; any other tag is only logged.
                if (DeployTree.SelectedNode.Tag is uint)
                {
                    examToDeploy = (uint)DeployTree.SelectedNode.Tag;
                    Log.LogMessage(ExamLogEntities.LogEntity_client_deployTeacher, LogLevel.FULLDETAILS, "Deploying exam={0}", examToDeploy);
                    if (deployedHandler != null) deployedHandler(this, new EventArgs());
                }
                else
                {
                    Log.LogMessage(ExamLogEntities.LogEntity_client_deployTeacher, LogLevel.FULLDETAILS, "Deploy exam button, Tag isNot uint={0}", DeployTree.SelectedNode.Tag.GetType());
                }
            }
        }

        EventHandler deployedHandler = null;
        /// <summary>
        /// Subscribe and unsubscribe swap deployedHandler with Interlocked.CompareExchange,
        /// retrying until no other thread changed it between the read and the swap.
        /// </summary>
        public event EventHandler evDeployed
        {
            add
            {
                EventHandler originalValue, newValue;
                // Lock-free subscribe: retries until no other thread changed deployedHandler
                // between the read and the swap.
                do
                {
                    originalValue = deployedHandler;
                    newValue = (EventHandler)Delegate.Combine(originalValue, value);
                }
                while (originalValue != System.Threading.Interlocked.CompareExchange(ref deployedHandler, newValue, originalValue));
            }
            remove
            {
                EventHandler originalValue, newValue;
                do
                {
                    originalValue = deployedHandler;
                    newValue = (EventHandler)Delegate.Remove(originalValue, value);
                }
                while (originalValue != System.Threading.Interlocked.CompareExchange(ref deployedHandler, newValue, originalValue));
            }
        }

        /// <summary>
        /// Rebuilds from the cached _exams with no new request to ClientShell.
        /// </summary>
        private void chkShowAllExam_CheckedChanged(object sender, EventArgs e)
        {
            UpdateDisplay();
        }

    }
}

/*
 * Event data for a status update: a string array of arguments and the console id it belongs to,
 * both fixed at construction and exposed read-only.
 */
using System;

namespace ClientExam
{
    public class StatusUpdateEventArgs : System.EventArgs
    {
        private string[] _args;

        public string[] Args
        {
            get
            {
                return this._args;
            }
        }

        /// <summary>
        /// The "-1" default is always replaced by the constructor's value.
        /// </summary>
        private string _consoleID = "-1";
        public string ConsoleID
        {
            get
            {
                return this._consoleID;
            }
        }

        public StatusUpdateEventArgs(string[] args, string ConsoleID)
        {
            this._consoleID = ConsoleID;
            this._args = args;
        }
    }
}

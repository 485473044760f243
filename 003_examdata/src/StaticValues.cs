using System;
using System.Collections.Generic;
using stores;
using utils;
using System.Drawing;
using System.Windows.Forms;
using System.IO;
using examdata.client.examProperties;
using examdata.client.examProperties.answers;
using static examdata.client.examProperties.answers.DropDown;
using static examdata.client.examProperties.answers.PaletteConfig;
using static examdata.client.examProperties.answers.Match;
using LanviRo;


namespace examdata
{
    /// <summary>
    /// Shared paths, limits and mark codes. The paths are built from the executable's folder once,
    /// when the class is first used.
    /// </summary>
    public static class StaticValues
    {
        // work file paths
        static public string StandAloneMassStoreDir = Path.GetDirectoryName(Application.ExecutablePath) + @"\StandaloneExamMassStore\";
        static public string FileSendPath = Path.GetDirectoryName(Application.ExecutablePath) + @"\TaltetraExamSend\";
        static public string FileRecvPath = Path.GetDirectoryName(Application.ExecutablePath) + @"\TaltetraExamSend\client\"; 
        static public string StoresSaveLocation = Path.GetDirectoryName(Application.ExecutablePath) + @"\Exam\"; // pathproperty [exam]
        static public string MassStoreFileName = "ServerExamMassStore" + ExamConstVariables.taltetraExamStoreExt;
        static public string FileStoreName = "FileStore";
        static public string MassStoreFile = StoresSaveLocation + MassStoreFileName;

        static public string FileStoreDirectory = StoresSaveLocation + FileStoreName; // pathproperty [exam] 
        /// <summary>
        /// The address offered for file transfers; null offers this machine's network addresses.
        /// </summary>
        static public string TransferAddress = null;
        /// <summary>
        /// 150 MB, converted to bytes by clsUtils.
        /// </summary>
        static public long MaxFileSize = clsUtils.ConvertMBtoBytes(150);

        //exam.dat files
        public const string FileNameExam = "exam.dat";
        public const int MaxItems = 70;
        public const int MaxDropDownOptions = 20;
        // used by MultiChoice questions
        public const Int32 MultiChoice_SELECT_UNLIMITED = 0; // value for mark scheme of unlimited

        // used by exam record - timings - number of extra exam resits granted
        public const Int32 TIMING_UNLIMITED_RECORD = -1; // unlimited retakes on exam allowed per student
        public const Int32 MaxSecsPerQuestion = 12 * 60 * 60; // 12 hours

		/// <summary>
		/// Milliseconds; 300000 is 5 minutes, applied to each separate wait in FilePull.
		/// </summary>
		public const int MaxWaitTime = 300000; // 5 minutes - 60 seconds was too short for large exam files / downloads over networks
        public const int ServerDiscardInterval = 600000; // 10 minutes - 60 seconds was too short for large exam files / downloads over networks

        // The Store null index is the maximum value of a uint32
        public const UInt32 Stores_nullID = uint.MaxValue;
        // How close an item needs to be to a snap grid to snap.
        public const int snapToGridAllowance = 10;

        // used by MarkingScheme
        public const Int32 MARKSPERITEM_ALLNEEDED = 0; // value for mark scheme of all correct

        // used by AnswerXmlHelper
        public const Int32 MARK_UNANSWERED = -1;
        public const int MARK_NEEDSMARKING = -2;

        // Copies the list, cloning each known answer item
        public static List<T> DeepCopy<T>(List<T> list)
        {
            // The copy has the same length and order; a null list throws.
            List<T> copyList = new List<T>(list.Count);
            foreach (T item in list)
            {
                copyList.Add((T)Clone(item));
            }
            return copyList;
        }

        /// <summary>
        /// Matches the exact type only, so subclasses of these types are returned uncloned and
        /// still shared.
        /// </summary>
        private static object Clone(object item)
        {
            if (item == null)
                return null;

            Type itemType = item.GetType();
            if (itemType == typeof(MatchPair))
                return ((MatchPair)item).Clone();
            if (itemType == typeof(ItemArea))
                return ((ItemArea)item).Clone();
            if (itemType == typeof(ItemLocation))
                return ((ItemLocation)item).Clone();
            if (itemType == typeof(Item))
                return ((Item)item).Clone();
            if (itemType == typeof(DropDownItems))
                return ((DropDownItems)item).Clone();

            // int, string, Color, DrawType and anything else are kept as they are
            return item;
        }

        // This is the minimum size of the form, any smaller and the server explodes...
        // The has been worked out by looking at the splitting window grid layout...
        
        public readonly static Size minSize = new Size(640, 400);
        // ORDER BUTTON y 40, x 70 at 100%. Good clicking area is 40 * 100 = 210
        public readonly static Size orderButSize = new Size(220, 40);
        // RadioButton and CheckBox button undiagonal height is 65. not (only) 25
        public readonly static Size ChoiceButSize = new Size(315, 65);
        // From building match.cs
        public readonly static Size MatchMinSize = new Size(150, 30);
        // 400 items = 32 * 20 * 400
        public readonly static Size ItemMinSize = new Size(32, 32);

        /// <summary>
        /// Wraps the word in the U+001E record separator so it is unlikely to clash with typed
        /// text.
        /// </summary>
        static public readonly string DropDown_TOKEN = string.Format("{0}DROPDOWN{0}", '\u001E');


        /// <summary>
        /// Fourteen fully opaque colours.
        /// </summary>
        static public readonly System.Drawing.Color[] HotspotColors = new System.Drawing.Color[]{
            Color.FromArgb(255, 255, 0, 255),Color.FromArgb(255, 0, 255, 255),
            Color.FromArgb(255, 165, 42, 42),Color.FromArgb(255, 138, 43, 226),
            Color.FromArgb(255, 245, 245, 220),Color.FromArgb(255, 255, 192, 203),
            Color.FromArgb(255, 128, 128, 128),Color.FromArgb(255, 0, 0, 139),
            Color.FromArgb(255, 0, 139, 139),Color.FromArgb(255, 184, 134, 11),
            Color.FromArgb(255, 169, 169, 169),Color.FromArgb(255, 0, 100, 0),
            Color.FromArgb(255, 139, 0, 139),Color.FromArgb(255, 255, 140, 0)
        };
    }
}

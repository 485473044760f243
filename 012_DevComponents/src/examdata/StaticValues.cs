/*
 * Holds application-wide constants and folder paths for the exam program, plus a deep-copy helper
 * for lists. The path fields are built from the executable's folder when the class is first used.
 * Several are built from fields declared above them, which works because static field initializers
 * run in textual order. DeepCopy passes each element to Clone, which copies only five answer types
 * through their own Clone methods and passes every other element through unchanged.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Drawing.Drawing2D;

using System.Linq;
using System.Drawing;
using System.IO;
using System.Windows.Forms;
using System.Timers;
using System.Drawing.Imaging;

using System.Security.Cryptography;

namespace examdata
{
    #region StaticValues
    public static class StaticValues
    {
        /// <summary>
        /// Each path is built with backslashes and ends in one, so a file name can be appended
        /// directly.
        /// </summary>
        public static String StandAloneMassStoreDir = System.IO.Path.GetDirectoryName(Application.ExecutablePath) + "\\StandaloneExamMassStore\\";
        public static String FileSendPath = System.IO.Path.GetDirectoryName(Application.ExecutablePath) + "\\TaltetraExamSend\\";
        /// <summary>
        /// The receive folder is the client subfolder of FileSendPath.
        /// </summary>
        public static String FileRecvPath = System.IO.Path.GetDirectoryName(Application.ExecutablePath) + "\\TaltetraExamSend\\" + "client\\";
        public static String StoresSaveLocation = System.IO.Path.GetDirectoryName(Application.ExecutablePath) + "\\Exam\\";
        public static String MassStoreFileName = "ServerExamMassStore" + utils.ExamConstVariables.taltetraExamStoreExt;
        public static String FileStoreName = "FileStore";
        /// <summary>
        /// These two depend on StoresSaveLocation and FileStoreName being initialised first, so
        /// they must stay below them.
        /// </summary>
        public static String MassStoreFile = StaticValues.StoresSaveLocation + MassStoreFileName;
        public static String FileStoreDirectory = StaticValues.StoresSaveLocation + StaticValues.FileStoreName;
        public const string FileNameExam = @"exam.dat";
        /// <summary>
        /// In milliseconds, as FilePull compares it with tick counts and sleeps of 1000: 300000 ms
        /// is five minutes.
        /// </summary>
        public const int MaxWaitTime = 300000;
        public const int ServerDiscardInterval = 600000;
        public const uint Stores_nullID = uint.MaxValue;
        public static long MaxFileSize = LanviRo.clsUtils.ConvertMBtoBytes(150);

        public readonly static Size minSize = new Size(640, 400);
        public readonly static Size orderButSize = new Size(220, 40);
        public readonly static Size ChoiceButSize = new Size(315, 65);
        public readonly static Size MatchMinSize = new Size(150, 30);
        public readonly static Size ItemMinSize = new Size(32, 32);
        public const int snapToGridAllowance = 10;
        public const int MaxItems = 70;
        public const int MaxDropDownOptions = 20;
        public const int MultiChoice_SELECT_UNLIMITED = 0;

        public const int TIMING_UNLIMITED_RECORD = -1;
        /// <summary>
        /// In seconds, 43200 is twelve hours.
        /// </summary>
        public const int MaxSecsPerQuestion = 43200;
        public const int MARKSPERITEM_ALLNEEDED = 0;

        public const int MARK_UNANSWERED = -1;
        public const int MARK_NEEDSMARKING = -2;



        /// <summary>
        /// Wraps the word DROPDOWN between two U+001E control characters.
        /// </summary>
        public readonly static string DropDown_TOKEN = string.Format("{0}DROPDOWN{0}", '\u001E');


        /// <summary>
        /// Fourteen colours, all with alpha 255, so every entry is fully opaque.
        /// </summary>
        public static readonly Color[] HotspotColors = new Color[]
            {
                Color.FromArgb(255,255,0,255),
                Color.FromArgb(255,0,255,255),
                Color.FromArgb(255,165,42,42),
                Color.FromArgb(255,138,43,226),
                Color.FromArgb(255,245,245,220),
                Color.FromArgb(255,255,192,203),
                Color.FromArgb(255,128,128,128),
                Color.FromArgb(255,0,0,139),
                Color.FromArgb(255,0,139,139),
                Color.FromArgb(255,184,134,11),
                Color.FromArgb(255,169,169,169),
                Color.FromArgb(255,0,100,0),
                Color.FromArgb(255,139,0,139),
                Color.FromArgb(255,255,140,0)
            };


        #region staticDeepCopy
        /// <summary>
        /// Preallocates the new list to the source count and keeps element order. A null list
        /// throws on list.Count.
        /// </summary>
        public static List<T> DeepCopy<T>(List<T> list)
        {
            var ret = new List<T>(list.Count);
            foreach (var item in list)
            {
                ret.Add((T)Clone(item));
            }
            return ret;
        }
        private static object Clone(object item)
        {
            if (item == null) return null;

            // The checks match the exact runtime type, so a subclass of one of these types is not
            // cloned and falls through to be shared.
            var type = item.GetType();
            if (type == typeof(examdata.client.examProperties.answers.Match.MatchPair)) return ((examdata.client.examProperties.answers.Match.MatchPair)item).Clone();
            if (type == typeof(examdata.client.examProperties.answers.ItemArea)) return ((examdata.client.examProperties.answers.ItemArea)item).Clone();
            if (type == typeof(examdata.client.examProperties.answers.ItemLocation)) return ((examdata.client.examProperties.answers.ItemLocation)item).Clone();
            if (type == typeof(examdata.client.examProperties.answers.Item)) return ((examdata.client.examProperties.answers.Item)item).Clone();
            if (type == typeof(examdata.client.examProperties.answers.DropDown.DropDownItems)) return ((examdata.client.examProperties.answers.DropDown.DropDownItems)item).Clone();
            // Values of these types, and anything else unmatched, are returned as the same object,
            // so the new list shares those references. Null elements stay null.
            if (type == typeof(int) || type == typeof(string) || type == typeof(Color) || type == typeof(examdata.client.examProperties.answers.PaletteConfig.DrawType)) return item;
            return item;
        } 
        #endregion

    }
    #endregion
}

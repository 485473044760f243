/*
 * Collects the colours, fonts and sizes used to draw the exam interface as public static fields.
 * None is readonly or const, so any code can read them and change them at run time. Two fields are
 * copied from others when the class initialises: PanelDefaultBackColor from ForeColour and
 * ExamProgressForeColor from NavigationButtonColourNoHightlightDark. These copies are taken once,
 * so later changes to the source fields do not reach them.
 */
using System.Drawing.Drawing2D;
using System.Drawing;
namespace examdata
{
    #region Theme
    public static class Theme
    {
        #region Style Modifiers
        public static int ButtonCornerRadius = 3;
        public static bool circular = false;

        #endregion

        #region Background Colours
        /// <summary>
        /// Despite the names, VDarkBackColour is a light grey with 220 in each channel, and
        /// DarkBackColour has the same RGB as Color.White.
        /// </summary>
        public static Color VDarkBackColour = Color.FromArgb(220, 220, 220); // form back colour
        public static Color DarkBackColour = Color.FromArgb(255, 255, 255); // form back colour
        public static Color BackColour = Color.White;
        public static Color ForeColour = Color.FromArgb(14, 113, 184); // #0E71B8
        #endregion

        #region Navigation Button Colours
        /// <summary>
        /// Each Dark variant is the plain colour with its non-zero channels lowered by 20:
        /// 153,204,0 becomes 133,184,0.
        /// </summary>
        public static Color NavigationButtonColourHighlight = Color.FromArgb(153, 204, 0);
        public static Color NavigationButtonColourHighlightDark = Color.FromArgb(133, 184, 0);
        /// <summary>
        /// Here all three channels drop by 20: 70,175,241 becomes 50,155,221.
        /// </summary>
        public static Color NavigationButtonColourNoHightlight = Color.FromArgb(70, 175, 241);
        public static Color NavigationButtonColourNoHightlightDark = Color.FromArgb(50, 155, 221);
        public static Color NavigationBrush = Color.White;
        #endregion

        #region Exit Button Colours

        public static Color ExitButtonColorNoHighlight = Color.Red;
        public static Color ExitButtonColorHighlight = Color.OrangeRed;

        #endregion

        public static Color Splitter1Colour = Color.LightBlue;
        public static Color Splitter2Colour = Color.SteelBlue;
        public static Color SplitterOverGradient1Colour = Color.White;
        public static Color SplitterOverGradient2Colour = Color.Red;

        public static Color ArrowBackColor = Color.FromArgb(249, 249, 249);
        #region Drag Drop Palette Colours
        public static Color OrderDefaultBackColor = Color.FromArgb(255, 60, 152, 255); // #3C98FF

        /// <summary>
        /// An alpha of 150 makes this colour partly transparent, so whatever is drawn beneath it
        /// shows through.
        /// </summary>
        public static Color OrderSelectedColor = Color.FromArgb(150, 223, 112, 0);
        /// <summary>
        /// Takes ForeColour's RGB with alpha forced to 255. It depends on ForeColour being declared
        /// above.
        /// </summary>
        public static Color PanelDefaultBackColor = Color.FromArgb(255, ForeColour);
        #endregion

        #region Hotspot Colours
        public static Color HotSpotCorrectCol1 = Color.Blue;
        public static Color HotSpotCorrectCol2 = Color.Gray;
        public static Color HotSpotCorrectCross2 = Color.OrangeRed;
        public static Color HotSpotHighLightCol = Color.Yellow;

        #endregion

        #region Match Colours
        public static Color MatchLineCol = Color.Blue;
        public static Color MatchHighlightCol = Color.Yellow; 
        #endregion

        public static Color AnswerTextColour = Color.White;

        public static Color CheckBoxBackColor = Color.FromArgb(153, 204, 0);

        public static Color QuestProgressForeColor = Color.Green;
        public static Color QuestProgressBackColor = Color.DarkGray;

        /// <summary>
        /// A copy of the value at initialisation, not a link, so changing the navigation colour
        /// later leaves this unchanged.
        /// </summary>
        public static Color ExamProgressForeColor = NavigationButtonColourNoHightlightDark;
        public static Color ExamProgressBackColor = Color.White;
        public static Color ExamProgressTextColor = Color.Black;
        public static Color QuestProgressTextColor = Color.White;

        #region DragDrop Answers
        public static Color DragDropAnswerCol = Color.Black;
        public static Color DragDropUserCol = Color.Blue;
        public static Color DragDropStoryCol = Color.Green;
        #endregion

        public static Color BlockBackColor = Color.DarkGray;

        #region Font Settings

        public static string FontFamily = "Arial";
        public static int FontSize = 10;


        public static string QuestionFontName = "Tahoma";
        /// <summary>
        /// A float, unlike FontSize and IconTextSize, so fractional sizes can be set.
        /// </summary>
        public static float QuestionFontSize = 25;
        public static float ProgressFontSize = 12;

        public static string IconTextFontFamily = "Microsoft Sans Serif";
        public static int IconTextSize = 10;
        #endregion

        public static Color QNumDoneBackColor = Color.LightGray;
        public static Color QNumDoneBackColorDark = Color.Gray;

        #region Arrow Colours

        public static Color ArrowForeColor = Color.FromArgb(255, 127, 39);
        public static Color ArrowForeColorDark = Color.FromArgb(255, 53, 2);
        public static Color ArrowBorderColor = Color.Black;
        public static Color ArrowDisabledColor = Color.LightGray;
        #endregion
    }
    #endregion
}

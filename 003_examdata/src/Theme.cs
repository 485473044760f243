using System.Drawing;


namespace examdata
{
    /// <summary>
    /// Theme values are mutable statics, so any change is seen everywhere at once.
    /// </summary>
    public static class Theme
    {
        
        #region CONTROL_VARS

        // navigation button corner radius - set at change theme time - theme should NOT change after set
        public static int ButtonCornerRadius = 3;
        
        // a visual appearance thing - no way to handle button corner radius = width / 2, they have to be a set int width.
        // circular buttons are rendered in a difference "no text - image" painting mode cuirrently, if/else h*ll.
        public static bool circular = false;

        #endregion 

        #region new theme colours

        // used for default teacher theme background
        public static  Color VDarkBackColour = Color.FromArgb(220 , 220, 220);
        
        // light background colour
        public static Color DarkBackColour = Color.FromArgb(255 , 255, 255);
        
        // normal background colour - white
        public static Color BackColour = System.Drawing.Color.White;
       
        // header bar colour on client
        public static Color ForeColour = Color.FromArgb(14, 113, 184);

        // unselected button header colour
        public static Color NavigationButtonColourHighlight = Color.FromArgb(153, 204, 000);
        
        // # selected button header colour
        public static Color NavigationButtonColourHighlightDark  = Color.FromArgb(133, 184, 000);
        
        // selected button header colour - color of splitter between ... hmm
        public static Color NavigationButtonColourNoHightlight = Color.FromArgb(70, 175, 241);
        
        // # selected button header colour
        public static Color NavigationButtonColourNoHightlightDark = Color.FromArgb(50, 155, 221);

        // buttons have radial gradients - actually the overall divider gradient.
        public static Color NavigationBrush = Color.White;

        // from constructor - "EXIT" orange red
        public static Color ExitButtonColorNoHighlight = Color.Red;
        
        // from constructor - "EXIT" red orange
        public static Color ExitButtonColorHighlight = Color.OrangeRed;

        // splitter colours - blue to steel blue gradient
        public static Color Splitter1Colour = Color.LightBlue;

        // splitter colours - blue to steel blue gradient
        public static Color Splitter2Colour = Color.SteelBlue;

        // special splitter colours which determine a circular splitter colour combination
        public static Color SplitterOverGradient1Colour = Color.White;
        /// <summary>
        /// This colour and the one above together signal the circular splitter style.
        /// </summary>
        public static Color SplitterOverGradient2Colour = Color.Red;

        // order question colours
        public static Color ArrowBackColor = Color.FromArgb(249, 249, 249);

        // Orrder question background - row color when option is active
        public static Color OrderDefaultBackColor = Color.FromArgb(60, 152, 255);

        // Order questuin - selected row colour
        public static Color OrderSelectedColor = Color.FromArgb(150, 223, 112, 0);

        // text over lay background in pallette mode in drawBoard - from constructor
        public static Color PanelDefaultBackColor = Color.FromArgb(255, ForeColour);

        // Hotspot colours when queston complete, correct ans - blue and  gray
        public static Color HotSpotCorrectCol1 = Color.Blue;
        /// <summary>
        /// Used together with HotSpotCorrectCol1 for correct hotspot answers.
        /// </summary>
        public static Color HotSpotCorrectCol2 = Color.Gray;

        // Hotspot colours when queestion complete, incorrect ans - oranged red and gray
        public static Color HotSpotCorrectCross2 = Color.OrangeRed;

        // Hotspot colours when queestion complete, incorrect ans - yelow
        public static Color HotSpotHighLightCol = Color.Yellow;

        // match question lines - blue
        public static Color MatchLineCol = Color.Blue;
        
        // match question line when mouve over line - yellow
        public static Color MatchHighlightCol = Color.Yellow;

        // default answer panel colour white - size of the answer panel in most question types
        public static Color AnswerTextColour = Color.White;
        
        // from constructor - green
        public static Color CheckBoxBackColor = Color.FromArgb(153, 204, 000);

        // default quetioion progress foreground colour - green
        public static Color QuestProgressForeColor = Color.Green;
       

        // default background colour of progress bar on the new client
        public static Color QuestProgressBackColor = Color.DarkGray;
        

        // same as the dark selected button header colour
        public static Color ExamProgressForeColor = NavigationButtonColourNoHightlightDark;
        
        // same as darkback colour - whitesit
        public static Color ExamProgressBackColor = System.Drawing.Color.White;
        
        // default colour - standard black
        public static Color ExamProgressTextColor = Color.Black;       
        /// <summary>
        /// White text drawn on the question progress bar.
        /// </summary>
        public static Color QuestProgressTextColor = Color.White;

        // text colour for answer - new client dragdrop questions

        
        // black
        public static Color DragDropAnswerCol = Color.Black;
        // BLUE
        public static Color DragDropUserCol = Color.Blue;
        // green
        public static Color DragDropStoryCol = Color.Green;

        // progress bar block background
        public static Color BlockBackColor = Color.DarkGray;

        #endregion // new theme colours

        #region FONTS

        // used for most controls... font properties;
        public static string FontFamily = "Arial";
        /// <summary>
        /// Point size, paired with FontFamily.
        /// </summary>
        public static int FontSize = 10;

        // used on new client question number and Instruction label
        public static string QuestionFontName = "Tahoma";
        /// <summary>
        /// Given as float because the font constructor takes a float size.
        /// </summary>
        public static float QuestionFontSize = 25f;

        // used on new client timer thing in top panel, new client - small - 12
        public static float ProgressFontSize = 12.0f;

        public static string IconTextFontFamily = "Microsoft Sans Serif";
        public static int IconTextSize = 10;

        #endregion // FONTS

        #region not in ntheme

        // question progress bar done colours. theme consistency
        public static Color QNumDoneBackColor = Color.LightGray;
        /// <summary>
        /// Darker partner of QNumDoneBackColor, used for shading.
        /// </summary>
        public static Color QNumDoneBackColorDark = Color.Gray;

        // colours for arrow
        public static Color ArrowForeColor = Color.FromArgb( 255, 127, 39 );
        /// <summary>
        /// Darker partner of ArrowForeColor, used for shading.
        /// </summary>
        public static Color ArrowForeColorDark = Color.FromArgb( 255, 53, 2 );

        // some border somewhere - the black border - the white background think it translates to "LIGHTGRAY":)
        public static Color ArrowBorderColor = Color.Black;
        /// <summary>
        /// Used when the arrow is disabled.
        /// </summary>
        public static Color ArrowDisabledColor = Color.LightGray;

        #endregion

    }
}

/*
 * Holds the application's look in mutable static fields: colours, a corner radius, and font names
 * and sizes that other code reads. For example, AnswerDetail.SetDefaults copies FontFamily,
 * FontSize, ForeColour and BackColour from here. The fields are not readonly, so assigning one at
 * run time changes what later readers get.
 */
using System.Drawing;
using LanviRo;

namespace examdata
{
    public static class Theme
    {
        public static int ButtonCornerRadius = 3;
        public static bool circular = false;

        /// <summary>
        /// Going by the values, VDarkBackColour is light gray (220,220,220) and DarkBackColour is
        /// plain white.
        /// </summary>
        public static Color VDarkBackColour = Color.FromArgb(220, 220, 220);
        public static Color DarkBackColour = Color.FromArgb(255, 255, 255);

        public static Color BackColour = Color.White; 
        public static Color ForeColour = Color.FromArgb(14, 113, 184);

        public static Color NavigationButtonColourHighlight = Color.FromArgb(153, 204, 0);
        /// <summary>
        /// Each Dark variant is 20 lower per channel than its pair, e.g. 153,204,0 becomes
        /// 133,184,0, and 70,175,241 becomes 50,155,221.
        /// </summary>
        public static Color NavigationButtonColourHighlightDark = Color.FromArgb(133, 184, 0);

        public static Color NavigationButtonColourNoHightlight = Color.FromArgb(70, 175, 241);
        public static Color NavigationButtonColourNoHightlightDark = Color.FromArgb(50, 155, 221);

        public static Color NavigationBrush = Color.White;

        public static Color ExitButtonColorNoHighlight = Color.Red;
        public static Color ExitButtonColorHighlight = Color.OrangeRed;

        public static Color Splitter1Colour = Color.LightBlue;
        public static Color Splitter2Colour = Color.SteelBlue;

        public static Color SplitterOverGradient1Colour = Color.White;
        public static Color SplitterOverGradient2Colour = Color.Red;

        public static Color ArrowBackColor = Color.FromArgb(249, 249, 249);

        public static Color OrderDefaultBackColor = Color.FromArgb(60, 152, 255);
        /// <summary>
        /// An alpha of 150 makes this selection colour partly transparent over whatever lies
        /// beneath it.
        /// </summary>
        public static Color OrderSelectedColor = Color.FromArgb(150, 223, 112, 0);

        /// <summary>
        /// Rebuilds ForeColour with full alpha. This works because ForeColour is declared above,
        /// and static fields initialise in textual order.
        /// </summary>
        public static Color PanelDefaultBackColor = Color.FromArgb(255, ForeColour);

        public static Color HotSpotCorrectCol1 = Color.Blue;
        public static Color HotSpotCorrectCol2 = Color.Gray;
        public static Color HotSpotCorrectCross2 = Color.OrangeRed;
        public static Color HotSpotHighLightCol = Color.Yellow;

        public static Color MatchLineCol = Color.Blue;
        public static Color MatchHighlightCol = Color.Yellow;

        public static Color AnswerTextColour = Color.White;
        
        public static Color CheckBoxBackColor = Color.FromArgb(153, 204, 0);

        public static Color QuestProgressForeColor = Color.Green;
        public static Color QuestProgressBackColor = Color.DarkGray;

        /// <summary>
        /// Takes a copy of the colour value at start-up. Color is a struct, so a later assignment
        /// to NavigationButtonColourNoHightlightDark does not change this field.
        /// </summary>
        public static Color ExamProgressForeColor = NavigationButtonColourNoHightlightDark;

        public static Color ExamProgressBackColor = Color.White;

        public static Color ExamProgressTextColor = Color.Black;

        public static Color QuestProgressTextColor = Color.White;

        public static Color DragDropAnswerCol = Color.Black;
        public static Color DragDropUserCol = Color.Blue;
        public static Color DragDropStoryCol = Color.Green;


        public static Color BlockBackColor = Color.DarkGray;


        public static string FontFamily = "Arial";
        public static int FontSize = 10;


        public static string QuestionFontName = "Tahoma";
        public static float QuestionFontSize = 25;

        public static float ProgressFontSize = 12F;

        public static string IconTextFontFamily = "Microsoft Sans Serif";
        public static int IconTextSize = 10;

        public static Color QNumDoneBackColor = Color.LightGray;
        public static Color QNumDoneBackColorDark = Color.Gray;


        public static Color ArrowForeColor = Color.FromArgb(255, 127, 39);
        /// <summary>
        /// 02 is just the integer 2.
        /// </summary>
        public static Color ArrowForeColorDark = Color.FromArgb(255, 53, 02);

        public static Color ArrowBorderColor = Color.Black;

        public static Color ArrowDisabledColor = Color.LightGray;
    }
}

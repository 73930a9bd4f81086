/*
 * Supplies shared settings as static members: folders under the executable's directory, timing and
 * size limits, sentinel values for marks and store IDs, layout sizes and hotspot colours. The
 * folder paths end in a separator so file names can be appended directly. A helper copies a list
 * by cloning the element types it knows.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Drawing;
using System.Windows.Forms;
using utils;

using examdata.client.examProperties;
using examdata.client.examProperties.answers;
using static examdata.client.examProperties.answers.Match;
using static examdata.client.examProperties.answers.DropDown;
using static examdata.client.examProperties.answers.PaletteConfig;

namespace examdata
{
    /// <summary>
    /// Contains the static values needed by the clientReceiver and the clientShell
    /// Paths are the save location for the exams and the fileStore
    /// </summary>
    public static class StaticValues
    {
        /// <summary>
        /// These paths are built once, when the class is first used, from
        /// Application.ExecutablePath.
        /// </summary>
        public static string StandAloneMassStoreDir = Path.Combine(Path.GetDirectoryName(Application.ExecutablePath), "StandaloneExamMassStore") + Path.DirectorySeparatorChar;
        public static string FileSendPath = Path.Combine(Path.GetDirectoryName(Application.ExecutablePath), "TaltetraExamSend") + Path.DirectorySeparatorChar;
        /// <summary>
        /// The receive folder is a client subfolder inside the send folder.
        /// </summary>
        public static string FileRecvPath = Path.Combine(Path.GetDirectoryName(Application.ExecutablePath), "TaltetraExamSend", "client") + Path.DirectorySeparatorChar;

        public static string StoresSaveLocation = Path.Combine(Path.GetDirectoryName(Application.ExecutablePath), "Exam") + Path.DirectorySeparatorChar;

        public static string MassStoreFileName = "ServerExamMassStore" + ExamConstVariables.taltetraExamStoreExt;
        public static string FileStoreName = "FileStore";
        /// <summary>
        /// Plain concatenation works only because StoresSaveLocation ends in a separator.
        /// FileStoreDirectory, unlike the folders above, has no trailing separator.
        /// </summary>
        public static string MassStoreFile = StoresSaveLocation + MassStoreFileName;
        public static string FileStoreDirectory = StoresSaveLocation + FileStoreName;

        //Client saved exam
        public const string FileNameExam = "exam.dat";


        /// <summary>
        /// 150 MB converted to bytes by the utility call.
        /// </summary>
        public static long MaxFileSize = LanviRo.clsUtils.ConvertMBtoBytes(150);

        // wait time for client file transfer
        public const int MaxWaitTime = 300 * 1000; // 5 mins

        //server remove disconnected clients
        public const int ServerDiscardInterval = 600 * 1000; // 10 mins

        // Max ID constant 
        public const uint Stores_nullID = uint.MaxValue;

        /* Size consts */
        public static readonly Size minSize = new Size(640, 400);
        public static readonly Size orderButSize = new Size(220, 40);
        public static readonly Size ChoiceButSize = new Size(315, 65);
        public static readonly Size MatchMinSize = new Size(150, 30);
        public static readonly Size ItemMinSize = new Size(32, 32);

        public const int snapToGridAllowance = 10;
        public const int MaxItems = 70;
        public const int MaxDropDownOptions = 20;
        public const int MultiChoice_SELECT_UNLIMITED = 0;
        /// <summary>
        /// AnswerDetail uses this -1 as its default TimeAllowed.
        /// </summary>
        public const int TIMING_UNLIMITED_RECORD = -1;
        /// <summary>
        /// 12 × 60 × 60 = 43,200 seconds.
        /// </summary>
        public const int MaxSecsPerQuestion = 12 * 60 * 60; // 12 hours

        /// <summary>
        /// The same break character is placed on both sides of DROPDOWN.
        /// </summary>
        public static readonly string
            DropDown_TOKEN = string.Format("{0}DROPDOWN{0}", InputBox.InputPage.BREAK_CHAR);

        /// <summary>
        /// Fourteen fixed colours in this order.
        /// </summary>
        public static readonly Color[] HotspotColors = 
		{
			Color.FromArgb(255, 0, 255),     // magenta
			Color.FromArgb(0, 255, 255),     // aqua
			Color.FromArgb(165, 42, 42),     // brown
			Color.FromArgb(138, 43, 226),    // blue violet
			Color.FromArgb(245, 245, 220),   // beige
            Color.FromArgb(255, 192, 203),   // pink
			Color.FromArgb(128, 128, 128),   // gray
			Color.FromArgb(0, 0, 139),       // dark blue
			Color.FromArgb(0, 139, 139),     // dark cyan
			Color.FromArgb(184, 134, 11),    // dark goldenrod
			Color.FromArgb(169, 169, 169),   // dark gray
			Color.FromArgb(0, 100, 0),       // dark green
			Color.FromArgb(139, 0, 139),     // dark magenta
			Color.FromArgb(255, 140, 0)      // dark orange
		};

        public const int MaxMarks = 100;
        /// <summary>
        /// AnswerDetail starts MarksPerItem at this 0.
        /// </summary>
        public const int MARKSPERITEM_ALLNEEDED = 0;
        /// <summary>
        /// -1 and -2 both lie below any real mark. AnswerDetail.mark() recomputes the mark whenever
        /// it holds either value, and returns -2 while MarkLater is set.
        /// </summary>
        public const int MARK_UNANSWERED = -1;
        public const int MARK_NEEDSMARKING = -2;

        #region List Copying
        /// <summary>
        /// Takes a generic list and creates a new one with clones of the objects therein
        /// </summary>
        public static List<T> DeepCopy<T>(List<T> list)
        {
            // The list must not be null. The copy is presized to the source count and keeps
            // element order, and null elements stay null.
            List<T> new_List = new List<T>(list.Count);

            foreach (T item in list)
            {
                new_List.Add((T)Clone(item));
            }
            return new_List;
        }

        /// <summary>
        /// Use clonable interface to create a clone of item
        /// </summary>
        private static object Clone(object item)
        {
            if (item == null) return null;

            Type type = item.GetType();

            // Matching is on the exact runtime type, so a subclass of a listed type falls through
            // and is returned as the same object.
            if (type == typeof(MatchPair))
                return ((MatchPair)item).Clone();
            else if (type == typeof(ItemArea))
                return ((ItemArea)item).Clone();
            else if (type == typeof(ItemLocation))
                return ((ItemLocation)item).Clone();
            else if (type == typeof(Item))
                return ((Item)item).Clone();
            else if (type == typeof(DropDownItems))
                return ((DropDownItems)item).Clone();
            else if(type == typeof(int))
                return item;
            else if (type == typeof(string))
                return item;
            else if (type == typeof(Color))
                return item;
            else if (type == typeof(DrawType))
                return item;

            // Unlisted types are returned unchanged, as are int, string, Color and DrawType above.
            // Value types become separate copies when cast back to T, and strings cannot change,
            // but any other reference type ends up shared by both lists.
            return item;
        }
        #endregion
    }
}

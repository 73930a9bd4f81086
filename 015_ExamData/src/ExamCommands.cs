/*
 * Gathers the string constants used as command, user-action, deploy-status and shell-instance
 * identifiers. The values often differ from the member names, e.g. CMD_getFileById is "GetFile"
 * and CMD_RemoveQuestion is "RemQ". Any text compared against them must therefore match the value,
 * not the name.
 */
using System;
using System.Windows.Forms;

using utils;

namespace ExamData
{
    /// <summary>
    /// Being const, each value is copied at build time into every assembly that reads it, so
    /// changing one means rebuilding those assemblies too. Every value in the set is distinct.
    /// </summary>
    public class ExamCommands
    {
        public const string CMD_GetMassStore = "GetMassStore";
        public const string CMD_getFileById = "GetFile";
        public const string CMD_DeployExamWithID = "DeployExam";
        public const string CMD_ReturnFullExamWithFileStore = "ReturnExamFile";
        public const string CMD_SendExam = "SendExam";
        public const string CMD_SendUpdateStatusToTeacher = "SendToStatusClient";
        public const string CMD_StopExam = "StopExam";

        public const string CMD_AddGradeScheme = "AddGradeScheme";
        public const string CMD_AddExam = "AddExam";
        public const string CMD_AddQuestion = "AddQuestion";

        /// <summary>
        /// Values mix leading upper and lower case, e.g. "updateGrade" beside "GetGrade", so a
        /// case-sensitive comparison needs the exact text.
        /// </summary>
        public const string CMD_updateQuestion = "updateQuesion";

        public const string CMD_updateGrade = "updateGrade";
        public const string CMD_updateFile = "updateFile";
        public const string CMD_updateExam = "updateExam";

        public const string CMD_getQuestionById = "GetQuest";

        public const string CMD_RemoveQuestion = "RemQ";
        public const string CMD_RemoveExam = "RemEx";
        public const string CMD_RemoveGrade = "RemGr";
        public const string CMD_RemoveFile = "RemoveFile";

        public const string CMD_ServerContainsFile = "ServerContainsFile";
        public const string CMD_GetFileKeys = "GetFileKeys";
        public const string CMD_GetSummaryFilesOfType = "CMD_GetSummaryFilesOfType";

        public const string CMD_getExamById = "GetExam";
        public const string CMD_GetDeployXMLFromExamID = "GetDeployXML";
        public const string CMD_getExamSummary = "GetExamSum";

        public const string CMD_getGradeById = "GetGrade";
        public const string CMD_AddFile = "AddFile";
        public const string CMD_CancelAddFile = "CancelFile";

        public const string CMD_GetGradingSchemeSummary = "GetGradingSummary";
        public const string CMD_GetThumbnails = "GetThmb";

        public const string CMD_IsExamIPADCompatible = "isExamIPADCompatible";

        /// <summary>
        /// These two are status values rather than commands, returned alongside the command set.
        /// </summary>
        public const string NotDeployable = "NotDeployable";
        public const string Deployable = "Deployable";

        public const string USER_Run = "User_Run";
        public const string USER_Open = "User_Open";
        public const string USER_Save = "User_Save";
        public const string USER_getTaltetraDownloadFolder = "User_ImpDown";
        public const string USER_SelectFolder = "User_SelectFolder";

        public const string USER_Imperosonate = "Imperosonate";
        public const string USER_UnImperosonate = "UnImperosonate";
        public const string USERSUCCESS = "SUCCESS";

        /// <summary>
        /// Names for the two shell instances, kept separate from the command strings above.
        /// </summary>
        public const string SHELLINSTANCEClientExam = "ClientExam";
        public const string SHELLINSTANCEConsole = "Console";
    }
}

using System;

namespace ExamData
{
    /// <summary>
    /// Command and reply strings exchanged between the teacher console and the clients. Both sides
    /// must use the same text, so changing a value breaks matching with peers built against the old
    /// text.
    /// </summary>
    public class ExamCommands
    {
        //send to server to get mass store
        public const string CMD_GetMassStore = "GetMassStore";

        //send to server to ge a file
        public const string CMD_getFileById = "GetFile";

        //send to server to Deploy exam
        public const string CMD_DeployExamWithID = "DeployExam";

        //response from server to return full exam with filestore
        public const string CMD_ReturnFullExamWithFileStore = "ReturnExamFile";

        //sends a full exam from server to client
        public const string CMD_SendExam = "SendExam";

        //sends status of a exam back to teacher
        public const string CMD_SendUpdateStatusToTeacher = "SendToStatusClient";

        // Stops the orginal exam that is running
        public const string CMD_StopExam = "StopExam";

        // Executed when the grading scheme is added
        public const string CMD_AddGradeScheme = "AddGradeScheme";

        // Executed when the exam is added
        public const string CMD_AddExam = "AddExam";

        // Executed when the question is added
        public const string CMD_AddQuestion = "AddQuestion";

        // Specify updating question in the store
        public const string CMD_updateQuestion = "updateQuesion";

        // Specify updating grade in the store
        public const string CMD_updateGrade = "updateGrade";

        // Specify updating file in the store
        public const string CMD_updateFile = "updateFile";

        // Specify updating exam in the store
        public const string CMD_updateExam = "updateExam";

        /// <summary>
        /// Short wire values are used here; they are matched exactly, so they must not be
        /// lengthened or otherwise changed.
        /// </summary>
        public const string CMD_getQuestionById = "GetQuest";

        public const string CMD_RemoveQuestion = "RemQ";

        public const string CMD_RemoveExam = "RemEx";

        public const string CMD_RemoveGrade = "RemGr";

        public const string CMD_RemoveFile = "RemoveFile";

        public const string CMD_ServerContainsFile = "ServerContainsFile";

        // Send: Request the keys (unique IDs) of all the filestores on the server
        // Response: CMD_GetFileKeys, filenames, comma separated.
        // If there are no keys, there will only be a blank response
        public const string CMD_GetFileKeys = "GetFileKeys";

        // Send: Summary of all files that are of a certain extension type. 
        // Response: Returns the "CMD_GetSummaryFilesOfType", then Summary, then array of bytes of the overview of image
        public const string CMD_GetSummaryFilesOfType = "CMD_GetSummaryFilesOfType";
        

        // Send: A request to copy an exam from standalone to server or vice-versa
        // Response: Returns the "CMD_getExamById", then Exam, 
        //or on fail "CMD_getExamById" then "failFileTransfer" then "Descrption of the error
        public const string CMD_getExamById = "GetExam";

        // Send: A request to copy an exam from standalone to server or vice-versa
        // Response: Returns the "CMD_getExamById", then Exam, 
        //or on fail "CMD_getExamById" then "failFileTransfer" then "Description of the error
        public const string CMD_GetDeployXMLFromExamID = "GetDeployXML";

        // Send: Summary of all the exams contained in the server mass store.
        // Response: Returns the "CMD_getExamSummary", then the number of exams
        // then the summary of the first exam, then the summary of the second exam...
        public const string CMD_getExamSummary = "GetExamSum";
        
        // Send: A Summary of the grades contained in the grading store.
        // Response: Returns "CMD_getGradeById", then Gradingscheme
        public const string CMD_getGradeById = "GetGrade";

        // Send: Command to add a file to the fileStore on the server.
        // Response: Returns "CMD_AddFile"
        public const string CMD_AddFile = "AddFile";

        // Send: Command to cancel a in-transfer file to the fileStore on the server.
        // Response: n/a
        public const string CMD_CancelAddFile = "CancelFile";

        // Send: Get the grading scheme data from the server
        // Response: A dictionary of ID -> descriptive test
        // Returns: "CMD_GetGradingSchemeSummary","ID:IDStr,ID:IDStr..."
        public const string CMD_GetGradingSchemeSummary = "GetGradingSummary";

        // Send: Gets the thumbnails in a file name -> byte[] thumbnail dictionary
        // Response: "CMD_GetThumbnails", then filename and byte[] thumbnails of the first object
        // then the filename and byte[] thumbnails of the second object.....
        public const string CMD_GetThumbnails = "GetThmb";

        // Send: Query if the passed exam can be sent to an IPAD or other android device.
        // Response: e3 "isExamIPADCompatible", "true"  (or) "isExamIPADCompatible", "false"
        public const string CMD_IsExamIPADCompatible = "isExamIPADCompatible";


        // Response to ValidateResult...
        public const string NotDeployable = "NotDeployable";
        /// <summary>
        /// Sent in reply to a deploy validation instead of a ValidateResult value.
        /// </summary>
        public const string Deployable = "Deployable";


        /// <summary>
        /// User-level actions, separate from the store commands above.
        /// </summary>
        public const string USER_Run = "User_Run";
        public const string USER_Open = "User_Open";
        public const string USER_Save = "User_Save";
        public const string USER_getTaltetraDownloadFolder = "User_ImpDown";
        public const string USER_SelectFolder = "User_SelectFolder";
        public const string USER_Imperosonate = "Imperosonate";
        public const string USER_UnImperosonate = "UnImperosonate";

        // when add files, the response on success
        public const string USERSUCCESS = "SUCCESS";


        
        /// <summary>
        /// Names identifying which shell instance is running.
        /// </summary>
        public const string SHELLINSTANCEClientExam = "ClientExam";
        public const string SHELLINSTANCEConsole = "Console";
    }
}

/*
 * Declares a late-bound (IDispatch) COM contract for an export job. It covers delimiter, image
 * folder, index, output, XSLT and job-file settings, and flags prefixed with m for duplicates,
 * source-file handling, logging, header rows and output shaping. It also declares RunJob and
 * methods to read or save a job file.
 */
using System;
using System.Runtime.InteropServices;

namespace Simple.Export
{
    /// <summary>
    /// Dispatch-only means COM clients bind members by name at run time, so renaming or removing a
    /// member breaks those callers without any compile error.
    /// </summary>
    [ComVisible(true)]
    [Guid("20516EB3-CD28-447F-9F64-265C62E53DED")]
    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface iSimpleExport
    {
        void New();

        string Delimiter { get; set; }
        string ImageFolder { get; set; }
        string IndexFile { get; set; }
        string OriginalIndexFile { get; set; }
        string OutputFile { get; set; }
        string XsltFile { get; set; }
        void RunJob();

        string JobFile { get; set; }
        bool JobFileRead(string JobFilePath);
        bool JobFileSave(string JobFilePath, string TemplateType);

        string ErrorMessage { get; }
        string FieldNames { get; set; }
        string FieldTypes { get; set; }
        string TemplateType { get; set; }

        bool IsJobFileParsed { get; }
        bool EnableErrorMessageBox { get; set; }
        bool mAppendAutomatically { get; set; }
        bool mBackupSourceFile { get; set; }       
        bool mDuplicatesOverwrite { get; set; }
        bool mDuplicatesPrompt { get; set; }
        bool mDuplicatesSaveBoth { get; set; }
        bool mEnableProcessingLog { get; set; }
        bool mRemoveProcessedIndexFiles { get; set; }
        bool mSeparateOutput { get; set; }
        bool mSilentMode { get; set; }
        bool mSkipHeaderRow { get; set; }
        bool mSourceFilesCopy { get; set; }
        bool mSourceFilesLeave { get; set; }
        bool mForceXmlClosingTag { get; set; }
        bool mSourceFilesMove { get; set; }
        bool mSourceFilesToBase64 { get; set; }
    }
}

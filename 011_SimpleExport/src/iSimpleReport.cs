/*
 * Declares the late-bound COM contract through which SimpleReport is reached: index, report, XSLT
 * and image paths, delimiter, the show-report flag and ReportBuild.
 */
using System;
using System.Runtime.InteropServices;

namespace Simple.Export
{
    [ComVisible(true)]
    [Guid("F1ED0DB2-0691-4489-8DBA-D0D098841A00")]
    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface iSimpleReport
    {
        void New();
        void ReportBuild();
        string IndexPath { get; set;}
        string ReportPath { get; set; }
        string XsltPath { get; set; }
        string Delimiter { get; set; }
        string ImagePath { get; set; }
        bool ShowReport { get; set; }
    }
}

// Example caller of SimpleExport: sets properties by name and calls the methods, as a late-bound
// COM client of Simple.Export.SimpleExport and Simple.Export.SimpleReport does.
//   run <job.xml> [Property=Value ...]                 runs the export job
//   save <job.xml> <new job.xml> [Property=Value ...]  saves the job again and reads the copy back
//   report [Property=Value ...]                        builds a report (set Delimiter before IndexPath)
using System;
using System.Reflection;
using Simple.Export;

class Program
{
    static int Main(string[] args)
    {
        if (args.Length == 0)
        {
            Console.WriteLine("usage: run <job.xml> | save <job.xml> <new job.xml> | report, each with [Property=Value ...]");
            return 1;
        }
        if (args[0] == "report")
        {
            var report = new SimpleReport();
            report.New();
            Set(report, args, 1);
            report.ReportBuild();
            Console.WriteLine("ErrorMessage=" + report.ErrorMessage);
            return report.ErrorMessage.Length == 0 ? 0 : 1;
        }
        var export = new SimpleExport();
        export.New();
        export.JobFile = System.IO.Path.GetFullPath(args[1]);
        Console.WriteLine("IsJobFileParsed=" + export.IsJobFileParsed);
        if (args[0] == "save")
        {
            Set(export, args, 3);
            export.JobFileSave(args[2], export.TemplateType);
            var copy = new SimpleExport();
            copy.JobFile = args[2];
            foreach (PropertyInfo p in typeof(iSimpleExport).GetProperties())
                Console.WriteLine(p.Name + "=" + p.GetValue(copy));
            return 0;
        }
        Set(export, args, 2);
        export.RunJob();
        Console.WriteLine("ErrorMessage=" + export.ErrorMessage);
        return 0;
    }

    static void Set(object target, string[] args, int first)
    {
        for (int i = first; i < args.Length; i++)
        {
            int eq = args[i].IndexOf('=');
            PropertyInfo p = target.GetType().GetProperty(args[i].Substring(0, eq));
            p.SetValue(target, Convert.ChangeType(args[i].Substring(eq + 1), p.PropertyType));
        }
    }
}

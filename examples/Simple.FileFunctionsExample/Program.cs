using System;
using Simple.FileFunctions;

// Simple.FileFunctions as the imaging and settings parts call it: the type of a file, a temp
// and a free numbered name beside it, its folder as a job-settings keyword and back, and the
// OEM product name. Usage: Simple.FileFunctionsExample <file> [<job config file>]
class Program
{
    static int Main(string[] args)
    {
        if (args.Length == 0)
        {
            Console.WriteLine("Usage: Simple.FileFunctionsExample <file> [<job config file>]");
            return 1;
        }
        string file = args[0];
        string config = args.Length > 1 ? args[1] : string.Empty;
        Console.WriteLine("Type=" + FileTypes.GetFileType(file) + " MultiPage=" + file.IsMultiPage() + " Image=" + file.IsInType("jpg,jpe,gif,png,bmp,tif,ico"));
        Console.WriteLine("Folder=" + Files.GetFileFolder(file) + " Name=" + Files.GetFileName(file));
        Console.WriteLine("Temp=" + file.TempFileExt("Simple Software"));
        Console.WriteLine("Unique=" + Files.UniqueFile(file, 4, "_", false));
        string keyword = Folders.InsertKeywordsForDefaultFolders(file, config);
        Console.WriteLine("Keyword=" + keyword);
        Console.WriteLine("Path=" + Folders.ReplaceDefaultSpecialFolders(keyword, config));
        Console.WriteLine("OEM=" + Reg32.GetOEMName("JalnoNix"));
        return 0;
    }
}

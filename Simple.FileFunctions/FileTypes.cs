using System;
using System.Linq;

namespace Simple.FileFunctions
{
    /// <summary>
    /// File types by extension. Types and lists may be given as "pdf", ".pdf", "*.pdf", a file name,
    /// or comma/semicolon lists such as "jpg,jpe".
    /// </summary>
    public static class FileTypes
    {
        /// <summary>Document types; the second names (Tiff, TIF, JPG, pdf, pdfx, OfficeMix) are the same values.</summary>
        public enum DocFileTypes
        {
            Unknown, ALL, JPEG, TIFF, PDF, PDFNative, PDFSecure, GIF, PNG, BMP, OFFICE, WMF, EMF, PSD, WBMP, TLA, PCD, TGA, PCX,
            Tiff = TIFF, TIF = TIFF, JPG = JPEG, pdf = PDF, pdfx = PDFNative, OfficeMix = OFFICE
        }

        /// <summary>The extension without its dot; a bare word with no dot or folder is taken as the extension itself.</summary>
        public static string GetFileExtension(string file)
        {
            if (string.IsNullOrEmpty(file)) return string.Empty;
            string name = Files.GetFileName(file);
            int dot = name.LastIndexOf('.');
            if (dot >= 0) return name.Substring(dot + 1);
            return name.Length == file.Length ? file : string.Empty;
        }

        public static DocFileTypes GetFileType(string file)
        {
            switch (GetFileExtension(file).ToLowerInvariant())
            {
                case "jpg": case "jpeg": case "jpe": case "jfif": return DocFileTypes.JPEG;
                case "tif": case "tiff": return DocFileTypes.TIFF;
                case "pdf": return DocFileTypes.PDF;
                case "gif": return DocFileTypes.GIF;
                case "png": return DocFileTypes.PNG;
                case "bmp": case "dib": return DocFileTypes.BMP;
                case "doc": case "docx": case "xls": case "xlsx": case "ppt": case "pptx": case "rtf": return DocFileTypes.OFFICE;
                case "wmf": return DocFileTypes.WMF;
                case "emf": return DocFileTypes.EMF;
                case "psd": return DocFileTypes.PSD;
                case "wbmp": return DocFileTypes.WBMP;
                case "tla": return DocFileTypes.TLA;
                case "pcd": return DocFileTypes.PCD;
                case "tga": return DocFileTypes.TGA;
                case "pcx": return DocFileTypes.PCX;
                default: return DocFileTypes.Unknown;
            }
        }

        /// <summary>True when the file's extension is one of the types (each may be a comma or semicolon list).</summary>
        public static bool IsInType(this string file, params string[] types)
        {
            if (types == null) return false;
            string ext = GetFileExtension(file);
            return types.Where(t => t != null)
                .SelectMany(t => t.Split(',', ';'))
                .Select(t => t.Trim().TrimStart('*').TrimStart('.'))
                .Any(t => t.Length > 0 && string.Equals(t, ext, StringComparison.OrdinalIgnoreCase));
        }

        public static bool IsPDF(this string file)
        {
            DocFileTypes t = GetFileType(file);
            return t == DocFileTypes.PDF || t == DocFileTypes.PDFNative || t == DocFileTypes.PDFSecure;
        }

        public static bool IsTIFF(this string file)
        {
            return GetFileType(file) == DocFileTypes.TIFF;
        }

        /// <summary>TIFF and PDF files hold several pages.</summary>
        public static bool IsMultiPage(this DocFileTypes type)
        {
            return type == DocFileTypes.TIFF || type == DocFileTypes.PDF || type == DocFileTypes.PDFNative || type == DocFileTypes.PDFSecure;
        }

        public static bool IsMultiPage(this string file)
        {
            return GetFileType(file).IsMultiPage();
        }

        /// <summary>The file with its extension replaced by type.</summary>
        public static string SetType(this string file, string type)
        {
            string name = Files.GetFileName(file);
            int dot = name.LastIndexOf('.');
            string bare = dot < 0 ? file : file.Substring(0, file.Length - name.Length + dot);
            string ext = GetFileExtension(type);
            return ext.Length == 0 ? bare : bare + "." + ext;
        }

        /// <summary>True when a filter such as "*.png;*.tif" leaves the file out ("" or *.* keeps all).</summary>
        public static bool SearchExclude(string file, string filter)
        {
            if (string.IsNullOrEmpty(filter) || filter.Contains("*.*")) return false;
            return !file.IsInType(filter);
        }
    }
}

using System;

namespace SimpleCoversheet
{
    /// <summary>
    /// Paper size series to list, combined as flags.
    /// </summary>
    [Flags]
    public enum EPaperSizes
    {
        epsISO216_A = 1,
        epsISO216_B = 2,
        epsISO217_SRA = 4,
        epsISO269_C = 8,
        epsD0 = 16,
        epsAmerican = 32,
        epsEnglishBook = 64,
        epsEnglishPaper = 128
    }
}

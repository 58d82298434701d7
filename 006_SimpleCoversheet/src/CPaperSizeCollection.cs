/*
 * Builds a list of named paper sizes from fixed tables grouped into families: ISO A, B and C,
 * SRA/RA, American, a single D0 entry, and English paper and book sizes. A CPaperSizesFilter, made
 * from eight flags or from EPaperSizes bit flags, picks which families LoadPaperSizes appends
 * after clearing the list. Constructors store the unit and filter and then load, and the unit is
 * handed to every CPaperSize created. Entries can then be found by short name through the string
 * indexer or Contains, on top of the usual List members.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Printing;

namespace SimpleCoversheet
{
    /// <summary>
    /// Selects which paper families LoadPaperSizes appends; the parameterless default struct has
    /// every flag false, so loading with it leaves the collection empty.
    /// </summary>
    public struct CPaperSizesFilter
    {
        public bool
            ShowISO216_A,
            ShowISO216_B,
            ShowISO269_C,
            ShowISO217_SRA,
            ShowD0,
            ShowAmerican,
            ShowEnglishPaper,
            ShowEnglishBook;

        public CPaperSizesFilter(bool showISO216_A, bool showISO216_B, bool showISO269_C, bool showISO217_SRA, 
                bool showD0, bool showAmerican, bool showEnglishPaper, bool showEnglishBook)
        {
            ShowISO216_A = showISO216_A;
            ShowISO216_B = showISO216_B;
            ShowISO217_SRA = showISO217_SRA;
            ShowISO269_C = showISO269_C;
            ShowD0 = showD0;
            ShowAmerican = showAmerican;
            ShowEnglishBook = showEnglishBook;
            ShowEnglishPaper = showEnglishPaper;
        }

        /// <summary>
        /// Tests each EPaperSizes flag by masking and comparing with the flag itself, so
        /// epsISO216_A | epsAmerican turns on only ShowISO216_A and ShowAmerican; a flag value with
        /// several bits counts only when all of them are set.
        /// </summary>
        public CPaperSizesFilter(EPaperSizes paperSizes)
        {
            ShowISO216_A   = (paperSizes & EPaperSizes.epsISO216_A)    == EPaperSizes.epsISO216_A;
            ShowISO216_B   = (paperSizes & EPaperSizes.epsISO216_B)    == EPaperSizes.epsISO216_B;
            ShowISO217_SRA = (paperSizes & EPaperSizes.epsISO217_SRA)    == EPaperSizes.epsISO217_SRA;
            ShowISO269_C   = (paperSizes & EPaperSizes.epsISO269_C)    == EPaperSizes.epsISO269_C;
            ShowD0         = (paperSizes & EPaperSizes.epsD0)          == EPaperSizes.epsD0;
            ShowAmerican   = (paperSizes & EPaperSizes.epsAmerican)    == EPaperSizes.epsAmerican;
            ShowEnglishBook = (paperSizes & EPaperSizes.epsEnglishBook)  == EPaperSizes.epsEnglishBook;
            ShowEnglishPaper = (paperSizes & EPaperSizes.epsEnglishPaper)  == EPaperSizes.epsEnglishPaper;
        }
    }

    /// <summary>
    /// A List&lt;CPaperSize&gt; that fills itself from the built-in tables; m_guMeasureUnits and
    /// m_cpfsDefaultFilter record the unit and filter given at construction.
    /// </summary>
    [Serializable]
    public class CPaperSizeCollection : List<CPaperSize>
    {
        private const GraphicsUnit GU_DEFAULT_MEASUREUNITS = GraphicsUnit.Millimeter;

        /// <summary>
        /// Unit used by LoadPaperSizes(filter); it stays millimetres unless a constructor taking a
        /// GraphicsUnit sets it.
        /// </summary>
        private GraphicsUnit m_guMeasureUnits = GraphicsUnit.Millimeter;
        /// <summary>
        /// Starts as ISO 216 A only; this is what the parameterless and unit-only constructors
        /// load, and what Filter reports unless a filter constructor replaced it.
        /// </summary>
        private CPaperSizesFilter m_cpfsDefaultFilter = new CPaperSizesFilter(true, false, false, false, false, false, false, false);

        #region Properties

        /// <summary>
        /// Returns the filter stored at construction; calling LoadPaperSizes later with another
        /// filter does not update it.
        /// </summary>
        public CPaperSizesFilter Filter { get { return m_cpfsDefaultFilter; } }

        /// <summary>
        /// Gets an item by key
        /// </summary>
        public virtual CPaperSize this[string key]
        {
            get
            {
                // Lookup is by ShortPaperName and is case-sensitive; a missing name throws
                // KeyNotFoundException, while Contains reports the same case as false.
                CPaperSize paperSize = GetPaperSizeByName(key);
                if (paperSize == null)
                    throw new KeyNotFoundException();
                return paperSize;
            }
        }
        #endregion

        #region Constructors

        /// <summary>
        /// Takes the given entries as they are and loads no tables; the unit stays millimetres and
        /// Filter stays the A-only default, and a null array makes AddRange throw
        /// ArgumentNullException.
        /// </summary>
        public CPaperSizeCollection(CPaperSize[] array)
        {
            this.AddRange(array);
        }

        public CPaperSizeCollection(): this(GU_DEFAULT_MEASUREUNITS)
        {
        }

        public CPaperSizeCollection(GraphicsUnit measureUnits)
        {
            m_guMeasureUnits = measureUnits;

            // Loads the A-only default filter in the given unit.
            LoadPaperSizes(m_cpfsDefaultFilter, measureUnits);
        }

        /// <summary>
        /// The chained constructor has already loaded the A series in millimetres; LoadPaperSizes
        /// clears that before loading the chosen families, still in millimetres.
        /// </summary>
        public CPaperSizeCollection(CPaperSizesFilter filter)
            : this(GU_DEFAULT_MEASUREUNITS)
        {

            m_cpfsDefaultFilter = filter;

            LoadPaperSizes(filter);
        }

        /// <summary>
        /// Chains to the millimetre constructor, which loads the A series once; the unit and filter
        /// are then overwritten, and the list is cleared and reloaded with them.
        /// </summary>
        public CPaperSizeCollection(GraphicsUnit measureUnits, CPaperSizesFilter filter)
            : this(GU_DEFAULT_MEASUREUNITS)
        {
            m_guMeasureUnits = measureUnits;
            m_cpfsDefaultFilter = filter;

            LoadPaperSizes(filter, measureUnits);
        }
        #endregion

        #region public routines

        /// <summary>
        /// Reuses the unit stored at construction.
        /// </summary>
        public void LoadPaperSizes(CPaperSizesFilter filter)
        {
            LoadPaperSizes(filter, m_guMeasureUnits);
        }

        public void LoadPaperSizes(CPaperSizesFilter filter, GraphicsUnit measureUnits)
        {
            // Clearing first makes each call replace the contents instead of appending, so entries
            // added by hand are dropped too.
            this.Clear();

            // Families are appended in this fixed order, which is not the field order of the
            // filter: A, B, SRA/RA, C, American, D0, English book, English paper. With only
            // ShowISO216_A and ShowAmerican set, the list holds the 11 A sizes followed by the 5
            // American ones.
            if (filter.ShowISO216_A) this.AddRange(GetISO216_A_Sizes(measureUnits));
            if (filter.ShowISO216_B)    this.AddRange(GetISO216_B_Series(measureUnits));
            if (filter.ShowISO217_SRA) this.AddRange(GetISO217_SRA_Series(measureUnits));
            if (filter.ShowISO269_C)  this.AddRange(GetISO269_C_Series(measureUnits));
            if (filter.ShowAmerican)  this.AddRange(GetAmerican_PaperSizes(measureUnits));
            if (filter.ShowD0)          this.AddRange(GetD_PaperSizes(measureUnits));
            if (filter.ShowEnglishBook) this.AddRange(GetEnglishBook_PaperSizes(measureUnits));
            if (filter.ShowEnglishPaper) this.AddRange(GetEnglishPaper_PaperSizes(measureUnits));
        }

        public bool Contains(string paperSizeName)
        {
            return GetPaperSizeByName(paperSizeName) != null;
        }

        #endregion

        #region private routines

        /// <summary>
        /// List.Find returns the first entry whose ShortPaperName equals the name exactly (ordinal,
        /// case-sensitive), or the default value when none does; a null name matches only an entry
        /// whose ShortPaperName is null.
        /// </summary>
        private CPaperSize GetPaperSizeByName(string paperSizeName)
        {
            return Find(paperSize =>
            {
                if (paperSize.ShortPaperName != paperSizeName) return false;

                return true;
            });
        }

        /// <summary>
        /// Each table builder creates fresh CPaperSize objects on every call, using the same two
        /// literal dimensions whatever measureUnits is; only the unit argument changes. This one
        /// holds A0 to A10, 11 entries.
        /// </summary>
        private CPaperSize[] GetISO216_A_Sizes(GraphicsUnit measureUnits)
        {
            return new CPaperSize[] { 
                new CPaperSize("A0", 3311, 4681, measureUnits), new CPaperSize("A1", 2339, 3311, measureUnits), new CPaperSize("A2", 1653, 2339, measureUnits), 
                new CPaperSize("A3", 1169, 1653, measureUnits), new CPaperSize("A4", 827, 1169, measureUnits), new CPaperSize("A5", 580, 827, measureUnits),
                new CPaperSize("A6", 410, 580, measureUnits), new CPaperSize("A7", 290, 410, measureUnits), new CPaperSize("A8", 200, 290, measureUnits),
                new CPaperSize("A9", 150, 200, measureUnits), new CPaperSize("A10", 100, 150, measureUnits)
            };
        }

        /// <summary>
        /// B0 to B10, 11 entries, built the same way as the A table.
        /// </summary>
        private CPaperSize[] GetISO216_B_Series(GraphicsUnit measureUnits)
        {
            return new CPaperSize[] { 
                new CPaperSize("B0", 3940, 5570, measureUnits), new CPaperSize("B1", 2780, 3940, measureUnits), new CPaperSize("B2", 1970, 2780, measureUnits), 
                new CPaperSize("B3", 1390, 1970, measureUnits), new CPaperSize("B4", 980, 1390, measureUnits), new CPaperSize("B5", 690, 980, measureUnits),
                new CPaperSize("B6", 490, 690, measureUnits), new CPaperSize("B7", 350, 490, measureUnits), new CPaperSize("B8", 240, 350, measureUnits),
                new CPaperSize("B9", 170, 240, measureUnits), new CPaperSize("B10", 120, 170, measureUnits)
            };
        }

        /// <summary>
        /// Holds two groups in one list, SRA0 to SRA4 first and then RA0 to RA4, 10 entries in all,
        /// both switched by ShowISO217_SRA.
        /// </summary>
        private CPaperSize[] GetISO217_SRA_Series(GraphicsUnit measureUnits)
        {
            return new CPaperSize[] { 
                new CPaperSize("SRA0", 3543, 5039, measureUnits), new CPaperSize("SRA1", 2520, 3543, measureUnits), new CPaperSize("SRA2", 1772, 2520, measureUnits), 
                new CPaperSize("SRA3", 1259, 1772, measureUnits), new CPaperSize("SRA4", 886, 1259, measureUnits), new CPaperSize("RA0", 3386, 4803, measureUnits),
                new CPaperSize("RA1", 2402, 3386, measureUnits), new CPaperSize("RA2", 1693, 2402, measureUnits), new CPaperSize("RA3", 1201, 1693, measureUnits),
                new CPaperSize("RA4", 847, 1201, measureUnits)                        
            };
        }

        /// <summary>
        /// Besides C0 to C10, this table holds C7/6 between C7 and C8 and DL at the end, 13 entries
        /// in all.
        /// </summary>
        private CPaperSize[] GetISO269_C_Series(GraphicsUnit measureUnits)
        {
            return new CPaperSize[] { 
                new CPaperSize("C0", 3610, 5110, measureUnits), new CPaperSize("C1", 2550, 3610, measureUnits), new CPaperSize("C2", 1800, 2550, measureUnits), 
                new CPaperSize("C3", 1280, 1800, measureUnits), new CPaperSize("C4", 900, 1280, measureUnits), new CPaperSize("C5", 640, 900, measureUnits),
                new CPaperSize("C6", 450, 640, measureUnits), new CPaperSize("C7", 320, 450, measureUnits), new CPaperSize("C7/6", 320, 640, measureUnits),
                new CPaperSize("C8", 220, 320, measureUnits), new CPaperSize("C9", 160, 220, measureUnits), new CPaperSize("C10", 110, 160, measureUnits),
                new CPaperSize("DL", 433, 866, measureUnits)
            };
        }

        /// <summary>
        /// A one-entry family, appended when ShowD0 is set.
        /// </summary>
        private CPaperSize[] GetD_PaperSizes(GraphicsUnit measureUnits)
        {
            return new CPaperSize[] { 
                new CPaperSize("D0", 3035, 4291, measureUnits)                        
            };
        }

        /// <summary>
        /// Ledger and Tabloid use the same two numbers in opposite order.
        /// </summary>
        private CPaperSize[] GetAmerican_PaperSizes(GraphicsUnit measureUnits)
        {
            return new CPaperSize[] { 
                new CPaperSize("Letter", 850, 1100, measureUnits), new CPaperSize("Legal", 850, 1400, measureUnits), new CPaperSize("Ledger", 1700, 1100, measureUnits), 
                new CPaperSize("Tabloid", 1100, 1700, measureUnits), new CPaperSize("Executive", 725, 1055, measureUnits) 
            };
        }

        /// <summary>
        /// Eleven named sheets, appended last when ShowEnglishPaper is set.
        /// </summary>
        private CPaperSize[] GetEnglishPaper_PaperSizes(GraphicsUnit measureUnits)
        {
            //names of the papers are foolscap, small post, post, crown, large crown, etc.

            return new CPaperSize[] {
                new CPaperSize("Foolscap", 1325, 1650, measureUnits), new CPaperSize("Small Post", 1450, 1850, measureUnits), new CPaperSize("Sheet and 1/3 cap", 1325, 2200, measureUnits), 
                new CPaperSize("Sheet and 1/2 cap", 1325, 2475, measureUnits), new CPaperSize("Demy", 1550, 2000, measureUnits), new CPaperSize("Large Post", 1650, 2100, measureUnits), 
                new CPaperSize("Small medium", 1750, 2200, measureUnits), new CPaperSize("Medium", 1800, 2300, measureUnits), new CPaperSize("Small Royal", 1900, 2400, measureUnits),
                new CPaperSize("Royal", 2000, 2500, measureUnits), new CPaperSize("Imperial", 2200, 3000, measureUnits) 
            };
        }
        /// <summary>
        /// Metric Large Crown octavo and Metric Paperback B Format carry the same dimensions under
        /// different names, so lookup by name still tells them apart.
        /// </summary>
        private CPaperSize[] GetEnglishBook_PaperSizes(GraphicsUnit measureUnits)
        {
            return new CPaperSize[] {
                new CPaperSize("Metric Crown quarto", 744, 968, measureUnits), new CPaperSize("Metric Crown octavo", 484, 732, measureUnits), new CPaperSize("Metric Large Crown quarto", 791, 1016, measureUnits), 
                new CPaperSize("Metric Large Crown octavo", 508, 779, measureUnits), new CPaperSize("Metric Demy quarto", 862, 1087, measureUnits), new CPaperSize("Metric Demy octavo", 543, 850, measureUnits), 
                new CPaperSize("Metric Royal quarto", 933, 1228, measureUnits), new CPaperSize("Metric Royal octavo", 614, 921, measureUnits), new CPaperSize("Metric Paperback A Format", 437, 701, measureUnits),
                new CPaperSize("Metric Paperback A Format ns", 437, 713, measureUnits), new CPaperSize("Metric Paperback B Format", 508, 779, measureUnits)
            };
        }
        #endregion

    }
}

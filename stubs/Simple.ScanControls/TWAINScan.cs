// Stand-in for the suite's TWAIN scanning control (Simple.ScanControls, not in the sources):
// this machine has no scanner and no TWAIN data source, so every acquisition ends at once as
// cancelled (the finished handler is told when no cancel handler was given) and no file is
// written. Selecting a source finds none.
using System;
using Atalasoft.Imaging;

namespace Simple.ScanControls.TWAIN
{
    public class TWAINScan
    {
        private EventHandler _finished, _acquired, _canceled;

        /// <summary>The owner is the control that scanning dialogs would belong to.</summary>
        public TWAINScan(object owner)
        {
            Owner = owner;
        }

        public object Owner { get; private set; }
        /// <summary>The file the last scan was to write.</summary>
        public string ScanFilePath { get; private set; } = string.Empty;
        /// <summary>True while the last scan replaced a page.</summary>
        public bool Rescanning { get; private set; }
        /// <summary>The last page acquired; none without a scanner.</summary>
        public AtalaImage LastImage { get; private set; }

        public void Initialize(EventHandler finished)
        {
            Initialize(finished, null, null);
        }

        public void Initialize(EventHandler finished, EventHandler acquired, EventHandler canceled)
        {
            _finished = finished;
            _acquired = acquired;
            _canceled = canceled;
        }

        /// <summary>Scans into a new file.</summary>
        public void ScanFile(string filePath)
        {
            Acquire(filePath, false);
        }

        /// <summary>Scans pages into a file before the given page.</summary>
        public void ScanInsert(string filePath, int page)
        {
            Acquire(filePath, false);
        }

        /// <summary>Scans a page that replaces the given page.</summary>
        public void ReScan(string filePath, int page)
        {
            Acquire(filePath, true);
        }

        /// <summary>Shows the sources to choose from; there are none here.</summary>
        public void ScanSelect() { }

        public void ScanClose() { }

        public void ScanCloseThread()
        {
            _finished = _acquired = _canceled = null;
        }

        private void Acquire(string filePath, bool rescan)
        {
            ScanFilePath = filePath ?? string.Empty;
            Rescanning = rescan;
            (_canceled ?? _finished)?.Invoke(this, EventArgs.Empty);
        }
    }
}

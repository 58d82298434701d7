/*
 * Carries the point where a context menu was requested, set once through either constructor and
 * read back through Point.
 */
using System;
using System.Drawing;

namespace SimpleCoverSheet.Designer
{
    public class CContextMenuRequestedEventArgs : EventArgs
    {
        private Point m_ptPoint;

        public CContextMenuRequestedEventArgs(int x, int y)
        {
            m_ptPoint = new Point(x, y);
        }

        public CContextMenuRequestedEventArgs(Point point)
        {
            m_ptPoint = point;
        }

        public Point Point { get { return m_ptPoint; } }
    }
}

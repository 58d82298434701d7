/*
 * Hosts an annotation viewer and turns mouse and keyboard input into zoom, page changes and a drag
 * flag, with page and zoom state kept in the BrowserData given to SetDataObject. SetDataObject
 * must run before any wheel or move event, because those handlers read bd. The grid's preview key
 * and focus handlers maintain the Ctrl flag: while it is set the wheel changes zoom, and otherwise
 * a wheel pushed past the top or bottom of the scroll range builds up in _delta and, after an
 * arming pass tracked by _pageChanged, moves one page. Mouse-down records the press point that the
 * move handler compares against to detect a drag.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using Atalasoft.Imaging.Wpf;
using Simple.ImageControls.FileModel;

namespace Simple.ImageControls
{
    /// <summary>
    /// Interaction logic for ImageViewer.xaml
    /// </summary>
    public partial class ImageViewer : UserControl
    {
        BrowserData bd;
        bool _IsDrag;
        Point _lastMouseDown;
        /// <summary>
        /// Signed wheel travel gathered while pinned at a scroll edge.
        /// </summary>
        int _delta = 0;
        /// <summary>
        /// Arms page turning: the first time the edge threshold is crossed only this flag is set,
        /// and the next crossing changes the page.
        /// </summary>
        bool _pageChanged = false;
        bool _ctrl = false;

        public ImageViewer()
        {
            InitializeComponent();

            ((ScrollViewer)ataAnno.ImageViewer).CanContentScroll = true;

            ataAnno.ImageViewer.AutoZoom = AutoZoomMode.BestFit;

            // Also attached to the grid's PreviewMouseWheel, so one wheel notch can reach this
            // handler twice unless the preview call marks it handled, as a Ctrl zoom does.
            this.MouseWheel += new System.Windows.Input.MouseWheelEventHandler(ataAnno_MouseWheel);
        }
        /// <summary>
        /// Binds the viewer to the shared data object, which receives the annotation editor and its
        /// selection and mouse-up events; from here on the scroll bars stay visible.
        /// </summary>
        public void SetDataObject(BrowserData fm)
        {
            bd = fm;
            bd.SetImageEditor(this.ataAnno);
            this.ataAnno.Annotations.SelectedAnnotationsChanged += bd.Annotation_Changed;
            this.ataAnno.PreviewMouseLeftButtonUp += bd.ataAnno_MouseUp;

            ((ScrollViewer)ataAnno.ImageViewer).HorizontalScrollBarVisibility = ScrollBarVisibility.Visible;
            ((ScrollViewer)ataAnno.ImageViewer).VerticalScrollBarVisibility = ScrollBarVisibility.Visible;
        }

        private void ataAnno_MouseMove(object sender, System.Windows.Input.MouseEventArgs e)
        {
            try
            {
                // Moves keyboard focus to the viewer on every pointer move over it.
                Keyboard.Focus(ataAnno);
                if (e.LeftButton == System.Windows.Input.MouseButtonState.Pressed)
                {
                    if (!_IsDrag)
                    {
                        // Drag detection is skipped while the selection tool is active.
                        if (ataAnno.ImageViewer.MouseTool is Atalasoft.Imaging.Wpf.SelectionMouseTool == false)
                        {
                            Point temp = e.GetPosition(this.ataAnno);
                            // A drag starts once the pointer is more than 20 units from the press
                            // point on either axis; for example, a press at (100,100) becomes a
                            // drag at (121,100).
                            if (Math.Abs(temp.X - _lastMouseDown.X) > 20 || Math.Abs(temp.Y - _lastMouseDown.Y) > 20)
                            {
                                _IsDrag = true;
                            }
                        }

                    }
                }
            }
            catch (Exception err)
            {
                bd.HandleErr(err, true, "");
            }
        }

        private void ataAnno_MouseWheel(object sender, MouseWheelEventArgs e)
        {
            if (_ctrl)
            {
                // Each notch changes zoom by 0.02. A downward notch lowers it only while it is
                // above 0.02; every other case, including a downward notch at or below 0.02,
                // raises it.
                if (e.Delta < 0 && bd.PageZoom > 0.02)
                {
                    bd.PageZoom -= 0.02;
                }
                else
                {
                    bd.PageZoom += 0.02;
                }
                // Marked handled so the same notch is not acted on a second time.
                e.Handled = true;
                return;
            }

            var vp = ataAnno.ImageViewer.ScrollPosition;
            // Page logic applies only when scrolling down at the bottom of the range or up at the
            // top; other notches are left to the viewer.
            if ((vp.Y >= (int)((ScrollViewer)ataAnno.ImageViewer).ScrollableHeight && e.Delta < 0) ||
            (ataAnno.ImageViewer.ScrollPosition.Y == 0 && e.Delta>0  ))
            {
                var step = e.Delta;

                // Quantizes the raw delta: above 500 gives 150, 151 to 500 gives 75, anything else
                // gives 50. The test uses the signed value, so a downward notch such as -120
                // always becomes 50, and the sign is then restored to give -50.
                if (step > 150 )
                {
                    if (step > 500)
                        step = 150;
                    else
                        step = 75;
                }
                else
                    step = 50;

                if (e.Delta < 0)
                    step = step * -1;

                // Notches in the same direction accumulate, and a change of direction restarts
                // from the new step; for example, downward notches give -50, -100, -150, -200.
                if (_delta <= 0)
                    if (step < 0)
                        _delta += step;
                    else
                        _delta = step;
                else if (_delta >= 0)
                    if (step > 0)
                        _delta += step;
                    else
                        _delta = step;

                // Going below -150 always clears _delta, so four -50 notches are needed. The first
                // time only arms _pageChanged; the second advances a page and returns to the top.
                if (_delta < -150 )
                {
                    _delta = 0;
                    if (bd.PageNumber < bd.PageCount)
                    {
                        if (_pageChanged)
                        {
                            bd.PageNumber++;
                            ataAnno.ImageViewer.ScrollPosition = new Point(0,0);
                        }
                        else
                            _pageChanged = true;
                    }
                }
                else if (bd.PageNumber > 1 && _delta > 150)
                {
                    // An upward flip needs more than 150 and a page before this one. Arming leaves
                    // _delta in place, so after arming, one more upward notch already exceeds 150
                    // and moves back a page.
                    if (_pageChanged)
                    {
                        _delta = 0;
                        bd.PageNumber--;
                    }
                    else
                        _pageChanged = true;

                }
                // Edge notches are consumed so the viewer does not also handle them.
                e.Handled = true;
            }
            else if (ataAnno.ImageViewer.ScrollPosition.Y == 0 && _pageChanged)
            {
                // Reached by a downward notch at the top while armed: that notch is consumed and
                // only disarms page turning.
                _pageChanged = false;
                ataAnno.ImageViewer.ScrollPosition = new Point(0, 0);
                e.Handled = true;
            }
        }

        private void Grid_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.LeftCtrl || e.Key == Key.RightCtrl)
                _ctrl = true;
        }

        private void Grid_PreviewKeyUp(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.LeftCtrl || e.Key == Key.RightCtrl)
                _ctrl = false;
        }

        private void Grid_PreviewLostKeyboardFocus(object sender, KeyboardFocusChangedEventArgs e)
        {
            // Clearing Ctrl on any focus change keeps zoom mode from sticking when the key is
            // released while focus is elsewhere.
            _ctrl = false;
        }

        private void Grid_PreviewGotKeyboardFocus(object sender, KeyboardFocusChangedEventArgs e)
        {
            _ctrl = false;
        }

        private void Grid_PreviewMouseUp(object sender, MouseButtonEventArgs e)
        {
        }

        private void Grid_PreviewMouseDown(object sender, MouseButtonEventArgs e)
        {
            // Each press resets the drag flag and records the origin for the 20-unit test in the
            // move handler.
            _IsDrag = false;
            _lastMouseDown = e.GetPosition(this.ataAnno);
        }



    }
}

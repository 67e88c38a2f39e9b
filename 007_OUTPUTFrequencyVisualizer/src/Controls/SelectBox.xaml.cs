/*
 * A vertical picker that scrolls a stack of SelectBoxItem rows by animating a top margin, so the
 * selected row sits in the centre slot. Pressing the up or down region steps once at once, and a
 * DispatcherTimer repeats the step every ClickInterval while the button is held. The _isUpMoving
 * and _isDownMoving flags block a new step until the running storyboard completes. The control
 * snaps its own height to an odd number of rows so a single centre row exists. Every change of
 * selection is reported through SelectionChanged with the index, strong name and title.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Media.Animation;
using System.Windows.Threading;

namespace OUTPUT___FrequencyVisualizer.Controls
{
    /// <summary>
    /// When the box is empty the index passed is -1 and both strings are "".
    /// </summary>
    public delegate void SelectionChangedDelegate(SelectBox sender, int index, string strongName, string title);

    public partial class SelectBox : UserControl
    {
        public SelectBox()
        {
            InitializeComponent();

            // Both storyboards are looked up once here; later code only rewrites the target Value
            // of their first keyframe before each Begin.
            moveUpStoryboard = FindResource("MoveUpStack") as Storyboard;
            moveDownStoryboard = FindResource("MoveDownStack") as Storyboard;

            moveUpStoryboard.Completed += new EventHandler(moveUpStoryboard_Completed);
            moveDownStoryboard.Completed += new EventHandler(moveDownStoryboard_Completed);

            downTimer.Tick += new EventHandler(downTimer_Tick);
            upTimer.Tick += new EventHandler(upTimer_Tick);

            // The storyboards and timers share ClickInterval, and the keyframe finishes 10 ms
            // earlier than that; the ClickInterval setter repeats the same setup.
            moveUpStoryboard.Duration = ClickInterval;
            moveDownStoryboard.Duration = ClickInterval;

            downTimer.Interval = ClickInterval;
            upTimer.Interval = ClickInterval;

            ((ThicknessAnimationUsingKeyFrames)moveUpStoryboard.Children[0]).KeyFrames[0].KeyTime = KeyTime.FromTimeSpan(ClickInterval - TimeSpan.FromMilliseconds(10));
            ((ThicknessAnimationUsingKeyFrames)moveDownStoryboard.Children[0]).KeyFrames[0].KeyTime = KeyTime.FromTimeSpan(ClickInterval - TimeSpan.FromMilliseconds(10));

            ((ThicknessAnimationUsingKeyFrames)moveUpStoryboard.Children[0]).Duration = (ClickInterval - TimeSpan.FromMilliseconds(10));
            ((ThicknessAnimationUsingKeyFrames)moveDownStoryboard.Children[0]).Duration = (ClickInterval - TimeSpan.FromMilliseconds(10));
        }

        /// <summary>
        /// The change item event.
        /// </summary>
        public event SelectionChangedDelegate SelectionChanged;

        Storyboard moveUpStoryboard = null;
        Storyboard moveDownStoryboard = null;

        private double _itemHeight = 40;
        /// <summary>
        /// Resizes the highlight, the shadow offsets and every existing row, then reruns the height
        /// snapping by calling the size handler with null args, which that handler never reads.
        /// </summary>
        public double ItemHeight
        {
            get { return _itemHeight; }
            set
            {
                _itemHeight = value;

                rctHighlight.Height = value;
                rctShadowDown.Margin = new Thickness(0, value / 2, 0, 0);
                rctShadowUp.Margin = new Thickness(0, 0, 0, value / 2);
                foreach (FrameworkElement element in ItemStack.Children)
                {
                    element.Height = value;
                }

                UserControl_SizeChanged(this, null);
            }
        }

        /// <summary>
        /// Returns the index given by Children.Add. Only the first item added selects index 0 and
        /// raises SelectionChanged; later additions leave the selection as it was.
        /// </summary>
        public int AddItem(string title, string strongName)
        {
            int retValue = 0;

            SelectBoxItem item = new SelectBoxItem(title, strongName);
            item.Height = ItemHeight;
            item.Width = Double.NaN;

            retValue = ItemStack.Children.Add(item);

            if (ItemStack.Children.Count == 1)
            {
                _selectedItem = 0;
                SelectActiveIndex();
                OnSelectionChanged();
            }

            return retValue;
        }

        /// <summary>
        /// When the selected item is removed and it is the last one, the selection moves back by
        /// one. For example, with three items and index 2 selected, removing 2 selects 1. Removing
        /// the only item leaves -1, which skips positioning and reports -1 with empty strings.
        /// </summary>
        public bool RemoveItem(int index)
        {
            if (index > this.ItemStack.Children.Count - 1) return false;

            if (_selectedItem == index)
            {
                if (_selectedItem == ItemStack.Children.Count - 1)
                {
                    _selectedItem--;
                }

                if (_selectedItem != -1)
                {
                    SelectActiveIndex();
                }


                // SelectActiveIndex above has already positioned the stack for the new index, and
                // only afterwards is the child removed and the event raised.
                ItemStack.Children.RemoveAt(index);
                
                OnSelectionChanged();

                return true;
            }
            else
            {
                ItemStack.Children.RemoveAt(index);
                // Removing a row before the selection shifts the selected row down one index. The
                // index is decremented to keep the same item selected, so no event is raised.
                if (index < _selectedItem)
                {
                    _selectedItem--;
                    SelectActiveIndex();
                }
                return true;
            }
        }

        /// <summary>
        /// Searches linearly and removes only the first item whose StrongName matches; it returns
        /// false when none matches.
        /// </summary>
        public bool RemoveItem(string strongName)
        {
            SelectBoxItem removeItem = null;

            foreach (SelectBoxItem item in this.ItemStack.Children)
            {
                if (item.StrongName == strongName)
                {
                    removeItem = item;
                    break;
                }
            }

            if (removeItem == null) return false;

            return RemoveItem(ItemStack.Children.IndexOf(removeItem));
        }

        public int ItemCount
        {
            get { return ItemStack.Children.Count; }
        }

        /// <summary>
        /// Leaves the selection at -1 and reports it with empty strings.
        /// </summary>
        public void Clear()
        {
            ItemStack.Children.Clear();
            _selectedItem = -1;
            SelectActiveIndex();
            OnSelectionChanged();
        }

        DispatcherTimer upTimer = new DispatcherTimer();
        bool _isUpMoving = false;
        private void upTimer_Tick(object sender, EventArgs e)
        {
            // The tick is skipped at the top row or while either animation runs, but the timer
            // keeps running, so a held button resumes stepping.
            if (_selectedItem == 0 || _isDownMoving || _isUpMoving) return;

            EasingThicknessKeyFrame animation = (EasingThicknessKeyFrame)((ThicknessAnimationUsingKeyFrames)moveUpStoryboard.Children[0]).KeyFrames[0];

            _selectedItem--;

            // (int)((ActualHeight / ItemHeight) / 2) rows sit above the centre slot. With a height
            // of 200 and rows of 40 that is (int)2.5 = 2, giving an offset of 80. Selecting index
            // 3 gives a margin of 80 - 120 = -40, which puts row 3 at y = 80.
            animation.Value = new Thickness(0, (int)((this.ActualHeight / ItemHeight) / 2) * ItemHeight - (ItemHeight * _selectedItem), 0, 0);
            _isUpMoving = true;
            moveUpStoryboard.Begin();

            OnSelectionChanged();
        }

        private void moveUpStoryboard_Completed(object sender, EventArgs e)
        {
            // Clearing the flag here lets the next timer tick take a step.
            _isUpMoving = false;

            if (_refreshPosition)
            {
                SelectActiveIndex();
                _refreshPosition = false;
            }
        }

        private void rctUp_MouseLeave(object sender, MouseEventArgs e)
        {
            upTimer.Stop();
        }

        private void rctUp_MouseLeftButtonUp(object sender, MouseButtonEventArgs e)
        {
            upTimer.Stop();
        }

        private void rctUp_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            // -1 means the box is empty, so there is nothing to scroll.
            if (_selectedItem == -1) return;

            downTimer.Stop();
            upTimer.Start();
            // Steps at once on press; the timer then repeats the step each ClickInterval until
            // mouse up or mouse leave stops it.
            upTimer_Tick(this, null);
        }

        DispatcherTimer downTimer = new DispatcherTimer();
        bool _isDownMoving = false;

        private void downTimer_Tick(object sender, EventArgs e)
        {
            // Mirror of the up tick: it stops at the last row and uses the same centring formula
            // with the index incremented.
            if (_selectedItem == ItemStack.Children.Count - 1 || _isDownMoving || _isUpMoving) return;

            EasingThicknessKeyFrame animation = (EasingThicknessKeyFrame)((ThicknessAnimationUsingKeyFrames)moveDownStoryboard.Children[0]).KeyFrames[0];

            _selectedItem++;

            animation.Value = new Thickness(0, (int)((this.ActualHeight / ItemHeight) / 2) * ItemHeight - (ItemHeight * _selectedItem), 0, 0);
            _isDownMoving = true;
            moveDownStoryboard.Begin();

            OnSelectionChanged();
        }

        void moveDownStoryboard_Completed(object sender, EventArgs e)
        {
            _isDownMoving = false;

            if (_refreshPosition)
            {
                SelectActiveIndex();
                _refreshPosition = false;
            }
        }

        private void rctDown_MouseLeave(object sender, MouseEventArgs e)
        {
            downTimer.Stop();
        }

        private void rctDown_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            if (_selectedItem == -1) return;
    

            upTimer.Stop();
            downTimer_Tick(this, null);
            downTimer.Start();
        }

        private void rctDown_MouseLeftButtonUp(object sender, MouseButtonEventArgs e)
        {
            downTimer.Stop();
        }

        TimeSpan _clickInterval = TimeSpan.FromMilliseconds(200);
        public TimeSpan ClickInterval
        {
            get { return _clickInterval; }
            set
            {
                // A minimum of 10 ms keeps the keyframe time of ClickInterval minus 10 ms at zero
                // or above; 5 ms becomes 10 ms, which puts the keyframe at 0.
                if (value < TimeSpan.FromMilliseconds(10)) value = TimeSpan.FromMilliseconds(10);
                _clickInterval = value;

                moveUpStoryboard.Duration = ClickInterval;
                moveDownStoryboard.Duration = ClickInterval;

                downTimer.Interval = ClickInterval;
                upTimer.Interval = ClickInterval;

                ((ThicknessAnimationUsingKeyFrames)moveUpStoryboard.Children[0]).KeyFrames[0].KeyTime = KeyTime.FromTimeSpan(ClickInterval - TimeSpan.FromMilliseconds(10));
                ((ThicknessAnimationUsingKeyFrames)moveDownStoryboard.Children[0]).KeyFrames[0].KeyTime = KeyTime.FromTimeSpan(ClickInterval - TimeSpan.FromMilliseconds(10));

                ((ThicknessAnimationUsingKeyFrames)moveUpStoryboard.Children[0]).Duration = (ClickInterval - TimeSpan.FromMilliseconds(10));
                ((ThicknessAnimationUsingKeyFrames)moveDownStoryboard.Children[0]).Duration = (ClickInterval - TimeSpan.FromMilliseconds(10));
            }
        }

        /// <summary>
        /// -1 means no selection, which is the state whenever the box is empty.
        /// </summary>
        int _selectedItem = -1;
        public int SelectedIndex
        {
            get { return _selectedItem; }
            set
            {
                // Setting the current index, or one past the last row, returns without raising the
                // event.
                if (_selectedItem == value) return;
                if (value > ItemStack.Children.Count - 1) return;

                _selectedItem = value;

                SelectActiveIndex();

                OnSelectionChanged();
            }
        }

        /// <summary>
        /// Returns "" when the box is empty, otherwise the strong name of the selected row.
        /// </summary>
        public string SelectedStrongName
        {
            get
            {
                if (ItemStack.Children.Count == 0) return "";
                return ((SelectBoxItem)ItemStack.Children[_selectedItem]).StrongName;
            }
        }

        public string SelectedTitle
        {
            get
            {
                if (ItemStack.Children.Count == 0) return "";
                return ((SelectBoxItem)ItemStack.Children[_selectedItem]).Title;
            }
        }

        bool _refreshPosition = false;
        /// <summary>
        /// Rounds the height to a whole number of rows, then adds one row when the count is even.
        /// With rows of 40, a height of 60 gives 60 % 40 = 20 and 80 % 40 = 0, so it rounds up to
        /// 80; that is 2 rows, so it becomes 120. A height of 130 gives 140 % 40 = 20, so it rounds
        /// down to 120, which is 3 rows and stays.
        /// </summary>
        private void UserControl_SizeChanged(object sender, SizeChangedEventArgs e)
        {
            double newHeight = double.NaN;
            if (this.ActualHeight % _itemHeight != 0)
            {
                if ((this.ActualHeight + this.ActualHeight % _itemHeight) % _itemHeight == 0)
                {
                    newHeight = this.ActualHeight + this.ActualHeight % _itemHeight;
                }
                else
                {
                    newHeight = this.ActualHeight - this.ActualHeight % _itemHeight;
                }
            }
            else
            {
                newHeight = this.ActualHeight;
            }

            if ((newHeight / _itemHeight) % 2 == 0)
            {
                newHeight += _itemHeight;
            }

            this.Height = newHeight;


            // The clip is built from the current ActualWidth and ActualHeight, so content outside
            // the control's bounds is hidden.
            LayoutRoot.Clip = new RectangleGeometry(new Rect(new Point(0, 0), new Size(this.ActualWidth, this.ActualHeight)));

            if (ItemStack.Children.Count > 0)
            {
                SelectActiveIndex();
            }
        }

        /// <summary>
        /// Both branches animate with moveUpStoryboard, so its Completed handler clears
        /// _isUpMoving. For -1 the extra 1 moves the stack one row minus one pixel below the centre
        /// slot: with a height of 200 and rows of 40 the margin is 80 - (-40 + 1) = 119.
        /// </summary>
        private void SelectActiveIndex()
        {
            EasingThicknessKeyFrame animation;

            if(_selectedItem == -1)
            {
                animation = (EasingThicknessKeyFrame)((ThicknessAnimationUsingKeyFrames)moveUpStoryboard.Children[0]).KeyFrames[0];

                animation.Value = new Thickness(0, (int)((this.ActualHeight / ItemHeight) / 2) * ItemHeight - ((ItemHeight * _selectedItem) + 1), 0, 0);
                moveUpStoryboard.Begin();
            }
            else
            {
                animation = (EasingThicknessKeyFrame)((ThicknessAnimationUsingKeyFrames)moveUpStoryboard.Children[0]).KeyFrames[0];

                animation.Value = new Thickness(0, (int)((this.ActualHeight / ItemHeight) / 2) * ItemHeight - (ItemHeight * _selectedItem), 0, 0);
                moveUpStoryboard.Begin();
            }
        }

        private void OnSelectionChanged()
        {
            // Returns early when nothing has subscribed.
            if (SelectionChanged == null) return;

            SelectionChanged(this, _selectedItem,
            ItemStack.Children.Count == 0 ? "" : ((SelectBoxItem)ItemStack.Children[_selectedItem]).StrongName,
            ItemStack.Children.Count == 0 ? "" : ((SelectBoxItem)ItemStack.Children[_selectedItem]).Title);
        }
    }
}

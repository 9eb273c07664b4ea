/*
 * Lays children out left to right in one row and, during measure, collapses or re-shows them by
 * their HideOrder level so the row fits the available width. MeasureOverride sums the child widths
 * with MeasureInternal, then either collapses the next level through HideElements or tries to
 * restore the current level through ShowElements. After each change it re-measures recursively.
 * The level reached is kept in a field between layout passes, and ArrangeOverride then places the
 * children that still have width.
 */
using System.Windows;
using System.Windows.Controls;

namespace Lansarix.Ui.Wpf.Controls
{
    /// <summary>
    /// Auto hides elements that not fits into new area.
    /// It is possible to set hide priority via attached property HideOrder.
    /// It works correctly only for single row layout.
    /// </summary>
    public class HideOverflownPanel : Panel
    {
        /// <summary>
        /// Smaller values are collapsed first, starting at level 0; the default of int.MaxValue
        /// puts a child at the last level.
        /// </summary>
        public static readonly DependencyProperty HideOrderProperty = DependencyProperty.RegisterAttached(
            "HideOrder", typeof(int), typeof(HideOverflownPanel), new PropertyMetadata(int.MaxValue));

        public static void SetHideOrder(DependencyObject element, int value) 
            => element.SetValue(HideOrderProperty, value);

        public static int GetHideOrder(DependencyObject element) => (int)element.GetValue(HideOrderProperty);

        /// <summary>
        /// -1 means no level is collapsed; otherwise it is the highest level collapsed so far, and
        /// it persists across measure passes.
        /// </summary>
        private int _currentHideLevel = -1;

        protected override Size MeasureOverride(Size availableSize)
        {
            var measures = MeasureInternal(availableSize);

            if (measures.Width > availableSize.Width)
            {
                // hide more
                var maxLevel = GetMaxHidePriority();
                if (_currentHideLevel <= maxLevel)
                {
                    // Only succeeds if some child has exactly the next level, so hiding repeats
                    // through recursion until the row fits or no child has that level.
                    if (HideElements(_currentHideLevel + 1))
                    {
                        _currentHideLevel++;
                        measures = MeasureOverride(availableSize);
                    }
                }
            }
            else
            {
                // show some more
                if (_currentHideLevel > -1)
                {
                    // Example: available width 300 and measured width 250 give a gap of 50, so a
                    // collapsed child at this level needing 40 is shown and leaves a gap of 10.
                    if (ShowElements(_currentHideLevel, availableSize.Width - measures.Width, availableSize))
                    {
                        // The level drops if any child at it was shown, even if others at the same
                        // level stay collapsed.
                        _currentHideLevel--;
                        measures = MeasureOverride(availableSize);
                    }
                }
            }

            return measures;
        }

        protected override Size ArrangeOverride(Size finalSize)
        {
            var location = new Point(0, 0);

            foreach (UIElement element in InternalChildren)
            {
                // Collapsed children measure to zero width, so they take no space in the row.
                element.Arrange(new Rect(location, element.DesiredSize));
                location.X += element.DesiredSize.Width;
            }

            return finalSize;
        }

        private Size MeasureInternal(Size availableSize)
        {
            var size = new Size();
            foreach (UIElement element in InternalChildren)
            {
                // Every child is offered the full available size, not the width left over by
                // earlier children.
                element.Measure(availableSize);
                size.Width += element.DesiredSize.Width;
                size.Height = System.Math.Max(size.Height, element.DesiredSize.Height);
            }

            return size;
        }

        private bool HideElements(int level)
        {
            var hidden = false;

            foreach (UIElement element in InternalChildren)
            {
                if ((int)element.GetValue(HideOrderProperty) == level)
                {
                    element.Visibility = Visibility.Collapsed;
                    hidden = true;
                }
            }

            return hidden;
        }

        private bool ShowElements(int level, double gapSize, Size availableSize)
        {
            var shown = false;

            foreach (UIElement element in InternalChildren)
            {
                if ((int)element.GetValue(HideOrderProperty) == level)
                {
                    // measure element
                    var size = MeasureCollapsedElement(element, availableSize);
                    // A child only comes back if it fits strictly inside the remaining gap.
                    if (gapSize > size.Width)
                    {
                        element.Visibility = Visibility.Visible;
                        // The shown element takes its width out of the gap left for the others.
                        gapSize -= size.Width;
                        shown = true;
                    }
                }
            }

            return shown;
        }

        private Size MeasureCollapsedElement(UIElement element, Size availableSize)
        {
            // A collapsed element measures as zero, so it is made visible just long enough to get
            // its real desired size, and its visibility is then restored.
            var currentVisibility = element.Visibility;
            element.Visibility = Visibility.Visible;
            element.Measure(availableSize);
            var size = element.DesiredSize;
            element.Visibility = currentVisibility;

            return size;
        }

        private int GetMaxHidePriority()
        {
            // Starting at 0 means an empty panel reports level 0.
            var result = 0;

            foreach (UIElement element in InternalChildren)
            {
                var hideLevel = (int)element.GetValue(HideOrderProperty);
                result = System.Math.Max(result, hideLevel);
            }

            return result;
        }
    }
}

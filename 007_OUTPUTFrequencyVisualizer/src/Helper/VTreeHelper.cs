/*
 * Walks up the visual tree from an element and returns the topmost ancestor, the element itself if
 * it has no parent, or null for null input.
 */
using System.Windows.Media;
using System.Windows;

namespace OUTPUT___FrequencyVisualizer.Helper
{
    class VTreeHelper
    {
        public static DependencyObject GetTopParent(DependencyObject fromControl)
        {
            DependencyObject parent = fromControl;
            DependencyObject lastParent = null;
            while (parent != null)
            {
                lastParent = parent;
                parent = VisualTreeHelper.GetParent(parent);
            }

            return lastParent;
        }
    }
}

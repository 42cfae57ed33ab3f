/*****************************************************************************
* FILE : TargetDisplayFieldsGroup.cs
/*****************************************************************************
* 
* DESCRIPTION:
*              Main model class for the Target Locator display's fields group objects.
*              
*
*****************************************************************************/



using System.Collections.Generic;
using System.Windows;
using System.Windows.Media;
using LordaLia.Drawing.DisplayRects;

namespace TFTDisplayEditor_7_inches
{
    /// <summary>
    /// Main model class for the Flight Information display's fields group objects.
    /// </summary>
    public class TargetDisplayFieldsGroup : TargetDisplayParameter
    {
        /// <summary>
        /// The list of child parameters of this group.
        /// </summary>
        private List<TargetDisplayParameter> m_Children;

        /// <summary>
        /// The list of child parameters' DisplayRects of this group.
        /// </summary>
        private List<DisplayRect> m_ChildrenAsRects;

        /// <summary>
        /// Gets the alignment of the group's icon.
        /// </summary>
        public override HorizontalAlignment IconAlignment { get { return HorizontalAlignment.Left; } }

        /// <summary>
        /// The visibility of whether this parameter can be expanded or collapsed.
        /// </summary>
        public override Visibility ToggleIconVisibility { get { return Visibility.Visible; } }
        
        /// <summary>
        /// Toggles the expansion (or collapse) of this group.
        /// </summary>
        public override void ToggleExpansion()
        {
            // m_IsExpanded starts true in the constructor, so the first toggle on a new group
            // collapses it.
            if (!m_IsExpanded)
                Expand();
            else
                Collapse();
        }

        /// <summary>
        /// Expands (shows) the children parameters of this group.
        /// </summary>
        public override void Expand()
        {
            foreach (TargetDisplayParameter child in m_Children)
            {
                // Children flagged IsHidden stay collapsed on expand, so a hidden field does not
                // reappear when its group opens. Children with no grid row yet are skipped.
                if (child.RelatedGridRow != null && !child.IsHidden)
                    child.RelatedGridRow.Visibility = System.Windows.Visibility.Visible;
            }
            // The toggle image shows the action the next click will take, so an expanded group
            // shows the collapse icon.
            ToggleImage = "../Images/collapse.png";
            m_IsExpanded = true;
        }

        /// <summary>
        /// Collapses (hides) the children parameters of this group.
        /// </summary>
        public override void Collapse()
        {
            foreach (TargetDisplayParameter child in m_Children)
            {
                // Collapse hides every child row, hidden or not, because collapsing a row that is
                // already collapsed changes nothing.
                if (child.RelatedGridRow != null)
                    child.RelatedGridRow.Visibility = System.Windows.Visibility.Collapsed;
            }
            ToggleImage = "../Images/expand.png";
            m_IsExpanded = false;
        }



        /// <summary>
        /// Adds a new child parameter to this group, also adding it's DisplayRect to the internal
        /// list.
        /// </summary>
        /// <param name="p">The child parameter.</param>
        public void AddChild(TargetDisplayParameter p)
        {
            // m_Children and m_ChildrenAsRects are kept index-aligned. RestoreViewRects depends on
            // entry i of both lists and of a backup list being the same child. Always add children
            // through this method and never through the Children list alone.
            m_Children.Add(p);
            // The rect reference is captured now. If the child's RelatedDisplayRect is replaced
            // later, this list still holds the old rect.
            m_ChildrenAsRects.Add(p.RelatedDisplayRect);
        }

        /// <summary>
        /// Returns if this group contains the desired child parameter.
        /// </summary>
        /// <param name="p">The parameter.</param>
        /// <returns>True if this group contains the parameter, otherwise false.</returns>
        public bool Contains(TargetDisplayParameter p)
        {
            if (m_Children.Contains(p))
                return true;
            return false;
        }

        /// <summary>
        /// The list of this group's children.
        /// </summary>
        public List<TargetDisplayParameter> Children { get { return m_Children; } }

        /// <summary>
        /// The list, as DisplayRects, of this group's children parameters.
        /// </summary>
        public List<DisplayRect> ChildrenAsRects { get { return m_ChildrenAsRects; } }


        /// <summary>
        /// Gets the view rects of all the children parameters of this group.
        /// </summary>
        /// <returns>The set of view rects found.</returns>
        public List<System.Drawing.Rectangle> GetViewRects()
        {
            // Capacity is taken from m_Children, but the loop reads m_ChildrenAsRects. Both lists
            // stay the same length only while children are added through AddChild.
            List<System.Drawing.Rectangle> ret = new List<System.Drawing.Rectangle>(m_Children.Count);

            foreach(DisplayRect r in m_ChildrenAsRects)
                ret.Add(r.ViewRect);

            return ret;
        }

        /// <summary>
        /// Restores the view rects of all the children parameters of this group from a
        /// backupped list.
        /// </summary>
        /// <param name="backuppedViewRects">The backupped view rects.</param>
        public void RestoreViewRects(List<System.Drawing.Rectangle> backuppedViewRects)
        {
            // The backup list must have at least as many entries, in the same order, as there are
            // children when GetViewRects was called. A shorter list throws
            // ArgumentOutOfRangeException.
            for (int i = 0; i < m_Children.Count; i++)
            {
                // The view rect is written back field by field into the child's DisplayRect rather
                // than replacing the object, so other holders of the rect see the change.
                m_Children[i].RelatedDisplayRect.Left = backuppedViewRects[i].Left;
                m_Children[i].RelatedDisplayRect.Top = backuppedViewRects[i].Top;
                m_Children[i].RelatedDisplayRect.Width = backuppedViewRects[i].Width;
                m_Children[i].RelatedDisplayRect.Height = backuppedViewRects[i].Height;
            }
        }

        /// <summary>
        /// Gets the whole rectangle that this group surrounds.
        /// </summary>
        public System.Drawing.Rectangle ViewRect
        {
            get
            {
                // Starting values are inverted extremes (left and top at the resolution maximum,
                // right and bottom at 0), so the first child always replaces them.
                int left, top, right, bottom;
                left = Global.TargetDisplayResolution.Width;
                top = Global.TargetDisplayResolution.Height;
                right = bottom = 0;
                // With no children the result is (Width, Height, -Width, -Height) of the display
                // resolution. For example, 800x480 gives a rectangle at (800,480) sized -800 by
                // -480, so callers must handle an empty group.
                foreach (DisplayRect rect in m_ChildrenAsRects)
                {
                    if (rect.ViewLeft < left)
                        left = rect.ViewLeft;
                    if (rect.ViewRight > right)
                        right = rect.ViewRight;
                    if (rect.ViewTop < top)
                        top = rect.ViewTop;
                    if (rect.ViewBottom > bottom)
                        bottom = rect.ViewBottom;
                }

                // Right and bottom are exclusive edges. For example, children spanning x 10..50
                // and 30..90 give left 10, width 80.
                return new System.Drawing.Rectangle(left, top, right - left, bottom - top);
            }
        }






        /// <summary>
        /// Default constructor.
        /// </summary>
        public TargetDisplayFieldsGroup() : this(1, "") { }

        /// <summary>
        /// Constructor that takes the default values.
        /// </summary>
        /// <param name="numChildren">The number of children parameters that can be added to this group</param>
        /// <param name="descKey">The key for the description string for this group.</param>
        public TargetDisplayFieldsGroup(int numChildren, string descKey)
            : base(-1, descKey, false, false, PropertyNames.FieldsGroup, PropertyTypes.Combo, true, (IExportableGroup)null, (List<TargetDisplayParameter>)null, false, (TargetDisplayFieldsGroup)null, new ParameterFontStyle(Global.GridSpecialRowForeBrush, FontWeights.Bold), new string[0])
        {
            // numChildren is only a starting capacity. AddChild can grow both lists past it.
            m_Children = new List<TargetDisplayParameter>(numChildren);
            m_ChildrenAsRects = new List<DisplayRect>(numChildren);

            // Groups start expanded, which matches the child rows being visible when they are
            // first created.
            m_IsExpanded = true;
        }
    }
}

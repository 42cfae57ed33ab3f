using System.Windows.Controls;

namespace TFTDisplayEditor_7_inches
{
    public partial class ParametersGroup : UserControl
    {
        #region SomeValueDelegate

        /// <summary>
        /// Signature for handlers notified when the background images change; carries no arguments,
        /// so handlers must re-read the images themselves.
        /// </summary>
        public delegate void BackgroundImagesChangedDelegate();
        /// <summary>
        /// Handlers receive the parameter whose value changed.
        /// </summary>
        public delegate void SomeValueChangedDelegate(TargetDisplayParameter par);
        public delegate void ToolbarButtonsSynchNeededDelegate(TargetDisplayParameter par);

        #endregion SomeValueDelegate

        #region SomeValueEvents

        // The screen raises its events through m_SomeValueChanged, m_BackgroundImagesChanged and
        // m_ToolbarButtonsSynchNeeded. They start as empty handlers, so a screen nobody listens to
        // can raise them too.
        private SomeValueChangedDelegate m_SomeValueChanged = delegate { };
        private BackgroundImagesChangedDelegate m_BackgroundImagesChanged = delegate { };
        private ToolbarButtonsSynchNeededDelegate m_ToolbarButtonsSynchNeeded = delegate { };

        /// <summary>
        /// Raised when a value of the screen changed.
        /// </summary>
        public event SomeValueChangedDelegate SomeValueChanged
        {
            add { m_SomeValueChanged += value; }
            remove { m_SomeValueChanged -= value; }
        }

        /// <summary>
        /// Raised when an image of the user backgrounds changed.
        /// </summary>
        public event BackgroundImagesChangedDelegate BackgroundImagesChanged
        {
            add { m_BackgroundImagesChanged += value; }
            remove { m_BackgroundImagesChanged -= value; }
        }

        /// <summary>
        /// Raised when the selected row changed, so the toolbar follows it.
        /// </summary>
        public event ToolbarButtonsSynchNeededDelegate ToolbarButtonsSynchNeeded
        {
            add { m_ToolbarButtonsSynchNeeded += value; }
            remove { m_ToolbarButtonsSynchNeeded -= value; }
        }

        #endregion SomeValueEvents
    }
}

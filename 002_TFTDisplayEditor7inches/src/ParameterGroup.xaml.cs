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

        // The screen raises its events through av, au and at. They start as empty handlers, so a
        // screen nobody listens to can raise them too.
        private SomeValueChangedDelegate av = delegate { };
        private BackgroundImagesChangedDelegate au = delegate { };
        private ToolbarButtonsSynchNeededDelegate at = delegate { };

        /// <summary>
        /// Raised when a value of the screen changed.
        /// </summary>
        public event SomeValueChangedDelegate SomeValueChanged
        {
            add { av += value; }
            remove { av -= value; }
        }

        /// <summary>
        /// Raised when an image of the user backgrounds changed.
        /// </summary>
        public event BackgroundImagesChangedDelegate BackgroundImagesChanged
        {
            add { au += value; }
            remove { au -= value; }
        }

        /// <summary>
        /// Raised when the selected row changed, so the toolbar follows it.
        /// </summary>
        public event ToolbarButtonsSynchNeededDelegate ToolbarButtonsSynchNeeded
        {
            add { at += value; }
            remove { at -= value; }
        }

        #endregion SomeValueEvents
    }
}

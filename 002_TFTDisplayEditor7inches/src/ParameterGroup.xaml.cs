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
    }
}

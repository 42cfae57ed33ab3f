/*****************************************************************************
* FILE : TargetDisplayParameterTypes.cs
/*****************************************************************************
*
* DESCRIPTION:
*              Main model class for the Target Locator display's parameter objects.
*              
*
*****************************************************************************/



using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using LordaLia.Drawing.DisplayRects;

namespace TFTDisplayEditor_7_inches
{
    #region Parameter Font Style
    /// <summary>
    /// Represents the font style settings for a TargetDisplayParameter.
    /// </summary>
    public struct ParameterFontStyle
    {
        public Brush Color;
        public FontWeight Weight;

        /// <summary>
        /// Default constructor.
        /// </summary>
        /// <param name="color">The foreground brush for the parameter.</param>
        /// <param name="weight">The font weight.</param>
        public ParameterFontStyle(Brush color, FontWeight weight)
        {
            Color = color;
            Weight = weight;
        }
    }
    #endregion

    #region Parameter Template Selector
    /// <summary>
    /// Selector class for the correct DataTemplate of the control representing a parameter.
    /// </summary>
    public class TargetDisplayParameterTemplateSelector : DataTemplateSelector
    {
        /// <summary>
        /// The DataTemplate for a Text type parameter.
        /// </summary>
        public DataTemplate TextBoxTemplate { get; set; }

        /// <summary>
        /// The DataTemplate for a TextArea type parameter.
        /// </summary>
        public DataTemplate TextAreaTemplate { get; set; }

        /// <summary>
        /// The DataTemplate for a Combo type parameter.
        /// </summary>
        public DataTemplate ComboBoxTemplate { get; set; }

        /// <summary>
        /// The DataTemplate for a ButtonSpinner type parameter.
        /// </summary>
        public DataTemplate ButtonSpinnerTemplate { get; set; }

        /// <summary>
        /// Default constructor.
        /// </summary>
        public TargetDisplayParameterTemplateSelector() { }

        /// <summary>
        /// Selects the correct DataTemplate for the control representing the best parameter
        /// property type.
        /// </summary>
        /// <param name="item">The parameter object.</param>
        /// <param name="container">Not used.</param>
        /// <returns>The found DataTemplate.</returns>
        public override DataTemplate SelectTemplate(object item, DependencyObject container)
        {
            // Items that are not TargetDisplayParameter objects, including null, are handed to the
            // base selector, so only parameters get one of the four templates chosen here.
            TargetDisplayParameter param = item as TargetDisplayParameter;
            if (param != null)
            {
                // The choice rests only on PropertyType. DoubleClick parameters share the plain
                // text box with Text, and any type not listed also falls back to the text box
                // template.
                switch (param.PropertyType)
                {
                    case TargetDisplayParameter.PropertyTypes.Text:
                    case TargetDisplayParameter.PropertyTypes.DoubleClick:
                        return TextBoxTemplate;
                    case TargetDisplayParameter.PropertyTypes.TextMultiLine:
                        return TextAreaTemplate;
                    case TargetDisplayParameter.PropertyTypes.Combo:
                        return ComboBoxTemplate;
                    case TargetDisplayParameter.PropertyTypes.Spinner:
                        return ButtonSpinnerTemplate;
                    default:
                        return TextBoxTemplate;
                }
            }

            // Reached only when the item is not a parameter.
            return base.SelectTemplate(item, container);
        }
    }
    #endregion
    
    #region Custom undo/redo structures

    /// <summary>
    /// Backup value for an undo step that changed a text rect's font and its bounds together.
    /// RestoreLastValue puts both back, and GetCurrentValue captures both for the reverse step.
    /// </summary>
    public struct FontStyleAndRect
    {
        public System.Drawing.Font FontStyle;
        public System.Drawing.Rectangle Rect;

        public FontStyleAndRect(System.Drawing.Font fontStyle, System.Drawing.Rectangle rect)
        {
            FontStyle = fontStyle;
            Rect = rect;
        }
    }

    /// <summary>
    /// Backup value for an undo step on one preview string plus the rect bounds. PreviewTextIndex
    /// picks the weekday, month or preview text slot. The floor table path of RestoreLastValue
    /// reads only PreviewText and Rect and ignores the index.
    /// </summary>
    public struct PreviewTextAndRect
    {
        public int PreviewTextIndex;
        public string PreviewText;
        public System.Drawing.Rectangle Rect;

        public PreviewTextAndRect(int prevTextIndex, string previewText, System.Drawing.Rectangle rect)
        {
            PreviewTextIndex = prevTextIndex;
            PreviewText = previewText;
            Rect = rect;
        }
    }
    #endregion

    #region Undo/Redo Action

    /// <summary>
    /// One entry of undo/redo history. It holds a single backed-up value typed as object, and that
    /// value's runtime type picks which branch of RestoreLastValue and GetCurrentValue runs. It
    /// targets either a TargetDisplayParameter or a FloorTableItem, never both, depending on which
    /// constructor built it.
    /// </summary>
    public class UndoRedoAction
    {
        /// <summary>
        /// The backupped value.
        /// </summary>
        private object m_BackuppedValue;

        /// <summary>
        /// The parameter affected.
        /// </summary>
        public TargetDisplayParameter ParameterAffected { get; set; }

        /// <summary>
        /// The boarding location item affected.
        /// </summary>
        public FloorTableItem FloorTableItemAffected { get; set; }

        /// <summary>
        /// The boarding location item's property affected.
        /// </summary>
        public DisplayItem FloorTableItemProperty { get; set; }

        /// <summary>
        /// Default constructor.
        /// </summary>
        /// <param name="parameter">The parameter affected.</param>
        /// <param name="valueToBackup">The value to be backupped.</param>
        public UndoRedoAction(TargetDisplayParameter parameter, object valueToBackup)
        {
            ParameterAffected = parameter;
            FloorTableItemAffected = null;
            // Stores -1 cast to DisplayItem as the property for a parameter-based action.
            // FloorTableItemProperty is read only in the floor table branches, so this value is
            // never compared there.
            FloorTableItemProperty = unchecked((DisplayItem)(-1));
            m_BackuppedValue = valueToBackup;
        }

        /// <summary>
        /// Constructor to be used for the boarding location items (two TargetDisplayParameters updated at once)
        /// </summary>
        /// <param name="item">The boarding location item that has been affected.</param>
        /// <param name="valueToBackup">The value to be backupped.</param>
        /// <param name="itemProperty">The boarding location item's property affected.</param>
        public UndoRedoAction(FloorTableItem item, object valueToBackup, DisplayItem itemProperty)
        {
            ParameterAffected = null;
            FloorTableItemAffected = item;
            FloorTableItemProperty = itemProperty;
            m_BackuppedValue = valueToBackup;
        }

        /// <summary>
        /// Restores the last backupped value.
        /// If the value is from another type parametetr, then the actions will reflect on other 
        /// controls such as rotation buttons (which need to restore the right button state) or
        /// undo/redo buttons themselves.
        /// </summary>
        public void RestoreLastValue()
        {
            // The editor first switches to the tab that owns the affected item, so the restored
            // change is visible. Parameter actions select the main editor tab and, if needed, the
            // screen tab that owns the parameter's base parameter. Floor table actions select the
            // floor table tab.
            if (ParameterAffected != null)
            {
                Global.AppMainWindow.tabMainEditor.IsSelected = true;
                ParametersGroup scrRev = ParameterAffected.BaseParameter.ParentScreen;
                if (scrRev != Global.AppMainWindow.SelectedScreen)
                {
                    if (scrRev == Global.AppMainWindow.groupMainScreen)
                        Global.AppMainWindow.tabGroupMainScreen.IsSelected = true;
                    else if (scrRev == Global.AppMainWindow.groupEmergencyScreen)
                        Global.AppMainWindow.tabGroupEmergencyScreen.IsSelected = true;
                }
            }
            else if (FloorTableItemAffected != null)
            {
                Global.AppMainWindow.tabFloorTable.IsSelected = true;
            }

            // Every branch redraws the selected screen at the end except the default branch of the
            // property switch, which clears this flag.
            bool shouldRedrawScreen = true;
            try
            {
                // A rotation is undone by replaying the click handler of the matching rotate
                // button. IsRestoringAction is set before the replayed click and cleared after it,
                // so code that reads the flag during the handler sees a restore in progress.
                if (m_BackuppedValue is StandardRotations)
                {
                    Global.AppMainWindow.IsRestoringAction = true;
                    MainWindow wnd = Global.AppMainWindow;
                    switch ((StandardRotations)m_BackuppedValue)
                    {
                        case StandardRotations._0deg: wnd.btnRotate0Deg_Click(wnd.btnRotate0Deg, null); break;
                        case StandardRotations._90deg: wnd.btnRotate90Deg_Click(wnd.btnRotate90Deg, null); break;
                        case StandardRotations._180deg: wnd.btnRotate180Deg_Click(wnd.btnRotate180Deg, null); break;
                        case StandardRotations._270deg: wnd.btnRotate270Deg_Click(wnd.btnRotate270Deg, null); break;
                    }
                    Global.AppMainWindow.IsRestoringAction = false;
                }
                else if (m_BackuppedValue is string && (m_BackuppedValue as string) == "{ADDED}")
                {
                    if (ParameterAffected.IsCustom)
                        ParameterAffected.ParentScreen.RemoveCustomRect(ParameterAffected);
                    else
                    {
                        if (ParameterAffected.RelatedDisplayRect is DisplayRects.Image.LiftState)
                            ParameterAffected.ParentScreen.HideParameter(ParameterAffected);
                    }
                }
                else if (m_BackuppedValue is string && (m_BackuppedValue as string) == "{REMOVED}")
                {
                    if (ParameterAffected.IsCustom)
                        ParameterAffected.ParentScreen.AddCustomRect(ParameterAffected);
                    else
                    {
                        if (ParameterAffected.RelatedDisplayRect is DisplayRects.Image.LiftState)
                            ParameterAffected.ParentScreen.ShowParameter(ParameterAffected, false);
                    }
                }
                else if (ParameterAffected != null && ParameterAffected.PropertyType == TargetDisplayParameter.PropertyTypes.Spinner)
                {
                    // Spinner values are not set directly. The backup and the current value are
                    // compared as integers, and "++" or "--" is written to step toward the backup.
                    // For example, backup "5" against current "6" writes "--", and equal values
                    // write neither. A parse failure, such as a non-numeric or null backup, is
                    // swallowed and skips the step.
                    try
                    {
                        if (int.Parse(m_BackuppedValue as string) > int.Parse(ParameterAffected.Value))
                            ParameterAffected.Value = "++";
                        else if (int.Parse(m_BackuppedValue as string) < int.Parse(ParameterAffected.Value))
                            ParameterAffected.Value = "--";
                    }
                    catch
                    { }
                    ParameterAffected.Value = "{REFRESH}";  //makes the control reset the parameter's records
                }
                else if (m_BackuppedValue is FontStyleAndRect)
                {
                    (ParameterAffected.RelatedDisplayRect as DisplayRects.Text.GenericText).FontStyle = ((FontStyleAndRect)m_BackuppedValue).FontStyle;
                    System.Drawing.Rectangle r = ((FontStyleAndRect)m_BackuppedValue).Rect;
                    ParameterAffected.RelatedDisplayRect.Left = r.Left;
                    ParameterAffected.RelatedDisplayRect.Top = r.Top;
                    ParameterAffected.RelatedDisplayRect.Width = r.Width;
                    ParameterAffected.RelatedDisplayRect.Height = r.Height;
                    Global.AppMainWindow.SelectedScreen.RefreshSelectedRectGridItems(ParameterAffected.RelatedDisplayRect);
                }
                else if (m_BackuppedValue is PreviewTextAndRect)
                {
                    // For a parameter, the parent's property name decides where the text goes.
                    // Under WeekdaysText it goes to the weekday strings, under MonthsText to the
                    // month strings, and otherwise to the generic preview text at the stored
                    // index.
                    if (ParameterAffected != null)
                    {
                        if (ParameterAffected.Parent != null && (ParameterAffected.Parent as TargetDisplayParameter).PropertyName == TargetDisplayParameter.PropertyNames.WeekdaysText)
                            (ParameterAffected.RelatedDisplayRect as DisplayRects.Text.DateMsg).set_WeekdayStrings(((PreviewTextAndRect)m_BackuppedValue).PreviewTextIndex, ((PreviewTextAndRect)m_BackuppedValue).PreviewText);
                        else if (ParameterAffected.Parent != null && (ParameterAffected.Parent as TargetDisplayParameter).PropertyName == TargetDisplayParameter.PropertyNames.MonthsText)
                            (ParameterAffected.RelatedDisplayRect as DisplayRects.Text.DateMsg).set_MonthStrings(((PreviewTextAndRect)m_BackuppedValue).PreviewTextIndex, ((PreviewTextAndRect)m_BackuppedValue).PreviewText);
                        else
                        {
                            (ParameterAffected.RelatedDisplayRect as DisplayRects.Text.GenericText).set_PreviewText(((PreviewTextAndRect)m_BackuppedValue).PreviewTextIndex, ((PreviewTextAndRect)m_BackuppedValue).PreviewText);
                            // A lift state message also updates the screen's friendly name for
                            // that index and copies the text to the other screens. Any exception
                            // from these two calls is ignored, and the rect bounds are restored
                            // regardless.
                            if (ParameterAffected.RelatedDisplayRect.ItemName == DisplayItem.LiftStateMessage)
                            {
                                try //HACK (required for main screen's lift state messages)
                                {
                                    ParameterAffected.BaseParameter.ParentScreen.UpdateLiftStateFriendlyName(((PreviewTextAndRect)m_BackuppedValue).PreviewTextIndex, ((PreviewTextAndRect)m_BackuppedValue).PreviewText);
                                    ParameterAffected.BaseParameter.ParentScreen.SynchOtherScreensStateMessage(((PreviewTextAndRect)m_BackuppedValue).PreviewTextIndex, ((PreviewTextAndRect)m_BackuppedValue).PreviewText);
                                }
                                catch
                                { }
                            }
                        }

                        // The bounds are restored after the text for all three text routes, and
                        // the grid rows are refreshed last.
                        System.Drawing.Rectangle r = ((PreviewTextAndRect)m_BackuppedValue).Rect;
                        ParameterAffected.RelatedDisplayRect.Left = r.Left;
                        ParameterAffected.RelatedDisplayRect.Top = r.Top;
                        ParameterAffected.RelatedDisplayRect.Width = r.Width;
                        ParameterAffected.RelatedDisplayRect.Height = r.Height;
                        Global.AppMainWindow.SelectedScreen.RefreshSelectedRectGridItems(ParameterAffected.RelatedDisplayRect);
                    }
                    else if (FloorTableItemAffected != null)
                    {
                        PreviewTextAndRect oldValues = (PreviewTextAndRect)m_BackuppedValue;

                        // oldText captures the text that is about to be replaced. It is used below
                        // to find rects that still show the floor table text.
                        string oldText = "";

                        if (FloorTableItemProperty == DisplayItem.FloorMessage)
                        {
                            oldText = FloorTableItemAffected.FloorText;
                            FloorTableItemAffected.SetValues(oldValues.PreviewText, FloorTableItemAffected.FloorDescription, FloorTableItemAffected.FloorImageIndex);
                        }
                        else
                        {
                            oldText = FloorTableItemAffected.FloorDescription;
                            FloorTableItemAffected.SetValues(FloorTableItemAffected.FloorText, oldValues.PreviewText, FloorTableItemAffected.FloorImageIndex);
                        }

                        // Slot 0 holds the matching rect on the main screen. Slot 1 holds the one
                        // on the emergency screen, looked up only when the Resolution setting is
                        // "TFT70P". First throws when nothing matches, and the catch leaves that
                        // slot, and the later one, null.
                        DisplayRect[] rects = new DisplayRect[2];
                        try
                        {
                            rects[0] = Global.AppMainWindow.groupMainScreen.TargetDisplayParameters.First(p => p.RelatedDisplayRect != null && p.RelatedDisplayRect.ItemName == FloorTableItemProperty).RelatedDisplayRect;
                            if (Properties.Settings.Default.Resolution == "TFT70P")
                            {
                                rects[1] = Global.AppMainWindow.groupEmergencyScreen.TargetDisplayParameters.First(p => p.RelatedDisplayRect != null && p.RelatedDisplayRect.ItemName == FloorTableItemProperty).RelatedDisplayRect;
                            }
                        }
                        catch
                        { }

                        // Each rect found gets the stored bounds. Its preview text 0 is replaced
                        // only if it still equals the text being replaced. For example, restoring
                        // FloorText from "1" back to "G" updates a rect showing "1" and leaves one
                        // showing any other text alone.
                        System.Drawing.Rectangle r = ((PreviewTextAndRect)m_BackuppedValue).Rect;
                        foreach (DisplayRect rect in rects)
                        {
                            if (rect != null)
                            {
                                rect.Left = r.Left;
                                rect.Top = r.Top;
                                rect.Width = r.Width;
                                rect.Height = r.Height;

                                if (oldText == (rect as DisplayRects.Text.GenericText).get_PreviewText(0))
                                {
                                    if (FloorTableItemProperty == DisplayItem.FloorMessage)
                                        (rect as DisplayRects.Text.GenericText).set_PreviewText(0, FloorTableItemAffected.FloorText);
                                    else
                                        (rect as DisplayRects.Text.GenericText).set_PreviewText(0, FloorTableItemAffected.FloorDescription);
                                }
                            }
                        }
                        // Each screen refreshes only its own rect, and only when that rect was
                        // found.
                        if (rects[0] != null)
                            Global.AppMainWindow.groupMainScreen.RefreshSelectedRectGridItems(rects[0]);
                        if (rects[1] != null)
                            Global.AppMainWindow.groupEmergencyScreen.RefreshSelectedRectGridItems(rects[1]);
                    }
                }
                else if (m_BackuppedValue is System.Drawing.Rectangle)
                {
                    System.Drawing.Rectangle r = (System.Drawing.Rectangle)m_BackuppedValue;
                    ParameterAffected.RelatedDisplayRect.Left = r.Left;
                    ParameterAffected.RelatedDisplayRect.Top = r.Top;
                    ParameterAffected.RelatedDisplayRect.Width = r.Width;
                    ParameterAffected.RelatedDisplayRect.Height = r.Height;
                    Global.AppMainWindow.SelectedScreen.RefreshSelectedRectGridItems(ParameterAffected.RelatedDisplayRect);
                }
                else if (m_BackuppedValue is System.Collections.Generic.List<System.Drawing.Rectangle>)
                {
                    System.Collections.Generic.List<System.Drawing.Rectangle> backuppedViewRects =
                        (System.Collections.Generic.List<System.Drawing.Rectangle>)m_BackuppedValue;

                    TargetDisplayFieldsGroup fg = (ParameterAffected as TargetDisplayFieldsGroup);
                    if (fg != null)
                    {
                        fg.RestoreViewRects(backuppedViewRects);
                        foreach (DisplayRect r in fg.ChildrenAsRects)
                            Global.AppMainWindow.SelectedScreen.RefreshSelectedRectGridItems(r);
                    }
                }
                else if (m_BackuppedValue is TargetDisplayParameter)
                {
                    Global.AppMainWindow.IsRestoringAction = true;
                    ParameterAffected.CopyPropertiesFrom(m_BackuppedValue as TargetDisplayParameter);
                    Global.AppMainWindow.SelectedScreen.RefreshSelectedRectGridItems(ParameterAffected.RelatedDisplayRect);
                    Global.AppMainWindow.IsRestoringAction = false;
                }
                else
                {
                    // Any other backup is matched by the parameter's property name. Font and
                    // FontColor are written to the text rect, and BackgroundColor to the
                    // background image rect. Every other name assigns the backup as the string
                    // value and turns off the final redraw.
                    switch (ParameterAffected.PropertyName)
                    {
                        case TargetDisplayParameter.PropertyNames.Font:
                            (ParameterAffected.RelatedDisplayRect as DisplayRects.Text.GenericText).FontStyle = m_BackuppedValue as System.Drawing.Font;
                            break;
                        case TargetDisplayParameter.PropertyNames.FontColor:
                            (ParameterAffected.RelatedDisplayRect as DisplayRects.Text.GenericText).FontColor = m_BackuppedValue as System.Drawing.SolidBrush;
                            break;
                        case TargetDisplayParameter.PropertyNames.BackgroundColor:
                            (ParameterAffected.RelatedDisplayRect as DisplayRects.Image.BackgroundDisplayRect).setColor((System.Drawing.Color)m_BackuppedValue);
                            break;
                        default:
                            ParameterAffected.Value = m_BackuppedValue as string;
                            shouldRedrawScreen = false;
                            break;
                    }
                    // The grid rows are refreshed, and then "{REFRESH}" is written so the control
                    // reloads the parameter. This happens after the default branch as well.
                    Global.AppMainWindow.SelectedScreen.RefreshSelectedRectGridItems(ParameterAffected.RelatedDisplayRect);                    
                    ParameterAffected.Value = "{REFRESH}";  //makes the control reset the parameter's records
                }

                // The affected grid row is selected and scrolled into view so the user sees what
                // was undone or redone.
                if (ParameterAffected != null)
                {
                    ParameterAffected.RelatedGridRow.IsSelected = true;
                    ParameterAffected.RelatedGridRow.BringIntoView();
                }
                else if (FloorTableItemAffected != null)
                {
                    FloorTableItemAffected.RelatedGridRow.IsSelected = true;
                    FloorTableItemAffected.RelatedGridRow.BringIntoView();
                }

                if (shouldRedrawScreen)
                    Global.AppMainWindow.RedrawSelectedScreen();

            }
            catch (Exception ex)
            {
                // Any exception ends the restore at the step that failed. The message is only kept
                // in a local, so nothing is reported and no later step runs.
                string errMsg = ex.Message;
            }

        }

        /// <summary>
        /// Gets the current value of the parameter, so the action history can remember what the
        /// value was previsouly, and then when an undo action comes the 'redone' operation can
        /// be in place.
        /// </summary>
        /// <returns>The current value.</returns>
        public object GetCurrentValue()
        {
            // The branches follow the backup's type, as in RestoreLastValue. Each returns the
            // current state in the same shape, so the result can be stored as the backup for the
            // opposite action. A rotation backup returns the current display rotation.
            if (m_BackuppedValue is StandardRotations)
                return Global.CurrentDisplayRotation;
            else if (m_BackuppedValue is FontStyleAndRect)
                return new FontStyleAndRect((ParameterAffected.RelatedDisplayRect as DisplayRects.Text.GenericText).FontStyle, ParameterAffected.RelatedDisplayRect.DisplayRect);
            else if (m_BackuppedValue is PreviewTextAndRect)
            {
                // The stored index is kept so the returned value addresses the same weekday, month
                // or preview text slot as the backup.
                int index = ((PreviewTextAndRect)m_BackuppedValue).PreviewTextIndex;
                
                if (ParameterAffected != null)
                {
                    if (ParameterAffected.Parent != null && (ParameterAffected.Parent as TargetDisplayParameter).PropertyName == TargetDisplayParameter.PropertyNames.WeekdaysText)
                        return new PreviewTextAndRect(index, (ParameterAffected.RelatedDisplayRect as DisplayRects.Text.DateMsg).get_WeekdayStrings(index), ParameterAffected.RelatedDisplayRect.DisplayRect);
                    else if (ParameterAffected.Parent != null && (ParameterAffected.Parent as TargetDisplayParameter).PropertyName == TargetDisplayParameter.PropertyNames.MonthsText)
                        return new PreviewTextAndRect(index, (ParameterAffected.RelatedDisplayRect as DisplayRects.Text.DateMsg).get_MonthStrings(index), ParameterAffected.RelatedDisplayRect.DisplayRect);

                    return new PreviewTextAndRect(index, (ParameterAffected.RelatedDisplayRect as DisplayRects.Text.GenericText).get_PreviewText(index), ParameterAffected.RelatedDisplayRect.DisplayRect);
                }
                else if (FloorTableItemAffected != null)
                {
                    // For a floor table item, the bounds come only from the main screen's matching
                    // rect. If none is found, First throws and the bounds become Rectangle.Empty.
                    // The text is FloorText for FloorMessage and FloorDescription otherwise.
                    DisplayRect rect = null;
                    System.Drawing.Rectangle r = System.Drawing.Rectangle.Empty;
                    try
                    {
                        rect = Global.AppMainWindow.groupMainScreen.TargetDisplayParameters.First(p => p.RelatedDisplayRect != null && p.RelatedDisplayRect.ItemName == FloorTableItemProperty).RelatedDisplayRect;
                        if (rect != null)
                            r = rect.DisplayRect;
                    }
                    catch
                    {
                        r = System.Drawing.Rectangle.Empty;
                    }

                    if (FloorTableItemProperty == DisplayItem.FloorMessage)
                        return new PreviewTextAndRect(index, FloorTableItemAffected.FloorText, r);
                    return new PreviewTextAndRect(index, FloorTableItemAffected.FloorDescription, r);
                }
            }

            // Both inner branches above return, so execution reaches this point only for backups
            // that are not PreviewTextAndRect. A Rectangle backup returns the rect's ViewRect, and
            // a list backup returns the group's children rects in child order.
            if (m_BackuppedValue is System.Drawing.Rectangle)
                return ParameterAffected.RelatedDisplayRect.ViewRect;
            else if (m_BackuppedValue is List<System.Drawing.Rectangle>)
                return (ParameterAffected as TargetDisplayFieldsGroup).GetViewRects();
            else if (m_BackuppedValue is string && (m_BackuppedValue as string) == "{ADDED}")
                return "{REMOVED}";
            else if (m_BackuppedValue is string && (m_BackuppedValue as string) == "{REMOVED}")
                return "{ADDED}";
            else if (m_BackuppedValue is TargetDisplayParameter)
                return ParameterAffected.DeepCopy();
            else
            {
                // These are the same property names as the final branch of RestoreLastValue. Font,
                // font color and background color come from the rect, and any other name returns
                // the parameter's string value.
                switch (ParameterAffected.PropertyName)
                {
                    case TargetDisplayParameter.PropertyNames.Font:
                        return (ParameterAffected.RelatedDisplayRect as DisplayRects.Text.GenericText).FontStyle;
                    case TargetDisplayParameter.PropertyNames.FontColor:
                        return (ParameterAffected.RelatedDisplayRect as DisplayRects.Text.GenericText).FontColor;
                    case TargetDisplayParameter.PropertyNames.BackgroundColor:
                        return (ParameterAffected.RelatedDisplayRect as DisplayRects.Image.BackgroundDisplayRect).Color;
                    default:
                        return ParameterAffected.Value;
                }
            }
        }
    }
    #endregion
}

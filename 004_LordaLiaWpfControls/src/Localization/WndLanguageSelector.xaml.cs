/*
 * Shows a modal dialog in which the user picks one language from a list the caller chooses, and
 * converts between the Languages values and two-letter uppercase codes. Init must run before
 * ChooseLanguage: it builds m_LanguageItems, binds it to lbOptions and, when a StringManager is
 * given, reads the button captions from it. ChooseLanguage preselects the caller's code, shows the
 * dialog and returns either the picked code or the incoming one. While the dialog is open, each
 * selection change rewrites the window title using the same StringManager.
 */
namespace LordaLia.Wpf.Controls.Localization
{
  using System;
  using System.Collections.Generic;
  using System.Linq;
  using System.Windows;
  using System.Windows.Controls;
  using System.Windows.Documents;

  /// <summary>
  /// Codes are mapped by the switches in Init, LanguageEnumToString and LanguageStringToEnum, so a
  /// new member needs a case in all three, or Init skips it and the conversions fall back to En and
  /// "EN".
  /// </summary>
  public enum Languages
  {
    En,
    It,
    Fr,
    De,
    Es,
    Ru,
    Pt,
    Cz
  }

  /// <summary>
  /// Interaction logic for WndLanguageSelector.xaml
  /// </summary>
  public partial class WndLanguageSelector : Window
  {
    /// <summary>
    /// Items are kept in the order of Init's arguments; Init only appends, so a repeated language
    /// or a second Init call adds duplicate rows.
    /// </summary>
    private List<LanguageItem> m_LanguageItems = new List<LanguageItem>();
    /// <summary>
    /// When null, the button captions stay as they are and the title uses the fixed English prefix.
    /// </summary>
    private StringManager m_CurrentStrings = null;

    public WndLanguageSelector()
    {
      InitializeComponent();
    }

    /// <summary>
    /// Unknown enum values match no case and add no row.
    /// </summary>
    public void Init(StringManager currentStrings, params Languages[] languages)
    {
      foreach (Languages language in languages)
      {
        switch (language)
        {
          case Languages.En:
            m_LanguageItems.Add(new LanguageItem(Languages.En, "English", "Flags/uk.png"));
            break;
          case Languages.It:
            m_LanguageItems.Add(new LanguageItem(Languages.It, "Italiano", "Flags/it.png"));
            break;
          case Languages.Fr:
            m_LanguageItems.Add(new LanguageItem(Languages.Fr, "Francais", "Flags/fr.png"));
            break;
          case Languages.De:
            m_LanguageItems.Add(new LanguageItem(Languages.De, "Deutsch", "Flags/de.png"));
            break;
          case Languages.Es:
            m_LanguageItems.Add(new LanguageItem(Languages.Es, "Español", "Flags/es.png"));
            break;
          case Languages.Ru:
            m_LanguageItems.Add(new LanguageItem(Languages.Ru, "Русский", "Flags/ru.png"));
            break;
          case Languages.Pt:
            m_LanguageItems.Add(new LanguageItem(Languages.Pt, "Português", "Flags/pt.png"));
            break;
          case Languages.Cz:
            m_LanguageItems.Add(new LanguageItem(Languages.Cz, "Česko", "Flags/cz.png"));
            break;
        }
      }

            this.m_CurrentStrings = currentStrings;
            if (currentStrings != null)
            {
                this.btnOk.Content = currentStrings.Strings["OK"];
                this.btnCancel.Content = currentStrings.Strings["CANCEL"];
            }
      lbOptions.ItemsSource = m_LanguageItems;
    }

    public string ChooseLanguage(string currentLanguage, Window caller)
    {
      // Empty means English; null is not rewritten, but LanguageStringToEnum still maps it to En.
      if (currentLanguage == "")
      {
        currentLanguage = "EN";
      }
      try
      {
        // First throws when the language is not in the list, so the catch leaves nothing selected.
        // Example: after Init(null, En, It), "FR" selects nothing, while an unknown code such as
        // "XX" maps to En and selects English.
        lbOptions.SelectedItem = m_LanguageItems.First(obj => obj.Language == this.LanguageStringToEnum(currentLanguage));
      }
      catch
      {
        lbOptions.SelectedIndex = -1;
      }

      if (caller != null)
      {
        this.Owner = caller;
        this.WindowStartupLocation = WindowStartupLocation.CenterOwner;
      }
      else
      {
        this.WindowStartupLocation = WindowStartupLocation.CenterScreen;
      }
      // The picked code is returned only after OK with a row selected; Cancel, closing the window,
      // or OK with no selection return currentLanguage, already turned from "" into "EN".
      if (ShowDialog() == true && lbOptions.SelectedItem is LanguageItem)
      {
        return LanguageEnumToString((lbOptions.SelectedItem as LanguageItem).Language);
      }
      else
      {
        return currentLanguage;
      }
    }

    /// <summary>
    /// Values outside the switch keep the "EN" default.
    /// </summary>
    private string LanguageEnumToString(Languages language)
    {
      string strLanguage = "EN";

      switch (language)
      {
        case Languages.En:
          strLanguage = "EN";
          break;
        case Languages.It:
          strLanguage = "IT";
          break;
        case Languages.Fr:
          strLanguage = "FR";
          break;
        case Languages.De:
          strLanguage = "DE";
          break;
        case Languages.Es:
          strLanguage = "ES";
          break;
        case Languages.Ru:
          strLanguage = "RU";
          break;
        case Languages.Pt:
          strLanguage = "PT";
          break;
        case Languages.Cz:
          strLanguage = "CZ";
          break;        
      }
      return strLanguage;
    }

    /// <summary>
    /// Matching is case-sensitive, so "it" or any unknown code gives En.
    /// </summary>
    private Languages LanguageStringToEnum(string language)
    {
      Languages nLanguage = Languages.En;

      switch (language)
      {
        case "EN":
          nLanguage = Languages.En;
          break;
        case "IT":
          nLanguage = Languages.It;
          break;
        case "FR":
          nLanguage = Languages.Fr;
          break;
        case "DE":
          nLanguage = Languages.De;
          break;
        case "ES":
          nLanguage = Languages.Es;
          break;
        case "RU":
          nLanguage = Languages.Ru;
          break;
        case "PT":
          nLanguage = Languages.Pt;
          break;
        case "CZ":
          nLanguage = Languages.Cz;
          break;
      }
      return nLanguage;
    }

    private void btnOk_Click(object sender, RoutedEventArgs e)
    {
      // Setting DialogResult closes the dialog and makes ShowDialog in ChooseLanguage return this
      // value.
      DialogResult = true;
    }

    private void btnCancel_Click(object sender, RoutedEventArgs e)
    {
      DialogResult = false;
    }

    private void lbOptions_SelectionChanged(object sender, SelectionChangedEventArgs e)
    {
      // Skips the event raised when the selection is cleared, for example by SelectedIndex = -1.
      if (!(lbOptions.SelectedItem is LanguageItem))
      {
        return;
      }
      if (this.m_CurrentStrings != null)
      {
        this.Title = string.Format("{0}: {1}", this.m_CurrentStrings.Strings["LANGUAGE"], (lbOptions.SelectedItem as LanguageItem).Description);
      }
      else
      {
        this.Title = string.Format("Language: {0}", (lbOptions.SelectedItem as LanguageItem).Description);
      }
    }
  }
}

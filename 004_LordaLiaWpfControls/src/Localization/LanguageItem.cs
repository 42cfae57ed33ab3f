namespace LordaLia.Wpf.Controls.Localization
{
  /// <summary>
  /// An entry of the language list: the language, its name as shown in the list and its flag.
  /// </summary>
  public class LanguageItem
  {
    public LanguageItem(Languages language, string description, string flagImagePath)
    {
      Language = language;
      Description = description;
      FlagImagePath = flagImagePath;
    }

    public Languages Language { get; private set; }

    public string Description { get; private set; }

    public string FlagImagePath { get; private set; }

    public override string ToString()
    {
      return Description;
    }
  }
}

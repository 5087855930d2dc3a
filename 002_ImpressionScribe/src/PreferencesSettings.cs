/*
 * Holds user preferences and stores them in application settings as one comma-separated string
 * through a TypeConverter that reads and writes five fields in a fixed order.
 */
using System;
using System.Configuration;
using System.ComponentModel;
using System.Globalization;

namespace ImpressionScribe
{
  [SettingsSerializeAs(SettingsSerializeAs.String)]
  [TypeConverter(typeof(PreferencesConverter))]
  public class PreferenceSettings : ICloneable
  {
    public string CustomDictionaryPath { get; set; }
    public bool PromptWhenDelete { get; set; }
    public bool WarnUnusedStoryboards { get; set; }
    public bool EncodeInLessonDumps { get; set; }
    public AutoSaveOptions AutosaveFrequency { get; set; }

    /// <summary>
    /// A shallow copy is enough because every property is a string, bool or enum.
    /// </summary>
    public virtual object Clone()
    {
      return this.MemberwiseClone();
    }
  }

  public class PreferencesConverter : TypeConverter
  {
    public override bool CanConvertFrom(ITypeDescriptorContext context, Type sourceType)
    {
      return sourceType == typeof(string);
    }

    /// <summary>
    /// Fields are read by position, and missing or unparsable fields default to false or 0. For
    /// example, "C:\dict.dic,True" gives PromptWhenDelete true and every later field false. A path
    /// that contains a comma is kept whole when all five fields are present.
    /// </summary>
    public override object ConvertFrom(ITypeDescriptorContext context, CultureInfo culture, object value)
    {
      if (value is string)
      {
        // An empty string yields one empty field, giving an empty path and every other setting
        // false or 0.
        string[] values = ((string)value).Split(new char[] { ',' });
        // Surplus commas are credited to the path: "C:\a,b\x.dic,True,False,True,2" splits into
        // six parts, and the first two are joined back into "C:\a,b\x.dic".
        if (values.Length > 5)
          values = new string[] { string.Join(",", values, 0, values.Length - 4), values[values.Length - 4], values[values.Length - 3], values[values.Length - 2], values[values.Length - 1] };
        return new PreferenceSettings()
        {
          CustomDictionaryPath = values[0],
          PromptWhenDelete = (values.Length > 1 && bool.TryParse(values[1], out var pwd) ? pwd : false),
          WarnUnusedStoryboards = (values.Length > 2 && bool.TryParse(values[2], out var wus) ? wus : false),
          EncodeInLessonDumps = (values.Length > 3 && bool.TryParse(values[3], out var eld) ? eld : false),
          AutosaveFrequency = (AutoSaveOptions)(values.Length > 4 && int.TryParse(values[4], out var af) ? af : 0),
        };
      }
      return base.ConvertFrom(context, culture, value);
    }

    public override object ConvertTo(ITypeDescriptorContext context, CultureInfo culture, object value, Type destinationType)
    {
      if (destinationType == typeof(string)) {
        PreferenceSettings pref = value as PreferenceSettings;
        // Booleans are written as "True" or "False", which bool.TryParse reads back, and the
        // autosave option as its integer value, so ConvertFrom restores the same settings.
        return string.Format("{0},{1},{2},{3},{4}", pref.CustomDictionaryPath, pref.PromptWhenDelete, pref.WarnUnusedStoryboards, pref.EncodeInLessonDumps, (int)pref.AutosaveFrequency);
      }
      return base.ConvertTo(context, culture, value, destinationType);
    }
  }
}

/*
 * Maps a storyboard category name to a relative icon image path for the lesson map, with the
 * "other" icon as the fallback.
 */
using System;
using System.Globalization;
using System.Windows;
using System.Windows.Data;
using Impression.Persistence;

namespace ImpressionScribe.Converters
{
    public class StoryboardIconFromName : System.Windows.Data.IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            // A null value, an unknown name or any parse failure throws inside the try. The catch
            // then returns the "other" icon, so Convert itself never throws.
            try
            {
                // The text is lowercased before parsing, so "Menu" and "MENU" both match the
                // member menu. Enum.Parse also accepts numeric text such as "2".
                switch ((StoryboardCategories)Enum.Parse(typeof(StoryboardCategories), value.ToString().ToLower()))
                {
                    case StoryboardCategories.container:
                        return "../Images/LessonMap/icon-container32.png";
                    case StoryboardCategories.layout:
                        return "../Images/LessonMap/icon-layout32.png";
                    case StoryboardCategories.menu:
                        return "../Images/LessonMap/icon-menu32.png";
                    case StoryboardCategories.other:
                        return "../Images/LessonMap/icon-other32.png";
                    case StoryboardCategories.question:
                        return "../Images/LessonMap/icon-question32.png";
                    case StoryboardCategories.presentation:
                        return "../Images/LessonMap/icon-presentation32.png";
                    case StoryboardCategories.interaction:
                        return "../Images/LessonMap/icon-interaction32.png";
                    case StoryboardCategories.simulation:
                        return "../Images/LessonMap/icon-simulation32.png";
                    // Reached when parsing succeeds with a value that has no case above, such as a
                    // numeric string outside the named members.
                    default:
                        return "../Images/LessonMap/icon-other32.png";
                }
            }
            catch
            {
                return "../Images/LessonMap/icon-other32.png";
            }
        }

        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            // This converter supports only one-way bindings; writing back throws.
            throw new NotSupportedException();
        }
    }
}

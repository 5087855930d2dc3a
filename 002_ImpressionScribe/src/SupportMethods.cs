/*
 * Builds display text for lesson-map tree nodes and converts lesson types to and from image-key
 * strings. It also composes the undo descriptions for add, paste, move and delete on lessons,
 * groups and storyboards. Each method is a pure switch or string join over its arguments and keeps
 * no state, so calls need no particular order.
 */
using Impression.Editors.MapEditors;
using Impression.Persistence;
using System.Windows;

namespace ImpressionScribe {
    static class SupportMethods {
        #region Node Text and Image Keys

        /// <summary>
        /// Lessons and storyboards both go through the four-string overload. Each passes its ID as
        /// the key that the fallback style shows.
        /// </summary>
        internal static string GetNodeText(LessonDescription description, LabelStyles labelStyle) {
            return GetNodeText(description.LessonID, description.Title, description.Identifier, labelStyle);
        }

        internal static string GetNodeText(Storyboard sb, LabelStyles labelStyle) {
            return GetNodeText(sb.SBID, sb.Title, sb.Identifier, labelStyle);
        }

        /// <summary>
        /// Null or empty parts become bracketed placeholders, and the combined styles reuse the
        /// single ones. For example, TitleIdentifier with title "Intro" and no identifier gives
        /// "Intro ([no identifier])". Any style not listed returns the raw key unchanged.
        /// </summary>
        internal static string GetNodeText(string key, string title, string identifier, LabelStyles labelStyle) {
            switch (labelStyle) {
                case LabelStyles.Title:
                    return string.IsNullOrEmpty(title) ? "[untitled]" : title;
                case LabelStyles.Identifier:
                    return string.IsNullOrEmpty(identifier) ? "[no identifier]" : identifier;
                case LabelStyles.TitleIdentifier:
                    return SupportMethods.GetNodeText(key, title, identifier, LabelStyles.Title) + " (" + SupportMethods.GetNodeText(key, title, identifier, LabelStyles.Identifier) + ")";
                case LabelStyles.IdentifierTitle:
                    return SupportMethods.GetNodeText(key, title, identifier, LabelStyles.Identifier) + " (" + SupportMethods.GetNodeText(key, title, identifier, LabelStyles.Title) + ")";
                default:
                    return key;
            }
        }

        /// <summary>
        /// Standalone, Group and Root have their own keys. Every other type, including Lesson,
        /// shares "_unknown".
        /// </summary>
        public static string GetLessonTypeImageKey(LessonTypes lessonType) {
            switch (lessonType) {
                case LessonTypes.Standalone:
                    return "lesson";
                case LessonTypes.Group:
                    return "group";
                case LessonTypes.Root:
                    return "_root";
                default:
                    return "_unknown";
            }
        }

        /// <summary>
        /// This reverses GetLessonTypeImageKey. "_unknown" and any unrecognised key give Lesson, so
        /// keys from that method map back to Standalone, Group or Root, and every other type comes
        /// back as Lesson.
        /// </summary>
        public static LessonTypes GetLessonTypeFromImageKey(string imageKey) {
            switch (imageKey) {
                case "_root":
                    return LessonTypes.Root;
                case "_unknown":
                    return LessonTypes.Lesson;
                case "group":
                    return LessonTypes.Group;
                case "lesson":
                    return LessonTypes.Standalone;
                default:
                    return LessonTypes.Lesson;
            }
        }

        /// <summary>
        /// The text is the enum member name unchanged, so renaming a member changes every undo text
        /// built from it.
        /// </summary>
        public static string GetLessonTypeDescription(LessonTypes lessonType) {
            return lessonType.ToString();
        }

        #endregion

        #region Undo Descriptions

        /// <summary>
        /// This overload is for lessons and groups. The parameterless overload below is for
        /// storyboards.
        /// </summary>
        public static string GetAddDescription(LessonTypes lessonType) {
            return "Add " + SupportMethods.GetLessonTypeDescription(lessonType);
        }

        public static string GetAddDescription() {
            return "Add storyboard";
        }

        public static string GetPasteDescription() {
            return "Storyboard(s) pasted";
        }

        /// <summary>
        /// For example, Group with Indent gives "Indent Group". Move types without a case here,
        /// such as DragDrop, fall to "Move Group".
        /// </summary>
        public static string GetMoveDescription(LessonTypes lessonType, MoveTypes moveType) {
            var description = SupportMethods.GetLessonTypeDescription(lessonType);
            switch (moveType) {
                case MoveTypes.Up:
                    return "Move " + description + " up";
                case MoveTypes.Down:
                    return "Move " + description + " down";
                case MoveTypes.Indent:
                    return "Indent " + description;
                case MoveTypes.Outdent:
                    return "Outdent " + description;
                case MoveTypes.NextRoot:
                    return "Move " + description + " to next map";
                case MoveTypes.PreviousRoot:
                    return "Move " + description + " to previous map";
                default:
                    return "Move " + description;
            }
        }

        /// <summary>
        /// This is the storyboard variant, with fixed wording. DragDrop and any unlisted move type
        /// share the drag text.
        /// </summary>
        public static string GetMoveDescription(MoveTypes moveType) {
            switch (moveType) {
                case MoveTypes.Up:
                    return "Move storyboard up";
                case MoveTypes.Down:
                    return "Move storyboard down";
                case MoveTypes.Indent:
                    return "Indent storyboard";
                case MoveTypes.Outdent:
                    return "Outdent storyboard";
                case MoveTypes.NextRoot:
                    return "Move storyboard to next map";
                case MoveTypes.PreviousRoot:
                    return "Move storyboard to previous map";
                case MoveTypes.DragDrop:
                default:
                    return "Drag storyboard";
            }
        }

        /// <summary>
        /// Counts are left out only when a single item of one kind is deleted alone. Traced
        /// examples: (1, 0) gives "Delete lesson", (0, 1) gives "Delete group", (1, 1) gives
        /// "Delete 1 lesson, 1 group", and (2, 3) gives "Delete 2 lessons, 3 groups". Any lesson
        /// count other than 0 or 1, negatives included, takes the plural branch.
        /// </summary>
        public static string GetDeleteDescription(int lessonCount, int groupCount) {
            var message = "Delete ";
            switch (lessonCount) {
                case 0:
                    if (groupCount == 1)
                        message += "group";
                    else
                        message += groupCount.ToString() + " groups";
                    break;
                case 1:
                    switch (groupCount) {
                        case 0:
                            message += "lesson";
                            break;
                        case 1:
                            message += "1 lesson, 1 group";
                            break;
                        default:
                            message += "1 lesson, " + groupCount.ToString() + " groups";
                            break;
                    }
                    break;
                default:
                    switch (groupCount) {
                        case 0:
                            message += lessonCount.ToString() + " lessons";
                            break;
                        case 1:
                            message += lessonCount.ToString() + " lessons, 1 group";
                            break;
                        default:
                            message += lessonCount.ToString() + " lessons, " + groupCount.ToString() + " groups";
                            break;
                    }
                    break;
            }
            return message;
        }

        /// <summary>
        /// A count of 0 gives the singular text. Any other count is written into the message, so 3
        /// gives "Delete 3 storyboards".
        /// </summary>
        public static string GetDeleteDescription(int childCount) {
            if (childCount == 0)
                return "Delete storyboard";
            else
                return string.Format("Delete {0} storyboards", childCount);
        }

        #endregion
    }
}

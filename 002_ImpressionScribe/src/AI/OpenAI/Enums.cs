/*
 * Holds small data types: EnumOption and VoiceOption pair a display text with a typed value,
 * ChatEntry holds a role and its content, and ValidationException carries only a message.
 */
using OpenAI.Audio;
using System;

namespace ImpressionScribe.AI.OpenAI
{
    public class EnumOption<T>
    {
        public string Label { get; set; }          // text shown in dropdown
        public T Value { get; set; }               // actual value sent to API

        /// <summary>
        /// Returning Label lets a list control that draws items with ToString show the label, while
        /// Value stays attached to the item.
        /// </summary>
        public override string ToString()
        {
            return Label;
        }
    }
    public class VoiceOption
    {
        public string DisplayName { get; set; }       // “Alloy (balanced)”
        public GeneratedSpeechVoice Voice { get; set; } // final enum value
    }
    public class ChatEntry
    {
        public string Role { get; set; }
        public string Content { get; set; }

        public ChatEntry(string role, string content)
        {
            Role = role;
            Content = content;
        }

        // Custom ToString()
        public override string ToString()
        {
            // Formats the entry as role, colon, space, content; for example, "user: hi".
            return $"{Role}: {Content}";
        }
    }
    public class ValidationException : Exception
    {
        public ValidationException(string message) : base(message) { }
    }
}

/*
 * Validates an XML string against one XSD file and reports every schema error and warning as text;
 * the two public methods have identical bodies. Validation happens as the reader is driven to the
 * end of the document, with a handler collecting messages. An exception from loading the schema or
 * reading the XML is added as one more message.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Xml;
using System.Xml.Schema;

namespace ImpressionScribe.AI
{
    /// <summary>
    /// Provides validation for AI-generated storyboard and lesson XML
    /// using XSD schemas.
    /// </summary>
    public static class XMLValidators
    {
        /// <summary>
        /// Returns true with an empty string only if no validation event and no exception occurred;
        /// otherwise the messages are joined with newlines and false is returned.
        /// </summary>
        public static bool ValidateStoryboardXml(string xml, string schemaPath, out string validationErrors)
        {
            validationErrors = "";
            List<string> errors = new List<string>();

            try
            {
                XmlReaderSettings settings = new XmlReaderSettings();
                // A null namespace means the schema's own target namespace is used.
                settings.Schemas.Add(null, schemaPath);
                settings.ValidationType = ValidationType.Schema;
                // Warnings go into the same list as errors, so a warning alone makes validation
                // fail.
                settings.ValidationFlags |= XmlSchemaValidationFlags.ReportValidationWarnings;
                settings.ValidationEventHandler += (sender, e) =>
                {
                    errors.Add($"{e.Severity}: {e.Message}");
                };

                using (var stringReader = new StringReader(xml))
                using (XmlReader reader = XmlReader.Create(stringReader, settings))
                {
                    // Force read through the entire XML feed to run validation
                    while (reader.Read()) { }
                }
            }
            catch (Exception ex)
            {

                // Malformed XML or an unreadable schema ends reading here; messages gathered
                // before the exception stay ahead of it.
                errors.Add($"Exception: {ex.Message}");
            }

            if (errors.Count > 0)
            {
                validationErrors = string.Join("\n", errors);
                return false;
            }

            return true;
        }

        /// <summary>
        /// Validates an AI-generated lesson XML block against the given XSD schema.
        /// </summary>
        public static bool ValidateLessonXml(string xml, string schemaPath, out string validationErrors)
        {
            
            // Each call builds its own settings and error list, so calls share no state.
            validationErrors = "";
            List<string> errors = new List<string>();

            try
            {
                XmlReaderSettings settings = new XmlReaderSettings();
                settings.Schemas.Add(null, schemaPath);
                settings.ValidationType = ValidationType.Schema;
                settings.ValidationFlags |= XmlSchemaValidationFlags.ReportValidationWarnings;
                settings.ValidationEventHandler += (sender, e) =>
                {
                    errors.Add($"{e.Severity}: {e.Message}");
                };

                using (var stringReader = new StringReader(xml))
                using (XmlReader reader = XmlReader.Create(stringReader, settings))
                {
                    // Force read through the entire XML feed to run validation
                    while (reader.Read()) { }
                }
            }
            catch (Exception ex)
            {
                errors.Add($"Exception: {ex.Message}");
            }

            // As with storyboards, any warning also produces a false result.
            if (errors.Count > 0)
            {
                validationErrors = string.Join("\n", errors);
                return false;
            }

            return true;
        }
    }
}

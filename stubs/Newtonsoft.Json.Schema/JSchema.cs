// Stand-in for Newtonsoft.Json.Schema (JSchema, JSchemaException, ValidationError, SchemaExtensions.IsValid,
// JSchemaValidatingReader): the schema is read and checked by NJsonSchema.
using System;
using System.Collections.Generic;
using System.Linq;
using Newtonsoft.Json.Linq;

namespace Newtonsoft.Json.Schema
{
    public class JSchemaException : JsonException
    {
        public JSchemaException(string message, Exception innerException) : base(message, innerException) { }
    }

    /// <summary>A parsed JSON schema.</summary>
    public class JSchema
    {
        internal NJsonSchema.JsonSchema Inner { get; }

        private JSchema(NJsonSchema.JsonSchema inner)
        {
            Inner = inner;
        }

        /// <summary>
        /// Any failure while reading, malformed JSON included, comes out as a JSchemaException,
        /// whereas Newtonsoft.Json.Schema reports malformed text with reader exceptions such as
        /// JsonReaderException.
        /// </summary>
        public static JSchema Parse(string json)
        {
            try
            {
                JToken.Parse(json);
                return new JSchema(NJsonSchema.JsonSchema.FromJsonAsync(json).GetAwaiter().GetResult());
            }
            catch (Exception ex) when (!(ex is JSchemaException))
            {
                throw new JSchemaException("Could not read the JSON schema: " + ex.Message, ex);
            }
        }
    }

    public class ValidationError
    {
        public string Message { get; internal set; }
        public string Path { get; internal set; }
        public object Value { get; internal set; }
        public IList<ValidationError> ChildErrors { get; } = new List<ValidationError>();

        /// <summary>
        /// Message holds only the NJsonSchema error kind and any property name, not
        /// Newtonsoft.Json.Schema's sentence, and "#/a/0" becomes "a.0" where the library writes
        /// "a[0]"; there is no line, position or error type.
        /// </summary>
        internal static ValidationError From(NJsonSchema.Validation.ValidationError error, JToken root)
        {
            string path = (error.Path ?? string.Empty).TrimStart('#', '/').Replace('/', '.');
            var result = new ValidationError
            {
                Message = error.Kind + (string.IsNullOrEmpty(error.Property) ? string.Empty : " (" + error.Property + ")"),
                Path = path,
                Value = Find(root, path)
            };
            if (error is NJsonSchema.Validation.ChildSchemaValidationError child)
                foreach (var inner in child.Errors.SelectMany(e => e.Value))
                    result.ChildErrors.Add(From(inner, root));
            return result;
        }

        private static object Find(JToken root, string path)
        {
            try
            {
                JToken token = string.IsNullOrEmpty(path) ? root : root.SelectToken(path);
                return token is JValue value ? value.Value : token?.ToString(Formatting.None);
            }
            catch (JsonException)
            {
                return null;
            }
        }

        public override string ToString() => (string.IsNullOrEmpty(Path) ? "$" : Path) + ": " + Message;
    }

    public static class SchemaExtensions
    {
        public static bool IsValid(this JToken source, JSchema schema, out IList<ValidationError> errors)
        {
            errors = Validate(source, schema);
            return errors.Count == 0;
        }

        /// <summary>
        /// Messages read "path: message", without the line and position Newtonsoft.Json.Schema
        /// appends.
        /// </summary>
        public static bool IsValid(this JToken source, JSchema schema, out IList<string> errorMessages)
        {
            errorMessages = Validate(source, schema).Select(e => e.ToString()).ToList();
            return errorMessages.Count == 0;
        }

        internal static IList<ValidationError> Validate(JToken source, JSchema schema)
        {
            if (schema == null) throw new ArgumentNullException(nameof(schema));
            return schema.Inner.Validate(source).Select(e => ValidationError.From(e, source)).ToList();
        }
    }

    public class SchemaValidationEventArgs : EventArgs
    {
        public SchemaValidationEventArgs(ValidationError error)
        {
            ValidationError = error;
        }

        public ValidationError ValidationError { get; }
    }

    public delegate void SchemaValidationEventHandler(object sender, SchemaValidationEventArgs e);

    /// <summary>
    /// Reads through another reader and checks what was read against Schema once the last token is
    /// read, raising ValidationEventHandler for each error.
    /// </summary>
    public class JSchemaValidatingReader : JsonReader
    {
        private readonly JsonReader _reader;
        private readonly JTokenWriter _copy = new JTokenWriter();
        private bool _validated;

        public JSchemaValidatingReader(JsonReader reader)
        {
            _reader = reader ?? throw new ArgumentNullException(nameof(reader));
        }

        public JSchema Schema { get; set; }

        public event SchemaValidationEventHandler ValidationEventHandler;

        public override object Value => _reader.Value;
        public override JsonToken TokenType => _reader.TokenType;
        public override Type ValueType => _reader.ValueType;
        public override int Depth => _reader.Depth;
        public override string Path => _reader.Path;

        public override bool Read()
        {
            bool read = _reader.Read();
            if (read)
            {
                if (_reader.TokenType != JsonToken.Comment) _copy.WriteToken(_reader.TokenType, _reader.Value);
                return true;
            }
            if (!_validated && Schema != null && _copy.Token != null)
            {
                _validated = true;
                // With no ValidationEventHandler attached the errors are dropped, where
                // Newtonsoft.Json.Schema throws a JSchemaValidationException.
                foreach (ValidationError error in SchemaExtensions.Validate(_copy.Token, Schema))
                    ValidationEventHandler?.Invoke(this, new SchemaValidationEventArgs(error));
            }
            return false;
        }

        public override void Close()
        {
            base.Close();
            _reader.Close();
        }
    }
}

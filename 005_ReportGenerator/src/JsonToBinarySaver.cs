using System;
using System.Linq;
using System.Text;
using System.IO;

namespace ReportGenerator
{
    /// <summary>
    /// Despite the .irpt name, the file holds the JSON as plain UTF-8 bytes with no further
    /// encoding.
    /// </summary>
    public class JsonToBinarySaver
    {
        /// <summary>
        /// Saves JSON string as binary in a .irpt file.
        /// </summary>
        /// <param name="jsonString">The JSON content to save.</param>
        /// <param name="filePath">The path to save the binary .irpt file.</param>
        public void SaveAsIrpt(string jsonString, string filePath)
        {
            // WriteAllBytes overwrites an existing file. Errors are written to the console and
            // rethrown, so callers must handle a failed save.
            try
            {
                // Convert JSON string to a byte array
                byte[] fileContent = Encoding.UTF8.GetBytes(jsonString);

                // Save the byte array to the file
                File.WriteAllBytes(filePath, fileContent);

                Console.WriteLine($"File saved successfully at: {filePath}");
            }
            catch (Exception ex)
            {
                Console.WriteLine($"An error occurred while saving the file: {ex.Message}");
                throw;
            }
        }

        /// <summary>
        /// Reads binary from a .irpt file and converts it back to a JSON string.
        /// </summary>
        /// <param name="filePath">The path to the .irpt file.</param>
        /// <returns>The JSON string contained in the file.</returns>
        public string LoadFromIrpt(string filePath)
        {
            try
            {
                // Read the binary content from the file
                byte[] fileContent = File.ReadAllBytes(filePath);

                // Convert the byte array back to a JSON string
                string jsonString = Encoding.UTF8.GetString(fileContent);

                return jsonString;
            }
            catch (Exception ex)
            {
                Console.WriteLine($"An error occurred while loading the file: {ex.Message}");
                // As with saving, load errors are rethrown after logging, so callers must handle
                // missing or unreadable files.
                throw;
            }
        }
    }
}

/*
 * Holds an OpenAI client together with a caller-supplied getter and setter for uploaded assistant
 * files. At construction it also loads storyboard generation guidelines from a Markdown file under
 * the application base directory.
 */
using ICSharpCode.AvalonEdit.Utils;
using Impression.Persistence;
using Microsoft.CSharp;
using OpenAI;
using OpenAI.Images;
using OpenAI.Responses;
using System;
using System.Collections.Generic;
using System.IO;
using System.Text.Json;

namespace ImpressionScribe.AI.OpenAI
{
    public class TextAssistant
    {
        private OpenAIClient _client;
        private readonly Func<List<UploadedAssistantFile>> _getFiles;
        private readonly Action<List<UploadedAssistantFile>> _setFiles;
        public bool IsInititialized { get; private set; }
        string _sampleLesson = string.Empty;
        string _layout = string.Empty;
        readonly List<UploadedAssistantFile> _guidanceFiles = new List<UploadedAssistantFile>();
        string _storyboardGuidelinesMarkdown = string.Empty;
        public TextAssistant(OpenAIClient client, Func<List<UploadedAssistantFile>> getFiles, Action<List<UploadedAssistantFile>> setFiles)
        {
            try
            {
                _client = client;
            }
            catch (ArgumentException argEx)
            {
                // An ArgumentException is rethrown with a message pointing at the API key and
                // settings, keeping the original as the inner exception.
                throw new ArgumentException("Invalid OpenAI client configuration. Please check your API key and settings.", argEx);
            }
            catch (Exception ex)
            {
                // Any other exception is wrapped as InvalidOperationException, again keeping the
                // original as the inner exception.
                throw new InvalidOperationException("Failed to initialize StoryboardAssistantService. See inner exception for details.", ex);
            }
            _getFiles = getFiles;
            _setFiles = setFiles;

            // The path is resolved against the application base directory rather than the working
            // directory, so it does not depend on how the process was started.
            string path = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "AI\\Resources\\StoryboardGenerationGuidelines.md");
            // A missing file leaves the guidelines empty instead of throwing.
            _storyboardGuidelinesMarkdown = File.Exists(path) ? File.ReadAllText(path) : "";
        }
    }
}

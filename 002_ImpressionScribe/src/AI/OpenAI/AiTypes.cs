using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using OpenAI.Images;

namespace ImpressionScribe.AI.OpenAI
{
    public delegate void StoryboardUpdatedEventHandler(object sender, StoryboardUpdatedEventArgs e);

    /// <summary>How much the AI trace log writes (None is the older name of Off).</summary>
    public enum AiTraceMode { Off, Verbose, None = Off }

    /// <summary>How a generated image is fitted to its target's dimensions.</summary>
    public enum GeneratedImageFitMode { None, Contain, Cover }

    /// <summary>Whether the lesson assistants generate graphics, in the order of LessonMediaSettings.GraphicsModes.</summary>
    public enum LessonGraphicsMode { None, Scratch, Production }

    /// <summary>Whether a storyboard type takes child storyboards (Forbidden is the older name of None).</summary>
    public enum ChildRequirement { None, Optional, Required, Forbidden = None }

    public enum AddToLessonNoSelectionChoice { SelectStoryboard, PrependToLesson, AppendToLesson }

    /// <summary>Whether the lesson tools edit the open lesson itself or a clone that replaces it once they succeed.</summary>
    public enum LessonUpdateApplicationMode { InPlace, CloneOnly }

    public enum LessonGenerationResponseTypes { Message, Lesson, ValidationFailed }

    public enum StoryboardGenerationResponseTypes { Message, Storyboard, ValidationFailed }

    public sealed class LessonGenerationResponse
    {
        public LessonGenerationResponseTypes ResponseType { get; set; }
        public string LessonJson { get; set; }
        public string Message { get; set; }
        public LessonResponsesService.LessonServiceResult ServiceResult { get; set; }
    }

    public sealed class StoryboardGenerationResponse
    {
        public StoryboardGenerationResponseTypes ResponseType { get; set; }
        public string StoryboardJson { get; set; }
        public string Message { get; set; }
    }

    public sealed class StoryboardGraphicBatchOptions
    {
        public EnumOption<GeneratedImageSize> Size { get; set; }
        public EnumOption<GeneratedImageQuality> Quality { get; set; }
        public bool ReplaceExisting { get; set; }
        public bool FitToGraphicDimensions { get; set; }
        public string PromptGuidance { get; set; }
    }

    /// <summary>One graphic slot of a storyboard: the property collection that holds the asset and the property's name.</summary>
    public sealed class StoryboardGraphicBatchTarget
    {
        public Impression.Persistence.PersistedPropertiesCollection Owner { get; set; }
        public string PropertyName { get; set; }
        public string DisplayName { get; set; }
    }

    public sealed class StoryboardGraphicBatchResult
    {
        private readonly List<string> _usedModels = new List<string>();
        public int TotalTargets { get; set; }
        public int Generated { get; set; }
        public int Overwritten { get; set; }
        public int SkippedExisting { get; set; }
        public int SkippedMissingDescription { get; set; }
        public int SkippedMissingFilename { get; set; }
        public int Failed { get; set; }
        public bool WasCanceled { get; set; }
        public List<string> FailureMessages { get; } = new List<string>();
        public List<string> ReferenceNotes { get; } = new List<string>();

        public void RegisterUsedModel(string model)
        {
            if (!string.IsNullOrWhiteSpace(model) && !_usedModels.Contains(model, StringComparer.OrdinalIgnoreCase)) _usedModels.Add(model);
        }

        public string BuildSummary()
        {
            var summary = new StringBuilder();
            summary.AppendLine(WasCanceled ? "Storyboard graphics generation was canceled." : "Storyboard graphics generation finished.");
            summary.AppendLine($"Graphics: {TotalTargets}. Generated: {Generated}. Replaced: {Overwritten}. Failed: {Failed}.");
            if (SkippedExisting > 0) summary.AppendLine($"Skipped (already exists): {SkippedExisting}.");
            if (SkippedMissingDescription > 0) summary.AppendLine($"Skipped (no description): {SkippedMissingDescription}.");
            if (SkippedMissingFilename > 0) summary.AppendLine($"Skipped (no filename): {SkippedMissingFilename}.");
            if (_usedModels.Count > 0) summary.AppendLine("Model: " + string.Join(", ", _usedModels) + ".");
            foreach (var note in ReferenceNotes) summary.AppendLine(note);
            foreach (var failure in FailureMessages) summary.AppendLine(failure);
            return summary.ToString().TrimEnd();
        }
    }
}

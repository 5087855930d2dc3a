/*
 * Supplies the simulation-authoring function tool that TextAssistantService offers for simulation
 * storyboards. It provides three pieces: the instruction text appended to the system prompt, the
 * tool definition, and the guide text returned when the model calls the tool. The tool takes no
 * arguments, so every call returns the same guide.
 */
using OpenAI.Responses;

namespace ImpressionScribe.AI.OpenAI
{
    /// <summary>
    /// Teaches simulation generation the standard language and the task-specific
    /// model contract without copying the runtime's type system or inferring model data
    /// from editor presentation metadata.
    /// </summary>
    internal static class SimulationAuthoringReference
    {
        /// <summary>
        /// Must match the case label that ExecuteFunction switches on and the name quoted in
        /// Instructions; otherwise a call falls to "Unsupported function.".
        /// </summary>
        internal const string ToolName = "get_simulation_authoring_guidelines";

        internal const string Instructions =
            "When a storyboard type equals simulation or contains simulation " +
            "(case-insensitive), you MUST call " +
            "get_simulation_authoring_guidelines before creating or changing its content. " +
            "Also call it before authoring simulation Rules or InitialSequence. This " +
            "tool teaches the language and architecture, not a particular model. Retrieve " +
            "the user's selected simulation model resource using the available " +
            "reference/keyword/file-search tools. Use its simulationId, systems, exact " +
            "property labels, types, access roles, behavior, constraints, and assets. Do " +
            "not infer a model contract from layout metadata or invent missing " +
            "properties. Ask for missing model context before writing executable " +
            "simulation code. For a system-specific task retrieve the relevant system plus " +
            "dependencies and shared constraints.";

        /// <summary>
        /// The schema is an empty object with additionalProperties false, and strict mode is on, so
        /// the only valid call carries no arguments.
        /// </summary>
        internal static ResponseTool CreateTool() => ResponseTool.CreateFunctionTool(
            ToolName,
            "Returns the standard Impression simulation programming language, runtime " +
            "semantics, architecture, and simulation model resource contract. Required " +
            "for storyboard types containing simulation and simulation script fields. " +
            "Does not supply a simulation's data model.",
            System.BinaryData.FromString(
                "{\"type\":\"object\",\"properties\":{},\"additionalProperties\":false}"),
            strictModeEnabled: true);

        internal static string Read()
        {
            var language = SmartContentAssistant.ReadGuide(
                "SimulationAuthoringGuidelines.md");
            // Blank or whitespace guide text is replaced by a message telling the model not to
            // invent syntax, so the tool never returns empty output.
            return string.IsNullOrWhiteSpace(language)
                ? "Simulation authoring guidelines are unavailable. Do not invent " +
                  "simulation syntax; report the missing reference."
                : language;
        }
    }
}

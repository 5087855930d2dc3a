/*
 * Runs Scribe's AI services end to end against servers started in the same process. It covers
 * lesson generation through LessonResponsesService, the key check in AiAuth, help answers through
 * ScribeHelpService over an Ollama connection, and reference tools through ReferenceToolSession
 * against a running Engine. SessionOn points an OpenAiSession at OpenAIStandIn's endpoint, and
 * Resource finds files copied beside the test assembly under AI/Resources.
 */
using System;
using System.ClientModel;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Threading.Tasks;
using AiStandIns;
using Impression.Persistence;
using Impression.References.Pipe;
using Impression.References.Tests;
using ImpressionScribe.AI.Help;
using ImpressionScribe.AI.OpenAI;
using NJsonSchema;
using Newtonsoft.Json.Linq;
using OpenAI;
using Xunit;

namespace ImpressionScribe.Tests
{
    /// <summary>The AI services through Scribe's own assembly, against the OpenAI, Ollama and reference-library stand-ins.</summary>
    public class AIServiceTests
    {
        private static OpenAiSession SessionOn(OpenAIStandIn server)
            => new OpenAiSession(new OpenAIClient(new ApiKeyCredential("test-key"), new OpenAIClientOptions { Endpoint = server.Endpoint }), "gpt-5", "test-key");

        private static string Resource(string name) => Path.Combine(AppContext.BaseDirectory, "AI", "Resources", name);

        [Fact]
        public async Task LessonResponsesServiceBuildsABaseLessonThatTheSchemaAndTheDataLayerAccept()
        {
            using var server = new OpenAIStandIn();
            var open = new Lesson("Fire safety", true);
            // StateData.Lesson's setter hands over to the WPF dispatcher; the open lesson is what the service reads.
            typeof(StateData).GetField("_lesson", BindingFlags.NonPublic | BindingFlags.Static).SetValue(null, open);
            string schema = File.ReadAllText(Resource("Lesson.schema.json"));
            var service = new LessonResponsesService(SessionOn(server));
            // The same schema text is handed to the service and used for the NJsonSchema check
            // below, so both validations agree on one schema.
            service.SetLessonJsonSchema(schema);
            // The one layout has type content, category presentation and no properties. Every
            // generated storyboard is expected to take this type.
            var layouts = new List<LayoutSummary> { new LayoutSummary { sbType = "content", category = "presentation", properties = new Dictionary<string, LayoutPropertySummary>() } };
            // InitializeLessonsAssistantAsync adds the house style, which Scribe reads through a WPF panel that Linux can't
            // load: the layouts it keeps for the tools are handed over as it does.
            foreach (var (field, value) in new (string, object)[] { ("_layoutSummaries", layouts), ("_commonLayoutSummary", new CommonLayoutSummary()) })
                typeof(LessonResponsesService).GetField(field, BindingFlags.NonPublic | BindingFlags.Instance).SetValue(service, value);

            // Each of the two outline lines must become a storyboard title, in order. The
            // remaining arguments are left null, empty or zero.
            var result = await service.GenerateBaseLessonWithValidationAsync("Checking the extinguisher\nRaising the alarm", null, "gpt-5", null, "", 0, null, CancellationToken.None);

            Assert.True(result.IsValid, result.ValidationErrors);
            Assert.Empty((await JsonSchema.FromJsonAsync(schema)).Validate(result.LessonJson));
            // TryFromJson is the data layer's reader, and its issues are joined into the failure
            // message. The lesson id it reads must be the open lesson's.
            Assert.True(Lesson.TryFromJson(result.LessonJson, out var lesson, out var issues), string.Join("; ", issues));
            Assert.Equal(open.LessonID, lesson.LessonID);
            Assert.Equal(new[] { "Checking the extinguisher", "Raising the alarm" }, lesson.Storyboards.Select(s => s.Title).ToArray());
            Assert.All(lesson.Storyboards, s => Assert.Equal("content", s.SBType));
        }

        [Fact]
        public async Task KeyCheckReachesTheServiceNamedByTheOpenAIEndpointSetting()
        {
            using var server = new OpenAIStandIn();
            // Settings.Default is shared, so this endpoint stays set for later tests.
            // CheckKeyAsync takes no endpoint and reads it from here.
            Properties.Settings.Default.OpenAIEndpoint = server.Endpoint.ToString();

            var result = await AiAuth.CheckKeyAsync("test-key", CancellationToken.None);

            Assert.True(result.Succeeded, result.Message);
            // The message, model count included, is compared exactly.
            Assert.Equal("Connected. This key can use 8 models.", result.Message);
        }

        [Fact]
        public async Task ScribeHelpServiceAnswersFromTheHelpIndexThroughOllama()
        {
            string help = Path.Combine(Path.GetTempPath(), "scribe-help-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(Path.Combine(help, "topics"));
            // topics.json gives an id, title and file for each topic. Only lesson-new.html is
            // about adding a lesson, so it must be the first source.
            File.WriteAllText(Path.Combine(help, "topics", "topics.json"), "[{\"id\":\"lesson-new\",\"title\":\"Adding a lesson\",\"file\":\"lesson-new.html\"},{\"id\":\"canvas-overview\",\"title\":\"The canvas\",\"file\":\"canvas.html\"}]");
            File.WriteAllText(Path.Combine(help, "topics", "lesson-new.html"), "<h1>Adding a lesson</h1><p>Open the Course Editor, choose where the lesson goes and press Add Lesson.</p>");
            File.WriteAllText(Path.Combine(help, "topics", "canvas.html"), "<h1>The canvas</h1><p>The canvas holds text, graphics and shapes placed freely.</p>");
            using var ollama = new OllamaStandIn();
            // Ask Scribe reaches its model through AskScribe/connection.json.
            string configuration = Path.Combine(help, "connection.json");
            // schemaVersion 1 with provider "ollama" selects the ollama block, whose serverUrl is
            // the local server's base address.
            File.WriteAllText(configuration, "{\"schemaVersion\":1,\"provider\":\"ollama\",\"ollama\":{\"serverUrl\":\"" + ollama.BaseAddress + "\",\"model\":\"qwen3\"}}");
            using var connection = await AskScribeConfiguration.Load(configuration).ConnectAsync(_ => { }, CancellationToken.None);

            // Passing null first and a context callback that returns an empty JObject leaves the
            // service the help folder and the "No project is open." text to work from.
            var answer = await new ScribeHelpService(null, connection.Connection)
                .AskAsync("How do I add a lesson?", help, "No project is open.", () => Task.FromResult(new JObject()), _ => { }, CancellationToken.None);

            Assert.Equal("lesson-new", answer.Sources[0].Id);
            Assert.Contains("press Add Lesson", answer.Text);
            Assert.Contains("[lesson-new]", answer.Text);
            Assert.Equal("Open New Lesson", answer.NavigationLinks.Single().Label);
            Directory.Delete(help, true);
        }

        [Fact]
        public async Task ReferenceToolSessionSearchesTheLessonsTickedDocuments()
        {
            using var engine = new Engine();
            using var server = new OpenAIStandIn();
            var session = SessionOn(server);
            using var library = new ReferenceLibraryConnection();
            // As Scribe does after starting the engine: tried again while the engine opens its pipe.
            bool connected;
            // Up to 31 attempts are made 300 ms apart, about 9 s in all, and the loop stops at the
            // first success. connected keeps the last result for the assertion.
            for (int i = 0; !(connected = await library.ConnectAsync(engine.Identity, new OpenAiFigureVisionModel(session, null), new OpenAiTextEmbeddingModel(session), "test", CancellationToken.None)) && i < 30; i++)
                await Task.Delay(300);
            Assert.True(connected);
            var client = library.Client;
            await client.AddDocumentsAsync(new[] { engine.WriteText("extinguisher.txt", "# Inspection\nCheck the pressure gauge every month.\n\n# Use\nPull the pin, aim at the base of the fire and squeeze the handle.\n") }, CancellationToken.None);
            // The status returned for the one indexed document supplies the id saved as lesson-1's
            // only reference.
            var status = await Engine.IndexedAsync(client, 1);
            await client.SetLessonReferencesAsync(new LessonReferences { LessonId = "lesson-1", DocumentIds = { status.Documents[0].Id } }, CancellationToken.None);

            var tools = await ReferenceToolSession.StartAsync("lesson-1", CancellationToken.None);
            // Tool arguments go in as a JSON string, in the form a model would send them.
            string found = await tools.ExecuteAsync(ReferenceToolSession.SearchToolName, "{\"query\":\"pressure gauge\",\"maxResults\":2}", CancellationToken.None);

            Assert.Contains("Check the pressure gauge every month", found);
            Assert.Contains("extinguisher", tools.Report.Documents.Single());
            // A lesson with no saved references gives null rather than a session with nothing to
            // search.
            Assert.Null(await ReferenceToolSession.StartAsync("lesson-without-references", CancellationToken.None));
        }
    }
}

/*
 * Runs a real ConnectServer backed by an MDB file project copied from a template, holding one
 * course with one lesson of two storyboards, Video then Quiz. A ClientConnector joins on the
 * server's port, and the static ConnectionInformation is refreshed from it and checked. Dispose
 * stops the server and clears the static connector and properties, so the next test class starts
 * without them.
 */
using System;
using System.Collections.Generic;
using System.IO;
using Impression.Connect;
using Impression.DB;
using Impression.Persistence;
using ReportGenerator;
using Xunit;

// ConnectionInformation and ProjectVariables are static: the test classes take turns.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace ReportGenerator.Tests
{
    /// <summary>
    /// The report generator follows the running Scribe through the connect client: Scribe's side is
    /// a ConnectServer on 127.0.0.1 serving a file project of the data layer.
    /// </summary>
    public class ConnectionTests : IDisposable
    {
        private readonly string _folder = Path.Combine(Path.GetTempPath(), "rg-connect-" + Guid.NewGuid().ToString("N"));
        private readonly ConnectServer _server = new ConnectServer();
        /// <summary>
        /// The lesson stays in memory; the server hands out its XML only through the request
        /// handlers set up in the constructor.
        /// </summary>
        private readonly Lesson _lesson = new Lesson("Wiring", true);

        public ConnectionTests()
        {
            Directory.CreateDirectory(_folder);
            string file = Path.Combine(_folder, "project.mdb");
            // Copying keeps the template unchanged by the writes the database makes.
            File.Copy(Path.Combine(AppContext.BaseDirectory, "impressionMDB.template"), file);
            MDBContentDatabase database = new MDBContentDatabase(file, "tester", "bench");
            Assert.True(database.Validate(true));
            // Video is added first, so Storyboards[0] is the video storyboard that SetActiveLesson
            // makes active and the test expects as "Video one".
            foreach (string type in new[] { "Video", "Quiz" })
            {
                Storyboard storyboard = new Storyboard { Title = type + " one", SBType = type };
                _lesson.Storyboards.Add(storyboard);
                _lesson.Maps.DefaultMap.Append(storyboard);
            }
            CourseDescription course = new CourseDescription("Electrics", "EL");
            course.LessonDescriptions.Add(new LessonDescription(_lesson.LessonID, _lesson.Title, "W1", LessonTypes.Normal, ""));
            course.Map.Append(_lesson.LessonID);
            database.Course.SaveEditorChanges(null, course, new Dictionary<string, Lesson> { { _lesson.LessonID, _lesson } });
            PersistedPropertiesCollection properties = new PersistedPropertiesCollection("properties");
            PersistedPropertiesCollection general = new PersistedPropertiesCollection("properties");
            // The list ends with a semicolon; the test expects StoryboardTypes to read Container,
            // Video, Quiz, so Container comes ahead of the listed types and the trailing empty
            // item adds nothing.
            general.SetString("StoryboardTypes", "Video;Quiz;");
            properties.SetPPC("General", general);
            database.Course.SaveProjectProperties(properties);

            // The client takes its port from _server.Port rather than from a fixed number.
            _server.StartServer(0);
            // Both handlers set the ref xml only for ids this lesson has; any other id leaves it
            // as passed in.
            _server.LessonXMLRequest += (string id, ref string xml) => { if (id == _lesson.LessonID) xml = _lesson.ToXmlString(); };
            _server.StoryboardXMLRequest += (string id, ref string xml) => { if (_lesson.Storyboards.Contains(id)) xml = _lesson.Storyboards[id].ToXmlString(true); };
            _server.OpenDatabase(database);
            _server.SetActiveLesson(_lesson.LessonID, _lesson.Storyboards[0].SBID);
        }

        public void Dispose()
        {
            _server.StopServer();
            ConnectionInformation.Connector = null;
            ConnectionInformation.ProjectProperties = null;
            // An IOException while deleting the folder is ignored so cleanup cannot fail the test.
            try { Directory.Delete(_folder, true); } catch (IOException) { }
        }

        [Fact]
        public void FollowsTheActiveLessonAndStoryboard()
        {
            ClientConnector connector = new ClientConnector { Port = _server.Port };
            connector.Initialize();
            ConnectionInformation.Connector = connector;

            // The StoryboardTypes assertion is made only after both the active lesson and the
            // project properties are loaded.
            ConnectionInformation.RefreshActiveLesson(connector);
            ConnectionInformation.ProjectProperties = connector.GetProjectProperties();

            Assert.Equal(_lesson.LessonID, ConnectionInformation.Lesson.LessonID);
            Assert.Equal(2, ConnectionInformation.Lesson.Storyboards.Count);
            Assert.Equal("Video one", ConnectionInformation.Storyboard.Title);
            Assert.Equal(new[] { "Container", "Video", "Quiz" }, ConnectionInformation.StoryboardTypes);

            string quiz = _lesson.Storyboards[1].SBID;
            // The server's active storyboard moves first; the client is then told to refresh by
            // the same id.
            _server.SetActiveStoryboard(quiz);
            ConnectionInformation.RefreshStoryboard(quiz);
            Assert.Equal("Quiz", ConnectionInformation.Storyboard.SBType);

            // A storyboard the lesson does not have leaves the current one.
            ConnectionInformation.RefreshStoryboard("no-such-storyboard");
            Assert.Equal(quiz, ConnectionInformation.Storyboard.SBID);
        }
    }
}

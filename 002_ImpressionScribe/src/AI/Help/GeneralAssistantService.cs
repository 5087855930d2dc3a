/*
 * Answers a free-form question through a local chat model. AskAsync sends a JSON messages array
 * made of a fixed system prompt, the last few exchanges that RecentHistory keeps, and the new
 * question. The connection is either the one passed in or a LlamaCppConnection built from the
 * endpoint and model. Its reply becomes a HelpAnswer that never carries sources.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using Newtonsoft.Json.Linq;

namespace ImpressionScribe.AI.Help
{
    /// <summary>One side of an "Ask about anything" exchange.</summary>
    internal sealed class GeneralChatTurn
    {
        internal GeneralChatTurn(string role, string text) { Role = role; Text = text; }
        internal string Role { get; }
        internal string Text { get; }
    }

    /// <summary>Ask Scribe's general chat: the local model answers with the recent exchanges as context.</summary>
    internal sealed class GeneralAssistantService
    {
        const string SystemPrompt = "You are a helpful general assistant inside an e-learning authoring program. Answer the user's question directly and concisely. You cannot see or change the user's projects, lessons or files. Say so when you do not know.";
        /// <summary>The number of turns (user and assistant) kept between questions.</summary>
        const int KeptTurns = 6;
        readonly ILocalModelConnection _connection;

        /// <summary>
        /// With no connection supplied, one is built for the given model and endpoint; a caller can
        /// pass its own ILocalModelConnection instead.
        /// </summary>
        internal GeneralAssistantService(Uri endpoint, string model, ILocalModelConnection connection = null) => _connection = connection ?? new LlamaCppConnection(model, endpoint);

        internal async Task<HelpAnswer> AskAsync(string question, IEnumerable<GeneralChatTurn> history, Action<string> progress, CancellationToken token)
        {
            progress?.Invoke("Preparing an answer...");
            var messages = new JArray(new JObject { ["role"] = "system", ["content"] = SystemPrompt });
            // A null history counts as empty, and each turn's Role goes to the model unchanged.
            foreach (var turn in RecentHistory(history ?? Enumerable.Empty<GeneralChatTurn>())) messages.Add(new JObject { ["role"] = turn.Role, ["content"] = turn.Text });
            messages.Add(new JObject { ["role"] = "user", ["content"] = question });
            // No schema, a limit of 1000 tokens and temperature 0.3; exceptions from the
            // connection reach the caller unchanged.
            var reply = await _connection.CompleteAsync(messages, null, 1000, 0.3, token).ConfigureAwait(false);
            var text = (string)reply.Message?["content"];
            // A blank reply is replaced by a fixed retry message, and Sources is left empty
            // because no help topics are retrieved here.
            return new HelpAnswer { Text = string.IsNullOrWhiteSpace(text) ? "The local model did not return an answer. Try asking again." : text.Trim(), Sources = new List<HelpReference>(), Truncated = reply.Truncated };
        }

        internal static List<GeneralChatTurn> RecentHistory(IEnumerable<GeneralChatTurn> history)
        {
            var turns = history.ToList();
            // The history is enumerated once, and only its tail is kept: 9 turns skip 3 and keep
            // the last 6, while 4 turns skip 0 and keep all.
            return turns.Skip(Math.Max(0, turns.Count - KeptTurns)).ToList();
        }
    }
}

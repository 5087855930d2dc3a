/*
 * Covers two AI flows on a lesson. The Add to Lesson flow builds placement-context JSON and
 * fragment-mode instructions for the model, parses the storyboards it returns, and then applies
 * them: each gets a new id and ShortID, is added to the lesson, and is placed in the default map
 * according to the request's placement. The Pass 2 flow first primes the conversation with a
 * tool-calling READY handshake, but only when `_previousResponseId` is empty, and stores the
 * resulting response id in that field. It then sends each selected storyboard for enhancement on
 * its own, and replaces it only when the reply passes every check; otherwise it records a failure
 * or skips it and leaves the old storyboard in place. Shared state used here includes
 * `_layoutSummaries`, `_previousResponseId`, `_modelCallsThisRun` and `_toolUpdatedAnyStoryboard`.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Text.Json;
using System.Threading;
using System.Threading.Tasks;

using Impression.Persistence;

using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Newtonsoft.Json.Schema;

using OpenAI.Responses;

namespace ImpressionScribe.AI.OpenAI
{
 public sealed partial class LessonResponsesService
 {
 #region Add to Lesson

 /// <summary>
 /// Returns indented JSON that always holds placement and anchorSbid. When the lesson, its default
 /// map or its storyboard collection is missing, the JSON instead carries a note and returns early.
 /// With an anchor, it describes the anchor, its parent and neighbours, up to 40 children and up to
 /// 60 siblings; without one, it describes up to 60 top-level items.
 /// </summary>
 private string BuildAddToLessonPlacementContextJson(Lesson lesson,
   LessonAssistant.AddToLessonRequest request)
 {
  JObject root = new JObject
  {
   ["placement"]= request?.Placement.ToString() ?? LessonAssistant.AddToLessonPlacement.AppendToMap.ToString(),
   ["anchorSbid"]= request?.AnchorSbid ?? string.Empty
  };
  if (lesson == null)
  {
   root["note"]="No current lesson was available while building placement context.";
   return root.ToString(Formatting.Indented);
  }
  LessonMap map = lesson.Maps?.DefaultMap;
  StoryboardCollection storyboards = lesson.Storyboards;
  if (map == null || storyboards == null)
  {
   root["note"]="No default map or storyboard collection was available while building placement context.";
   return root.ToString(Formatting.Indented);
  }

  string anchor = request?.AnchorSbid ?? string.Empty;
  if (!string.IsNullOrWhiteSpace(anchor))
  {
   // Each lookup yields whatever the collection returns for that id, and a null storyboard is
   // described as an empty object, so missing relatives still produce their keys.
   root["anchor"]=DescribeStoryboardForAddContext(storyboards[anchor]);
   root["parent"]=DescribeStoryboardForAddContext(storyboards[map.ParentOf(anchor)]);
   root["previousSibling"]=DescribeStoryboardForAddContext(storyboards[map.PreviousSiblingOf(anchor)]);
   root["nextSibling"]=DescribeStoryboardForAddContext(storyboards[map.NextSiblingOf(anchor)]);
   root["existingChildrenInMapOrder"]=DescribeStoryboardSequenceForAddContext(
    EnumerateChildSbids(map,anchor,40),storyboards);
   root["siblingSequenceInMapOrder"]=DescribeStoryboardSequenceForAddContext(
    EnumerateSiblingSbids(map,anchor,60),storyboards);
  } else
  {
   root["topLevelSequenceInMapOrder"]=DescribeStoryboardSequenceForAddContext(
    EnumerateTopLevelSbids(map,60),storyboards);
  }

  root["selectionGuidance"]="Infer the best storyboard types from the local map pattern. Existing child and sibling storyboard types/categories are more important than generic lesson habits.";
  // Resolved here again so that the children rule below can be skipped when the anchor id names no
  // storyboard.
  Storyboard anchorStoryboard = string.IsNullOrWhiteSpace(anchor) ? null : storyboards[anchor];
  // The children rule is added only when new storyboards will become children of an anchor that
  // actually resolves.
  if (request!=null && request.Placement==LessonAssistant.AddToLessonPlacement.AsChildrenOfSelected &&
    anchorStoryboard!=null)
  {
   // The layout is matched on sbType case-insensitively, and the first match wins; null types
   // compare as empty strings.
   LayoutSummary anchorLayout = _layoutSummaries?.FirstOrDefault(l=>
    string.Equals(l?.sbType ?? string.Empty,anchorStoryboard.SBType ?? string.Empty,
    StringComparison.OrdinalIgnoreCase));
   string allowedChildren = ChildStoryboardRules.DescribeAllowedChildren(
    anchorLayout," Allowed child types or categories: ");
   // A period is appended only when allowedChildren is non-empty; with an empty string, the text
   // runs straight on to " Return only…".
   root["childrenRule"]="Every storyboard you return becomes a child of the anchor \""+
    (anchorStoryboard.Title ?? anchorStoryboard.SBID)+"\" ("+anchorStoryboard.SBType+")," +
    " after its existing children."+
    allowedChildren+(allowedChildren.Length>0 ? "." : string.Empty)+
    " Return only the storyboards that belong inside the anchor, as its" +
    " template describes. Do not return another "+anchorStoryboard.SBType+" or" +
    " any storyboard meant to hold the new ones: the anchor is that storyboard.";
  }
  return root.ToString(Formatting.Indented);
 }

 /// <summary>
 /// Keeps the input order and adds one entry per id, so an id that resolves to nothing still
 /// occupies a slot as an empty object.
 /// </summary>
 private JArray DescribeStoryboardSequenceForAddContext(IEnumerable<string> sbids,
   StoryboardCollection storyboards)
 {
  JArray array = new JArray();
  if (sbids == null || storyboards == null) { return array; }
  foreach (string sbid in sbids)
  {
   array.Add(DescribeStoryboardForAddContext(storyboards[sbid]));
  }
  return array;
 }

 private JObject DescribeStoryboardForAddContext(Storyboard storyboard)
 {
  // A null storyboard becomes an empty object rather than an error.
  if (storyboard==null) { return new JObject(); }
  LayoutSummary layout = _layoutSummaries?.FirstOrDefault(l=>
   string.Equals(l?.sbType ?? string.Empty,storyboard.SBType ?? string.Empty,
   StringComparison.OrdinalIgnoreCase));
  JObject result = new JObject
  {
   ["sbid"]= storyboard.SBID ?? string.Empty,
   ["title"]= storyboard.Title ?? string.Empty,
   ["type"]= storyboard.SBType ?? string.Empty,
   ["category"]= storyboard.Category.ToString(),
   ["identifier"]= storyboard.Identifier ?? string.Empty
  };
  if (layout != null && !string.IsNullOrWhiteSpace(layout.description))
  {
   // typeDescription appears only when a layout matches and its description is not blank.
   result["typeDescription"]=NormalizePromptText(layout.description);
  }
  return result;
 }

 /// <summary>
 /// Walks the first child, then the NextSiblingOf chain, and stops at a blank id or at maxItems.
 /// With 50 children and a cap of 40, only the first 40 are returned.
 /// </summary>
 private List<string> EnumerateChildSbids(LessonMap map,string parentSbid,int maxItems=40)
 {
  List<string> result = new List<string>();
  if (map == null || string.IsNullOrWhiteSpace(parentSbid)) { return result; }
  string child = map.FirstChildOf(parentSbid);
  while (!string.IsNullOrWhiteSpace(child) && result.Count < maxItems)
  {
   result.Add(child); child = map.NextSiblingOf(child);
  }
  return result;
 }

 private List<string> EnumerateSiblingSbids(LessonMap map,string sbid,int maxItems=60)
 {
  List<string> result = new List<string>();
  if (map == null || string.IsNullOrWhiteSpace(sbid)) { return result; }
  // Starts from the first sibling, so the result covers the anchor's whole row, including the
  // items before the anchor.
  string first = map.FirstSiblingOf(sbid); string current = first;
  while (!string.IsNullOrWhiteSpace(current) && result.Count < maxItems)
  {
   result.Add(current); current = map.NextSiblingOf(current);
  }
  return result;
 }

 private List<string> EnumerateTopLevelSbids(LessonMap map,int maxItems=60)
 {
  List<string> result = new List<string>();
  if (map == null) { return result; }
  // Follows the top-level chain from FirstSBID in the same way, capped at maxItems.
  string first = map.FirstSBID(); string current = first;
  while (!string.IsNullOrWhiteSpace(current) && result.Count < maxItems)
  {
   result.Add(current); current = map.NextSiblingOf(current);
  }
  return result;
 }

 /// <summary>
 /// Accepts an object with a storyboards array, a single storyboard object carrying an sbid, or a
 /// bare array. As a fallback, it parses the normalized text when the repaired root is neither.
 /// Empty or unrepairable input yields an empty list.
 /// </summary>
 private List<Storyboard> ParseAddToLessonStoryboards(string json)
 {
  List<Storyboard> result = new List<Storyboard>();
  if (string.IsNullOrWhiteSpace(json)) { return result; }
  if (!JsonRepair.TryParseRobust(json,out JToken root,out string normalized,out _)) { return result; }
  JArray array = null;
  if (root is JObject obj)
  {
   array = obj["storyboards"] as JArray;
   // A lone storyboard object is wrapped so the loop below handles it like an array.
   if (array == null && obj["sbid"]!=null) { array = new JArray(obj); }
  } else if (root is JArray rootArray) { array = rootArray; }
  else if (!string.IsNullOrWhiteSpace(normalized))
  {
   JObject parsed = JObject.Parse(normalized);
   array = parsed["storyboards"] as JArray;
  }
  if (array==null) { return result; }
  foreach (JToken t in array)
  {
   // Non-object elements and storyboards that report parse errors are dropped silently. A
   // placeholder title, however, throws and aborts the whole parse.
   if (t is not JObject o) { continue; }
   Storyboard sb = Storyboard.FromJson(o.ToString(Formatting.None),out List<string> errors);
   if (sb != null && (errors == null || errors.Count == 0))
   {
    if (IsPlaceholderStoryboardTitle(sb.Title))
     throw new InvalidOperationException("Add to Lesson returned a placeholder title for storyboard '"+
       (sb.Identifier ?? sb.SBID)+"'.");
    result.Add(sb);
   }
  }
  return result;
 }

 /// <summary>
 /// Clones each incoming storyboard under a fresh GUID sbid, adds it to the lesson, and then places
 /// every new id in the default map, which is created if absent. Returns the new sbids in their
 /// input order.
 /// </summary>
 private string[] ApplyAddToLessonStoryboards(Lesson lesson,List<Storyboard> storyboards,
   LessonAssistant.AddToLessonRequest request)
 {
  if (lesson==null) { throw new ArgumentNullException(nameof(lesson)); }
  if (storyboards==null) { return Array.Empty<string>(); }
  LessonMap map = lesson.Maps.DefaultMap;
  if (map==null)
  {
   // A missing default map is created, named from the request, or "primary" when no name is given.
   map=new LessonMap(string.IsNullOrWhiteSpace(request?.MapName) ? "primary" : request.MapName);
   lesson.Maps.DefaultMap=map;
  }
  // ShortIDs continue after the current maximum: existing ShortIDs 3 and 7 give 8, and an empty
  // lesson gives 1. Null entries count as 0.
  int nextShortId=lesson.Storyboards.Cast<Storyboard>().Select(sb=>sb?.ShortID ?? 0).DefaultIfEmpty(0).Max()+1;
  // Existing sbids are compared case-insensitively; the do-while regenerates a GUID until Add
  // reports it as unused.
  HashSet<string> usedSbids=new HashSet<string>(lesson.Storyboards.Cast<Storyboard>().Where(sb=>sb!=null)
   .Select(sb=>sb.SBID ?? string.Empty),StringComparer.OrdinalIgnoreCase);
  List<string> added=new List<string>();
  foreach (Storyboard incoming in storyboards)
  {
   if (incoming==null) { continue; }
   string newSbid;
   do { newSbid=Guid.NewGuid().ToString("D"); } while (!usedSbids.Add(newSbid));
   Storyboard clone = incoming.Clone(newSbid);
   clone.ShortID=nextShortId++;
   if (IsPlaceholderStoryboardTitle(clone.Title))
    throw new InvalidOperationException("Cannot add storyboard '"+(clone.Identifier ?? clone.SBID)+"' because it has a placeholder title.");
   // A blank Identifier falls back to the ShortID, for example "sb-8".
   if (string.IsNullOrWhiteSpace(clone.Identifier)) { clone.Identifier="sb-"+clone.ShortID.ToString(); }
   // Checked per storyboard. If a later storyboard throws here or on a placeholder title, the
   // earlier clones remain in the collection, and the map placement below is not reached.
   if (!StateData.CanEditLesson) { throw new OperationCanceledException("The lesson is read-only."); }
   lesson.Storyboards.Add(clone);
   added.Add(clone.SBID);
  }
  string[] sbids=added.ToArray();
  // With nothing added, the map is left untouched.
  if (sbids.Length==0) { return sbids; }
  LessonAssistant.AddToLessonPlacement placement=request?.Placement ??
   LessonAssistant.AddToLessonPlacement.AppendToMap;
  switch (placement)
  {
   case LessonAssistant.AddToLessonPlacement.AsChildrenOfSelected:
    // This branch and the next read request.AnchorSbid; they can only be reached with a non-null
    // request, because a null request defaults to AppendToMap.
    map.AppendChild(request.AnchorSbid,sbids);
    break;
   case LessonAssistant.AddToLessonPlacement.AfterSelected:
    // Inserts from the last id to the first after the same anchor. If InsertAfter places an id
    // immediately after the anchor, new ids A, B, C end up as anchor, A, B, C.
    for (int i=sbids.Length-1;i>=0;i--) { map.InsertAfter(request.AnchorSbid,sbids[i]); }
    break;
   case LessonAssistant.AddToLessonPlacement.PrependToMap:
    // On an empty map, prepending is the same as appending; otherwise the ids go before the
    // current first item.
    string first=map.FirstSBID();
    if (string.IsNullOrWhiteSpace(first)) { map.Append(sbids); }
    else { map.InsertBefore(first,sbids); }
    break;
   case LessonAssistant.AddToLessonPlacement.AppendToMap:
   default:
    map.Append(sbids);
    break;
  }
  return sbids;
 }

 /// <summary>
 /// Puts the system prompt, when not blank, ahead of the fragment-mode rules that restrict the
 /// reply to a storyboards array.
 /// </summary>
 private string BuildInstructionsForAddToLesson()
 {
  StringBuilder instr=new StringBuilder();
  if (!string.IsNullOrWhiteSpace(_systemPrompt)) { instr.AppendLine(_systemPrompt); }
  instr.AppendLine("");
  instr.AppendLine("ADD TO LESSON FRAGMENT MODE");
  instr.AppendLine("");
  instr.AppendLine("You are creating only new storyboard JSON fragments for an existing lesson.");
  instr.AppendLine("");
  instr.AppendLine("IMPORTANT:");
  instr.AppendLine("- Return only a JSON object with a storyboards array.");
  instr.AppendLine("- Do not return a full lesson.");
  instr.AppendLine("- Do not return maps.");
  instr.AppendLine("- Do not modify existing storyboards.");
  instr.AppendLine("- Do not call update_storyboard.");
  instr.AppendLine("- Use available storyboard type metadata as the authority for sbType and category.");
  instr.AppendLine("- Storyboard category, not title text, is the source of truth for a storyboard's purpose.");
  instr.AppendLine("- Keep the new storyboard set focused on the user's request.");
  return instr.ToString();
 }
 #endregion

 #region Pass 2 Only

 /// <summary>
 /// Enhances each selected storyboard through a separate request, and replaces it only when the
 /// reply parses, validates and keeps its sbid and sbType. Storyboards in _ignoredSbids are always
 /// skipped, and each failure leaves the previous version in place.
 /// </summary>
 private async Task<Lesson> EnhanceStoryboardsPass2Async(Lesson lesson,string userInput,
   string model,ReasoningOption reasoningOption,Action<string,ReportTarget> report,
   CancellationToken token,IEnumerable<string> targetSbids=null)
 {
  if (lesson == null) return lesson;
  // A blank model falls back to _defaultModelOrDeployment; otherwise the trimmed name is used.
  string chosenModel = string.IsNullOrWhiteSpace(model) ? _defaultModelOrDeployment : model.Trim();
  var client = GetResponsesClientCached(chosenModel);
  string groundingGuidance = _references != null
    ? "Any new factual details must be grounded in existing storyboard text or the lesson's references (search_references)."
    : string.Empty;
  // A null targetSbids selects every storyboard, while an empty sequence produces an empty set and
  // so selects none.
  HashSet<string> targetSet = targetSbids == null ? null : new HashSet<string>(targetSbids.Where(s=>!string.IsNullOrWhiteSpace(s)),StringComparer.OrdinalIgnoreCase);
  var storyboards = lesson.Storyboards.Cast<Storyboard>()
    .Where(sb => sb != null && !_ignoredSbids.Contains(sb.SBID ?? string.Empty) && (targetSet == null || targetSet.Contains(sb.SBID ?? string.Empty)))
    .ToList();
  int total = storyboards.Count;
  int currentIndex = 0;

  foreach (var sb in storyboards)
  {
   token.ThrowIfCancellationRequested();
   if (sb == null) continue;

   currentIndex++;
   string sbid = sb.SBID ?? "";
   string sbType = sb.SBType ?? "";
   string category = sb.Category.ToString();
   string title = sb.Title ?? "";

   // Progress reports count only the filtered storyboards, for example "3 of 5".
   report($"Updating storyboard {currentIndex} of {total}...",ReportTarget.BusyOnly);

   string storyboardJson = sb.ToJsonString(false, Formatting.None);
   string updated = await EnhanceSingleStoryboardAsync(client,storyboardJson, sbid, sbType, category, title, chosenModel, reasoningOption, groundingGuidance, userInput, token);

   if (string.IsNullOrWhiteSpace(updated)) continue;

   // The JSON block is extracted from the reply before it is repaired and parsed.
   updated = ExtractJsonBlock(updated);

   // Validate strictly: must parse as Storyboard JSON
   try
   {
    if (!JsonRepair.TryParseRobust(updated, out var parsedToken, out string normalized,
      out _))
     continue;
    if (parsedToken is not JObject json) continue;
    // Only this check and thrown exceptions are recorded as failures and logged; the other
    // rejections below skip the storyboard silently.
    if (!TryValidatePresentationSequencerStoryboard(json, out string presentationError))
    {
     string rejection = "Storyboard '" + sbid + "' enhancement was rejected and the previous storyboard was preserved. " + presentationError;
     RegisterStoryboardUpdateFailure(sbid, rejection);
     ReportLog(rejection);
     continue;
    }
    // The schema check runs only when a storyboard schema has been loaded.
    if (_storyboardSchema!=null && !json.IsValid(_storyboardSchema,out IList<string> _))
     continue;
    updated = json.ToString(Formatting.None);

    var parsed = Storyboard.FromJson(updated, out List<string> errors);
    if (parsed == null) continue;
    if (errors != null && errors.Count > 0) continue;
    // The reply must keep the same sbid and sbType, compared case-insensitively, so an enhancement
    // cannot retarget or retype a storyboard.
    if (!string.Equals(parsed.SBID ?? "", sbid, StringComparison.OrdinalIgnoreCase)) continue;
    if (!string.Equals(parsed.SBType ?? "", sbType, StringComparison.OrdinalIgnoreCase)) continue;

    // The prior state is captured before Add so that OnStoryboardUpdated receives the old version
    // alongside the new sbid.
    var oldClone = lesson.Storyboards[sbid] != null ? (Storyboard)lesson.Storyboards[sbid].Clone() : null;

    if (!ImpressionScribe.StateData.CanEditLesson)
     throw new OperationCanceledException("The lesson is read-only.");
    lesson.Storyboards.Add(parsed);

    _toolUpdatedAnyStoryboard = true;
    RegisterStoryboardUpdateSuccess(sbid);
    OnStoryboardUpdated(sbid, oldClone);
   }
   catch (OperationCanceledException)
   {
    // Cancellation, including the read-only check, stops the whole pass. Other exceptions are
    // recorded for this storyboard, and the loop moves on.
    throw;
   }
   catch (Exception ex)
   {
    string failure = "Storyboard '" + sbid + "' enhancement failed and the previous storyboard was preserved. " + ex.Message;
    RegisterStoryboardUpdateFailure(sbid, failure);
    ReportLog(failure);
   }
  }

  return lesson;
 }

 /// <summary>
 /// Serializes the lesson to gather its storyboard types and whether any storyboard has the
 /// question category. It primes the tool conversation only when no response chain exists, then
 /// enhances every storyboard. Unparseable JSON or an empty lesson returns the lesson unchanged.
 /// </summary>
 private async Task<Lesson> EnhanceCurrentLessonPass2OnlyAsync(OpenAIResponseClient client,
   Lesson lesson,string userInput,string chosenModel,
   ReasoningOption reasoningOption,Action<string,ReportTarget> report,
   CancellationToken token)
 {
  if (lesson == null) { return lesson; }

  string json = lesson.ToJsonString(true, false, Formatting.None) ?? string.Empty;
  JObject lessonJson;

  try
  {
   lessonJson = JObject.Parse(json);
  }
  catch
  {
   return lesson;
  }

  var storyboardsArray = lessonJson["storyboards"] as JArray;
  if (lesson.Storyboards.Length == 0)
  {
   return lesson;
  }

  HashSet<string> sbTypes = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
  bool hasQuestions = false;

  // Reads "type" and "category" from the serialized form; the category is compared
  // case-insensitively with "question".
  foreach (JToken sbToken in storyboardsArray)
  {
   string type = (string)sbToken["type"];
   if (!string.IsNullOrWhiteSpace(type))
   {
    sbTypes.Add(type);
   }

   string category = (string)sbToken["category"];
   if (!string.IsNullOrWhiteSpace(category) && category.Equals("question", StringComparison.OrdinalIgnoreCase))
   {
    hasQuestions = true;
   }
  }

  // Priming runs once per response chain, because it sets _previousResponseId, which this check
  // then finds non-empty.
  if (string.IsNullOrEmpty(_previousResponseId))
  {
   await PrimeToolsForPass2OnlyAsync(client, chosenModel, reasoningOption, sbTypes.ToList(), hasQuestions, userInput, token);
  }

  return await EnhanceStoryboardsPass2Async(lesson,userInput,chosenModel,reasoningOption,report,token);
 }

 /// <summary>
 /// Sends a priming request with the tool list and the instructions, chained on any existing
 /// response id, then runs the tool loop until the model answers READY. Question guidance is added
 /// only when the lesson has question storyboards.
 /// </summary>
 private async Task PrimeToolsForPass2OnlyAsync(OpenAIResponseClient client,
            string chosenModel,
            ReasoningOption reasoningOption,
            List<string> sbTypesInLesson,
            bool hasQuestionStoryboards,
            string userInput,
            CancellationToken token)
 {
  var instr = new StringBuilder();
  instr.AppendLine("You are preparing to enhance existing storyboards in a lesson (Pass 2 only).");
  instr.AppendLine("Use the available tools to confirm layout and common-property options before making targeted improvements.");
  instr.AppendLine();

  instr.AppendLine("TOOLS:");
  instr.AppendLine("- Call get_storyboard_layout_info('*') to get the list of sbTypes you may use.");
  instr.AppendLine("- For each storyboard type you plan to enhance, call get_storyboard_layout_info(sbType) before you write those sections.");
  instr.AppendLine("- Call get_common_layout_info() before reviewing storyboards so you know which common properties are available across storyboard types.");
  instr.AppendLine("- Use common properties when they genuinely improve the storyboard, especially Warnings, Cautions, Notes, narration, or other project-defined shared fields.");

  if (hasQuestionStoryboards)
  {
   instr.AppendLine("- The lesson includes question storyboards: call get_question_specific_info() and apply its remediation/feedback dependency rules.");
   instr.AppendLine(QuestionSpecificInfoProvider.GetGenerationGuidance());
  }

  instr.AppendLine();
  instr.AppendLine("When done calling any needed tools, reply with ONLY the word READY.");


  ResponseCreationOptions opts = new ResponseCreationOptions
  {
   PreviousResponseId = _previousResponseId,
   Instructions = instr.ToString()
  };

  // The same tool list is registered on the request and passed to the tool loop.
  List<ResponseTool> requestTools = new List<ResponseTool>(_baseTools);
  foreach (ResponseTool t in requestTools)
  {
   opts.Tools.Add(t);
  }

  AiReasoningOptions.ApplyReasoning(reasoningOption, chosenModel, opts);

  var prompt = new StringBuilder();
  prompt.AppendLine("Pass 2 only will enhance storyboards in the current lesson.");
  prompt.AppendLine("Storyboard types present in this lesson:");
  prompt.AppendLine(string.Join(", ", sbTypesInLesson ?? new List<string>()));
  prompt.AppendLine();

  if (!string.IsNullOrWhiteSpace(userInput))
  {
   prompt.AppendLine("User request for this enhancement pass:");
   prompt.AppendLine(userInput.Trim());
   prompt.AppendLine();
  }

  prompt.AppendLine("Call only the tools you need, then reply READY.");

  var input = new List<ResponseItem>
  {
   ResponseItem.CreateUserMessageItem(new List<ResponseContentPart>
   {
    ResponseContentPart.CreateInputTextPart(prompt.ToString())
   })
  };

  OpenAIResponse resp;
  try
  {
   resp = await AiDiagnosticsLog.CreateResponseLoggedAsync(client,input,opts,token,nameof(PrimeToolsForPass2OnlyAsync));
  }
  catch (Exception ex) when (ReasoningHandler.LooksLikeReasoningUnsupported(ex))
  {
   opts.ReasoningOptions = null;
   resp = await AiDiagnosticsLog.CreateResponseLoggedAsync(client,input,opts,token,nameof(PrimeToolsForPass2OnlyAsync));
  }
  // Counted once per logical request, even when the retry above was needed.
  _modelCallsThisRun++;
  await PrimeToolsEnsureReadyAsync(client,resp,chosenModel,reasoningOption,requestTools,instr.ToString(),token);
 }

 /// <summary>
 /// Sends a follow-up prompt chained on previous.Id with no tools registered, using the same
 /// reasoning fallback as the priming request.
 /// </summary>
 private async Task<OpenAIResponse> FinalizeNoToolsAsync(OpenAIResponseClient client,
   OpenAIResponse previous,string chosenModel,ReasoningOption reasoningOption,string prompt,
   CancellationToken token)
 {
  ResponseCreationOptions finalizeOpts = new ResponseCreationOptions
  {
   PreviousResponseId = previous.Id
  };
  AiReasoningOptions.ApplyReasoning(reasoningOption,chosenModel,finalizeOpts);
  List<ResponseItem> finalizeInput = new List<ResponseItem>
  {
   ResponseItem.CreateUserMessageItem(new List<ResponseContentPart>
   {
    ResponseContentPart.CreateInputTextPart(prompt)
   })
  };
  OpenAIResponse result;
  try
  {
   result=await AiDiagnosticsLog.CreateResponseLoggedAsync(client,finalizeInput,finalizeOpts,token,nameof(FinalizeNoToolsAsync));
  }
  catch (Exception ex) when (ReasoningHandler.LooksLikeReasoningUnsupported(ex))
  {
   finalizeOpts.ReasoningOptions=null;
   result=await AiDiagnosticsLog.CreateResponseLoggedAsync(client,finalizeInput,finalizeOpts,token,nameof(FinalizeNoToolsAsync));
  }
  _modelCallsThisRun++;
  return result;
 }

 /// <summary>
 /// Runs the tool loop on the priming response. If function calls are still pending, it asks for
 /// READY with no tools; if the reply is still not READY, it asks once more, so at most two extra
 /// calls are made.
 /// </summary>
 private async Task PrimeToolsEnsureReadyAsync(OpenAIResponseClient client,
   OpenAIResponse response,string chosenModel,ReasoningOption reasoningOption,
   IReadOnlyList<ResponseTool> requestTools,string instructions,CancellationToken token)
 {
  response = await RunToolLoopAsync(client,response,chosenModel,reasoningOption,requestTools,
   instructions,token,100);

  if (TryGetFunctionCalls(response,out _))
  {
   response = await FinalizeNoToolsAsync(client,response,chosenModel,reasoningOption,
    "FINALIZATION (no tools)\nReply with ONLY the word READY.",token);
  }
  if (!IsReadyResponse(response))
  {
   response = await FinalizeNoToolsAsync(client,response,chosenModel,reasoningOption,
    "Reply with ONLY the word READY.",token);
  }

  // Stores the final response id so that later requests continue this conversation; a null
  // response leaves the field null.
  _previousResponseId = response?.Id;
 }
 #endregion
 }
}

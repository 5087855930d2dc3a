/*
 * Builds a sample lesson as compact JSON. One example storyboard is generated per layout summary,
 * and each gets sample data filled into its asset properties. The storyboard IDs are then arranged
 * into a "primary" map tree. Leaf layouts (those needing no children) form a pool that is drained
 * into root entries, under parent storyboards, and into containers under menu layouts. When the
 * pool runs dry, extra leaf storyboards are created on demand. The nested helpers share the layout
 * list, the storyboard array, the leaf pool and a running short-ID counter, so short IDs follow
 * creation order.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using ImpressionScribe.AI.OpenAI;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace ImpressionScribe.AI
{
	/// <summary>
	/// Factory for building example Lesson JSON with hierarchical SBIDs and storyboards per layout.
	/// </summary>
	public static class ExampleLessonFactory
	{
		/// <summary>
		/// storyboardLayouts must not be null. Blank IDs fall back to new GUIDs, and a blank title
		/// or identifier falls back to a fixed default. Any failure surfaces as a plain Exception
		/// carrying only the original message.
		/// </summary>
		public static string CreateExampleLessonJson(
			IEnumerable<LayoutSummary> storyboardLayouts,
			CommonLayoutSummary commonLayout,
			string lessonId = null,
			string title = null,
			string identifier = "LESSON-EXAMPLE",
			string classification = "",
			string documentId = null,
			bool includeSampleChildren = true,
			int sampleChildrenMax = 6,
			bool includeSecondaryEmptyMap = true,
			int hierarchyDepth = 3,
			int containersPerLevel = 3,
			int leavesPerContainer = 3,
			int rootLeavesBeforeTree = 4,
			int rootLeavesAfterTree = 2)
		{
			try
			{
				if (storyboardLayouts == null) throw new ArgumentNullException(nameof(storyboardLayouts));
				var layouts = storyboardLayouts.ToList();

				// Menu parents need a container layout to receive container children. If none is
				// supplied, a bare one is inserted first, so it gets the first storyboard and
				// short ID.
				LayoutSummary containerLayout = layouts.FirstOrDefault(l =>
					string.Equals(l.sbType, "container", StringComparison.OrdinalIgnoreCase));
				if (containerLayout == null)
				{
					containerLayout = new LayoutSummary
					{
						sbType = "container",
						category = "container",
						properties = new Dictionary<string, LayoutPropertySummary>(StringComparer.OrdinalIgnoreCase)
					};
					layouts.Insert(0, containerLayout);
				}
				else if (!string.Equals(containerLayout.category,
					"container", StringComparison.OrdinalIgnoreCase))
				{
					// Normalize the category of an existing "container" layout.
					containerLayout.category = "container";
				}

				lessonId = string.IsNullOrWhiteSpace(lessonId) ? Guid.NewGuid().ToString("D") : lessonId;
				documentId = string.IsNullOrWhiteSpace(documentId) ? Guid.NewGuid().ToString("D") : documentId;
				title = string.IsNullOrWhiteSpace(title) ? "Example Lesson (Generated)" : title.Trim();
				identifier = string.IsNullOrWhiteSpace(identifier) ? "LESSON-EXAMPLE" : identifier.Trim();

				var storyboardsArr = new JArray();

				var orderedLayouts = new List<KeyValuePair<string, LayoutSummary>>();
				int shortId = 1;
				// Every layout, the container included, gets a storyboard here in list order, and
				// the sbid/layout pairs drive the rest of the tree.
				foreach (var layout in layouts)
				{
					var sbid = CreateStoryboardFromLayout(layout,
						"Example " + (layout?.sbType ?? "Storyboard"));
					orderedLayouts.Add(new KeyValuePair<string, LayoutSummary>(sbid, layout));
				}

				// leafLayouts keeps templates for creating extra leaves later. leafPool holds
				// storyboards already built, which are removed as they are placed.
				var leafLayouts = orderedLayouts.Select(c => c.Value).Where(IsLeafLayout).ToList();
				var leafPool = orderedLayouts.Where(c => IsLeafLayout(c.Value)).ToList();
				var extraCount = new Dictionary<string, int>(StringComparer.OrdinalIgnoreCase);

				// Root children
				var rootChildren = new JArray();
				// Up to rootLeavesBeforeTree pool leaves go directly under the root, in layout
				// order, ahead of any parent node.
				for (int n = 0; n < rootLeavesBeforeTree && leafPool.Count > 0; n++)
				{
					rootChildren.Add(RefToken(leafPool[0].Key));
					leafPool.RemoveAt(0);
				}

				// The container storyboard built in the first loop is reused for the first menu's
				// option A. Later menus get fresh container storyboards.
				string builtInSbid = orderedLayouts.First(c => c.Value == containerLayout).Key;
				bool builtInPlaced = false;
				foreach (var entry in orderedLayouts)
				{
					var parent = entry.Value;
					if (parent == null || parent == containerLayout) continue;
					if (IsLeafLayout(parent)) continue;

					var kids = new JArray();
					// A menu that accepts a container child gets two containers. Option A asks for
					// leavesPerContainer leaves and option B asks for one.
					if (ChildStoryboardRules.IsMenu(parent) &&
						ChildStoryboardRules.AllowsChild(parent, "container", "container"))
					{
						kids.Add(MakeContainerWithLeaves(builtInPlaced ? CreateStoryboardFromLayout(containerLayout,
							"Example option A") : builtInSbid, leavesPerContainer));
						builtInPlaced = true;
						kids.Add(MakeContainerWithLeaves(CreateStoryboardFromLayout(containerLayout,
							"Example option B"), 1));
					}
					else
					{
						// Other parents try for two children of types they allow. A null from
						// TakeLeaf adds nothing, so a node can end with fewer children or with no
						// "children" key.
						for (int k = 0; k < 2; k++)
						{
							var childSbid = TakeLeaf(parent);
							if (childSbid != null) kids.Add(RefToken(childSbid));
						}
					}

					var node = new JObject { ["sbid"] = entry.Key };
					if (kids.Count > 0) node["children"] = kids;
					rootChildren.Add(node);
				}

				// Remove the built-in container storyboard if it was never placed
				if (!builtInPlaced)
				{
					// If no menu used the pre-built container, its storyboard is dropped so no
					// unreferenced storyboard remains. Its short ID is not reused, leaving a gap
					// in the SB numbering.
					storyboardsArr.OfType<JObject>()
						.FirstOrDefault(sb => (string)sb["sbid"] == builtInSbid)?.Remove();
				}

				// Leaves still pooled after all parents are filled go at the end of the root list.
				foreach (var pair in leafPool) rootChildren.Add(RefToken(pair.Key));

				var primaryMap = new JArray
				{
					new JObject { ["name"] = "primary", ["items"] = rootChildren }
				};
				// The optional second map has an empty name and no items.
				if (includeSecondaryEmptyMap)
					primaryMap.Add(new JObject { ["name"] = "", ["items"] = new JArray() });

				var lessonObj = new JObject
				{
					["lessonid"] = lessonId,
					["title"] = title,
					["identifier"] = identifier,
					["classification"] = classification ?? "",
					["documentid"] = documentId,
					["maps"] = new JObject { ["default"] = "primary", ["maps"] = primaryMap },
					["properties"] = new JObject { ["name"] = "properties", ["props"] = new JObject() },
					["storyboards"] = storyboardsArr
				};

				return lessonObj.ToString(Formatting.None);

				/// <summary>Create a storyboard JObject from a layout and return its sbid.</summary>
				string CreateStoryboardFromLayout(LayoutSummary layout, string sbTitle)
				{
					// Each storyboard gets a new GUID sbid and a code from the shared counter; for
					// example, shortId 7 yields "SB00007". The counter advances only after the
					// storyboard is added.
					string sbid = Guid.NewGuid().ToString("D");
					string sbJson = ExampleStoryboardFactory.CreateExampleStoryboardJson(
						layout,
						commonLayout,
						sbid,
						sbTitle,
						"SB" + shortId.ToString("00000"),
						"",
						shortId,
						includeSampleChildren,
						sampleChildrenMax,
						false,
						null,
						null);

					var sbObj = JObject.Parse(sbJson);
					PopulateAssetSamples(sbObj);
					storyboardsArr.Add(sbObj);
					shortId++;
					return sbid;
				}

				/// <summary>Take and remove the first eligible leaf SBID from the pool, or create a new leaf storyboard of an allowed type.</summary>
				string TakeLeaf(LayoutSummary parent)
				{
					// Pool leaves are preferred. The first one the parent allows is taken and
					// removed, so each pooled leaf is placed at most once.
					int idx = leafPool.FindIndex(c => ChildStoryboardRules.AllowsChild(parent, c.Value.sbType, c.Value.category));
					if (idx >= 0)
					{
						var sbid = leafPool[idx].Key;
						leafPool.RemoveAt(idx);
						return sbid;
					}

					var layout = leafLayouts.FirstOrDefault(l =>
						ChildStoryboardRules.AllowsChild(parent, l.sbType, l.category));
					if (layout == null) return null;

					// Fresh leaves are numbered per sbType, counting the pooled one as 1. The
					// first extra "text" leaf is titled "Example text 2" and the next "Example
					// text 3".
					extraCount.TryGetValue(layout.sbType, out int existing);
					extraCount[layout.sbType] = existing + 1;

					return CreateStoryboardFromLayout(layout, string.Format("Example {0} {1}", layout.sbType, existing + 2));
				}

				JObject MakeContainerWithLeaves(string containerSbid, int leaves)
				{
					var childArr = new JArray();
					// The bound is at least two, so option B's request for one leaf still tries
					// for two. Children here are requested with a null parent.
					for (int n = 0; n < Math.Max(2, leaves); n++)
					{
						var childSbid = TakeLeaf(parent: null);
						if (childSbid != null) childArr.Add(RefToken(childSbid));
					}
					return new JObject { ["sbid"] = containerSbid, ["children"] = childArr };
				}
			}
			catch (Exception ex)
			{
				throw new Exception(ex.Message);
			}
		}

		/// <summary>
		/// Post-process: populate storyboard-level asset property samples (value.filename, etc.) on any descendant
		/// JObjects that look like asset property config (type == "asset").
		/// </summary>
		private static void PopulateAssetSamples(JObject storyboardRoot)
		{
			if (storyboardRoot == null) return;

			// The tree is filled in three stages. First, every asset-typed object is completed. If
			// none exist, a sampleAsset prop is added when properties.props is an object. If
			// assets exist but none needed filling, the first one with a blank description gets a
			// placeholder.
			bool foundAnyAssetProp = false;
			bool filledAnyAssetProp = false;

			Walk(storyboardRoot, (path, obj) =>
			{
				JToken typeTok = obj["type"];
				string kind = typeTok != null && typeTok.Type == JTokenType.String ? (string)typeTok : null;
				if (!string.Equals(kind, "asset", StringComparison.OrdinalIgnoreCase)) return;

				foundAnyAssetProp = true;

				JToken valueTok = obj["value"];
				if (valueTok == null || valueTok.Type == JTokenType.Null ||
					valueTok.Type != JTokenType.Object)
				{
					// A missing, null or non-object value is replaced by a full sample asset named
					// from the object's path.
					obj["value"] = CreateSampleAsset(path);
					filledAnyAssetProp = true;
					return;
				}

				var valueObj = (JObject)valueTok;
				// An existing value object keeps its data. Only a blank filename and absent
				// description, source and media keys are filled in.
				if (string.IsNullOrWhiteSpace((string)valueObj["filename"]))
				{
					valueObj["filename"] = CreateSampleFilename(path);
					filledAnyAssetProp = true;
				}

				if (valueObj.Property("description") == null) valueObj["description"] = "";
				if (valueObj.Property("source") == null) valueObj["source"] = "";

				var media = valueObj["media"] as JObject;
				if (media == null)
				{
					media = new JObject();
					valueObj["media"] = media;
				}
				if (media.Property("captionsFile") == null) media["captionsFile"] = "";
				if (media.Property("autoplay") == null) media["autoplay"] = false;
				if (media.Property("loop") == null) media["loop"] = false;
			}, "");

			if (!foundAnyAssetProp)
			{
				if (storyboardRoot.SelectToken("properties.props") is JObject props &&
					props.Property("sampleAsset") == null)
				{
					props["sampleAsset"] = new JObject { ["type"] = "asset", ["value"] = CreateSampleAsset("sampleAsset") };
				}
			}

			if (foundAnyAssetProp && !filledAnyAssetProp)
			{
				var anyAsset = storyboardRoot.Descendants().OfType<JObject>()
					.FirstOrDefault(o => string.Equals((string)o["type"], "asset", StringComparison.OrdinalIgnoreCase));

				if (anyAsset != null)
				{
					var valueObj = anyAsset["value"] as JObject;
					if (valueObj != null && string.IsNullOrWhiteSpace((string)valueObj["description"]))
						valueObj["description"] = "[Example asset description]";
				}
			}
		}

		/// <summary>
		/// Visits objects depth-first and calls the callback on each object before its properties.
		/// Paths are dotted, such as "properties.props.intro", with array indexes appended as
		/// "[0]". Because the callback runs first, any value it replaces is the one that gets
		/// walked.
		/// </summary>
		private static void Walk(JToken token, Action<string, JObject> onObjectWithPath, string path = "")
		{
			if (token == null) return;

			if (token is JObject obj)
			{
				onObjectWithPath?.Invoke(path, obj);
				foreach (var prop in obj.Properties())
				{
					string childPath = string.IsNullOrWhiteSpace(path)
						? prop.Name
						: path + "." + prop.Name;
					Walk(prop.Value, onObjectWithPath, childPath);
				}
				return;
			}

			if (token is JArray arr)
			{
				for (int i = 0; i < arr.Count; i++)
				{
					Walk(arr[i], onObjectWithPath, path + $"[{i}]");
				}
			}
		}

		private static JObject CreateSampleAsset(string nameHint)
		{
			// Video wins over audio: a hint containing both "video" and "sound" gives ".mp4" and a
			// captions file.
			bool isVideo = nameHint?.IndexOf("video", StringComparison.OrdinalIgnoreCase) >= 0 ||
				nameHint?.IndexOf("movie", StringComparison.OrdinalIgnoreCase) >= 0;
			bool isAudio = nameHint?.IndexOf("audio", StringComparison.OrdinalIgnoreCase) >= 0 ||
				nameHint?.IndexOf("sound", StringComparison.OrdinalIgnoreCase) >= 0;

			string fn = CreateSampleFilename(nameHint, isVideo ? ".mp4" : (isAudio ? ".mp3" : ".png"));
			return new JObject
			{
				["filename"] = fn,
				["description"] = "[Example asset description]",
				["source"] = "",
				["media"] = new JObject
				{
					["captionsFile"] = isVideo ? "example-captions.vtt" : "",
					["autoplay"] = false,
					["loop"] = false
				}
			};
		}

		private static string CreateSampleFilename(string nameHint, string ext = ".png")
		{
			// A path hint becomes a lowercase file name. For example, "children[0].introVideo"
			// becomes "children0-introvideo" plus the extension. A hint that strips down to
			// nothing becomes "asset".
			string baseName = (nameHint ?? "asset")
				.Replace("[", "").Replace("]", "")
				.Replace(".", "-").Replace(" ", "-")
				.Replace("/", "-").Replace("\\", "-");

			baseName = new string(baseName.Where(ch =>
				char.IsLetterOrDigit(ch) || ch == '-' || ch == '_').ToArray()).Trim('-', '_');
			if (string.IsNullOrWhiteSpace(baseName)) baseName = "asset";
			// The extension may be passed without its leading dot.
			if (!ext.StartsWith(".")) ext = "." + ext;
			return baseName.ToLowerInvariant() + ext;
		}

		/// <summary>
		/// A leaf is a non-null layout that is not a built-in container and whose child requirement
		/// is None.
		/// </summary>
		private static bool IsLeafLayout(LayoutSummary layout)
		{
			if (layout == null) return false;
			if (ChildStoryboardRules.IsBuiltInContainer(layout.sbType)) return false;
			return ChildStoryboardRules.GetRequirement(layout.sbType, layout, null)
				== ChildRequirement.None;
		}

		/// <summary>
		/// Map entries reference a storyboard by sbid alone.
		/// </summary>
		private static JObject RefToken(string sbid)
		{
			return new JObject { ["sbid"] = sbid };
		}
	}
}

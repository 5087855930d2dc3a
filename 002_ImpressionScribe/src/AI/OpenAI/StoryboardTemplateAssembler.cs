/*
 * Builds one storyboard template document from a generation request and a generated spec by
 * filling the script, style, viewer and storyboard-definition slots of a base template.
 * AssembleGeneratedTemplate picks the route. Spec sections can be used directly, or sections can
 * be pulled out of a full TemplateHtml with HtmlAgilityPack, or Assemble can emit a fixed viewer
 * script chosen by player type. Every route except handing back TemplateHtml unchanged ends in
 * WrapTemplate. WrapTemplate loads the base template file or a built-in fallback, strips wrapper
 * tags from each part, repairs the layout XML and swaps each part into its slot by regex. Layout
 * fields come from spec fields merged by property name with fixed defaults, and the closing
 * helpers normalize names and escape text for XML and JavaScript.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Security;
using System.Text;
using System.Text.Json;
using System.Text.RegularExpressions;
using System.Xml.Linq;

namespace ImpressionScribe.AI.OpenAI
{
    /// <summary>
    /// Holds no instance state; the only field is a static read-only map, so one instance can serve
    /// any number of calls and the work is done by static helpers.
    /// </summary>
    public sealed class StoryboardTemplateAssembler
    {
        /// <summary>
        /// Maps each sequencer element name to the name its item children must carry. Lookup
        /// ignores case, so "audiosequencer" resolves to "AudioSequencerItem". RepairLayoutXml
        /// treats an element whose name is not a key here as not being a sequencer.
        /// </summary>
        private static readonly Dictionary<string, string> SequencerItemNames = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase)
        {
            { "Sequencer", "SequencerItem" },
            { "AudioSequencer", "AudioSequencerItem" },
            { "VideoSequencer", "VideoSequencerItem" },
            { "TimeSequencer", "TimeSequencerItem" }
        };

        /// <summary>
        /// Routes in priority order: any non-blank section field wins, then a non-blank
        /// TemplateHtml, then the player-based generator. For example, a spec with only Css set
        /// goes to AssembleSections, which supplies a minimal script, an empty viewer section and a
        /// field-built layout around that Css.
        /// </summary>
        public string AssembleGeneratedTemplate(StoryboardTemplateGenerationRequest request, GeneratedStoryboardTemplateSpec spec)
        {
            if (request == null)
            {
                throw new ArgumentNullException(nameof(request));
            }

            if (spec == null)
            {
                throw new ArgumentNullException(nameof(spec));
            }

            if (HasGeneratedSections(spec))
            {
                return AssembleSections(request, spec);
            }

            if (!string.IsNullOrWhiteSpace(spec.TemplateHtml))
            {
                // Parses TemplateHtml into Script, Css, ViewerHtml and LayoutMarkup. If none of
                // those elements is found or all are blank, the raw HTML is returned below as
                // given, with no base template merge and no layout repair.
                GeneratedStoryboardTemplateSpec extracted = ExtractSections(request, spec);
                if (HasGeneratedSections(extracted))
                {
                    return AssembleSections(request, extracted);
                }

                return spec.TemplateHtml;
            }

            // Reached only when the spec carries neither sections nor TemplateHtml, so the whole
            // template is generated from the request and the spec's text fields.
            return Assemble(request, spec);
        }

        /// <summary>
        /// Cleans every text input with a fallback, then dispatches on the normalized player type.
        /// CanvasPlayer, SimulationPlayer, MenuPlayer and anything unrecognized (which becomes
        /// BasePlayer) all fall through to the generic layout viewer. Category and buttonText are
        /// used only on that layout route; the three question routes fix the category to
        /// "question".
        /// </summary>
        public string Assemble(StoryboardTemplateGenerationRequest request, GeneratedStoryboardTemplateSpec spec)
        {
            if (request == null)
            {
                throw new ArgumentNullException(nameof(request));
            }

            if (spec == null)
            {
                throw new ArgumentNullException(nameof(spec));
            }

            string category = NormalizeCategory(request.Category);
            string player = NormalizePlayer(request.PlayerType);
            // Derived from the raw title; for example "intro to cells" gives
            // "IntroToCellsTemplate", which becomes the JavaScript class declared and registered
            // by the emitted script.
            string className = BuildClassName(request.Title);
            string title = Clean(request.Title, "Generated Storyboard");
            string description = Clean(spec.Description, "A generated storyboard template.");
            string directions = Clean(spec.StudentDirections, "Review the storyboard, then select Mark Complete.");
            string completeDirections = Clean(spec.CompleteDirections, "Storyboard complete.");
            string buttonText = Clean(spec.ButtonText, "Mark Complete");

            // Comparisons are exact because NormalizePlayer already returns one of its fixed
            // spellings.
            if (player == "MultipleChoicePlayer")
            {
                return AssembleMultipleChoice(title, className, description, directions, completeDirections, spec);
            }

            if (player == "MultipleSelectPlayer")
            {
                return AssembleMultipleSelect(title, className, description, directions, completeDirections, spec);
            }

            if (player == "MatchingPlayer")
            {
                return AssembleMatching(title, className, description, directions, completeDirections, spec);
            }

            return AssembleLayout(title, className, category, description, directions, completeDirections, buttonText, spec);
        }

        /// <summary>
        /// Emits a viewer class that reads heading, bodyText, buttonText and image from storyboard
        /// properties and renders them into the container. The button click marks the storyboard
        /// complete and raises a directions change. The title and button text become the script's
        /// default values through Js, which turns them into quoted JavaScript string literals.
        /// </summary>
        private static string AssembleLayout(string title, string className, string category, string description, string directions, string completeDirections, string buttonText, GeneratedStoryboardTemplateSpec spec)
        {
            // Built first so the layout XML declares the same property names the script reads
            // (heading, bodyText, buttonText, image). NormalizeLayoutFields adds any of them the
            // spec lacks.
            List<StoryboardTemplateFieldSpec> fields = NormalizeLayoutFields(spec);
            StringBuilder script = new StringBuilder();
            script.AppendLine("<script>");
            // The typeof guard keeps the class from being declared a second time if the script
            // runs again in the same page, and registration with the UI controller happens only
            // inside it.
            script.AppendLine("if (typeof " + className + " === \"undefined\") {");
            script.AppendLine("    class " + className + " extends BaseViewer {");
            script.AppendLine("        #containerID = \"\";");
            script.AppendLine("        #container;");
            script.AppendLine("        #player;");
            script.AppendLine("        constructor(containerID) {");
            script.AppendLine("            super();");
            script.AppendLine("            this.#player = new bcf.BasePlayer();");
            script.AppendLine("            this.#containerID = containerID;");
            // Resolves the render target once, at construction time; every later #render writes
            // into this element.
            AppendViewerContainerResolution(script);
            // Rendering is driven by the player's load-complete event, so nothing is drawn until a
            // storyboard has loaded.
            script.AppendLine("            $(this.#player).on(bcf.StoryboardEventArgs.LOAD_COMPLETE, this.onStoryboardLoadComplete.bind(this));");
            script.AppendLine("        }");
            AppendCommonViewerMembers(script, directions, completeDirections);
            script.AppendLine("        #render(sb) {");
            script.AppendLine("            if (!sb || !this.#container) return;");
            script.AppendLine("            const heading = sb.properties.getValue(\"heading\", " + Js(title) + ");");
            script.AppendLine("            const bodyText = sb.properties.getValue(\"bodyText\", \"\");");
            script.AppendLine("            const buttonText = sb.properties.getValue(\"buttonText\", " + Js(buttonText) + ");");
            script.AppendLine("            const image = sb.properties.getValue(\"image\", \"\");");
            // An img element is produced only for a non-empty image value, so a layout without an
            // image gets no empty picture.
            script.AppendLine("            const imageMarkup = image ? `<img class=\"generated-template__image\" src=\"${image}\" alt=\"\"/>` : \"\";");
            script.AppendLine("            this.#container.innerHTML = `<section class=\"generated-template\"><div class=\"generated-template__copy\"><h1>${heading}</h1><div class=\"generated-template__body\">${bodyText}</div><button type=\"button\" class=\"generated-template__button\">${buttonText}</button></div>${imageMarkup}</section>`;");
            script.AppendLine("            const button = this.#container.querySelector(\".generated-template__button\");");
            script.AppendLine("            if (button) {");
            script.AppendLine("                button.addEventListener(\"click\", () => {");
            // Complete is written before checkForComplete and the directions-change event, so a
            // handler reading getStudentDirections in response already gets the completion text.
            script.AppendLine("                    sb.properties.setValue(\"Complete\", true);");
            script.AppendLine("                    this.#player.checkForComplete(sb);");
            script.AppendLine("                    triggerEvent(this, new ViewerEventArgs(ViewerEventArgs.DIRECTIONS_CHANGE, this, sb));");
            script.AppendLine("                });");
            script.AppendLine("            }");
            script.AppendLine("        }");
            script.AppendLine("    }");
            // Registers the class itself, not an instance; the name must match the class declared
            // above.
            script.AppendLine("    Shell.UI_CONTROLLER.setTemplateViewerClass(" + className + ");");
            script.AppendLine("}");
            script.AppendLine("</script>");

            return WrapTemplate(title, script.ToString(), BuildStyle(), BuildLayoutXml(category, description, fields));
        }

        /// <summary>
        /// Emits a viewer around bcf.MultipleChoicePlayer. It scans response slots 1 to 9 with
        /// responseValueAt and renders each non-empty one as a button carrying its slot index. A
        /// click marks one button selected and calls selectResponseAt, and Submit calls evaluate
        /// and raises a directions change. The layout declares Question, Answer and Distractor1 to
        /// Distractor4.
        /// </summary>
        private static string AssembleMultipleChoice(string title, string className, string description, string directions, string completeDirections, GeneratedStoryboardTemplateSpec spec)
        {
            StringBuilder script = new StringBuilder();
            script.AppendLine("<script>");
            script.AppendLine("if (typeof " + className + " === \"undefined\") {");
            script.AppendLine("    class " + className + " extends BaseViewer {");
            AppendQuestionCtor(script, className, "bcf.MultipleChoicePlayer");
            AppendQuestionMembers(script, directions, completeDirections);
            script.AppendLine("        #render(sb) {");
            script.AppendLine("            if (!sb || !this.#container) return;");
            script.AppendLine("            const question = sb.properties.getValue(\"Question\", \"\");");
            script.AppendLine("            let items = [];");
            // The slot index is stored rather than the array position. If slots 1, 2 and 4 hold
            // text, the buttons carry data-index 1, 2 and 4, so selectResponseAt receives the
            // player's own numbering.
            script.AppendLine("            for (let i = 1; i <= 9; i++) {");
            script.AppendLine("                const value = this.#player.responseValueAt(i, \"\");");
            script.AppendLine("                if (value) items.push({ index: i, value });");
            script.AppendLine("            }");
            script.AppendLine("            const choices = items.map(item => `<button type=\"button\" class=\"generated-template__choice\" data-index=\"${item.index}\">${item.value}</button>`).join(\"\");");
            script.AppendLine("            this.#container.innerHTML = `<section class=\"generated-template\"><div class=\"generated-template__copy\"><h1>${question}</h1><div class=\"generated-template__choices\">${choices}</div><button type=\"button\" class=\"generated-template__button generated-template__evaluate\">Submit</button></div></section>`;");
            script.AppendLine("            this.#container.querySelectorAll(\".generated-template__choice\").forEach(button => {");
            script.AppendLine("                button.addEventListener(\"click\", () => {");
            // Clears the selected class from every choice before marking the clicked one, so only
            // one choice is shown as selected at a time.
            script.AppendLine("                    this.#container.querySelectorAll(\".generated-template__choice\").forEach(b => b.classList.remove(\"is-selected\"));");
            script.AppendLine("                    button.classList.add(\"is-selected\");");
            script.AppendLine("                    this.#player.selectResponseAt(parseInt(button.getAttribute(\"data-index\"), 10));");
            script.AppendLine("                });");
            script.AppendLine("            });");
            script.AppendLine("            const evaluate = this.#container.querySelector(\".generated-template__evaluate\");");
            script.AppendLine("            if (evaluate) evaluate.addEventListener(\"click\", () => { this.#player.evaluate(); triggerEvent(this, new ViewerEventArgs(ViewerEventArgs.DIRECTIONS_CHANGE, this, sb)); });");
            script.AppendLine("        }");
            script.AppendLine("    }");
            script.AppendLine("    Shell.UI_CONTROLLER.setTemplateViewerClass(" + className + ");");
            script.AppendLine("}");
            script.AppendLine("</script>");

            return WrapTemplate(title, script.ToString(), BuildStyle(), BuildLayoutXml("question", description, MultipleChoiceFields(spec)));
        }

        /// <summary>
        /// Emits a viewer around bcf.MultipleSelectPlayer with one checkbox per non-empty response
        /// slot from 1 to 9. Each change event toggles that slot's selection in the player, so the
        /// player's selection follows the checkbox state as long as each change is delivered once.
        /// The layout pairs Response1 to Response4 with a correctness checkbox each.
        /// </summary>
        private static string AssembleMultipleSelect(string title, string className, string description, string directions, string completeDirections, GeneratedStoryboardTemplateSpec spec)
        {
            StringBuilder script = new StringBuilder();
            script.AppendLine("<script>");
            script.AppendLine("if (typeof " + className + " === \"undefined\") {");
            script.AppendLine("    class " + className + " extends BaseViewer {");
            AppendQuestionCtor(script, className, "bcf.MultipleSelectPlayer");
            AppendQuestionMembers(script, directions, completeDirections);
            script.AppendLine("        #render(sb) {");
            script.AppendLine("            if (!sb || !this.#container) return;");
            script.AppendLine("            const question = sb.properties.getValue(\"Question\", \"\");");
            script.AppendLine("            let items = [];");
            script.AppendLine("            for (let i = 1; i <= 9; i++) {");
            script.AppendLine("                const value = this.#player.responseValueAt(i, \"\");");
            script.AppendLine("                if (value) items.push({ index: i, value });");
            script.AppendLine("            }");
            script.AppendLine("            const choices = items.map(item => `<label class=\"generated-template__check\"><input type=\"checkbox\" data-index=\"${item.index}\"/> <span>${item.value}</span></label>`).join(\"\");");
            script.AppendLine("            this.#container.innerHTML = `<section class=\"generated-template\"><div class=\"generated-template__copy\"><h1>${question}</h1><div class=\"generated-template__choices\">${choices}</div><button type=\"button\" class=\"generated-template__button generated-template__evaluate\">Submit</button></div></section>`;");
            script.AppendLine("            this.#container.querySelectorAll(\"input[type='checkbox']\").forEach(input => {");
            // Uses the change event rather than click, so keyboard toggling also reaches the
            // player.
            script.AppendLine("                input.addEventListener(\"change\", () => this.#player.toggleResponseSelectionAt(parseInt(input.getAttribute(\"data-index\"), 10)));");
            script.AppendLine("            });");
            script.AppendLine("            const evaluate = this.#container.querySelector(\".generated-template__evaluate\");");
            script.AppendLine("            if (evaluate) evaluate.addEventListener(\"click\", () => { this.#player.evaluate(); triggerEvent(this, new ViewerEventArgs(ViewerEventArgs.DIRECTIONS_CHANGE, this, sb)); });");
            script.AppendLine("        }");
            script.AppendLine("    }");
            script.AppendLine("    Shell.UI_CONTROLLER.setTemplateViewerClass(" + className + ");");
            script.AppendLine("}");
            script.AppendLine("</script>");

            return WrapTemplate(title, script.ToString(), BuildStyle(), BuildLayoutXml("question", description, MultipleSelectFields(spec)));
        }

        /// <summary>
        /// Emits a viewer around bcf.MatchingPlayer. Every slot from 1 to 9 with either a question
        /// or a response text becomes a row, and every row gets a select listing the responses of
        /// all rows, with the row index as the option value. Changing a select pairs that row with
        /// the chosen index through selectAt.
        /// </summary>
        private static string AssembleMatching(string title, string className, string description, string directions, string completeDirections, GeneratedStoryboardTemplateSpec spec)
        {
            StringBuilder script = new StringBuilder();
            script.AppendLine("<script>");
            script.AppendLine("if (typeof " + className + " === \"undefined\") {");
            script.AppendLine("    class " + className + " extends BaseViewer {");
            AppendQuestionCtor(script, className, "bcf.MatchingPlayer");
            AppendQuestionMembers(script, directions, completeDirections);
            script.AppendLine("        #render(sb) {");
            script.AppendLine("            if (!sb || !this.#container) return;");
            // Uses the storyboard's Directions property as the heading, with the build-time
            // directions text as the fallback.
            script.AppendLine("            const directions = sb.properties.getValue(\"Directions\", " + Js(directions) + ");");
            script.AppendLine("            let rows = [];");
            script.AppendLine("            for (let i = 1; i <= 9; i++) {");
            script.AppendLine("                const questionText = this.#player.questionValueAt(i, \"\");");
            script.AppendLine("                const responseText = this.#player.responseValueAt(i, \"\");");
            // A row is kept if either side has text, so a row with a response but no prompt still
            // adds its response to every select's option list.
            script.AppendLine("                if (questionText || responseText) rows.push({ index: i, questionText, responseText });");
            script.AppendLine("            }");
            script.AppendLine("            const options = rows.map(row => `<option value=\"${row.index}\">${row.responseText}</option>`).join(\"\");");
            script.AppendLine("            const markup = rows.map(row => `<div class=\"generated-template__match-row\"><span>${row.questionText}</span><select data-index=\"${row.index}\">${options}</select></div>`).join(\"\");");
            script.AppendLine("            this.#container.innerHTML = `<section class=\"generated-template\"><div class=\"generated-template__copy\"><h1>${directions}</h1><div class=\"generated-template__choices\">${markup}</div><button type=\"button\" class=\"generated-template__button generated-template__evaluate\">Submit</button></div></section>`;");
            script.AppendLine("            this.#container.querySelectorAll(\"select\").forEach(select => {");
            script.AppendLine("                select.addEventListener(\"change\", () => this.#player.selectAt(parseInt(select.getAttribute(\"data-index\"), 10), parseInt(select.value, 10)));");
            // Records each select's initial value right away. A select with no selected option
            // shows its first option, so every row starts paired with the first row's response
            // until the learner changes it.
            script.AppendLine("                this.#player.selectAt(parseInt(select.getAttribute(\"data-index\"), 10), parseInt(select.value, 10));");
            script.AppendLine("            });");
            script.AppendLine("            const evaluate = this.#container.querySelector(\".generated-template__evaluate\");");
            script.AppendLine("            if (evaluate) evaluate.addEventListener(\"click\", () => { this.#player.evaluate(); triggerEvent(this, new ViewerEventArgs(ViewerEventArgs.DIRECTIONS_CHANGE, this, sb)); });");
            script.AppendLine("        }");
            script.AppendLine("    }");
            script.AppendLine("    Shell.UI_CONTROLLER.setTemplateViewerClass(" + className + ");");
            script.AppendLine("}");
            script.AppendLine("</script>");

            return WrapTemplate(title, script.ToString(), BuildStyle(), BuildLayoutXml("question", description, MatchingFields(spec)));
        }

        /// <summary>
        /// Appends the accessors and lifecycle members shared by all generated viewers. The
        /// storyboard lives on the player, so the viewer keeps no copy of its own. These members
        /// call #render, so every class that uses them must also define a #render method, which
        /// each caller here does.
        /// </summary>
        private static void AppendCommonViewerMembers(StringBuilder script, string directions, string completeDirections)
        {
            script.AppendLine("        get storyboard() { return this.#player.storyboard; }");
            script.AppendLine("        set storyboard(value) { this.#player.storyboard = value; }");
            script.AppendLine("        get player() { return this.#player; }");
            script.AppendLine("        get containerID() { return this.#containerID; }");
            script.AppendLine("        resetDisplay() {");
            script.AppendLine("            if (!this.storyboard) return;");
            // Clearing Complete before re-rendering returns getStudentDirections to the initial
            // directions text.
            script.AppendLine("            this.storyboard.properties.setValue(\"Complete\", false);");
            script.AppendLine("            this.#render(this.storyboard);");
            script.AppendLine("        }");
            script.AppendLine("        getStudentDirections() {");
            script.AppendLine("            const sb = this.storyboard;");
            script.AppendLine("            if (!sb) return \"\";");
            // Both texts are fixed at build time through Js. With the defaults, the ternary
            // returns "Storyboard complete." when Complete is true and the review directions
            // otherwise.
            script.AppendLine("            return sb.properties.getValue(\"Complete\", false) ? " + Js(completeDirections) + " : " + Js(directions) + ";");
            script.AppendLine("        }");
            script.AppendLine("        onStoryboardLoadComplete(event, args) {");
            // Renders before raising LOAD_COMPLETE, so listeners of the viewer's event see a
            // populated container.
            script.AppendLine("            this.#render(args.sb);");
            script.AppendLine("            triggerEvent(this, new ViewerEventArgs(ViewerEventArgs.LOAD_COMPLETE, this, args.sb));");
            script.AppendLine("        }");
        }

        /// <summary>
        /// Emits the same private fields and constructor as the layout viewer, but instantiates the
        /// given player class, such as "bcf.MatchingPlayer".
        /// </summary>
        private static void AppendQuestionCtor(StringBuilder script, string className, string playerClass)
        {
            script.AppendLine("        #containerID = \"\";");
            script.AppendLine("        #container;");
            script.AppendLine("        #player;");
            script.AppendLine("        constructor(containerID) {");
            script.AppendLine("            super();");
            script.AppendLine("            this.#player = new " + playerClass + "();");
            script.AppendLine("            this.#containerID = containerID;");
            AppendViewerContainerResolution(script);
            script.AppendLine("            $(this.#player).on(bcf.StoryboardEventArgs.LOAD_COMPLETE, this.onStoryboardLoadComplete.bind(this));");
            script.AppendLine("        }");
        }

        /// <summary>
        /// Question viewers currently get exactly the members shared with the layout viewer.
        /// </summary>
        private static void AppendQuestionMembers(StringBuilder script, string directions, string completeDirections)
        {
            AppendCommonViewerMembers(script, directions, completeDirections);
        }

        /// <summary>
        /// Tries three selectors in order: a #viewer inside the given container, any #viewer in the
        /// page, then the container itself. containerID is spliced into a CSS selector, so it must
        /// already be selector text such as "#stage". If all three miss, #container stays null and
        /// #render returns early.
        /// </summary>
        private static void AppendViewerContainerResolution(StringBuilder script)
        {
            script.AppendLine("            this.#container = document.querySelector(containerID + \" #viewer\")");
            script.AppendLine("                || document.querySelector(\"#viewer\")");
            script.AppendLine("                || document.querySelector(containerID);");
        }

        /// <summary>
        /// Uses an empty generated-template section as the viewer markup; the generated scripts
        /// draw into the container at runtime instead.
        /// </summary>
        private static string WrapTemplate(string title, string script, string style, string layoutXml)
        {
            return WrapTemplate(title, script, style, "<section class=\"generated-template\"></section>", layoutXml);
        }

        /// <summary>
        /// Merges the four parts into the base template. Tokens are replaced first, then the script
        /// and style elements, then the viewer div and the storyboard-definition element. Because
        /// tokens are replaced before the parts go in, any %CLASS_NAME% or %STORYBOARD_TITLE% text
        /// inside inserted parts is left as written.
        /// </summary>
        private static string WrapTemplate(string title, string script, string style, string viewerHtml, string layoutXml)
        {
            string template = LoadBaseTemplate();
            string className = BuildClassName(title);
            // Stripping and re-wrapping lets callers pass a part with or without its outer tag:
            // both "<script>x</script>" and "x" end up as a script element holding x on its own
            // line.
            string scriptBody = StripWrappingElement(script, "script");
            string styleBody = StripWrappingElement(style, "style");
            // The storyboard-definition wrapper is removed so XElement.Parse sees the Layout
            // element as root; the wrapper is written back when the slot is replaced below.
            string layoutBody = RepairLayoutXml(StripStoryboardDefinition(layoutXml));
            string result = template
                .Replace("%CLASS_NAME%", className)
                .Replace("%STORYBOARD_TITLE%", Xml(title));
            // ReplaceElement replaces every matching script element, not just the first, each with
            // the same new body.
            result = ReplaceElement(result, "script", "<script>" + Environment.NewLine + scriptBody.Trim() + Environment.NewLine + "</script>");
            result = ReplaceElement(result, "style", "<style>" + Environment.NewLine + styleBody.Trim() + Environment.NewLine + "</style>");
            // A match evaluator is used instead of a replacement string, so "$" sequences in the
            // viewer markup are inserted literally rather than read as group references. The lazy,
            // single-line match ends at the first closing div after the opening tag.
            result = Regex.Replace(result, "<div\\s+id\\s*=\\s*[\"']viewer[\"'][^>]*>.*?</div>", match => "<div id=\"viewer\">" + (viewerHtml ?? string.Empty).Trim() + "</div>", RegexOptions.IgnoreCase | RegexOptions.Singleline);
            // Re-adds the storyboard-definition wrapper around the repaired layout, dropping any
            // attributes the base template's opening tag carried.
            result = Regex.Replace(result, "<storyboard-definition\\b[^>]*>.*?</storyboard-definition>", match => "<storyboard-definition>" + Environment.NewLine + layoutBody.Trim() + Environment.NewLine + "</storyboard-definition>", RegexOptions.IgnoreCase | RegexOptions.Singleline);
            return result;
        }

        /// <summary>
        /// True when at least one of the four section strings has non-whitespace content; a null
        /// spec counts as having none.
        /// </summary>
        private static bool HasGeneratedSections(GeneratedStoryboardTemplateSpec spec)
        {
            if (spec == null)
            {
                return false;
            }

            return !string.IsNullOrWhiteSpace(spec.Script)
                || !string.IsNullOrWhiteSpace(spec.Css)
                || !string.IsNullOrWhiteSpace(spec.ViewerHtml)
                || !string.IsNullOrWhiteSpace(spec.LayoutMarkup);
        }

        /// <summary>
        /// Fills each missing section with a default: the minimal script for the request's player
        /// type, the built-in style, an empty viewer section, and layout XML built from the spec
        /// fields plus the layout defaults. Sections the spec supplies are passed through untouched
        /// apart from the stripping and repair done in WrapTemplate.
        /// </summary>
        private static string AssembleSections(StoryboardTemplateGenerationRequest request, GeneratedStoryboardTemplateSpec spec)
        {
            string title = Clean(request.Title, "Generated Storyboard");
            string category = NormalizeCategory(request.Category);
            // Falls back to the request prompt; when both are blank the description can be null or
            // blank, and Xml turns null into empty element text.
            string description = Clean(spec.Description, request.Prompt);
            string script = string.IsNullOrWhiteSpace(spec.Script) ? BuildMinimalScript(BuildClassName(title), request.PlayerType) : spec.Script;
            string css = string.IsNullOrWhiteSpace(spec.Css) ? BuildStyle() : spec.Css;
            string viewer = string.IsNullOrWhiteSpace(spec.ViewerHtml) ? "<section class=\"generated-template\"></section>" : spec.ViewerHtml;
            string layout = string.IsNullOrWhiteSpace(spec.LayoutMarkup) ? BuildLayoutXml(category, description, NormalizeLayoutFields(spec)) : spec.LayoutMarkup;

            return WrapTemplate(title, script, css, viewer, layout);
        }

        /// <summary>
        /// Copies the non-section properties, guaranteeing non-null Fields and Warnings lists, then
        /// takes the first script, style, div with id viewer and storyboard-definition element
        /// found in document order. Any element that is missing yields an empty string rather than
        /// null.
        /// </summary>
        private static GeneratedStoryboardTemplateSpec ExtractSections(StoryboardTemplateGenerationRequest request, GeneratedStoryboardTemplateSpec spec)
        {
            GeneratedStoryboardTemplateSpec output = new GeneratedStoryboardTemplateSpec
            {
                Summary = spec.Summary,
                Description = spec.Description,
                StudentDirections = spec.StudentDirections,
                CompleteDirections = spec.CompleteDirections,
                ButtonText = spec.ButtonText,
                StylingNotes = spec.StylingNotes,
                Fields = spec.Fields ?? new List<StoryboardTemplateFieldSpec>(),
                Warnings = spec.Warnings ?? new List<string>()
            };

            TemplateParser.ConfigureHtmlAgilityPackForTemplates();
            // OptionOutputOriginalCase keeps element names such as Layout and SectionTitle in
            // their source case when InnerHtml is read back, which matters because the layout is
            // later parsed as case-sensitive XML; OptionWriteEmptyNodes writes empty elements in
            // self-closing form.
            HtmlAgilityPack.HtmlDocument doc = new HtmlAgilityPack.HtmlDocument
            {
                OptionWriteEmptyNodes = true,
                OptionOutputOriginalCase = true
            };
            doc.LoadHtml(spec.TemplateHtml ?? string.Empty);

            // InnerHtml excludes the element's own tags, so each section comes back already
            // unwrapped and trimmed.
            output.Script = doc.DocumentNode.SelectSingleNode("//script")?.InnerHtml?.Trim() ?? string.Empty;
            output.Css = doc.DocumentNode.SelectSingleNode("//style")?.InnerHtml?.Trim() ?? string.Empty;
            // The XPath test compares the id attribute with exactly "viewer", so differently cased
            // ids are not matched.
            output.ViewerHtml = doc.DocumentNode.SelectSingleNode("//div[@id='viewer']")?.InnerHtml?.Trim() ?? string.Empty;
            output.LayoutMarkup = doc.DocumentNode.SelectSingleNode("//storyboard-definition")?.InnerHtml?.Trim() ?? string.Empty;

            if (string.IsNullOrWhiteSpace(output.Description))
            {
                // Uses the prompt only when the spec gave no description, so AssembleSections sees
                // a description when one can be found.
                output.Description = request?.Prompt;
            }

            return output;
        }

        /// <summary>
        /// Emits a skeleton viewer for the given player type with no #render method. resetDisplay
        /// does nothing, getStudentDirections returns an empty string, and the load-complete
        /// handler only relays the event. Its shape matches the other emitted viewers, so the UI
        /// controller registration works the same way.
        /// </summary>
        private static string BuildMinimalScript(string className, string playerType)
        {
            string playerClass = PlayerClassName(playerType);
            StringBuilder script = new StringBuilder();
            script.AppendLine("<script>");
            script.AppendLine("if (typeof " + className + " === \"undefined\") {");
            script.AppendLine("    class " + className + " extends BaseViewer {");
            script.AppendLine("        #containerID = \"\";");
            script.AppendLine("        #container;");
            script.AppendLine("        #player;");
            script.AppendLine("        constructor(containerID) {");
            script.AppendLine("            super();");
            script.AppendLine("            this.#player = new " + playerClass + "();");
            script.AppendLine("            this.#containerID = containerID;");
            AppendViewerContainerResolution(script);
            script.AppendLine("            $(this.#player).on(bcf.StoryboardEventArgs.LOAD_COMPLETE, this.onStoryboardLoadComplete.bind(this));");
            script.AppendLine("        }");
            script.AppendLine("        get storyboard() { return this.#player.storyboard; }");
            script.AppendLine("        set storyboard(value) { this.#player.storyboard = value; }");
            script.AppendLine("        get player() { return this.#player; }");
            script.AppendLine("        get containerID() { return this.#containerID; }");
            script.AppendLine("        resetDisplay() {}");
            script.AppendLine("        getStudentDirections() { return \"\"; }");
            script.AppendLine("        onStoryboardLoadComplete(event, args) {");
            script.AppendLine("            triggerEvent(this, new ViewerEventArgs(ViewerEventArgs.LOAD_COMPLETE, this, args.sb));");
            script.AppendLine("        }");
            script.AppendLine("    }");
            script.AppendLine("    Shell.UI_CONTROLLER.setTemplateViewerClass(" + className + ");");
            script.AppendLine("}");
            script.AppendLine("</script>");
            return script.ToString();
        }

        /// <summary>
        /// Maps the normalized player type to its bcf class name. The match is case-sensitive after
        /// trimming: " MenuPlayer " gives bcf.MenuPlayer, but "menuplayer" gives bcf.BasePlayer.
        /// </summary>
        private static string PlayerClassName(string playerType)
        {
            string player = NormalizePlayer(playerType);
            if (player == "MultipleChoicePlayer")
            {
                return "bcf.MultipleChoicePlayer";
            }

            if (player == "MultipleSelectPlayer")
            {
                return "bcf.MultipleSelectPlayer";
            }

            if (player == "MatchingPlayer")
            {
                return "bcf.MatchingPlayer";
            }

            if (player == "CanvasPlayer")
            {
                return "bcf.CanvasPlayer";
            }

            if (player == "SimulationPlayer")
            {
                return "bcf.SimulationPlayer";
            }

            if (player == "MenuPlayer")
            {
                return "bcf.MenuPlayer";
            }

            return "bcf.BasePlayer";
        }

        /// <summary>
        /// Looks for base.template under the application base directory, two and three directories
        /// above it, and finally the current working directory; the first file that exists is read
        /// on every call. The built-in fallback contains every slot WrapTemplate replaces, so the
        /// output keeps the same shape without the file.
        /// </summary>
        private static string LoadBaseTemplate()
        {
            string[] candidates =
            {
                Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Templates", "base.template"),
                Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "Templates", "base.template"),
                Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "Templates", "base.template"),
                Path.Combine(Environment.CurrentDirectory, "Templates", "base.template"),
            };

            foreach (string candidate in candidates)
            {
                string path = Path.GetFullPath(candidate);
                if (File.Exists(path))
                {
                    return File.ReadAllText(path);
                }
            }

            return "<script>%CLASS_NAME%</script>" + Environment.NewLine +
                "<style></style>" + Environment.NewLine +
                "<meta name=\"template-title\" content=\"%STORYBOARD_TITLE%\"/>" + Environment.NewLine +
                "<div id=\"viewer\">[PUT HTML HERE]</div>" + Environment.NewLine +
                "<storyboard-definition><Layout category=\"layout\"></Layout></storyboard-definition>";
        }

        /// <summary>
        /// Matches the opening tag with any attributes, then lazily up to the first matching close
        /// tag, across lines and ignoring case. The \b stops "&lt;scripts" from matching "script".
        /// The evaluator lambda keeps "$" in the replacement from being treated as a substitution.
        /// </summary>
        private static string ReplaceElement(string template, string elementName, string replacement)
        {
            return Regex.Replace(
                template,
                "<" + elementName + "\\b[^>]*>.*?</" + elementName + ">",
                match => replacement,
                RegexOptions.IgnoreCase | RegexOptions.Singleline);
        }

        /// <summary>
        /// Unwraps only when the whole value, apart from surrounding whitespace, is one element of
        /// that name. The capture is greedy, so for
        /// "&lt;style&gt;a&lt;/style&gt;&lt;style&gt;b&lt;/style&gt;" it returns
        /// "a&lt;/style&gt;&lt;style&gt;b". Values that do not match are returned unchanged, and
        /// blank input becomes an empty string.
        /// </summary>
        private static string StripWrappingElement(string value, string elementName)
        {
            if (string.IsNullOrWhiteSpace(value))
            {
                return string.Empty;
            }

            string pattern = "^\\s*<" + elementName + "\\b[^>]*>(.*)</" + elementName + ">\\s*$";
            Match match = Regex.Match(value, pattern, RegexOptions.IgnoreCase | RegexOptions.Singleline);
            if (!match.Success)
            {
                return value;
            }

            return match.Groups[1].Value;
        }

        /// <summary>
        /// Unwraps a value that is one storyboard-definition element, using the same greedy rule as
        /// StripWrappingElement; anything else is returned as given.
        /// </summary>
        private static string StripStoryboardDefinition(string value)
        {
            if (string.IsNullOrWhiteSpace(value))
            {
                return string.Empty;
            }

            Match match = Regex.Match(
                value,
                "^\\s*<storyboard-definition\\b[^>]*>(.*)</storyboard-definition>\\s*$",
                RegexOptions.IgnoreCase | RegexOptions.Singleline);

            if (!match.Success)
            {
                return value;
            }

            return match.Groups[1].Value;
        }

        /// <summary>
        /// Normalizes the layout XML in place and reports changes through a flag. Unchanged input
        /// is returned as the original string, so its formatting survives. Any exception, including
        /// a parse failure on markup that is not a single well-formed root, returns the input
        /// untouched.
        /// </summary>
        private static string RepairLayoutXml(string layoutXml)
        {
            if (string.IsNullOrWhiteSpace(layoutXml))
            {
                return string.Empty;
            }

            try
            {
                XElement root = XElement.Parse(layoutXml, LoadOptions.PreserveWhitespace);
                bool changed = false;

                // A SectionTitle holding only text gets that text as its caption, unless a caption
                // already exists, and loses its text. For example
                // <SectionTitle>Intro</SectionTitle> becomes <SectionTitle caption="Intro" />.
                // Titles with child elements are skipped.
                foreach (XElement sectionTitle in root.DescendantsAndSelf().Where(e => e.Name.LocalName.Equals("SectionTitle", StringComparison.OrdinalIgnoreCase)))
                {
                    if (sectionTitle.Elements().Any())
                    {
                        continue;
                    }

                    string value = sectionTitle.Value?.Trim();
                    if (string.IsNullOrWhiteSpace(value))
                    {
                        continue;
                    }

                    if (string.IsNullOrWhiteSpace(AttributeValue(sectionTitle, "caption")))
                    {
                        sectionTitle.SetAttributeValue("caption", value);
                    }

                    sectionTitle.RemoveNodes();
                    changed = true;
                }

                // Snapshots the sequencers with ToList because the loop renames children and adds
                // wrapper elements while walking the tree.
                foreach (XElement sequencer in root.DescendantsAndSelf().Where(IsSequencerElement).ToList())
                {
                    string expectedItemName = ExpectedSequencerItemName(sequencer.Name.LocalName);
                    if (string.IsNullOrWhiteSpace(expectedItemName))
                    {
                        continue;
                    }

                    List<XElement> children = sequencer.Elements().ToList();
                    if (children.Count == 0)
                    {
                        continue;
                    }

                    // Generic Item children are renamed to the expected item name, so an Item
                    // under AudioSequencer becomes AudioSequencerItem, then get a description and
                    // propertyName.
                    foreach (XElement item in children.Where(e => e.Name.LocalName.Equals("Item", StringComparison.OrdinalIgnoreCase)).ToList())
                    {
                        item.Name = expectedItemName;
                        changed |= PromoteCaptionToDescription(item);
                        changed |= EnsureSequencerItemIdentity(item, sequencer);
                        changed = true;
                    }

                    // Children are re-read after renaming so the second pass also sees renamed
                    // items; items already carrying the expected name get caption promotion and
                    // identity here too.
                    children = sequencer.Elements().ToList();
                    foreach (XElement item in children.Where(e => e.Name.LocalName.Equals(expectedItemName, StringComparison.OrdinalIgnoreCase)).ToList())
                    {
                        changed |= PromoteCaptionToDescription(item);
                        changed |= EnsureSequencerItemIdentity(item, sequencer);
                    }

                    // Sets elementType from the first item's propertyName when the sequencer has
                    // none.
                    changed |= EnsureSequencerElementType(sequencer, expectedItemName);

                    // Uses the re-read child list: if any proper item exists, the sequencer
                    // already has its structure and no wrapping is needed.
                    if (children.Any(e => e.Name.LocalName.Equals(expectedItemName, StringComparison.OrdinalIgnoreCase)))
                    {
                        continue;
                    }

                    // Otherwise every non-meta child is moved into one new item, while meta
                    // elements stay on the sequencer. For example, a VideoSequencer holding a meta
                    // and a TextField keeps the meta and gets a VideoSequencerItem wrapping the
                    // TextField.
                    List<XElement> content = children.Where(e => !e.Name.LocalName.Equals("meta", StringComparison.OrdinalIgnoreCase)).ToList();
                    if (content.Count == 0)
                    {
                        continue;
                    }

                    XElement wrapper = new XElement(expectedItemName);
                    // Identity is set before the wrapper is attached because it only reads the
                    // sequencer's attributes, not the wrapper's position.
                    changed |= EnsureSequencerItemIdentity(wrapper, sequencer);
                    foreach (XElement child in content)
                    {
                        child.Remove();
                        wrapper.Add(child);
                    }

                    sequencer.Add(wrapper);
                    // Runs again after the wrapper is attached, because EnsureSequencerElementType
                    // looks for an existing child item to copy its propertyName from.
                    changed |= EnsureSequencerElementType(sequencer, expectedItemName);
                    changed = true;
                }

                // Serializes without reformatting, and only when something changed;
                // PreserveWhitespace at parse time keeps the original spacing in the untouched
                // parts.
                return changed ? root.ToString(SaveOptions.None) : layoutXml;
            }
            catch
            {
                return layoutXml;
            }
        }

        /// <summary>
        /// An element is a sequencer exactly when its local name is a key of SequencerItemNames,
        /// ignoring case.
        /// </summary>
        private static bool IsSequencerElement(XElement element)
        {
            return !string.IsNullOrWhiteSpace(ExpectedSequencerItemName(element?.Name.LocalName));
        }

        /// <summary>
        /// Returns an empty string for blank or unknown names, which callers treat as "not a
        /// sequencer".
        /// </summary>
        private static string ExpectedSequencerItemName(string sequencerName)
        {
            if (string.IsNullOrWhiteSpace(sequencerName))
            {
                return string.Empty;
            }

            return SequencerItemNames.TryGetValue(sequencerName, out string itemName) ? itemName : string.Empty;
        }

        /// <summary>
        /// Moves a non-blank caption into description when the item has no description, and returns
        /// whether it did. An existing description wins and the caption stays in place.
        /// </summary>
        private static bool PromoteCaptionToDescription(XElement item)
        {
            if (item == null || !string.IsNullOrWhiteSpace(AttributeValue(item, "description")))
            {
                return false;
            }

            XAttribute caption = item.Attributes().FirstOrDefault(a => a.Name.LocalName.Equals("caption", StringComparison.OrdinalIgnoreCase));
            if (caption == null || string.IsNullOrWhiteSpace(caption.Value))
            {
                return false;
            }

            item.SetAttributeValue("description", caption.Value.Trim());
            caption.Remove();
            return true;
        }

        /// <summary>
        /// Gives an item a description and propertyName when they are missing, and returns whether
        /// anything changed. The description comes from the sequencer's itemCaption or, failing
        /// that, from its caption made singular with "Sequencer Item" as the default. For a
        /// sequencer captioned "Slides" this gives description "Slide" and propertyName "Slide".
        /// </summary>
        private static bool EnsureSequencerItemIdentity(XElement item, XElement sequencer)
        {
            if (item == null || sequencer == null)
            {
                return false;
            }

            bool changed = false;

            string description = AttributeValue(item, "description");
            if (string.IsNullOrWhiteSpace(description))
            {
                description = AttributeValue(sequencer, "itemCaption");
                if (string.IsNullOrWhiteSpace(description))
                {
                    // For a sequencer with no caption, Clean returns "Sequencer Item", which
                    // Singularize leaves as is, and CleanPropertyName later turns into
                    // "SequencerItem".
                    description = Singularize(Clean(AttributeValue(sequencer, "caption"), "Sequencer Item"));
                }

                item.SetAttributeValue("description", description);
                changed = true;
            }

            if (string.IsNullOrWhiteSpace(AttributeValue(item, "propertyName")))
            {
                string propertyBase = AttributeValue(sequencer, "itemCaption");
                if (string.IsNullOrWhiteSpace(propertyBase))
                {
                    propertyBase = description;
                }

                if (string.IsNullOrWhiteSpace(propertyBase))
                {
                    propertyBase = Singularize(AttributeValue(sequencer, "propertyName"));
                }

                // CleanPropertyName strips everything but letters, digits and underscores, so a
                // description "Key Point" becomes propertyName "KeyPoint".
                item.SetAttributeValue("propertyName", CleanPropertyName(propertyBase));
                changed = true;
            }

            // itemCaption is removed from the sequencer on the first call, so only the first item
            // processed for a sequencer can take its description from it; later items use the
            // singular caption.
            XAttribute legacyItemCaption = sequencer.Attributes().FirstOrDefault(a => a.Name.LocalName.Equals("itemCaption", StringComparison.OrdinalIgnoreCase));
            if (legacyItemCaption != null)
            {
                legacyItemCaption.Remove();
                changed = true;
            }

            return changed;
        }

        /// <summary>
        /// Sets elementType on a sequencer that lacks it, using the cleaned propertyName of its
        /// first item with the expected name. It returns false and changes nothing when elementType
        /// already exists or no such item has a propertyName.
        /// </summary>
        private static bool EnsureSequencerElementType(XElement sequencer, string expectedItemName)
        {
            if (sequencer == null || string.IsNullOrWhiteSpace(expectedItemName))
            {
                return false;
            }

            if (!string.IsNullOrWhiteSpace(AttributeValue(sequencer, "elementType")))
            {
                return false;
            }

            XElement item = sequencer.Elements().FirstOrDefault(e => e.Name.LocalName.Equals(expectedItemName, StringComparison.OrdinalIgnoreCase));
            if (item == null)
            {
                return false;
            }

            string propertyName = AttributeValue(item, "propertyName");
            if (string.IsNullOrWhiteSpace(propertyName))
            {
                return false;
            }

            sequencer.SetAttributeValue("elementType", CleanPropertyName(propertyName));
            return true;
        }

        /// <summary>
        /// Finds an attribute by local name ignoring case and namespace; a missing attribute and an
        /// empty one both come back as an empty string.
        /// </summary>
        private static string AttributeValue(XElement element, string attributeName)
        {
            if (element == null || string.IsNullOrWhiteSpace(attributeName))
            {
                return string.Empty;
            }

            return element.Attributes().FirstOrDefault(a => a.Name.LocalName.Equals(attributeName, StringComparison.OrdinalIgnoreCase))?.Value ?? string.Empty;
        }

        /// <summary>
        /// Makes an English word singular with two suffix rules after trimming: "Activities" gives
        /// "Activity" and "Slides" gives "Slide". The length checks leave a bare "ies" or "s"
        /// unchanged, and null becomes an empty string.
        /// </summary>
        private static string Singularize(string value)
        {
            value = (value ?? string.Empty).Trim();
            if (value.EndsWith("ies", StringComparison.OrdinalIgnoreCase) && value.Length > 3)
            {
                return value.Substring(0, value.Length - 3) + "y";
            }

            if (value.EndsWith("s", StringComparison.OrdinalIgnoreCase) && value.Length > 1)
            {
                return value.Substring(0, value.Length - 1);
            }

            return value;
        }

        /// <summary>
        /// Returns the built-in stylesheet whose class names match the markup emitted by the
        /// #render methods. The root section is a two-column grid with text on the left and an
        /// optional image on the right. Selected choices and match rows get their own rules.
        /// </summary>
        private static string BuildStyle()
        {
            return @"<style>
.generated-template {
    box-sizing: border-box;
    min-height: 100%;
    padding: 2rem;
    display: grid;
    grid-template-columns: minmax(0, 1fr) auto;
    gap: 1.5rem;
    align-items: center;
    font-family: Arial, Helvetica, sans-serif;
    color: #242424;
    background: #f6f7f4;
}
.generated-template__copy {
    max-width: 58rem;
}
.generated-template h1 {
    margin: 0 0 1rem 0;
    font-size: 2rem;
    line-height: 1.2;
}
.generated-template__body {
    font-size: 1.05rem;
    line-height: 1.55;
}
.generated-template__image {
    max-width: 22rem;
    max-height: 18rem;
    object-fit: contain;
}
.generated-template__button,
.generated-template__choice {
    margin-top: 1rem;
    padding: .65rem 1rem;
    border: 1px solid #2f5d6d;
    background: #ffffff;
    color: #17343e;
    cursor: pointer;
}
.generated-template__choice {
    display: block;
    width: 100%;
    text-align: left;
}
.generated-template__choice.is-selected {
    background: #d8edf4;
}
.generated-template__check,
.generated-template__match-row {
    display: grid;
    grid-template-columns: auto 1fr;
    gap: .5rem;
    margin: .5rem 0;
}
.generated-template__match-row {
    grid-template-columns: minmax(12rem, 1fr) minmax(12rem, 1fr);
}
</style>";
        }

        /// <summary>
        /// Writes a Layout element with an escaped category attribute and Description, then one
        /// line per field in the order given. The result is later unwrapped and repaired in
        /// WrapTemplate like any supplied layout.
        /// </summary>
        private static string BuildLayoutXml(string category, string description, IEnumerable<StoryboardTemplateFieldSpec> fields)
        {
            StringBuilder xml = new StringBuilder();
            xml.AppendLine("<Layout category=\"" + Xml(category) + "\">");
            xml.AppendLine("    <Description>" + Xml(description) + "</Description>");

            foreach (StoryboardTemplateFieldSpec field in fields)
            {
                xml.AppendLine(BuildFieldXml(field));
            }

            xml.AppendLine("</Layout>");
            return xml.ToString();
        }

        /// <summary>
        /// Writes one field element named by the normalized control type, so unrecognized types
        /// become TextField. Multiline and spellcheck are written only for text fields, and the
        /// escaped default value comes before any meta elements. The default heading field becomes
        /// a TextField with propertyName "heading", caption "Heading", spellcheck "true", and
        /// description and required meta elements.
        /// </summary>
        private static string BuildFieldXml(StoryboardTemplateFieldSpec field)
        {
            string controlType = NormalizeControlType(field.ControlType);
            string propertyName = CleanPropertyName(field.PropertyName);
            // A missing caption falls back to the cleaned property name, so the field is never
            // written without a label.
            string caption = Clean(field.Caption, propertyName);
            string defaultValue = field.DefaultValue ?? string.Empty;
            StringBuilder attributes = new StringBuilder();
            attributes.Append(" propertyName=\"").Append(Xml(propertyName)).Append("\"");
            attributes.Append(" caption=\"").Append(Xml(caption)).Append("\"");

            if (controlType == "TextField")
            {
                if (field.Multiline)
                {
                    attributes.Append(" multiline=\"true\"");
                }

                attributes.Append(" spellcheck=\"").Append(field.Spellcheck ? "true" : "false").Append("\"");
            }

            return "    <" + controlType + attributes + ">" + Xml(defaultValue) + Metadata(field) + "</" + controlType + ">";
        }

        /// <summary>
        /// Emits a description meta element when there is text and a required meta element when the
        /// field is required; a field with neither gets no metadata.
        /// </summary>
        private static string Metadata(StoryboardTemplateFieldSpec field)
        {
            StringBuilder metadata = new StringBuilder();
            if (!string.IsNullOrWhiteSpace(field.Description))
            {
                metadata.Append("<meta name=\"description\">").Append(Xml(field.Description.Trim())).Append("</meta>");
            }

            if (field.Required)
            {
                metadata.Append("<meta name=\"required\">true</meta>");
            }

            return metadata.ToString();
        }

        /// <summary>
        /// Clones every spec field that has a property name, so later caption or description edits
        /// never touch the spec, and keeps their order. It then appends the four layout defaults
        /// only for names not already present, compared without case.
        /// </summary>
        private static List<StoryboardTemplateFieldSpec> NormalizeLayoutFields(GeneratedStoryboardTemplateSpec spec)
        {
            List<StoryboardTemplateFieldSpec> fields = new List<StoryboardTemplateFieldSpec>();
            if (spec.Fields != null)
            {
                foreach (StoryboardTemplateFieldSpec field in spec.Fields)
                {
                    if (field != null && !string.IsNullOrWhiteSpace(field.PropertyName))
                    {
                        fields.Add(Clone(field));
                    }
                }
            }

            // The three booleans are required, multiline and spellcheck in that order; the heading
            // is required and single-line.
            EnsureField(fields, "TextField", "heading", "Heading", "Main title shown to the learner.", true, false, true);
            EnsureField(fields, "TextField", "bodyText", "Body", "Primary storyboard text or HTML.", true, true, true);
            // Only this default carries a default value, matching the button label the script
            // falls back to when the property is empty.
            EnsureField(fields, "TextField", "buttonText", "Button text", "Completion button label.", false, false, true, "Mark Complete");
            EnsureField(fields, "Asset", "image", "Optional image", "Optional visual asset.", false, false, false);
            return fields;
        }

        /// <summary>
        /// Builds a fixed field list for multiple choice. The spec can only override caption,
        /// description and default value of these names, and extra spec fields are not included.
        /// Distractors 1 and 2 are required and 3 and 4 optional, because required is i &lt;= 2.
        /// </summary>
        private static List<StoryboardTemplateFieldSpec> MultipleChoiceFields(GeneratedStoryboardTemplateSpec spec)
        {
            List<StoryboardTemplateFieldSpec> fields = new List<StoryboardTemplateFieldSpec>();
            EnsureField(fields, "TextField", "Question", "Question", "Question stem.", true, true, true);
            EnsureField(fields, "TextField", "Answer", "Correct answer", "Correct answer text.", true, true, true);
            for (int i = 1; i <= 4; i++)
            {
                EnsureField(fields, "TextField", "Distractor" + i.ToString(), "Distractor " + i.ToString(), "Incorrect answer option.", i <= 2, true, true);
            }
            EnsureModelDescriptions(fields, spec);
            return fields;
        }

        /// <summary>
        /// Builds Question plus four response texts, each followed by a checkbox marking it
        /// correct. "CheckBox" is written here and becomes "Checkbox" in BuildFieldXml.
        /// </summary>
        private static List<StoryboardTemplateFieldSpec> MultipleSelectFields(GeneratedStoryboardTemplateSpec spec)
        {
            List<StoryboardTemplateFieldSpec> fields = new List<StoryboardTemplateFieldSpec>();
            EnsureField(fields, "TextField", "Question", "Question", "Question stem.", true, true, true);
            for (int i = 1; i <= 4; i++)
            {
                EnsureField(fields, "TextField", "Response" + i.ToString(), "Response " + i.ToString(), "Selectable response text.", true, true, true);
                EnsureField(fields, "CheckBox", "Response" + i.ToString() + "Correct", "Response " + i.ToString() + " is correct", "Marks this response as correct.", false, false, false);
            }
            EnsureModelDescriptions(fields, spec);
            return fields;
        }

        /// <summary>
        /// Builds Directions, four prompt and match pairs numbered 1 to 4, and one optional
        /// unmatched distractor, in that order.
        /// </summary>
        private static List<StoryboardTemplateFieldSpec> MatchingFields(GeneratedStoryboardTemplateSpec spec)
        {
            List<StoryboardTemplateFieldSpec> fields = new List<StoryboardTemplateFieldSpec>();
            EnsureField(fields, "TextField", "Directions", "Directions", "Learner directions.", true, true, true);
            for (int i = 1; i <= 4; i++)
            {
                EnsureField(fields, "TextField", "Question" + i.ToString(), "Prompt " + i.ToString(), "Left-side matching prompt.", true, true, true);
                EnsureField(fields, "TextField", "Answer" + i.ToString(), "Match " + i.ToString(), "Correct matching response.", true, true, true);
            }
            EnsureField(fields, "TextField", "Distractor", "Optional distractor", "Optional unmatched response.", false, true, true);
            EnsureModelDescriptions(fields, spec);
            return fields;
        }

        /// <summary>
        /// Overlays text from the first spec field with the same property name, ignoring case, onto
        /// each fixed field. Only non-blank values override, and control type, required, multiline
        /// and spellcheck stay as fixed. A null spec or field list leaves the defaults unchanged.
        /// </summary>
        private static void EnsureModelDescriptions(List<StoryboardTemplateFieldSpec> fields, GeneratedStoryboardTemplateSpec spec)
        {
            if (spec?.Fields == null)
            {
                return;
            }

            foreach (StoryboardTemplateFieldSpec field in fields)
            {
                StoryboardTemplateFieldSpec generated = spec.Fields.FirstOrDefault(f => string.Equals(f.PropertyName, field.PropertyName, StringComparison.OrdinalIgnoreCase));
                if (generated == null)
                {
                    continue;
                }

                if (!string.IsNullOrWhiteSpace(generated.Caption))
                {
                    field.Caption = generated.Caption.Trim();
                }

                if (!string.IsNullOrWhiteSpace(generated.Description))
                {
                    field.Description = generated.Description.Trim();
                }

                if (!string.IsNullOrWhiteSpace(generated.DefaultValue))
                {
                    field.DefaultValue = generated.DefaultValue;
                }
            }
        }

        /// <summary>
        /// Adds a field only when no field with that property name exists, ignoring case, so the
        /// first definition wins. A spec field named "Heading" blocks the default "heading" and
        /// keeps its own settings.
        /// </summary>
        private static void EnsureField(List<StoryboardTemplateFieldSpec> fields, string controlType, string propertyName, string caption, string description, bool required, bool multiline, bool spellcheck, string defaultValue = "")
        {
            if (fields.Any(f => string.Equals(f.PropertyName, propertyName, StringComparison.OrdinalIgnoreCase)))
            {
                return;
            }

            fields.Add(new StoryboardTemplateFieldSpec
            {
                ControlType = controlType,
                PropertyName = propertyName,
                Caption = caption,
                Description = description,
                Required = required,
                Multiline = multiline,
                Spellcheck = spellcheck,
                DefaultValue = defaultValue
            });
        }

        /// <summary>
        /// Copies the eight field properties into a new object so the returned list can be edited
        /// without changing the spec's field.
        /// </summary>
        private static StoryboardTemplateFieldSpec Clone(StoryboardTemplateFieldSpec field)
        {
            return new StoryboardTemplateFieldSpec
            {
                ControlType = field.ControlType,
                PropertyName = field.PropertyName,
                Caption = field.Caption,
                DefaultValue = field.DefaultValue,
                Description = field.Description,
                Required = field.Required,
                Multiline = field.Multiline,
                Spellcheck = field.Spellcheck
            };
        }

        /// <summary>
        /// Lowercases and trims, keeping one of eight known categories and mapping anything else,
        /// including blank input, to "layout". "Question " gives "question".
        /// </summary>
        private static string NormalizeCategory(string category)
        {
            string value = (category ?? string.Empty).Trim().ToLowerInvariant();
            if (value == "interaction" || value == "layout" || value == "menu" || value == "question" ||
                value == "presentation" || value == "simulation" || value == "container" || value == "other")
            {
                return value;
            }

            return "layout";
        }

        /// <summary>
        /// Lowercases and trims, keeps "multiple-select" or "matching", and maps anything else to
        /// "multiple-choice".
        /// </summary>
        private static string NormalizeSubtype(string subtype)
        {
            string value = (subtype ?? string.Empty).Trim().ToLowerInvariant();
            if (value == "multiple-select" || value == "matching")
            {
                return value;
            }

            return "multiple-choice";
        }

        /// <summary>
        /// Trims but compares case-sensitively, so only exact spellings of the six known players
        /// survive and everything else becomes "BasePlayer".
        /// </summary>
        private static string NormalizePlayer(string playerType)
        {
            string value = (playerType ?? string.Empty).Trim();
            if (value == "MultipleChoicePlayer" || value == "MultipleSelectPlayer" || value == "MatchingPlayer" ||
                value == "CanvasPlayer" || value == "SimulationPlayer" || value == "MenuPlayer")
            {
                return value;
            }

            return "BasePlayer";
        }

        /// <summary>
        /// Maps known control types to canonical spelling ignoring case. Both "Checkbox" and
        /// "CheckBox" become "Checkbox", and anything unrecognized becomes "TextField".
        /// </summary>
        private static string NormalizeControlType(string controlType)
        {
            string value = (controlType ?? string.Empty).Trim();
            if (string.Equals(value, "StoryboardLocation", StringComparison.OrdinalIgnoreCase)) return "StoryboardLocation";
            if (string.Equals(value, "StoryboardRange", StringComparison.OrdinalIgnoreCase)) return "StoryboardRange";
            if (string.Equals(value, "Asset", StringComparison.OrdinalIgnoreCase)) return "Asset";
            if (string.Equals(value, "Checkbox", StringComparison.OrdinalIgnoreCase)) return "Checkbox";
            if (string.Equals(value, "CheckBox", StringComparison.OrdinalIgnoreCase)) return "Checkbox";
            if (string.Equals(value, "List", StringComparison.OrdinalIgnoreCase)) return "List";
            if (string.Equals(value, "Number", StringComparison.OrdinalIgnoreCase)) return "Number";
            return "TextField";
        }

        /// <summary>
        /// Splits the title on runs of non-ASCII-alphanumerics, capitalizes the first letter of
        /// each part and joins them. A leading digit gets "Template" prepended and "Template" is
        /// appended unless already present. "3d intro" gives "3dIntro", then "Template3dIntro",
        /// then "Template3dIntroTemplate". "Quiz template" gives "QuizTemplate", and a blank or
        /// all-symbol title gives "GeneratedTemplate".
        /// </summary>
        private static string BuildClassName(string title)
        {
            string[] parts = Regex.Replace(title ?? string.Empty, "[^A-Za-z0-9]+", " ").Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);
            string className = string.Concat(parts.Select(p => char.ToUpperInvariant(p[0]) + (p.Length > 1 ? p.Substring(1) : string.Empty)));
            if (string.IsNullOrWhiteSpace(className))
            {
                className = "Generated";
            }

            if (char.IsDigit(className[0]))
            {
                className = "Template" + className;
            }

            if (!className.EndsWith("Template", StringComparison.OrdinalIgnoreCase))
            {
                className += "Template";
            }

            return className;
        }

        /// <summary>
        /// Removes every character outside ASCII letters, digits and underscore. "Key Point!" gives
        /// "KeyPoint", and input with nothing left gives "property".
        /// </summary>
        private static string CleanPropertyName(string propertyName)
        {
            string cleaned = Regex.Replace(propertyName ?? string.Empty, "[^A-Za-z0-9_]+", "");
            return string.IsNullOrWhiteSpace(cleaned) ? "property" : cleaned;
        }

        /// <summary>
        /// Trims real values but returns the fallback exactly as given, so a null or blank fallback
        /// passes through.
        /// </summary>
        private static string Clean(string value, string fallback)
        {
            return string.IsNullOrWhiteSpace(value) ? fallback : value.Trim();
        }

        /// <summary>
        /// SecurityElement.Escape replaces &lt;, &gt;, &amp;, " and ' with entities, so the result
        /// is usable both as element text and inside double-quoted attributes; null becomes an
        /// empty string.
        /// </summary>
        private static string Xml(string value)
        {
            return SecurityElement.Escape(value ?? string.Empty) ?? string.Empty;
        }

        /// <summary>
        /// Serializes the string as a JSON string literal, quotes included. System.Text.Json's
        /// default encoder also escapes HTML-sensitive characters such as &lt; and &gt;, so a value
        /// containing "&lt;/script&gt;" does not close the emitted script element.
        /// </summary>
        private static string Js(string value)
        {
            return JsonSerializer.Serialize(value ?? string.Empty);
        }
    }
}

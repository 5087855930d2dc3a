/*
 * Supplies two matching descriptions of a question's remediation and feedback fields.
 * GetGenerationGuidance returns fixed prompt text stating the rules. GetQuestionSpecificInfo
 * builds a QuestionSpecificInfo whose property definitions carry the same rules as allowed values,
 * descriptions and appliesWhen conditions. Both restate the same constraints, so a change to the
 * allowed RemediationType tokens, or to which fields depend on them, has to be made in both places
 * to keep them consistent. Each range, message and narration field depends on one token of
 * RemediationType through appliesWhen, while IsAssessment has no condition.
 */
using System.Collections.Generic;
using System.Linq;

namespace ImpressionScribe.AI.OpenAI
{
    public static class QuestionSpecificInfoProvider
    {
        /// <summary>
        /// The text is built from literals joined with explicit newlines. The three permitted
        /// values are either token alone or both tokens joined with extended messages first, each
        /// ending in a semicolon. The custom messages token is named only so the reader is told
        /// never to produce it.
        /// </summary>
        public static string GetGenerationGuidance() =>
"QUESTION REMEDIATION AND FEEDBACK:\n" +
"- RemediationType is optional. When remediation is used, its value MUST be exactly one of:\n" +
"  - extended messages;\n" +
"  - storyboard range;\n" +
"  - extended messages;storyboard range;\n" +
"- Preserve the lowercase spelling, token order, spaces, and terminating semicolon(s) exactly. Do not generate `custom messages;`.\n" +
"- If RemediationType contains `extended messages;`, include RemedMessageCorrect and RemedMessageIncorrect. Include RemedMessageSomeCorrect only when the question can be partially correct (normally a question with multiple correct responses).\n" +
"- If RemediationType contains `storyboard range;`, include RemediationRange as a location value using valid storyboard IDs from the same lesson. Its JSON value is {\"from\":\"<first sbid>\",\"to\":\"<last sbid>\",\"map\":\"\"}.\n" +
"- Do not emit a dependent remediation property unless its corresponding RemediationType token is present.";

/// <summary>
/// Builds a new object on every call, so a caller can change the returned list without affecting
/// later calls; schemaVersion keeps its default of 1.1.
/// </summary>
public static QuestionSpecificInfo GetQuestionSpecificInfo() {
	// The properties initializer has no new, so it calls Add on the list QuestionSpecificInfo
	// already created rather than replacing it. The resulting order is RemediationType,
	// RemediationRange, the three messages, the three narrations, then IsAssessment.
	return new QuestionSpecificInfo() {
		properties = {
            new PropertyDefinition {
				// allowedValues lists only the two single tokens and multiSelect is set, so the
				// combined value 'extended messages;storyboard range;' equals both tokens
				// concatenated in list order. Each dependent definition below names this property
				// in appliesWhen.path and one token in anyOf. RemediationRange depends on
				// 'storyboard range;', and the three message and three narration fields depend on
				// 'extended messages;'. Only RemediationType and RemediationRange set required
				// explicitly.
				propertyName = "RemediationType",
				description = "Optional. If used, the complete value must be exactly 'extended messages;', 'storyboard range;', or 'extended messages;storyboard range;'. Preserve lowercase spelling, spaces, token order, and terminating semicolons. Do not generate 'custom messages;'.",
				controlType = "List",
                propertyType = "stringProp",
                allowedValues = new List<string> {
                "extended messages;",
                "storyboard range;"},
                path = "RemediationType",
                
                isWritable = true,
                required = false,
                multiSelect = true,

			},
            new PropertyDefinition {
                propertyName = "RemediationRange",
                description = "Inclusive remediation range using valid storyboard IDs from the same lesson. JSON value shape: {\"from\":\"<first sbid>\",\"to\":\"<last sbid>\",\"map\":\"\"}. Emit only when RemediationType contains 'storyboard range;'.",
                controlType = "LocationRange",
                propertyType = "locationProp",
                path = "RemediationRange",
             
                isWritable = true,
                required = false,
                appliesWhen = new AppliesWhen{ path = "RemediationType", anyOf = { "storyboard range;" } }
            },
			new PropertyDefinition {
                propertyName="RemedMessageCorrect",
                description = "Feedback shown when the answer is correct. Emit when RemediationType contains 'extended messages;'.",
                controlType = "TextField",
                propertyType = "stringProp",
                path = "RemedMessageCorrect",

                isWritable = true,
                appliesWhen = new AppliesWhen{ path = "RemediationType", anyOf = { "extended messages;" } }
            },
			new PropertyDefinition {
                propertyName="RemedMessageIncorrect",
                description = "Feedback shown when the answer is incorrect. Emit when RemediationType contains 'extended messages;'. Do not reveal the correct answer.",
                controlType = "TextField",
                propertyType = "stringProp",
                path = "RemedMessageIncorrect",

                isWritable = true,
                appliesWhen = new AppliesWhen{ path = "RemediationType", anyOf = { "extended messages;" } }
            },
			new PropertyDefinition {
                propertyName="RemedMessageSomeCorrect",
                description = "Feedback shown when an answer is partially correct. Emit only when RemediationType contains 'extended messages;' and the question can have a partially correct result, normally because it has multiple correct responses. Do not reveal answers or add hints.",
                controlType = "TextField",
                propertyType = "stringProp",
                path = "RemedMessageSomeCorrect",

                isWritable = true,
                appliesWhen = new AppliesWhen{ path = "RemediationType", anyOf = { "extended messages;" } }
            },
			new PropertyDefinition {
                propertyName = "RemedNarrationCorrect",
                description = "Optional audio asset for correct-answer extended feedback.",
                controlType = "Asset",
                propertyType = "assetProp",
                path = "RemedNarrationCorrect",

				isWritable = true,
                appliesWhen = new AppliesWhen{ path = "RemediationType", anyOf = { "extended messages;" } }
			},
            new PropertyDefinition {
				propertyName = "RemedNarrationIncorrect",
				description = "Optional audio asset for incorrect-answer extended feedback.",
				controlType = "Asset",
                propertyType = "assetProp",
                path = "RemedNarrationIncorrect",

				isWritable = true,
                appliesWhen = new AppliesWhen{ path = "RemediationType", anyOf = { "extended messages;" } }
			},
			new PropertyDefinition {
                propertyName="RemedNarrationSomeCorrect",
                description = "Audio asset for partially correct answer.",
                controlType = "Asset",
                propertyType = "assetProp",
                path="RemedNarrationSomeCorrect",
                
                isWritable = true,
                appliesWhen = new AppliesWhen{ path = "RemediationType", anyOf = { "extended messages;" } }
            },
			new PropertyDefinition {
                propertyName="IsAssessment",
                description = "Is this question part of a scored quiz or assessment.",
                controlType="Checkbox",
                propertyType = "boolProp",
                path="IsAssessment",

                isWritable=true
            }

		}
	};
}
    }
}

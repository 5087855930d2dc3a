/*
 * Wraps a list of storyboard matches and adds up each match's own Count into one total. A null
 * list gives zero instead of throwing.
 */
using System.Collections.Generic;

namespace Impression.Components
{
    public class FindResults
    {
        public List<StoryboardMatch> StoryboardMatches;

        public FindResults(List<StoryboardMatch> storyboardMatches)
        {
            this.StoryboardMatches = storyboardMatches;
        }

        public int Count
        {
            get
            {
                int count = 0;
                if (StoryboardMatches != null)
                {
                    for (int i = 0; i < StoryboardMatches.Count; i++)
                    {
                        count += this.StoryboardMatches[i].Count;
                    }
                }

                return count;
            }
        }
    }
}

// Stand-in for ComponentOne's C1Preview (C1.C1Preview): index entries and the places they point at.
using System.Collections.Generic;

namespace C1.C1Preview
{
    /// <summary>A term of an alphabetical index with the render objects it occurs at.</summary>
    public class IndexEntry
    {
        public IndexEntry(string text) { Text = text; }
        public string Text { get; set; }
        public List<IndexEntryOccurrence> Occurrences { get; } = new List<IndexEntryOccurrence>();
    }

    /// <summary>One place of an index term: the render object whose page the index names.</summary>
    public class IndexEntryOccurrence
    {
        public IndexEntryOccurrence(RenderObject target) { Target = target; }
        public RenderObject Target { get; }
    }
}

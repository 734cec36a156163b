/*
 * Computes a question's zero-based position in the flattened order of a question tree, in which a
 * top-level ask counts one and a top-level group counts its grouped asks. It walks backward from
 * the question to the start of the top-level list and adds counts on the way.
 */
using ElriZa.Robin.Common.QuestionsList;
using System.Collections.ObjectModel;

namespace ElriZa.Robin.Extensions
{
    public static class LeapAskModelExtension
    {
        private const string ASK_TYPE = "ask";
        public static int GetQuestionIndex(this LeapAskModel question, ObservableCollection<LeapAskModel> tree)
        {
            var currentItem = question;
            var index = 0;

            // Example: for the tree [ask A, group G with 3 asks, ask B], B adds 1, G adds 3 and A
            // adds 1, giving 5 and index 4. For G's second ask, 1 + 1 gives 2, then A adds 1,
            // giving 3 and index 2.
            do
            {
                // Top-level items are found in tree with IndexOf, so an item that is not in tree
                // ends the walk after its own count.
                if (currentItem.Parent == null)
                {
                    if (currentItem.TypeName == ASK_TYPE)
                        index++;
                    else
                    {
                        // Calculation for Groupask or Follow Chain Ask
                        if (currentItem.GroupedAsks != null)
                            index += currentItem.GroupedAsks.Count;
                    }

                    currentItem = GetPreviousNode(tree, currentItem);
                }
                else
                {
                    // A grouped ask counts its position in the group plus one, then moves to the
                    // item before its parent, so the group's own size is not added; the parent
                    // must be a top-level item in tree.
                    var groupIndex = currentItem.Parent.GroupedAsks.IndexOf(currentItem);
                    index = index + groupIndex + 1;
                    currentItem = GetParentPreviousNode(tree, currentItem);
                }
            }
            while (currentItem != null);

            // Subtracting one turns the count of items up to and including the question into a
            // zero-based index.
            return index - 1;
        }

        private static LeapAskModel GetPreviousNode(ObservableCollection<LeapAskModel> tree, LeapAskModel currentItem)
        {
            var currentTreeIndex = tree.IndexOf(currentItem);
            LeapAskModel prevItem = null;

            if (currentTreeIndex > 0)
            {
                prevItem = tree[currentTreeIndex - 1];
            }

            return prevItem;
        }

        private static LeapAskModel GetParentPreviousNode(ObservableCollection<LeapAskModel> tree, LeapAskModel currentItem)
        {
            var currentTreeIndex = tree.IndexOf(currentItem.Parent);
            LeapAskModel prevItem = null;

            if (currentTreeIndex > 0)
            {
                prevItem = tree[currentTreeIndex - 1];
            }

            return prevItem;
        }
    }
}

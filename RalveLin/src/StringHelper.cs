using System;
using System.Collections.Generic;

namespace RalveLin
{ 
    public class StringHelper {
            /// <summary>
            /// Removes extra occurrences of a specified substring from the input string, 
            /// leaving only one occurrence of the substring.
            /// </summary>
            /// <param name="input">The input string.</param>
            /// <param name="stringToRemove">The substring to remove extra occurrences of.</param>
            /// <returns>The input string with extra occurrences of the substring removed.</returns>
            public static string RemoveExtraStrings(string input, string stringToRemove)
            {
                if (string.IsNullOrEmpty(input) || string.IsNullOrEmpty(stringToRemove))
                {
                    return input;
                }

                int count = 0;
                // Non-overlapping count: after a match the search resumes past its end, so "aaa"
                // holds one "aa", not two.
                int index = input.IndexOf(stringToRemove, StringComparison.Ordinal);
                while (index != -1)
                {
                    count++;
                    index = input.IndexOf(stringToRemove, index + stringToRemove.Length, StringComparison.Ordinal);
                }

                if (count > 1)
                {
                    int stringToRemoveLength = stringToRemove.Length;

                    // Scans backward so the last count-1 matches go and the first one stays;
                    // removing from the right leaves indices still to be visited unchanged.
                    for (int i = input.Length - stringToRemoveLength; i >= 0 && count > 1; i--)
                    {
                        // Ordinal equality, matching the counting pass.
                        if (input.Substring(i, stringToRemoveLength) == stringToRemove)
                        {
                            input = input.Remove(i, stringToRemoveLength);
                            count--;
                            i -= stringToRemoveLength - 1;
                        }
                    }
                }

                return input;
            }
        }
}

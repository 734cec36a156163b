/*
 * Lists the subdirectories below a path by walking the tree one level at a time through the
 * private overload, which turns access, missing-path and other errors into an empty list so one
 * unreadable folder does not stop the walk.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace PermissionCheck
{
    public class CustomSearcher
    {
        public static List<string> GetDirectories(string path, string searchPattern = "*",
                                                SearchOption searchOption = SearchOption.TopDirectoryOnly)
        {//Recursive Search of directories
            if (searchOption == SearchOption.TopDirectoryOnly)
                return Directory.GetDirectories(path, searchPattern, SearchOption.AllDirectories).ToList();

            // Seeds the list with the immediate children only; the loop below grows it.
            var directories = new List<string>(GetDirectories(path, searchPattern));

            // Count is re-read on each pass, so appended entries are visited too: a root holding A
            // and B, where A holds C, gives [A, B], then [A, B, C] after i=0, and ends after i=2.
            for (var i = 0; i < directories.Count; i++)
                directories.AddRange(GetDirectories(directories[i], searchPattern));

            return directories;
        }

        private static List<string> GetDirectories(string path, string searchPattern)
        {
            try
            {
                return Directory.GetDirectories(path, searchPattern).ToList();
            }
            catch (UnauthorizedAccessException)//Common issue is looking into other users appdata folders
            {
                // Unauthorized folders are skipped without any console output.
                return new List<string>();//Unauthorized Access
            }
            catch (System.IO.DirectoryNotFoundException)
            {
                Console.WriteLine("---- Directory not found: " + path);
                return new List<string>();//directory Not Found
            }
            catch (Exception e)
            {
                Console.WriteLine("---- Unhandled exception " + e  + " accessing: " + path);


                return new List<string>();//other unhandled issue
            }
        }
    }
}

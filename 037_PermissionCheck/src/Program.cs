using System;
using System.Collections.Generic;
using System.Linq;
using System.IO;
using System.Xml;
using System.Security.AccessControl;
using System.Security.Principal;

namespace PermissionCheck
{   
    class Program
    {
        static void Main(string[] args)
        {

            List<string> folderPaths = new List<string>();
            //Read folders to check from XML
            try
            {
                XmlDocument doc = new XmlDocument();
                doc.Load(@"FolderPaths.xml");
            
                // If there is no FolderPaths root, rootNode is null and the loop throws; the catch
                // below reports this as an XML reading error.
                XmlNode rootNode = doc.SelectSingleNode("FolderPaths");
                foreach (XmlNode topNode in rootNode)
                {
                    foreach (XmlNode childNode in topNode)
                    {
                        // Only children of DirectPath, LocalAppdata and Appdata elements are used;
                        // other element names are ignored.
                        if (topNode.Name == "DirectPath")
                        {
                           //PATH isn't from any virtual folder
                            folderPaths.Add(childNode.InnerText);
                        }
                        if (topNode.Name == "LocalAppdata" )
                        {
                            //Path begins with LocalAppdata virtual folder
                            folderPaths.Add(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), childNode.InnerText));
                        }
                        if (topNode.Name == "Appdata")
                        {
                            //Path begins with Appdata virtual folder
                            folderPaths.Add(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), childNode.InnerText));
                        }

                    }
                }

            }
            catch (Exception e)
            {
                // A broken or missing FolderPaths.xml ends the run before any folder is checked;
                // ReadLine keeps the window open so the message can be read.
                Console.WriteLine(e.Message + " while reading folder path XML.");
                Console.ReadLine();
                return;
            }

            Console.WriteLine("Checking Permissions for Directories:");
            foreach (string folderPath in folderPaths)
            {
                Console.WriteLine(folderPath);
            }
            Console.WriteLine("");
            Console.WriteLine("Checking Folder Permissions...");
            //Save original output
            TextWriter originalOut = Console.Out;
            //Direct output to file, save as PermLog.txt in the working folder
            FileStream filestream;
            StreamWriter streamwriter;
            try
            {
                // FileMode.Create overwrites any log from an earlier run.
                filestream = new FileStream("PermLog.txt", FileMode.Create, FileAccess.Write);
                streamwriter = new StreamWriter(filestream);

            }
            catch (Exception e)
            {
                Console.WriteLine("Cannot open PermLog.txt for writing");
                Console.WriteLine(e.Message);
                return;
            }
            // From here until output is restored, every Console.WriteLine, including those in
            // CheckListOfDirectories and CustomSearcher, goes to PermLog.txt.
            Console.SetOut(streamwriter);
           //Do all checking after here and it will go to log file
            foreach (string directoryPath in folderPaths)
            {
                
                Console.WriteLine("Checking Permissions for Directory: " + directoryPath);
                Console.WriteLine("Directories without access: " + CheckListOfDirectories(directoryPath));
               
                Console.WriteLine("Finished Checking Directory: " + directoryPath);
                Console.WriteLine("");
            }
            //Return output
            Console.SetOut(originalOut);
            streamwriter.Close();
            filestream.Close();
            Console.WriteLine("Finished Checking");
            Console.WriteLine("Log Created: PermLog.txt");
            Console.ReadLine();
        }
        public static int CheckListOfDirectories(string dirPath)
        {
            int continue_count = 0;
            // Process the list of directories recursively
            List<string> list = CustomSearcher.GetDirectories(dirPath, "*", SearchOption.AllDirectories);

            //Ignore C:\Program Files (x86) on Windows 10, can never get write access by design
            continue_count = IsDirectoryWritable(dirPath);
            if (dirPath == @"C:\Program Files (x86)\Fabrikam Suite" & continue_count > 0)
            {
                Console.WriteLine("---- This is normal for C: Drive on Windows 10 - exiting check for C: ProgramFiles");
                return 1;
            }
           
            foreach (string path in list)
            {

                //Process for folders without permissions
                continue_count = continue_count + IsDirectoryWritable(path);


            }
            return continue_count;

        }
        /// <summary>
        /// Returns 0 when a file can be created in dirPath and 1 otherwise. Only access denials are
        /// logged; other failures count silently unless throwIfFails is set.
        /// </summary>
        public static int IsDirectoryWritable(string dirPath, bool throwIfFails = false)
        {
            try
            {
                // The file has a random name and DeleteOnClose, so a successful probe leaves
                // nothing behind once the empty using block closes it. A buffer size of 1 is
                // enough because nothing is written.
                using (FileStream fs = File.Create(Path.Combine(dirPath, Path.GetRandomFileName()), 1, FileOptions.DeleteOnClose))
                { }
                return 0;
            }
            catch(UnauthorizedAccessException)
            {
                Console.WriteLine("---- Unable to Access Directory: " + dirPath);
                return 1;
            }
            catch
            {
                if (throwIfFails)
                    throw;
                else
                    return 1;
            }
        }

        //Manaully Modify NTFS
        public static void AddDirectorySecurity(string FileName, string Account, FileSystemRights Rights, AccessControlType ControlType)
        {
            // Create a new DirectoryInfo object.
            DirectoryInfo dInfo = new DirectoryInfo(FileName);

            // Get a DirectorySecurity object that represents the 
            // current security settings.
            DirectorySecurity dSecurity = dInfo.GetAccessControl();

            // Add the FileSystemAccessRule to the security settings. 
            dSecurity.AddAccessRule(new FileSystemAccessRule(Account,
                                                            Rights,
                                                            ControlType));

            // Set the new access settings.
            dInfo.SetAccessControl(dSecurity);

        }

        // Removes an ACL entry on the specified directory for the specified account.
        public static void RemoveDirectorySecurity(string FileName, string Account, FileSystemRights Rights, AccessControlType ControlType)
        {
            // Create a new DirectoryInfo object.
            DirectoryInfo dInfo = new DirectoryInfo(FileName);

            // Get a DirectorySecurity object that represents the 
            // current security settings.
            DirectorySecurity dSecurity = dInfo.GetAccessControl();

            // Remove the FileSystemAccessRule from the security settings. 
            dSecurity.RemoveAccessRule(new FileSystemAccessRule(Account,
                                                            Rights,
                                                            ControlType));
            // Set the new access settings.
            dInfo.SetAccessControl(dSecurity);
        }

        //Check for write access
        public static bool hasWriteAccessToFolder(string folderPath)
        {
            // Reading the ACL only shows that the folder's permissions can be viewed, not that it
            // can be written to.
            try
            {
                // Attempt to get a list of security permissions from the folder. 
                // This will raise an exception if the path is read only or do not have access to view the permissions. 
                System.Security.AccessControl.DirectorySecurity ds = Directory.GetAccessControl(folderPath);
                Console.WriteLine("User Has Access");
                return true;
            }
            catch (UnauthorizedAccessException)
            {
                Console.WriteLine("UnauthorizedAccessException");
                return false;
            }
            catch (DirectoryNotFoundException)
            {
                Console.WriteLine("DirectoryNotFoundException");
                Console.WriteLine("This could also mean you don't have permission to view the directory");
                return false;
            }
        }
    }
}
